' Shows and saves the notes for the near-miss type of an incident. Page_Load admits either an
' administrator or a caller for whom CheckIncident accepts the incident in the query string, and
' redirects anyone else. The first request loads any existing record through IncidentTypeNearMiss,
' falls back to a new incident type ID, and writes the notes and both IDs into the form. A
' postback reads the IDs back from the hidden fields, checks access again, saves the notes with
' Set_Details and closes the window.
Imports System
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data

Public Class IncidentType_NearMiss
	Inherits System.Web.UI.Page

	Dim strSQL As String
	Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings.Item("DSN")
	Dim intSiteID As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings.Item("SiteID"), Integer)
	Dim intRegionID As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings.Item("Region"), Integer)
	Dim oIncidentTypeDetails As New IncidentTypeNearMiss
	Dim oDateFormat As New DateFormat
	Dim hshSystemLabels As New Hashtable
	Dim oSecurityCheck As New SecurityCheck
	Dim oSystemTools As New SystemTools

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
		oIncidentTypeDetails.ConnectionString = strConnect

        ' Both IDs are locals here because the form is filled inline rather than by a separate
        ' method. The hidden fields carry their values across to the postback.
        Dim intIncidentID As Integer = 0
        Dim intIncidentTypeID As Integer = 0

        ' Administrators need no incident ID. Others need a numeric incidentid for which
        ' CheckIncident returns more than zero.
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

        ' A one-argument Response.Redirect ends the request, so a rejected caller never reaches
        ' the form code.
        If Not bolIsAdmin And Not bolHasRights Then	'Person does not have access at all to this part of the System
            Response.Redirect("../../denied.aspx")
        End If

		LiteralTitle.Text = "Incident - Near Miss"

		'Set Default Properties
		oDateFormat.Region = intRegionID

		'Determine whether or not to perform data binding
		If Not Page.IsPostBack Then

			If IsNumeric(Request.QueryString("incidentid")) Then
				intIncidentID = CType(Request.QueryString("incidentid"), Integer)
			End If
			' With ?incidentid=42&incidenttypeid=7, Get_Details is tried for record 42/7. A False
			' result, or a missing or non-numeric type ID, swaps in the value from
			' Get_NewIncidentType while 42 is kept.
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

            'Notes
            txtNotes.Text = oIncidentTypeDetails.Notes
            'Hidden
            CType(hdnIncidentID, HtmlInputControl).Value = intIncidentID.ToString
            ' These are written after both IDs are final, because the postback reads only these
            ' fields to know which record to save.
            CType(hdnIncidentTypeID, HtmlInputControl).Value = intIncidentTypeID.ToString
		Else
            If bolIsAdmin Or bolHasRights Then
                'This is a processing of current details
                If IsNumeric(CType(hdnIncidentTypeID, HtmlInputControl).Value) Then
                    intIncidentTypeID = CType(CType(hdnIncidentTypeID, HtmlInputControl).Value, Integer)
                End If
                If IsNumeric(CType(hdnIncidentID, HtmlInputControl).Value) Then
                    intIncidentID = CType(CType(hdnIncidentID, HtmlInputControl).Value, Integer)
                End If

                ' Access is checked again for the posted incident ID. A zero in either ID skips
                ' the save, and CheckIncident is reached only when both IDs are non-zero.
                If intIncidentID <> 0 And intIncidentTypeID <> 0 AndAlso (bolIsAdmin OrElse oSecurityCheck.CheckIncident(intIncidentID, oSecurityCheck.UserID) > 0) Then
                    oIncidentTypeDetails.IncidentID = intIncidentID
                    oIncidentTypeDetails.IncidentTypeID = intIncidentTypeID
                    oIncidentTypeDetails.SiteID = intSiteID
                    ' The current user is stored as both the logger and the updater.
                    Dim intCurrentUser As Integer = oSecurityCheck.UserID
                    oIncidentTypeDetails.LoggedByID = intCurrentUser
                    oIncidentTypeDetails.UpdatedByID = intCurrentUser

                    'text boxes
                    oIncidentTypeDetails.Notes = txtNotes.Text

                    oIncidentTypeDetails.Set_Details()

                End If
            End If

			'Close related form
			Dim oClientTools As New ClientUtils
			' Runs on every postback, whether or not anything was saved.
			oClientTools.CloseThisWindow(Me)
		End If
	End Sub

End Class
