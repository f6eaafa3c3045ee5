' Stand-in for the vendor's ProductUpgrades SOAP service, which can't be had here. It answers
' CheckForUpgrades(strProductName, strProductVersion) by comparing the version it is sent with the
' latest version it holds in versions.xml. Usage: ProductUpgrades.exe [http://127.0.0.1:8081/]
Module ProductUpgrades

    Const strNamespace As String = "http://AlreRen.com/AlreRenProductSupportServices/ProductUpgrades"

    Function CheckForUpgrades(ByVal strProductName As String, ByVal strProductVersion As String) As String
        Dim oVersions As New XmlDocument
        oVersions.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "versions.xml"))
        Dim oProduct As XmlElement = oVersions.SelectSingleNode("/products/product[@name='" & strProductName.Replace("'", "") & "']")
        If oProduct Is Nothing Then Return "No upgrade information is held for " & strProductName & "."
        Dim oLatest As New Version(oProduct.GetAttribute("version"))
        Dim oCurrent As Version = Nothing
        If Not Version.TryParse(strProductVersion, oCurrent) Then Return "Version " & strProductVersion & " is not recognised."
        If oCurrent < oLatest Then
            Return "A newer version of " & strProductName & " is available: " & oLatest.ToString() & " (you have " & oCurrent.ToString() & ")."
        End If
        Return strProductName & " " & oCurrent.ToString() & " is up to date."
    End Function

    Sub Main(ByVal args() As String)
        Dim oListener As New Net.HttpListener
        oListener.Prefixes.Add(If(args.Length > 0, args(0), "http://127.0.0.1:8081/"))
        oListener.Start()
        Console.WriteLine("ProductUpgrades stand-in listening on " & oListener.Prefixes(0))
        Do
            Dim oContext As Net.HttpListenerContext = oListener.GetContext()
            Dim strReply As String
            Try
                Dim oRequest As New XmlDocument
                oRequest.Load(oContext.Request.InputStream)
                Dim oNames As New XmlNamespaceManager(oRequest.NameTable)
                oNames.AddNamespace("p", strNamespace)
                Dim oCall As XmlNode = oRequest.SelectSingleNode("//p:CheckForUpgrades", oNames)
                Dim strResult As String = CheckForUpgrades(oCall.SelectSingleNode("p:strProductName", oNames).InnerText, _
                    oCall.SelectSingleNode("p:strProductVersion", oNames).InnerText)
                strReply = "<CheckForUpgradesResponse xmlns=""" & strNamespace & """><CheckForUpgradesResult>" & _
                    Security.SecurityElement.Escape(strResult) & "</CheckForUpgradesResult></CheckForUpgradesResponse>"
            Catch ex As Exception
                oContext.Response.StatusCode = 500
                strReply = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            End Try
            Dim bytReply() As Byte = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" & _
                strReply & "</soap:Body></soap:Envelope>")
            oContext.Response.ContentType = "text/xml; charset=utf-8"
            oContext.Response.OutputStream.Write(bytReply, 0, bytReply.Length)
            oContext.Response.Close()
        Loop
    End Sub

End Module
