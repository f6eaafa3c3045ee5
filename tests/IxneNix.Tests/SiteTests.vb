' Checks the site's shell pages from a test client: form and Windows sign-on, refused sign-ons,
' the licence redirect, the site list, switching site settings and the upgrade check. Two tests
' edit files on disk, the site's Web.config and the upgrade stub's versions.xml, and write the
' held text back in a Finally block. The config test also waits until the site answers again, so
' later tests run against the restored settings.
Imports System.IO

' The site's shell: sign-on, the licence check, the site list, Windows sign-on and the upgrade check.
Public Class SiteTests

    <Fact>
    Public Sub SignOnSetsTheSession()
        Dim oSite As Site = Site.SignedOn()
        Assert.EndsWith("/default.aspx", oSite.LastURL)
        oSite.GetPage("navbar.aspx")
        Assert.EndsWith("/navbar.aspx", oSite.LastURL)
        ' a password in the address is not written into the page
        Dim oLink As New Site
        oLink.GetPage("logon1.aspx?username=admin&password=admin")
        ' logon1 accepts username and password in the query string, but the hidden password field
        ' must stay empty.
        Assert.Equal("", oLink.FormFields()("hdnPassword"))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim oSite As Site = Site.SignedOn("admin", "wrong")
        Assert.Contains("Invalid credentials", oSite.LastPage)
        oSite.GetPage("navbar.aspx")
        ' A refused sign-on leaves no session, so a shell page sends the client to denied.aspx.
        Assert.Contains("denied.aspx", oSite.LastURL)
    End Sub

    <Fact>
    Public Sub DisabledAccountIsRefused()
        ' A random username keeps the disabled contact new on every run.
        Dim strUsername As String = "off" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim oUser As New IxneNix.OHSContacts With {.SiteID = 1, .Username = strUsername, .Password = "pw", .FirstName = "Otto", _
            .Surname = strUsername, .IsUser = True, .LogonStatus = False, .Status = True}
        oUser.Set_ContactDetails()
        Assert.Contains("Account disabled", Site.SignedOn(strUsername, "pw").LastPage)
    End Sub

    <Fact>
    Public Sub SetSiteRewritesTheSiteSettings()
        ' The config sits in the repository's web project; its text is held so Finally can restore
        ' it exactly.
        Dim strConfig As String = Path.Combine(Site.RepositoryRoot, "IxneNix/Web.config")
        Dim strHeld As String = File.ReadAllText(strConfig)
        Try
            ' a visitor who has not signed on sets nothing
            Dim oVisitor As New Site
            oVisitor.GetPage("logon1.aspx")
            oVisitor.PostBack(New Hashtable From {{"lstSites", "2"}, {"btnSet", "Set site"}})
            Assert.Equal(strHeld, File.ReadAllText(strConfig))
            Dim oSite As Site = Site.SignedOn()
            oSite.GetPage("logon1.aspx")
            ' the site restarts on its new settings: the redirect to logon1.aspx is not followed
            oSite.FollowRedirects = False
            oSite.PostBack(New Hashtable From {{"lstSites", "2"}, {"btnSet", "Set site"}})
            Dim oConfig As New Xml.XmlDocument
            oConfig.Load(strConfig)
            ' Reads the value attribute of the appSettings entry with that key; for a missing key
            ' SelectSingleNode returns Nothing and .Value throws.
            Dim Setting = Function(strKey As String) oConfig.SelectSingleNode("//appSettings/add[@key='" & strKey & "']/@value").Value
            Assert.Equal("2", Setting("SiteID"))
            Assert.Equal("Branch Office", Setting("AppTitle"))
            Assert.Contains("Database=IxneNix2", Setting("DSN"))
        Finally
            File.WriteAllText(strConfig, strHeld)
            ' the site restarts on the restored settings before the next test
            For intTry As Integer = 1 To 30
                Threading.Thread.Sleep(1000)
                Try
                    Dim oRequest As Net.HttpWebRequest = Net.WebRequest.Create(Site.BaseURL & "about.aspx")
                    oRequest.Timeout = 10000
                    Using oResponse As Net.WebResponse = oRequest.GetResponse(), oReader As New StreamReader(oResponse.GetResponseStream())
                        If oReader.ReadToEnd().Contains("IxneNix") Then Exit For
                    End Using
                Catch ex As Net.WebException
                End Try
            Next
        End Try
    End Sub

    <Fact>
    Public Sub MainWithoutAValidLicenceKeyGoesToTheLicencePage()
        Dim oSite As Site = Site.SignedOn()
        oSite.GetPage("main.aspx")
        ' The seeded database holds no valid key, so main.aspx redirects with error=1.
        Assert.Contains("License.aspx?error=1", oSite.LastURL)
        Assert.Contains("Invalid License Key.", oSite.LastPage)
    End Sub

    <Fact>
    Public Sub SignOnListsTheConfiguredSites()
        Dim strPage As String = New Site().GetPage("logon1.aspx")
        Assert.Matches("<option value=""1"">Head Office</option>", strPage)
        Assert.Matches("<option value=""2"">Branch Office</option>", strPage)
    End Sub

    <Fact>
    Public Sub WindowsSignOnSetsTheSession()
        Dim oSite As New Site
        oSite.Credentials = New Net.NetworkCredential("admin", "admin")
        oSite.GetPage("ntautologon.aspx")
        Assert.EndsWith("/default.aspx", oSite.LastURL)
        ' Clearing the credentials shows that the session, not Windows credentials, lets
        ' navbar.aspx through.
        oSite.Credentials = Nothing
        oSite.GetPage("navbar.aspx")
        Assert.EndsWith("/navbar.aspx", oSite.LastURL)
    End Sub

    <Fact>
    Public Sub CheckForUpdatesShowsTheServiceAnswer()
        Dim strVersions As String = Path.Combine(Site.RepositoryRoot, "stubs/ProductUpgrades/bin/Debug/net48/versions.xml")
        Dim strHeld As String = File.ReadAllText(strVersions)
        Try
            Assert.Contains("is up to date", New Site().GetPage("CheckForUpdates.aspx"))
            File.WriteAllText(strVersions, strHeld.Replace("version=""3.0.0.0""", "version=""3.1.0.0"""))
            Assert.Contains("A newer version of IxneNix is available: 3.1.0.0", New Site().GetPage("CheckForUpdates.aspx"))
        Finally
            File.WriteAllText(strVersions, strHeld)
        End Try
    End Sub

End Class
