' Provides the HTTP client the tests drive the site with, plus shared database look-ups. It also
' turns off xUnit's parallel running for the assembly. A Site keeps one CookieContainer, so the
' session from SignedOn carries through every later request. Send performs each request and
' records LastPage and LastURL, which FormFields and PostBack read, so a page must be fetched
' before it is posted back. FormFields scrapes inputs, selects and textareas with regular
' expressions into name/value pairs, and PostBack lays changes over them and posts to LastURL.
Imports System.Net
Imports System.Text.RegularExpressions

' The tests share one site and one database (record-type settings, the mail queue): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A browser for the tests: keeps the session cookies, and posts a page back with the hidden
' fields (__VIEWSTATE ...) that it was served, as a browser does.
Public Class Site

    ''' <summary>
    ''' Relative URLs are appended to this unchanged, so it must end with a slash for paths like
    ''' "logon1.aspx".
    ''' </summary>
    Public Shared ReadOnly BaseURL As String = System.Configuration.ConfigurationManager.AppSettings("SiteURL")
    ''' <summary>
    ''' Five levels up from the folder the test binaries run from.
    ''' </summary>
    Public Shared ReadOnly RepositoryRoot As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    Public ReadOnly Cookies As New CookieContainer
    Public Credentials As ICredentials
    ''' <summary>
    ''' On by default, so LastURL ends as the final page's address, which PostBack posts to.
    ''' </summary>
    Public FollowRedirects As Boolean = True
    Public LastURL As String = ""
    Public LastPage As String = ""

    ' A browser signed on as the seeded administrator (or the given user)
    Public Shared Function SignedOn(Optional ByVal strUsername As String = "admin", Optional ByVal strPassword As String = "admin") As Site
        Dim oSite As New Site
        ' The logon page is fetched first so its hidden fields post with the credentials. btnLogon
        ' is added because FormFields leaves buttons out.
        oSite.GetPage("logon1.aspx")
        oSite.PostBack(New Hashtable From {{"txtUsername", strUsername}, {"txtPassword", strPassword}, {"btnLogon", "Logon"}})
        Return oSite
    End Function

    Private Function Send(ByVal strURL As String, ByVal strMethod As String, ByVal bytBody() As Byte, ByVal strContentType As String) As String
        If Not strURL.StartsWith("http") Then strURL = BaseURL & strURL
        Dim oRequest As HttpWebRequest = CType(WebRequest.Create(strURL), HttpWebRequest)
        oRequest.CookieContainer = Cookies
        oRequest.Credentials = Credentials
        oRequest.AllowAutoRedirect = FollowRedirects
        oRequest.Method = strMethod
        ' Two minutes, in milliseconds.
        oRequest.Timeout = 120000
        If Not bytBody Is Nothing Then
            ' The content type is set before the body stream is opened.
            oRequest.ContentType = strContentType
            Using oStream As IO.Stream = oRequest.GetRequestStream()
                oStream.Write(bytBody, 0, bytBody.Length)
            End Using
        End If
        Dim oResponse As HttpWebResponse
        Try
            oResponse = CType(oRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException When Not ex.Response Is Nothing
            oResponse = CType(ex.Response, HttpWebResponse)
        End Try
        Using oReader As New IO.StreamReader(oResponse.GetResponseStream())
            LastPage = oReader.ReadToEnd()
        End Using
        ' ResponseUri is the address after any redirects followed.
        LastURL = oResponse.ResponseUri.ToString()
        oResponse.Close()
        Return LastPage
    End Function

    Public Function GetPage(ByVal strURL As String) As String
        Return Send(strURL, "GET", Nothing, Nothing)
    End Function

    ' Posts fields to a URL as a form does
    Public Function Post(ByVal strURL As String, ByVal hshFields As Hashtable) As String
        Dim strBody As String = ""
        For Each strKey As String In hshFields.Keys
            ' Each key and value is percent-escaped and pairs are joined with &, so "a b" = "x&y"
            ' becomes a%20b=x%26y. CStr lets callers pass Integer values.
            strBody &= IIf(strBody = "", "", "&") & Uri.EscapeDataString(strKey) & "=" & Uri.EscapeDataString(CStr(hshFields(strKey)))
        Next
        Return Send(strURL, "POST", Text.Encoding.UTF8.GetBytes(strBody), "application/x-www-form-urlencoded")
    End Function

    ' The form fields of the last page as a browser would post them (inputs with a value, checked
    ' boxes, the selected option of each list, text areas), without the buttons.
    Public Function FormFields() As Hashtable
        Dim hshFields As New Hashtable
        For Each oMatch As Match In Regex.Matches(LastPage, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim strName As String = Attribute(oMatch.Value, "name")
            Dim strType As String = Attribute(oMatch.Value, "type").ToLower()
            ' Nameless inputs and button-like types are skipped, since a browser posts a button
            ' only when it is clicked.
            If strName = "" OrElse strType = "submit" OrElse strType = "button" OrElse strType = "image" OrElse strType = "file" Then Continue For
            ' Unticked boxes and radios are left out, so a missing key means unchecked.
            If (strType = "checkbox" OrElse strType = "radio") AndAlso Not Regex.IsMatch(oMatch.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            ' A repeated name keeps the value of its last matching input.
            hshFields(strName) = WebUtility.HtmlDecode(Attribute(oMatch.Value, "value"))
            ' A box with no value attribute posts "on", as browsers send it
            If (strType = "checkbox" OrElse strType = "radio") AndAlso Not Regex.IsMatch(oMatch.Value, "\bvalue\s*=", RegexOptions.IgnoreCase) Then hshFields(strName) = "on"
        Next
        For Each oMatch As Match In Regex.Matches(LastPage, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' Takes the first option marked selected, else the first option. A select with no
            ' options is left out.
            Dim oOption As Match = Regex.Match(oMatch.Groups(2).Value, "<option\b[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            If Not oOption.Success Then oOption = Regex.Match(oMatch.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            ' The select's attributes are wrapped in a dummy tag so Attribute can read its name.
            If oOption.Success Then hshFields(Attribute("<x " & oMatch.Groups(1).Value & ">", "name")) = WebUtility.HtmlDecode(Attribute(oOption.Value, "value"))
        Next
        For Each oMatch As Match In Regex.Matches(LastPage, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            hshFields(Attribute("<x " & oMatch.Groups(1).Value & ">", "name")) = WebUtility.HtmlDecode(Regex.Replace(oMatch.Groups(2).Value, "^\r?\n", "")) ' a browser drops the first line break
        Next
        Return hshFields
    End Function

    ' Posts the last page back to itself with its form fields, changed by hshChanges
    Public Function PostBack(ByVal hshChanges As Hashtable) As String
        ' Changes can overwrite or add keys but not remove one. Dropping a field needs FormFields
        ' edited and passed to Post.
        Dim hshFields As Hashtable = FormFields()
        For Each strKey As String In hshChanges.Keys
            hshFields(strKey) = hshChanges(strKey)
        Next
        Return Post(LastURL, hshFields)
    End Function

    ' Posts a file as multipart/form-data with the given fields
    Public Function PostFile(ByVal strURL As String, ByVal hshFields As Hashtable, ByVal strFileField As String, ByVal strFileName As String, ByVal bytFile() As Byte) As String
        ' The boundary carries a fresh GUID so it is unlikely to occur inside the field or file
        ' content.
        Dim strBoundary As String = "----ixnenix" & Guid.NewGuid().ToString("N")
        Dim oBody As New IO.MemoryStream
        Dim Write = Sub(strText As String)
                        Dim bytText() As Byte = Text.Encoding.UTF8.GetBytes(strText)
                        oBody.Write(bytText, 0, bytText.Length)
                    End Sub
        For Each strKey As String In hshFields.Keys
            Write("--" & strBoundary & vbCrLf & "Content-Disposition: form-data; name=""" & strKey & """" & vbCrLf & vbCrLf & CStr(hshFields(strKey)) & vbCrLf)
        Next
        ' Each plain field goes in its own part, then the file part typed as octet-stream. The
        ' closing boundary ends with --.
        Write("--" & strBoundary & vbCrLf & "Content-Disposition: form-data; name=""" & strFileField & """; filename=""" & strFileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        oBody.Write(bytFile, 0, bytFile.Length)
        Write(vbCrLf & "--" & strBoundary & "--" & vbCrLf)
        Return Send(strURL, "POST", oBody.ToArray(), "multipart/form-data; boundary=" & strBoundary)
    End Function

    ' Downloads bytes (for attachments)
    Public Function GetBytes(ByVal strURL As String) As Byte()
        ' CookieWebClient gives the download the same cookie container, so it runs in the
        ' signed-on session. Unlike Send, it sets no Credentials, and WebClient throws on an error
        ' status.
        Dim oClient As New CookieWebClient With {.Cookies = Cookies}
        Return oClient.DownloadData(If(strURL.StartsWith("http"), strURL, BaseURL & strURL))
    End Function

    Private Class CookieWebClient
        Inherits WebClient
        Public Cookies As CookieContainer
        ''' <summary>
        ''' Every request WebClient makes is handed this Site's cookies.
        ''' </summary>
        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            Dim oRequest As HttpWebRequest = CType(MyBase.GetWebRequest(address), HttpWebRequest)
            oRequest.CookieContainer = Cookies
            Return oRequest
        End Function
    End Class

    ' The tests' own look-ups in the site's database
    Public Shared Function Query(ByVal strSQL As String, ByVal ParamArray arrParams() As SqlClient.SqlParameter) As DataTable
        Return Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(System.Configuration.ConfigurationManager.AppSettings("DSN"), _
            CommandType.Text, strSQL, arrParams).Tables(0)
    End Function

    Public Shared Function Scalar(ByVal strSQL As String, ByVal ParamArray arrParams() As SqlClient.SqlParameter) As Object
        ' First cell of the first row. Throws when the query returns no rows, and a null cell
        ' comes back as DBNull.
        Return Query(strSQL, arrParams).Rows(0)(0)
    End Function

    Public Shared Function Attribute(ByVal strTag As String, ByVal strName As String) As String
        ' Accepts a double-quoted, single-quoted or bare value, ignoring case. Only one group
        ' matches, so joining all three yields the value. For example, name=cbox gives "cbox". A
        ' missing attribute gives "", which FormFields treats as no name.
        Dim oMatch As Match = Regex.Match(strTag, "\b" & strName & "\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
        If Not oMatch.Success Then Return ""
        Return oMatch.Groups(1).Value & oMatch.Groups(2).Value & oMatch.Groups(3).Value
    End Function

End Class
