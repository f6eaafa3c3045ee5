Imports Microsoft.ApplicationBlocks.Data
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections
Imports System.configuration

Public Class ntautologon

    Inherits System.Web.UI.Page
    Public oUserDetails As New UserDetails

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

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
        Dim hshSystemLabels As New Hashtable
        Dim oSystemTools As New SystemTools

        ' Try to get the System Labels every time this page is hit
        Try
            oSystemTools.ConnectionString = ConfigurationSettings.AppSettings("DSN")
            hshSystemLabels = oSystemTools.LoadSystemLabels()
            Application.Lock()
            Application("OHS_LABELS") = hshSystemLabels
            Application.UnLock()
        Catch
        End Try

        Dim strReqURL As String
        If Not IsPostBack Then
            strReqURL = Request.QueryString("ReqURL")
            If strReqURL <> "" Then
                strReqURL = Server.UrlDecode(strReqURL)
            Else
                strReqURL = "default.aspx"
            End If
            If Not IsLocalUrl(strReqURL) Then
                strReqURL = "default.aspx"
            End If
            If Logon_Check() Then
                Response.Redirect(strReqURL)
            Else
                ' Redirect to the Manual Login Page
                Response.Redirect("logon1.aspx")
            End If
        End If
    End Sub

    Function Logon_Check() As Boolean
        Dim dtrGetPassword As SqlDataReader
        Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
        Dim strPassword As String
        Dim strLoginName As String
        Dim blnPasswordCorrect As Boolean
        Dim intUserID As Int32
        Dim strSQL As String
        Dim i As Byte
        Dim strCriteria As String

        blnPasswordCorrect = False

        ' Get Windows Account ID
        strLoginName = User.Identity.Name
        strLoginName = Mid(strLoginName, InStr(strLoginName, "\") + 1, Len(strLoginName) - InStr(strLoginName, "\"))

        ' Get Password
        strSQL = "SELECT RecNum, Username, Password, LogonStatus" _
            & " From tbl_Contacts" _
            & " Where Username = @Username"

        Try
            dtrGetPassword = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@Username", strLoginName))
            If dtrGetPassword.Read Then
                intUserID = CInt(dtrGetPassword("RecNum"))
                ' Get Logon Status
                If dtrGetPassword("LogonStatus") = True Then
                    blnPasswordCorrect = True
                End If
            End If
            dtrGetPassword.Close()
            dtrGetPassword = Nothing

            If blnPasswordCorrect Then
                ' Set User Details Object
                oUserDetails.UserID = intUserID
                oUserDetails.SetUserDetails()

                ' Set User Details in Session
                Session("OHS_USER") = oUserDetails

                Logon_Check = True
            End If
        Catch ex As Exception
            Exit Function
        Finally
            If Not dtrGetPassword Is Nothing Then
                dtrGetPassword.Close()
            End If
        End Try

    End Function

    Private Function IsLocalUrl(ByVal strUrl As String) As Boolean
        Dim strTest As String = strUrl.Trim()
        If strTest.StartsWith("//") OrElse strTest.StartsWith("/\") OrElse strTest.StartsWith("\") Then
            Return False
        End If
        Dim intColon As Integer = strTest.IndexOf(":")
        If intColon < 0 Then
            Return True
        End If
        Dim intSep As Integer = strTest.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        Return intSep >= 0 AndAlso intSep < intColon
    End Function
End Class
