Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Public Class contact
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtFirstName As TextBox
    Protected WithEvents txtEmail As TextBox
    Protected WithEvents txtPhone As TextBox
    Protected WithEvents hdnCompanyID As HtmlInputHidden
    Protected WithEvents hdnContactID As HtmlInputHidden
    Protected WithEvents txtCompany As TextBox
    Protected WithEvents txtTitle As TextBox
    Protected WithEvents txtMiddleName As TextBox
    Protected WithEvents txtPosition As TextBox
    Protected WithEvents txtLastName As TextBox
    Protected WithEvents txtOrg1 As TextBox
    Protected WithEvents txtKnownAs As TextBox
    Protected WithEvents txtOrg2 As TextBox
    Protected WithEvents txtOrg3 As TextBox
    Protected WithEvents txtFax As TextBox
    Protected WithEvents txtEmployeeID As TextBox
    Protected WithEvents txtMobile As TextBox
    Protected WithEvents lblContactName As Label
    Protected WithEvents imgContact As System.Web.UI.WebControls.Image
    Protected WithEvents cboxNewNotification As CheckBox
    Protected WithEvents cboxClosedNotification As CheckBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
