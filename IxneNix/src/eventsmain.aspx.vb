' Hosts the event management screen: checks access, stores the queue ID for client script, and
' changes the layout when opened as a modal dialog. Administrators and members of the queue given
' by queueid get through; everyone else is redirected. On first load the queue ID goes into a
' hidden field. With dmode=1 the page hides the button cell, widens the frame cell and shows the
' Apply button.
Imports System.Configuration.ConfigurationSettings
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class eventsmain
    Inherits System.Web.UI.Page
    '*** SECURITY CLEARANCE ***
    Private oSecurityCheck As New SecurityCheck
    '*** SECURITY CLEARANCE ***

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnEdit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRefresh As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnApply As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnQueueID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cellIFRAME As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cellButtons As System.Web.UI.HtmlControls.HtmlTableCell

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim blnAdministrator As Boolean = False
        Dim blnAccessRights As Boolean = False
        If oSecurityCheck.RunCheck() = True Then
            If oSecurityCheck.IsAdministrator = True Then
                blnAdministrator = True
            ElseIf IsNumeric(Request.QueryString("queueid")) AndAlso oSecurityCheck.IsQueueMember(CInt(Request.QueryString("queueid"))) Then
                Dim intQueueID As Integer = CInt(Request.QueryString("queueid"))
                blnAccessRights = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If
        ' Redirects a user who passed the security check but is neither an administrator nor a
        ' member of the requested queue, including when queueid is missing or not numeric.
        If blnAdministrator = False And blnAccessRights = False Then Response.Redirect("../../denied.aspx")
        If Page.IsPostBack = False Then
            ' Apply starts hidden and is shown only in dialog mode below.
            btnApply.Visible = False
            Dim intQueueID As Integer
            If IsNumeric(Request.QueryString("queueid")) Then
                intQueueID = CInt(Request.QueryString("queueid"))
            Else
                ' Administrators may arrive without a queueid, in which case the hidden field
                ' holds 0.
                intQueueID = 0
            End If
            hdnQueueID.Value = intQueueID.ToString
            If IsNumeric(Request.QueryString("dmode")) Then
                Dim intMode As Integer = CInt(Request.QueryString("dmode"))
                If intMode = 1 Then
                    'This event is being called as part of a modal dialog.
                    cellButtons.Visible = False
                    ' With the button cell hidden, the frame cell spans two columns and takes its
                    ' place.
                    cellIFRAME.ColSpan = 2
                    btnApply.Visible = True
                End If
            End If
        End If
        ' Runs on every request, postbacks included, so the page's data-binding expressions are
        ' evaluated again each time.
        Page.DataBind()
    End Sub
End Class
