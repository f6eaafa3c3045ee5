' Builds the main page for a signed-in user. Every request first validates the configured license
' key and user count. Only on a first load (not a postback) does it read the user from the
' session, fill the name label and hidden user ID, and compose the body's client onload script. It
' then sets up up to three optional menu image buttons from app settings, sets the title, fills
' the status labels from tbl_Status and data-binds. Users who qualify also get an Administrator
' menu link. Failed checks leave the page through redirects to License.aspx or ntautologon.aspx.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web.UI

Public Class main
    Inherits System.Web.UI.Page

    Protected WithEvents Literal5 As System.Web.UI.WebControls.Literal
    Protected WithEvents pgBody As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents imgButton1 As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgButton2 As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgButton3 As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents lblUserFullName As System.Web.UI.WebControls.Label


    Protected WithEvents lblStatus1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus4 As System.Web.UI.WebControls.Label
    Protected WithEvents txtUserID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblStatus5 As System.Web.UI.WebControls.Label
    Protected WithEvents Literal4 As System.Web.UI.WebControls.Literal
    Protected WithEvents lblStatus6 As System.Web.UI.WebControls.Label
    Protected WithEvents ltPageTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal2 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal3 As System.Web.UI.WebControls.Literal
    Dim strSQL As String
    Dim objDataSet As New DataSet
    ''' <summary>
    ''' Read from the DSN app setting when the page object is created; Set_StatusLabels passes it to
    ''' SqlHelper as the connection string.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim strAppTitle As String = System.Configuration.ConfigurationSettings.AppSettings("AppTitle")
    Dim strLicenseKey As String = System.Configuration.ConfigurationSettings.AppSettings("LicenseKey")
    Dim strPreviewPane As String
    Dim oSecurityCheck As New SecurityCheck
    Dim hshSystemLabels As New Hashtable
    ''' <summary>
    ''' Its UserID comes from the session user, and its name fields are copied to the label only
    ''' when SetUserDetails returns True.
    ''' </summary>
    Public oUserDetails As New UserDetails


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
        ' Replaces the Hashtable created at declaration with the application-wide object stored
        ' under OHS_LABELS.
        hshSystemLabels = Application("OHS_LABELS")
        Dim blnLoggedIn As Boolean
        Dim intPreviewPane As Integer
        Dim strDontExpand As String
        Dim oLicenseCheck As New LicenseCheck
        oLicenseCheck.LicenseKey = strLicenseKey
        ' These checks run on every request, postbacks included, before any session test.
        ' Response.Redirect ends the response, so error=1 (key rejected) and error=2 cannot both
        ' occur. The user-count test is skipped in mode "D": with mode "D", 50 users and MaxUsers
        ' 10, the page still loads.
        If oLicenseCheck.CheckLicenseKey = False Then
            Response.Redirect("License.aspx?error=1")
        Else
            If oLicenseCheck.LicenseMode <> "D" AndAlso oLicenseCheck.Get_UserCount > oLicenseCheck.MaxUsers Then
                Response.Redirect("License.aspx?error=2")
            End If
        End If

        If Page.IsPostBack = False Then
                ' A session user whose UserID is not numeric leaves blnLoggedIn at its default
                ' False, so it is treated like a missing session user and sent to
                ' ntautologon.aspx.
                If Not IsNothing(Session("OHS_User")) Then
                    If IsNumeric(Session("OHS_User").UserID) Then
                        oUserDetails.UserID = Session("OHS_User").UserID
                        ' A False result here still counts the user as logged in; only the name
                        ' label and hidden ID stay empty.
                        If oUserDetails.SetUserDetails = True Then
                            lblUserFullName.Text = oUserDetails.UserFirstName & " " & oUserDetails.UserLastName
                            txtUserID.Value = oUserDetails.UserID.ToString
                        End If
                        ' Falls back to 2 when the PreviewPane setting is missing or not numeric;
                        ' for example "3" yields cmdPreviewPane(3), and "abc" yields
                        ' cmdPreviewPane(2).
                        If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("PreviewPane")) = True Then
                            intPreviewPane = System.Configuration.ConfigurationSettings.AppSettings("PreviewPane")
                        Else
                            intPreviewPane = 2
                        End If
                        ' Terminal-services sessions get no simpleClock() call at the end of the
                        ' onload script; all other sessions do.
                        If Session("OHS_User").TerminalServices = True Then
                            strDontExpand = ""
                        Else
                            strDontExpand = "simpleClock();"
                        End If
                        ' The browser runs these calls in the order written, so record type 1 is
                        ' selected before cmdPreviewPane and cmdUpdateScreen run.
                        pgBody.Attributes.Add("onload", "initGotoMailService();initGotoHazardService();initGotoIncidentService();cmdChangeRecordType(1);cmdPreviewPane(" & intPreviewPane.ToString & ");cmdUpdateScreen();" & strDontExpand)

                        blnLoggedIn = True
                    End If
                Else
                    blnLoggedIn = False
                End If

            If blnLoggedIn = False Then
                ' The redirect ends the request here, so the menu, title, status and admin setup
                ' below runs only for logged-in users.
                Response.Redirect("ntautologon.aspx")
            End If

            'authorised

            If System.Configuration.ConfigurationSettings.AppSettings("MenuButton1") <> "" Then
                ' All three buttons follow one pattern. A non-empty MenuButtonN setting gives the
                ' image source, MenuButtonToolTipN gives the alt text and MenuButtonLinkN gives
                ' the URL passed to cmdBrowseTo. An empty or missing setting hides the button.
                imgButton1.Src = System.Configuration.ConfigurationSettings.AppSettings("MenuButton1")
                imgButton1.Alt = System.Configuration.ConfigurationSettings.AppSettings("MenuButtonToolTip1")
                imgButton1.Attributes("onclick") = "cmdBrowseTo('" & System.Configuration.ConfigurationSettings.AppSettings("MenuButtonLink1") & "');"
            Else
                imgButton1.Visible = False
            End If
            If System.Configuration.ConfigurationSettings.AppSettings("MenuButton2") <> "" Then
                imgButton2.Src = System.Configuration.ConfigurationSettings.AppSettings("MenuButton2")
                imgButton2.Alt = System.Configuration.ConfigurationSettings.AppSettings("MenuButtonToolTip2")
                imgButton2.Attributes("onclick") = "cmdBrowseTo('" & System.Configuration.ConfigurationSettings.AppSettings("MenuButtonLink2") & "');"
            Else
                imgButton2.Visible = False
            End If
            If System.Configuration.ConfigurationSettings.AppSettings("MenuButton3") <> "" Then
                imgButton3.Src = System.Configuration.ConfigurationSettings.AppSettings("MenuButton3")
                imgButton3.Alt = System.Configuration.ConfigurationSettings.AppSettings("MenuButtonToolTip3")
                imgButton3.Attributes("onclick") = "cmdBrowseTo('" & System.Configuration.ConfigurationSettings.AppSettings("MenuButtonLink3") & "');"
            Else
                imgButton3.Visible = False
            End If

            ltPageTitle.Text = strAppTitle

            Set_StatusLabels()

            Page.DataBind()

            ' The link is added only when RunCheck returns True and the user is an administrator
            ' or has UserType 3. Otherwise Literal2 keeps its markup content.
            If oSecurityCheck.RunCheck Then
                If oSecurityCheck.IsAdministrator Or oSecurityCheck.UserType = 3 Then
                    Literal2.Text = "<a class=""menuButton"" href=""JavaScript:void(0);"" onclick=""return buttonClick(this, 'adminMenu');"" onmouseover=""buttonMouseover(this, 'adminMenu');"">Administrator</a>"
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Maps tbl_Status rows onto six labels by StatusID, with ID 1 going to lblStatus1 through ID 6
    ''' going to lblStatus6. A null StatusID becomes 0 and, like any ID outside 1 to 6, matches no
    ''' case and is skipped. If two rows share an ID, the later one overwrites the earlier. Labels
    ''' with no matching row keep their markup text.
    ''' </summary>
    Function Set_StatusLabels()
        Dim sqlDR As SqlClient.SqlDataReader
        Dim intStatusID As Integer
        Dim lngCount As Long
        Dim strStatus As String
        strSQL = "SELECT StatusID, Status FROM tbl_Status ORDER BY StatusID"
        sqlDR = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        While sqlDR.Read
            If IsDBNull(sqlDR("StatusID")) = False Then
                intStatusID = sqlDR("StatusID")
            Else
                intStatusID = 0
            End If
            ' Prefixing with an empty string turns a null Status into an empty label text.
            strStatus = "" & sqlDR("Status")
            Select Case intStatusID
                Case 1
                    lblStatus1.Text = strStatus
                Case 2
                    lblStatus2.Text = strStatus
                Case 3
                    lblStatus3.Text = strStatus
                Case 4
                    lblStatus4.Text = strStatus
                Case 5
                    lblStatus5.Text = strStatus
                Case 6
                    lblStatus6.Text = strStatus

            End Select
        End While
        sqlDR.Close()
        sqlDR = Nothing
    End Function

End Class
