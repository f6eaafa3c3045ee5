' Signs users in against tbl_Contacts and, when MultiSite is 1, lets an administrator switch the
' active site. Every load refreshes the shared label table that other pages read from application
' state. A first load fills the username from the query string and a password from posted form
' data, and submits itself when it has both. Postbacks run CheckLogon unless the site button
' caused them. A successful logon puts a UserDetails object in Session("OHS_USER") before the
' forms-authentication redirect. Switching sites rewrites the SiteID, DSN and AppTitle settings in
' Web.config.
Imports System.Web.Security
Imports System.Configuration
Imports System.Web.UI.WebControls
Public Class Logon1
    Inherits System.Web.UI.Page

    Protected WithEvents pgBody As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblSiteName As System.Web.UI.WebControls.Label
    Protected WithEvents lblLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents hdnPassword As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tbSites As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents btnLogon As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents btnSet As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstSites As System.Web.UI.WebControls.ListBox
    Protected WithEvents trSite As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' When this setting is "1", usernames are looked up in encrypted form and stored passwords are
    ''' decrypted before comparison.
    ''' </summary>
    Dim strUNPWDEncryption As String = System.Configuration.ConfigurationSettings.AppSettings("UNPWDEncryption")
    Dim intSiteID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("SiteID"))
    Dim oUtils As New utils1
    Dim blnMultiSite As Boolean = False
    ''' <summary>
    ''' Page_Load runs CheckLogon on a postback, and the btnLogon server-click event fires later in
    ''' the same request. This flag stops the credentials from being checked twice.
    ''' </summary>
    Dim blnLogonChecked As Boolean = False
    Public oUserDetails As New UserDetails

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

    Public Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim hshSystemLabels As New Hashtable
        Dim sysTools As New SystemTools

        Try
            sysTools.ConnectionString = System.Configuration.ConfigurationSettings.AppSettings("DSN")
            'Load Labels
            hshSystemLabels = sysTools.LoadSystemLabels
            ' The lock keeps concurrent requests from writing the shared label table at the same
            ' time.
            Application.Lock()
            Application("OHS_LABELS") = hshSystemLabels
            Application.UnLock()
        Catch
        End Try

        ' Is this multi-site
        If (IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("MultiSite"))) Then
            ' IsNumeric keeps CInt from failing on a missing or text value; only exactly 1 turns
            ' on multi-site, so "2" still means single-site.
            If CInt(System.Configuration.ConfigurationSettings.AppSettings("MultiSite")) = 1 Then
                blnMultiSite = True
            End If
        End If

        If Not (IsPostBack) Then
            lblLabel1.Text = ""
            Dim strUsername As String = ""
            Dim strPassword As String
            strPassword = ""

            ' Get the username from the query string; a password is taken only when posted
            strUsername = Request.QueryString("username")
            strPassword = Request.Form("password")
            ' Set the hidden text box to the password
            txtUsername.Text = strUsername
            ' The hidden field carries an externally posted password into the postback, because
            ' CheckLogon prefers it over the typed password.
            hdnPassword.Value = strPassword
            ' Add the javascript
            txtPassword.Attributes.Add("onkeypress", "return Check_Keys();")
            ' If we have a username and password from external source, focus event;
            If strUsername <> "" And strPassword <> "" Then
                ' With both values supplied, the page submits itself on load, so the postback
                ' branch logs the user in without typing.
                pgBody.Attributes.Add("onload", "window.focus();cmdSubmit();")
            End If
            tbSites.Visible = False
            trSite.Visible = False
            If blnMultiSite = True Then
                SetSitesFromWebConfig()
                tbSites.Visible = True
                trSite.Visible = True
                lblSiteName.Text = GetSiteNameFromWebConfig(intSiteID)
            End If
            ' DataBind runs after the site controls are set up.
            Page.DataBind()
        Else 'Do this if the page has been posted

            ' The button's name is in the form when it submitted the page, and __EVENTTARGET holds
            ' its UniqueID when a script raised the postback. In either case the site change is
            ' not treated as a logon attempt.
            If Request.Form(btnSet.UniqueID) Is Nothing AndAlso Request.Form("__EVENTTARGET") <> btnSet.UniqueID Then
                CheckLogon()
            End If
            pgBody.Attributes.Add("onload", "window.focus();")
        End If
    End Sub


    Public Sub btnSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSet.ServerClick

        If lstSites.SelectedItem Is Nothing Then
            Exit Sub
        End If
        ' The site is set in Web.config, for every user: only a signed-on administrator sets it.
        Dim oSecurityCheck As New SecurityCheck
        If Not (oSecurityCheck.RunCheck() AndAlso oSecurityCheck.IsAdministrator()) Then
            Exit Sub
        End If
        Dim intMultiSiteID As Integer = CInt(lstSites.SelectedValue)
        Dim strMultiSiteDSN As String
        Dim strMultiSiteName As String = lstSites.SelectedItem.Text
        ' Returns "" when the selected ID has no entry in the multiSites section.
        strMultiSiteDSN = GetSiteDSNFromWebConfig(intMultiSiteID)

        ModifyWebConfig(intMultiSiteID, strMultiSiteName, strMultiSiteDSN)

        ' Reloading the logon page makes the next request read the rewritten settings.
        Response.Redirect("logon1.aspx")

    End Sub

    Public Sub btnLogon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogon.ServerClick

        If Not blnLogonChecked Then
            CheckLogon()
        End If

    End Sub

    ''' <summary>
    ''' Scans the whole list, so the last matching entry wins. IDs are compared as strings, so 3
    ''' matches "3" but not "03". Returns "Not Set" when the section is absent or has no match.
    ''' </summary>
    Public Function GetSiteNameFromWebConfig(ByVal intSiteID As Integer) As String
        Dim strSiteName As String = "Not Set"
        Dim prefs As ArrayList = CType(ConfigurationSettings.GetConfig("multiSites"), ArrayList)
        Dim objSite As Object
        Dim siteinfo As CustomItemHandler.CustomTagHandler.Site
        If (Not prefs Is Nothing) Then
            For Each objSite In prefs
                siteinfo = CType(objSite, CustomItemHandler.CustomTagHandler.Site)
                If (siteinfo.ID = intSiteID.ToString) Then
                    strSiteName = siteinfo.Name
                End If
            Next
        End If

        Return (strSiteName)
    End Function

    ''' <summary>
    ''' Works like GetSiteNameFromWebConfig but returns the DSN, or "" when nothing matches.
    ''' </summary>
    Public Function GetSiteDSNFromWebConfig(ByVal intSiteID As Integer) As String
        Dim strSiteDSN As String = ""
        Dim prefs As ArrayList = CType(ConfigurationSettings.GetConfig("multiSites"), ArrayList)
        Dim objSite As Object
        Dim siteinfo As CustomItemHandler.CustomTagHandler.Site
        If (Not prefs Is Nothing) Then
            For Each objSite In prefs
                siteinfo = CType(objSite, CustomItemHandler.CustomTagHandler.Site)
                If (siteinfo.ID = intSiteID.ToString) Then
                    strSiteDSN = siteinfo.DSN
                End If
            Next
        End If

        Return (strSiteDSN)
    End Function

    Public Function SetSitesFromWebConfig() As Boolean
        Dim prefs As ArrayList = CType(ConfigurationSettings.GetConfig("multiSites"), ArrayList)
        Dim objSite As Object
        Dim siteinfo As CustomItemHandler.CustomTagHandler.Site
        'Loop through and render 
        If Not (prefs Is Nothing) Then
            For Each objSite In prefs
                siteinfo = CType(objSite, CustomItemHandler.CustomTagHandler.Site)
                If (siteinfo.Status = "1") Then
                    ' Inserting each entry at index 0 lists the active sites in reverse
                    ' configuration order; a site whose Status is not "1" is left out.
                    lstSites.Items.Insert(0, New ListItem(siteinfo.Name, siteinfo.ID))
                End If
            Next
        End If
        Return (True)
    End Function

    Public Function SetSites() As Boolean
        Dim oSystem As New SystemTools
        oSystem.ConnectionString = System.Configuration.ConfigurationSettings.AppSettings("DSN")
        ' Loads the active sites from the database ordered by name, as the counterpart of
        ' SetSitesFromWebConfig.
        oSystem.Set_ListBox(lstSites, "SELECT SiteID, SiteName FROM tbl_MultiSites WHERE SiteStatus = 1 ORDER BY SiteName", "SiteID", "SiteName", False, 0)
        oSystem = Nothing
        Return (True)
    End Function

    Public Function GetMultiSiteDSN(ByVal intMultiSiteID As Integer) As String
        Dim myDataReader As SqlClient.SqlDataReader
        Dim strConnect As String
        Dim strDSN As String = ""
        Dim strSQL As String
        strConnect = System.Configuration.ConfigurationSettings.AppSettings("DSN")

        strSQL = "SELECT SiteDSN FROM tbl_MultiSites WHERE SiteID = " & intMultiSiteID.ToString
        myDataReader = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If myDataReader.Read Then
            ' Prefixing "" turns a DBNull column into an empty string. With no matching row the
            ' function also returns "".
            strDSN = "" & myDataReader("SiteDSN")
        End If
        myDataReader.Close()
        myDataReader = Nothing

        Return strDSN

    End Function

    'Authenticate User
    Public Function CheckLogon()

        Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
        Dim strSQL As String
        Dim strLogonPassword As String
        Dim strTrueLogonPassword As String
        Dim strUsername As String = txtUsername.Text
        Dim strErrorMessage As String
        Dim intUserRecNum As Integer
        ' The flag is set before any work, so btnLogon_Click will not run this check again in the
        ' same request.
        blnLogonChecked = True
        strLogonPassword = ""
        ' A password passed in from outside takes priority over the typed one.
        If hdnPassword.Value <> "" Then
            strLogonPassword = hdnPassword.Value
        Else
            strLogonPassword = txtPassword.Text
        End If
        Dim blnLogon As Boolean = False

        If strUNPWDEncryption = "1" Then
            strUsername = oUtils.EncryptString(strUsername)
        End If

        strSQL = "SELECT RecNum, Username, Password, LogonStatus From tbl_Contacts Where Username = @Username"

        strErrorMessage = "Invalid credentials, please re-enter."
        Try
            Dim myDataReader As SqlClient.SqlDataReader = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlClient.SqlParameter("@Username", strUsername))

            ' Only the first matching row is read. An unknown username leaves blnLogon False and
            ' shows the generic message.
            If myDataReader.Read Then
                strTrueLogonPassword = "" & myDataReader("Password")
                If strUNPWDEncryption = "1" Then
                    strTrueLogonPassword = oUtils.DecryptString(strTrueLogonPassword)
                End If
                If strTrueLogonPassword = strLogonPassword Then
                    intUserRecNum = CInt(myDataReader("RecNum"))
                    ' A correct password on an account whose LogonStatus is False gives "Account
                    ' disabled"; a wrong password keeps the generic message.
                    If myDataReader("LogonStatus") = True Then
                        blnLogon = True
                    Else
                        strErrorMessage = "Account disabled"
                    End If
                End If
            End If
            myDataReader.Close()
            myDataReader = Nothing

            If blnLogon = True Then
                ' Set the User Details Object
                oUserDetails.UserID = intUserRecNum
                oUserDetails.SetUserDetails()
                ' Save User Details in a SESSION variable
                Session("OHS_USER") = oUserDetails
            End If

        Catch ex As Exception
            lblLabel1.Text = "Error Accessing Database.<br />" & ex.Message & "<br />" & ex.Source
            ' On a database error the function exits after showing the message, so there is no
            ' redirect.
            Exit Function
        End Try

        If blnLogon = True Then
            ' Issues a non-persistent authentication cookie for the typed username and redirects
            ' to the return URL or the default page.
            FormsAuthentication.RedirectFromLoginPage(txtUsername.Text, False)
        Else
            lblLabel1.Text = strErrorMessage
        End If

    End Function

    ''' <summary>
    ''' Loads Web.config, takes the first appSettings element and reads each child's key. After the
    ''' inner loop, myXMLAttribute holds the last attribute visited, which for an add element
    ''' written key-then-value is value, and that attribute gets the new content. Errors on one
    ''' node, such as a comment node with no attributes, are swallowed so the remaining nodes are
    ''' still handled.
    ''' </summary>
    Public Function ModifyWebConfig(ByVal intSiteID As Integer, ByVal strSiteName As String, ByVal strSiteDSN As String) As Boolean

        Dim myXMLDoc As New System.Xml.XmlDocument
        Dim myHtmlNodeList As System.Xml.XmlNodeList
        Dim myHtmlNode As System.Xml.XmlNode
        Dim myXMLAttributeCollection As System.Xml.XmlAttributeCollection
        Dim myXMLAttribute As System.Xml.XmlAttribute
        Dim myXMLElement As System.Xml.XmlElement
        Dim strAttributeName As String

        ' MapPath resolves Web.config relative to this page's folder.
        myXMLDoc.Load(Server.MapPath("Web.config"))
        myHtmlNodeList = myXMLDoc.GetElementsByTagName("appSettings")
        myXMLElement = myHtmlNodeList.Item(0)

        For Each myHtmlNode In myXMLElement
            myXMLAttributeCollection = myHtmlNode.Attributes
            Try
                For Each myXMLAttribute In myXMLAttributeCollection
                    If 0 = String.Compare(myXMLAttribute.Name, "key") Then
                        strAttributeName = myXMLAttribute.InnerXml
                    End If
                    If 0 = String.Compare(myXMLAttribute.Name, "value") Then
                        Dim strAttributeValue As String = myXMLAttribute.InnerXml
                    End If
                Next
                If (strAttributeName.ToUpper = "SITEID") Then
                    myXMLAttribute.InnerXml = intSiteID.ToString
                End If
                If (strAttributeName.ToUpper = "DSN") Then
                    myXMLAttribute.InnerXml = strSiteDSN
                End If
                If (strAttributeName.ToUpper = "APPTITLE") Then
                    myXMLAttribute.InnerXml = strSiteName
                End If
            Catch ex As Exception
            End Try
        Next

        ' The whole document is saved back, and True is returned even when no key matched.
        myXMLDoc.Save(Server.MapPath("Web.config"))
        Return True

    End Function

End Class
