''' <summary>
''' Shows and saves the free-text notes of the environmental-damage type record for one incident.
''' Page_Load first lets through administrators, or users for whom CheckIncident returns a positive
''' value for the query-string incident id, and redirects everyone else. On the first request it
''' loads existing notes through Get_Details, or takes a new type id from Get_NewIncidentType, and
''' stores both ids in hidden fields. On postback it reads the ids back from those fields, repeats
''' the access check, saves the notes stamped with the current user's id through Set_Details, and
''' then calls CloseThisWindow.
''' </summary>
Public Class IncidentType_EnvironmentalDamage
    Inherits System.Web.UI.Page


    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnIncidentID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnIncidentTypeID As System.Web.UI.HtmlControls.HtmlInputHidden

    Dim strSQL As String
    ''' <summary>
    ''' These settings are read each time the page object is built, so every request gets fresh
    ''' values and fresh helper objects.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intSiteID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("SiteID"))
    Dim intRegionID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    Dim oIncidentTypeDetails As New IncidentTypeEnvironmentalDamage
    Dim oDateFormat As New DateFormat
    Dim hshSystemLabels As New Hashtable
    Dim oSecurityCheck As New SecurityCheck
    Dim oSystemTools As New SystemTools

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim blnIsAdmin As Boolean = False
        Dim blnIsInvestigator As Boolean = False

        ' Replaces the empty Hashtable created above with the shared labels from application
        ' state.
        hshSystemLabels = Application("OHS_LABELS")
        oSystemTools.ConnectionString = strConnect
        oIncidentTypeDetails.ConnectionString = strConnect

        Dim intIncidentID As Integer = 0
        Dim intIncidentTypeID As Integer = 0

        'Security Check
        If oSecurityCheck.RunCheck Then
            ' Administrators skip the per-incident check, so intIncidentID stays 0 here for them
            ' until the query string is read below.
            If oSecurityCheck.IsAdministrator Then
                blnIsAdmin = True
            ElseIf IsNumeric(Request.QueryString.Item("incidentid")) AndAlso oSecurityCheck.CheckIncident(CInt(Request.QueryString.Item("incidentid")), oSecurityCheck.UserID) > 0 Then
                intIncidentID = CInt(Request.QueryString.Item("incidentid"))
                blnIsInvestigator = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If
        ' One gate covers both a failed RunCheck and a user who is neither administrator nor
        ' investigator.
        If (Not (blnIsAdmin) And Not (blnIsInvestigator)) Then
            Response.Redirect("../../denied.aspx")
        End If

        LiteralTitle.Text = "Incident - Environmental Damage"

        'Set Date Format
        oDateFormat.Region = intRegionID

        If Not Page.IsPostBack Then

            If IsNumeric(Request.QueryString.Item("incidentid")) Then
                intIncidentID = CInt(Request.QueryString.Item("incidentid"))
            End If

            If IsNumeric(Request.QueryString.Item("incidenttypeid")) Then
                intIncidentTypeID = CInt(Request.QueryString.Item("incidenttypeid"))

                ' Get_Details needs both ids set on the details object before it is called.
                oIncidentTypeDetails.IncidentID = intIncidentID
                oIncidentTypeDetails.IncidentTypeID = intIncidentTypeID
                ' If no record is found for the requested type id, a new id replaces it, so the
                ' later save uses the new id. For example, incidenttypeid=7 with no record gives
                ' the form the id from Get_NewIncidentType.
                If Not oIncidentTypeDetails.Get_Details Then
                    intIncidentTypeID = oSystemTools.Get_NewIncidentType
                End If
            Else
                intIncidentTypeID = oSystemTools.Get_NewIncidentType
            End If

            'Populate the form with records
            txtNotes.Text = oIncidentTypeDetails.Notes

            ' These hidden fields are the only source of the ids on postback, because the code
            ' below does not read the query string then.
            hdnIncidentID.Value = intIncidentID.ToString
            hdnIncidentTypeID.Value = intIncidentTypeID.ToString

        Else
            If blnIsAdmin Or blnIsInvestigator Then

                ' A non-numeric hidden value leaves the id at 0, which blocks the save.
                If IsNumeric(hdnIncidentTypeID.Value) Then intIncidentTypeID = CInt(hdnIncidentTypeID.Value)
                If IsNumeric(hdnIncidentID.Value) Then intIncidentID = CInt(hdnIncidentID.Value)

                ' The hidden incident id is checked again because it comes back from the form and
                ' is not the query-string value checked above. Administrators skip this call
                ' because of OrElse.
                If Not intIncidentID = 0 And Not intIncidentTypeID = 0 AndAlso (blnIsAdmin OrElse oSecurityCheck.CheckIncident(intIncidentID, oSecurityCheck.UserID) > 0) Then
                    oIncidentTypeDetails.IncidentID = intIncidentID
                    oIncidentTypeDetails.IncidentTypeID = intIncidentTypeID

                    oIncidentTypeDetails.SiteID = intSiteID
                    Dim intEmployeeID As Integer = oSecurityCheck.UserID
                    ' The current user is recorded as both the logger and the updater on every
                    ' save.
                    oIncidentTypeDetails.LoggedByID = intEmployeeID
                    oIncidentTypeDetails.UpdatedByID = intEmployeeID
                    oIncidentTypeDetails.Notes = txtNotes.Text
                    oIncidentTypeDetails.Set_Details()
                End If
            End If

            ' Runs on every postback, whether or not the save above happened.
            Dim ClientUtil As New ClientUtils
            ClientUtil.CloseThisWindow(Me)

        End If
    End Sub
End Class
