Public Class CompanyInfo
    Inherits System.Web.UI.Page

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

    ''' <summary>
    ''' These fields are bound to the markup controls by id, so renaming one needs the same id in
    ''' the .aspx.
    ''' </summary>
    Protected WithEvents txtOrgLevel1 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtOrgLevel2 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtOrgLevel3 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtOrgLevel4 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtEmployeeNumber As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSite As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtCostCentre As System.Web.UI.HtmlControls.HtmlInputText

    ''' <summary>
    ''' Nothing runs on load, so the fields start with whatever value the markup gives them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

End Class
