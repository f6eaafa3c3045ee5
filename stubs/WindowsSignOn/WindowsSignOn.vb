' Stand-in for the Windows sign-in of the web server (IIS integrated authentication), which
' ntautologon.aspx relies on and which can't be had here. The web server signs the user on
' (nginx auth_basic on ntautologon.aspx, see run/nginx.conf) and this module hands the page that
' name as DOMAIN\name in User.Identity.Name.
Public Class WindowsSignOnModule
    Implements IHttpModule

    Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
        AddHandler app.AuthenticateRequest, AddressOf SignOn
    End Sub

    Private Sub SignOn(ByVal sender As Object, ByVal e As EventArgs)
        Dim oContext As HttpContext = CType(sender, HttpApplication).Context
        Dim strName As String = oContext.Request.ServerVariables("REMOTE_USER")
        If Not String.IsNullOrEmpty(strName) Then
            oContext.User = New Security.Principal.GenericPrincipal( _
                New Security.Principal.GenericIdentity(Environment.UserDomainName & "\" & strName, "Windows"), New String() {})
        End If
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
    End Sub

End Class
