''' <summary>
''' Lets a signed-in user edit the property-damage notes for one incident type, and then closes the
''' popup window. Page_Load runs SecurityCheck first and sends anyone who is neither an
''' administrator nor linked to the query-string incident to denied.aspx. On first load it reads
''' incidentid and incidenttypeid, loads the stored notes through the IncidentTypePropertyDamage
''' object or gets a new type ID from SystemTools, and keeps both IDs in hidden fields. On postback
''' it reads the IDs back from those fields, checks access again, saves the notes under the current
''' user and configured site, and closes the window.
''' </summary>
Public Class IncidentType_PropertyDamage
    Inherits System.Web.UI.Page
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnIncidentTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnIncidentID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton

    Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intSiteID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("SiteID"))
    Dim intRegionID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    Dim oIncidentTypeDetails As New IncidentTypePropertyDamage
    Dim oDateFormat As New DateFormat
    Dim hshSystemLabels As New Hashtable
    Dim oSecurityCheck As New SecurityCheck
    Dim oSystemTools As New SystemTools

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'DO NOT MODIFY IT USING THE CODE EDITOR.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim IsAdmin As Boolean = False
        Dim IsOwner As Boolean = False
        ' The label table is the one Logon1 stores in application state under OHS_LABELS; it is
        ' Nothing if no logon page has stored it yet.
        hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

        oSystemTools.ConnectionString = strConnect
        oIncidentTypeDetails.ConnectionString = strConnect

        'Check that this user has rights?
        Dim lngIncidentID As Integer = 0
        Dim lngIncidentTypeID As Integer = 0
        ' Response.Redirect ends the request, so nothing below runs for a user who fails RunCheck.
        If oSecurityCheck.RunCheck() = True Then
            If oSecurityCheck.IsAdministrator() = True Then
                IsAdmin = True
            ElseIf IsNumeric(Request.QueryString("incidentid")) AndAlso oSecurityCheck.CheckIncident(CInt(Request.QueryString("incidentid")), oSecurityCheck.UserID) > 0 Then
                lngIncidentID = CInt(Request.QueryString("incidentid"))
                IsOwner = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If

        ' A non-administrator whose incident check failed is sent away here, on both first load
        ' and postback.
        If (IsAdmin = False And IsOwner = False) Then
            Response.Redirect("../../denied.aspx")
        End If

        LiteralTitle.Text = "Incident - Property Damage"

        'Date Format Initialisation
        oDateFormat.Region = intRegionID

        If Not (Page.IsPostBack) Then
            If IsNumeric(Request.QueryString("incidentid")) Then
                lngIncidentID = CInt(Request.QueryString("incidentid"))
            End If
            If IsNumeric(Request.QueryString("incidenttypeid")) Then
                lngIncidentTypeID = CInt(Request.QueryString("incidenttypeid"))
                oIncidentTypeDetails.IncidentID = lngIncidentID
                oIncidentTypeDetails.IncidentTypeID = lngIncidentTypeID
                ' If the stored record cannot be loaded, a fresh type ID is used instead. For
                ' example, incidenttypeid=12 with no saved row gets a new ID from
                ' Get_NewIncidentType.
                If oIncidentTypeDetails.Get_Details = False Then
                    lngIncidentTypeID = oSystemTools.Get_NewIncidentType
                End If
            Else
                lngIncidentTypeID = oSystemTools.Get_NewIncidentType
            End If
            txtNotes.Text = oIncidentTypeDetails.Notes
            hdnIncidentID.Value = lngIncidentID.ToString
            hdnIncidentTypeID.Value = lngIncidentTypeID.ToString
        Else
            If ((IsAdmin = True) Or (IsOwner = True)) Then
                If IsNumeric(hdnIncidentTypeID.Value) Then
                    lngIncidentTypeID = CInt(hdnIncidentTypeID.Value)
                End If
                If IsNumeric(hdnIncidentID.Value) Then
                    lngIncidentID = CInt(hdnIncidentID.Value)
                End If
                ' The IDs now come from hidden fields posted by the browser, so ownership is
                ' checked again against the posted incident ID. A zero in either ID skips the
                ' save.
                If (lngIncidentID <> 0 And lngIncidentTypeID <> 0) AndAlso (IsAdmin OrElse oSecurityCheck.CheckIncident(lngIncidentID, oSecurityCheck.UserID) > 0) Then

                    oIncidentTypeDetails.IncidentID = lngIncidentID
                    oIncidentTypeDetails.IncidentTypeID = lngIncidentTypeID

                    oIncidentTypeDetails.SiteID = intSiteID

                    Dim intUserID As Integer
                    intUserID = oSecurityCheck.UserID
                    oIncidentTypeDetails.LoggedByID = intUserID
                    ' The current user is recorded as both logger and updater on every save.
                    oIncidentTypeDetails.UpdatedByID = intUserID

                    oIncidentTypeDetails.Notes = txtNotes.Text

                    oIncidentTypeDetails.Set_Details()
                End If
            End If
            ' The window closes on every postback, including when the checks above skipped the
            ' save.
            Dim clsCloseWindow As New ClientUtils
            clsCloseWindow.CloseThisWindow(Me)
        End If
    End Sub

End Class
