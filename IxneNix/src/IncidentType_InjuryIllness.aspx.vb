' Shows and saves the injury or illness details attached to one incident in a web form that closes
' itself after a save. Page_Load first admits either an administrator or a caller for whom
' CheckIncident accepts the incident named in the query string, and redirects everyone else. On
' the first request it loads any existing record through the IncidentTypeInjuryIllness object,
' falling back to a new incident type ID, and Set_Form fills the hidden ID fields, both note boxes
' and five lookup lists. On postback the IDs come back from the hidden fields and access is
' checked again. The form values are then copied into the same object, Set_Details saves them and
' the window is closed.
Option Strict Off
Option Explicit On 

Imports System.Data.SqlClient
Imports System.Web.UI.HtmlControls

Public Class IncidentType_InjuryIllness
	Inherits System.Web.UI.Page

	Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intSiteID As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("SiteID"), Integer)
    Dim intRegionID As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("Region"), Integer)
    Dim oIncidentTypeDetails As New IncidentTypeInjuryIllness
    Dim oDateFormat As New DateFormat
    Dim hshSystemLabels As New Hashtable
    Dim oSecurityCheck As New SecurityCheck
	Dim oSystemTools As New SystemTools
    ''' <summary>
    ''' These are class fields rather than locals so that Set_Form can read the IDs Page_Load
    ''' settles on. They start over on every request, so the hidden fields carry them across the
    ''' postback.
    ''' </summary>
    Dim intIncidentID As Integer
    Dim intIncidentTypeID As Integer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()

	End Sub

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim bolIsAdmin As Boolean = False
        Dim bolHasRights As Boolean = False

		'Get the custom labels
		hshSystemLabels = CType(Application.Item("OHS_LABELS"), Hashtable)

		'Set the Connection String
		oSystemTools.ConnectionString = strConnect
		' Both helpers must receive the connection string before any of the database calls below.
		oIncidentTypeDetails.ConnectionString = strConnect

        intIncidentID = 0
        intIncidentTypeID = 0

        ' An administrator passes without an incident ID. Anyone else needs a numeric incidentid
        ' that CheckIncident scores above zero, for example ?incidentid=42 returning 1.
        If oSecurityCheck.RunCheck Then
            If oSecurityCheck.IsAdministrator Then
                bolIsAdmin = True
            ElseIf IsNumeric(Request.QueryString("incidentid")) AndAlso oSecurityCheck.CheckIncident(CInt(Request.QueryString("incidentid")), oSecurityCheck.UserID) > 0 Then
                intIncidentID = CType(Request.QueryString("incidentid"),Integer)
                bolHasRights = True
            End If
        Else
            'Invalid UserName/Password
            Response.Redirect("../../denied.aspx")
        End If

        ' Response.Redirect with one argument ends the request, so nothing below runs for a caller
        ' who fails either check.
        If Not bolIsAdmin And Not bolHasRights Then	'Person does not have access at all to this part of the System
            Response.Redirect("../../denied.aspx")
        End If

		LiteralTitle.Text = "Incident - Injury Illness"

		'Set Default Properties
		oDateFormat.Region = intRegionID

		'Determine whether or not to perform data binding
		If Not Page.IsPostBack Then

			If IsNumeric(Request.QueryString("incidentid")) Then
				intIncidentID = CType(Request.QueryString("incidentid"), Integer)
			End If
			' Example: ?incidentid=42&incidenttypeid=7 loads record 42/7. If Get_Details returns
			' False, or incidenttypeid is missing or non-numeric, intIncidentTypeID becomes the
			' value from Get_NewIncidentType while intIncidentID stays 42.
			If IsNumeric(Request.QueryString("incidenttypeid")) Then
				intIncidentTypeID = CType(Request.QueryString("incidenttypeid"), Integer)
				oIncidentTypeDetails.IncidentID = intIncidentID
				oIncidentTypeDetails.IncidentTypeID = intIncidentTypeID
				If Not oIncidentTypeDetails.Get_Details Then
					intIncidentTypeID = oSystemTools.Get_NewIncidentType
				End If
			Else
				intIncidentTypeID = oSystemTools.Get_NewIncidentType
			End If

			' Set_Form must run after both IDs are final, because it writes them into the hidden
			' fields that the postback depends on.
			Set_Form()
		Else
            If bolIsAdmin Or bolHasRights Then
                'This is a processing of current details
                If IsNumeric(CType(hdnIncidentTypeID, HtmlInputControl).Value) Then
                    intIncidentTypeID = CType(CType(hdnIncidentTypeID, HtmlInputControl).Value, Integer)
                End If
                If IsNumeric(CType(hdnIncidentID, HtmlInputControl).Value) Then
                    intIncidentID = CType(CType(hdnIncidentID, HtmlInputControl).Value, Integer)
                End If

                ' Access is checked again for the incident ID posted in the hidden field, since
                ' that value comes from the form rather than the query string checked above. A
                ' zero in either ID skips the save, and CheckIncident is called only when both IDs
                ' are non-zero.
                If intIncidentID <> 0 And intIncidentTypeID <> 0 AndAlso (bolIsAdmin OrElse oSecurityCheck.CheckIncident(intIncidentID, oSecurityCheck.UserID) > 0) Then
                    oIncidentTypeDetails.IncidentID = intIncidentID
                    oIncidentTypeDetails.IncidentTypeID = intIncidentTypeID
                    oIncidentTypeDetails.SiteID = intSiteID
                    ' The same user is recorded as both the logger and the updater on every save.
                    Dim intCurrentUser As Integer = oSecurityCheck.UserID
                    oIncidentTypeDetails.LoggedByID = intCurrentUser
                    oIncidentTypeDetails.UpdatedByID = intCurrentUser

                    'list boxes
                    oIncidentTypeDetails.MedicalAttentionID = CType(lstMedicalAttention.SelectedItem.Value, Integer)
                    ' Each conversion uses CType on the selected value, so every list needs a
                    ' selected item whose value is an integer string.
                    oIncidentTypeDetails.NatureOfInjuryDiseaseID = CType(lstNatureOfInjuryDisease.SelectedItem.Value, Integer)
                    oIncidentTypeDetails.BodilyLocationID = CType(lstBodilyLocation.SelectedItem.Value, Integer)
                    oIncidentTypeDetails.AgencyOfInjuryDiseaseID = CType(lstAgencyOfInjuryDisease.SelectedItem.Value, Integer)
                    oIncidentTypeDetails.MechanismOfInjuryDiseaseID = CType(lstMechanismOfInjuryDisease.SelectedItem.Value, Integer)

                    'text boxes
                    oIncidentTypeDetails.Notes = txtNotes.Text
                    oIncidentTypeDetails.AdditionalNotes = txtAdditionalNotes.Text

                    oIncidentTypeDetails.Set_Details()

                End If
            End If

            'Close related form
            Dim oClientTools As New ClientUtils
            ' Runs on every postback, whether or not Set_Details was reached.
            oClientTools.CloseThisWindow(Me)
        End If
	End Sub

    ''' <summary>
    ''' Copies the page's current IDs and the loaded details into the controls. It is called only on
    ''' the first request, after Get_Details or the new-ID fallback.
    ''' </summary>
    Public Function Set_Form() As Object
		CType(hdnIncidentID, HtmlInputControl).Value = intIncidentID.ToString
		CType(hdnIncidentTypeID, HtmlInputControl).Value = intIncidentTypeID.ToString

        'Notes
        txtNotes.Text = oIncidentTypeDetails.Notes
        txtAdditionalNotes.Text = oIncidentTypeDetails.AdditionalNotes

        'Populate list boxes
		oSystemTools.Set_ListBox(lstMedicalAttention, "SELECT MedicalAttentionID, MedicalAttention FROM tbl_MedicalAttention ORDER BY MedicalAttention", "MedicalAttentionID", "MedicalAttention", True, oIncidentTypeDetails.MedicalAttentionID)
		' Each lookup call gets a query over its table ordered by display text, the ID and text
		' column names, and the matching ID from oIncidentTypeDetails. That ID holds the stored
		' record's value after a successful Get_Details.
		oSystemTools.Set_ListBox(lstNatureOfInjuryDisease, "SELECT NatureOfInjuryDiseaseID, NatureOfInjuryDisease FROM tbl_NatureOfInjuryDisease ORDER BY NatureOfInjuryDisease", "NatureOfInjuryDiseaseID", "NatureOfInjuryDisease", True, oIncidentTypeDetails.NatureOfInjuryDiseaseID)
		oSystemTools.Set_ListBox(lstBodilyLocation, "SELECT BodilyLocationID, BodilyLocation FROM tbl_BodilyLocation ORDER BY BodilyLocation", "BodilyLocationID", "BodilyLocation", True, oIncidentTypeDetails.BodilyLocationID)
		oSystemTools.Set_ListBox(lstAgencyOfInjuryDisease, "SELECT AgencyOfInjuryDiseaseID, AgencyOfInjuryDisease FROM tbl_AgencyOfInjuryDisease ORDER BY AgencyOfInjuryDisease", "AgencyOfInjuryDiseaseID", "AgencyOfInjuryDisease", True, oIncidentTypeDetails.AgencyOfInjuryDiseaseID)
		oSystemTools.Set_ListBox(lstMechanismOfInjuryDisease, "SELECT MechanismOfInjuryDiseaseID, MechanismOfInjuryDisease FROM tbl_MechanismOfInjuryDisease ORDER BY MechanismOfInjuryDisease", "MechanismOfInjuryDiseaseID", "MechanismOfInjuryDisease", True, oIncidentTypeDetails.MechanismOfInjuryDiseaseID)
	End Function

End Class
