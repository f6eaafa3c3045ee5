' Gates a queue page and sets its layout on first load. Page_Load admits administrators, or
' members of the queue whose numeric id is in the queueid query value. Anyone else, or anyone who
' fails RunCheck, is sent to the denied page. On the first request it stores the queue id in a
' hidden field. For display mode 1 it shows one wide frame with an Apply button, and DataBind runs
' on every request.
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data
Imports CustomItemHandler
Public Class articlesmain
	Inherits System.Web.UI.Page

	Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnEdit As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnApply As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents cellIFRAME As System.Web.UI.HtmlControls.HtmlTableCell
	Protected WithEvents cellButtons As System.Web.UI.HtmlControls.HtmlTableCell
	Protected WithEvents hdnQueueID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents btnRefresh As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton

    Dim oSecurityCheck As New SecurityCheck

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
        Dim blnAdmin As Boolean = False
        Dim blnUser As Boolean = False
        Dim intDisplayMode As Int32
        Dim intQueueID As Int32

        ' Response.Redirect with one argument ends the response, so nothing after either redirect
        ' runs for a refused user.
        If oSecurityCheck.RunCheck then
            If oSecurityCheck.IsAdministrator Then
                blnAdmin = True
            ElseIf IsNumeric(Request.QueryString("queueid")) AndAlso oSecurityCheck.IsQueueMember(CInt(Request.QueryString("queueid"))) Then
                intQueueID = Request.QueryString("queueid")
                blnUser = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If

        ' Both flags stay false when RunCheck passes but the user is neither an administrator nor
        ' a member of the queue, including when queueid is missing or not numeric.
        If Not blnAdmin And Not blnUser Then
            Response.Redirect("../../denied.aspx")
        End If

        If Not Page.IsPostBack Then
            btnApply.Visible = False
            ' Administrators may arrive without a queueid, in which case 0 is stored in the hidden
            ' field.
            If IsNumeric(Request.QueryString("queueid")) Then
                intQueueID = Request.QueryString("queueid")
            Else
                intQueueID = 0
            End If
            hdnQueueID.Value = intQueueID.ToString()
            If IsNumeric(Request.QueryString("dmode")) Then
                intDisplayMode = CType(Request.QueryString("dmode"), Int32)
                ' Only mode 1 changes the layout; any other number leaves the button cell visible
                ' and Apply hidden.
                If intDisplayMode = 1 Then
                    cellButtons.Visible = False
                    cellIFRAME.ColSpan = 2
                    btnApply.Visible = True
                End If
            End If
        End If
        Page.DataBind()
    End Sub
End Class
