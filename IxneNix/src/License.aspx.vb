Public Class License
    Inherits System.Web.UI.Page
    Protected WithEvents hlkAdminEmail As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblSysMessage As System.Web.UI.WebControls.Label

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
        Dim strMailAdmin As Object
        Dim strError As String
        strError = ""
        strMailAdmin = System.Configuration.ConfigurationSettings.AppSettings("SysAdminEmail")
        If IsNumeric(Request.QueryString("error")) Then
            Select Case CInt(Request.QueryString("error"))
                Case 1
                    strError = "Invalid License Key."
                Case 2
                    strError = "You have exceeded the Maximum Number of Licensed Users."
                Case 3
                    strError = "Demo Mode: You have exceeded the Maximum Number of Records."
            End Select
        End If
        lblSysMessage.Text = strError
        hlkAdminEmail.NavigateUrl = "mailto:" & strMailAdmin
        hlkAdminEmail.Text = strMailAdmin
        Page.DataBind()
    End Sub

End Class
