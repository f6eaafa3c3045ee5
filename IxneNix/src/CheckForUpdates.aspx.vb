' Asks a remote product-upgrades web service whether a newer release exists and shows its reply on
' the page. Connection settings are read from the application settings into fields when the page
' object is built. Page_Load then creates the service client, applies a proxy (only if a proxy URL
' is configured), credentials and timeout, and sends the application name and assembly version.
' Whatever string comes back, or a fixed fallback message on any exception, is written to
' lblSysMessage.
Imports System

Public Class CheckForUpdates
    Inherits System.Web.UI.Page

    Protected WithEvents lblSysMessage As System.Web.UI.WebControls.Label


    Private strSupportsServicesURL = System.Configuration.ConfigurationSettings.AppSettings("IxneNix.SupportServices.ProductUpgrades")

    Private strProxyURL As String = System.Configuration.ConfigurationSettings.AppSettings("ProxyURL")
    Private strProxyPort As String = System.Configuration.ConfigurationSettings.AppSettings("ProxyPort")
    Private strProxyUsername As String = System.Configuration.ConfigurationSettings.AppSettings("ProxyUsername")
    Private strProxyPassword As String = System.Configuration.ConfigurationSettings.AppSettings("ProxyPassword")
    Private strProxyDomain As String = System.Configuration.ConfigurationSettings.AppSettings("ProxyDomain")

    Private strSupportServicesUsername As String = System.Configuration.ConfigurationSettings.AppSettings("SupportServicesUsername")
    Private strSupportServicesPassword As String = System.Configuration.ConfigurationSettings.AppSettings("SupportServicesPassword")
    Private strSupportServicesDomain As String = System.Configuration.ConfigurationSettings.AppSettings("SupportServicesDomain")
    Private intSupportServicesTimeout As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("SupportServicesTimeout"))

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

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
        Dim bolProxy As Boolean = False

        Dim SupportServicesMessage As String = ""

        Dim ApplicationName As String = ""
        Dim CurrentVersion As String = ""

        ApplicationName = "IxneNix"
        CurrentVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString()

        Try

            Dim objProductServices As New SupportServices.ProductUpgrades

            objProductServices.Url = CStr(strSupportsServicesURL)

            'Setup Proxy Configuration
            If strProxyURL <> "" Then bolProxy = True

            ' The proxy credentials and proxy object are built whether or not a proxy is
            ' configured, but they reach the client only through the check at the assignment
            ' below.
            Dim objProxyCredentials As New System.Net.NetworkCredential
            objProxyCredentials.UserName = strProxyUsername
            objProxyCredentials.Password = strProxyPassword
            objProxyCredentials.Domain = strProxyDomain

            Dim objProxy As New System.Net.WebProxy
            If strProxyURL <> "" Then
                If strProxyPort = "" Then
                    objProxy.Address = New System.Uri(strProxyURL)
                Else
                    objProxy.Address = New System.Uri(strProxyURL + ":" + strProxyPort)
                End If
            End If
            objProxy.BypassProxyOnLocal = True
            objProxy.Credentials = objProxyCredentials
            If bolProxy = True Then objProductServices.Proxy = objProxy

            Dim objServicesCredentials As New System.Net.NetworkCredential
            objServicesCredentials.UserName = strSupportServicesUsername
            objServicesCredentials.Password = strSupportServicesPassword
            objServicesCredentials.Domain = strSupportServicesDomain
            objProductServices.Credentials = objServicesCredentials
            ' The setting is read with CInt when the page is constructed, so a non-numeric value
            ' fails before this Try block runs.
            objProductServices.Timeout = intSupportServicesTimeout

            SupportServicesMessage = objProductServices.CheckForUpgrades(ApplicationName, CurrentVersion)

            objProductServices = Nothing
            objProxy = Nothing
            objProxyCredentials = Nothing
            objServicesCredentials = Nothing

        Catch ex As Exception
            ' Any failure lands here, including a bad proxy Uri, rejected credentials or a
            ' timeout, so the user cannot tell which step failed.
            SupportServicesMessage = "Service Unavailable.<br><br>Please try again later."
        End Try

        ' Label text is not encoded, so markup in the service reply or in the fallback renders as
        ' HTML.
        lblSysMessage.Text = SupportServicesMessage

        Me.DataBind()

    End Sub


End Class
