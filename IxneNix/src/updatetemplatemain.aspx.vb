Imports System
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls.HtmlTableCell
Imports System.Web.UI.HtmlControls.HtmlContainerControl
Imports System.Web.UI.HtmlControls.HtmlGenericControl

Public Class updatetemplatemain
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnEdit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRefresh As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnApply As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cellIFRAME As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cellButtons As System.Web.UI.HtmlControls.HtmlTableCell

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' With dmode=1 the button cell is hidden and only Apply remains.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            ' Apply starts hidden on every first load and shows only for dmode 1.
            btnApply.Visible = False
            If IsNumeric(Request.QueryString("dmode")) = True Then
                Dim dmode As Integer
                dmode = Request.QueryString("dmode")
                If dmode = 1 Then
                    cellButtons.Visible = False
                    ' The frame cell spans both columns to fill the space the hidden button cell
                    ' leaves.
                    cellIFRAME.ColSpan = 2
                    btnApply.Visible = True
                End If
            End If
        End If
        ' Binding runs on postbacks too.
        Page.DataBind()
    End Sub

End Class
