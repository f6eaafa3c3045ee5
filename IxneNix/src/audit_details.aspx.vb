' Shows the details of a single audit log entry, identified by the actioncount query value,
' including its description and any email message and addresses. Page_Load first requires a
' logged-in user through SecurityCheck. It then loads the entry through AuditLog and uses the
' entry's parent id and type to run the hazard or incident access check. An entry the user may see
' is marked read if it was unread, its text is converted for HTML display, and the page title
' names the parent record.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class audit_details
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents divDescription As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divMessage As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hdnMessage As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtFrom As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Holds the loaded audit entry; Region and ConnectionString must be set before
    ''' Get_AuditLogDetails is called.
    ''' </summary>
    Public oAuditDetails1 As New AuditLog
    Public oUtils1 As New utils1
    Private strSQL As String
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Protected WithEvents txtTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBcc As System.Web.UI.WebControls.TextBox
    Private intRegionID As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Private intEmailResolveAndClose As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("EmailResolveAndClose"), Integer)
    Private intEmailRequestors As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("EmailRequestors"), Integer)
    Private intSiteID As Integer = System.Configuration.ConfigurationSettings.AppSettings("SiteID")
    Private oSecurityCheck As New SecurityCheck

    Dim hshSystemLabels As New Hashtable

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        'Make sure there is a logged in user, else return to login
        Dim intUserID As Integer
        ' RunCheck must succeed first, because the intUserID it supplies feeds the access checks
        ' below.
        If oSecurityCheck.RunCheck Then
            intUserID = oSecurityCheck.UserID
        Else
            Server.Transfer("denied.aspx")
        End If

        ' If page is first called then show details
        If Not Page.IsPostBack Then

            ' Loads the label table kept in application state on the first request only.
            hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

            ' Check if a Action Record Id was passed to function
            Dim intActionCount As Integer
            Dim booCanView As Boolean = False
            Dim intAudDetParentID As Integer
            Dim intAudDetParentTypeID As Integer
            ' A missing or non-numeric actioncount, or an entry that fails to load, leaves
            ' booCanView False and leads to denied.aspx.
            If IsNumeric(Request.QueryString("actioncount")) Then
                intActionCount = Request.QueryString("actioncount")
                oAuditDetails1.Region = intRegionID
                oAuditDetails1.ConnectionString = strConnect
                If oAuditDetails1.Get_AuditLogDetails(intActionCount) Then
                    ' Check Security
                    booCanView = True
                    ' The parent id and type are kept for the title text after the security check.
                    intAudDetParentID = oAuditDetails1.ParentID
                    intAudDetParentTypeID = oAuditDetails1.ParentTypeID
                    ' Types 1 and 2 are checked against the user, and a result of 0 denies access;
                    ' entries with any other parent type stay viewable.
                    Select Case oAuditDetails1.ParentTypeID
                        Case 1
                            If oSecurityCheck.CheckHazard(oAuditDetails1.ParentID, intUserID) = 0 Then
                                booCanView = False
                            End If
                        Case 2
                            If oSecurityCheck.CheckIncident(oAuditDetails1.ParentID, intUserID) = 0 Then
                                booCanView = False
                            End If
                    End Select
                End If
            End If
            If booCanView Then
                ' Read Record
                If oAuditDetails1.IsUnread = 1 Then
                    ' Only entries flagged unread are updated, and the update carries the
                    ' configured SiteID.
                    oAuditDetails1.MarkAsRead(intActionCount, intSiteID)
                End If
                ' Text that HTMLCheck does not treat as HTML gets its carriage returns turned into
                ' <br> tags, so line breaks survive in the div.
                If Not oUtils1.HTMLCheck(oAuditDetails1.Description) Then
                    divDescription.InnerHtml = Replace(oAuditDetails1.Description, Chr(13), "<br>")
                Else
                    divDescription.InnerHtml = oAuditDetails1.Description
                End If

                'to accommodate the data saved before the html change
                If Not oUtils1.HTMLCheck(oAuditDetails1.Message) Then
                    ' The message goes into a hidden field rather than straight onto the page,
                    ' with the same line-break conversion as the description.
                    hdnMessage.Value = Replace(oAuditDetails1.Message, Chr(13), "<br>")
                Else
                    hdnMessage.Value = oAuditDetails1.Message
                End If

                txtFrom.Text = oAuditDetails1.MailFrom
                txtTo.Text = oAuditDetails1.MailTo
                txtCc.Text = oAuditDetails1.MailCc
                txtBcc.Text = oAuditDetails1.MailBcc

                ' Only parent types 1 and 2 set the title and label text; other types leave both
                ' controls at their defaults.
                Select Case intAudDetParentTypeID
                    Case 1
                        LiteralTitle.Text = "Audit Details [ Hazard #" & intAudDetParentID.ToString & " ]"
                        lblCustLabel1.Text = "Hazard"
                    Case 2
                        LiteralTitle.Text = "Audit Details [ Incident #" & intAudDetParentID.ToString & " ]"
                        lblCustLabel1.Text = "Incident"
                End Select
                LiteralTitle.DataBind()
                ' Binds the whole page after every control value has been assigned.
                Page.DataBind()
            Else
                Server.Transfer("denied.aspx")
            End If
        End If

    End Sub

End Class
