' Unit tests that run without the site or the database. They feed an XML section to
' CustomTagHandler.Create and read back its list of site entries. They check that LicenseCheck
' refuses keys that are too short or carry a wrong checksum, round-trip text through utils1's
' EncryptString and DecryptString, and compare DateFormat output under two Region values. Each
' test builds its own objects, so the tests share no state and can run in any order.
Imports System.Xml
Imports IxneNix

' What the build joins: the multiSites section handler, the licence check, the credential cipher and the date formats.
Public Class BuildTests

    ''' <summary>
    ''' Parses the XML and returns its root element, which is the node shape Create takes as its
    ''' section argument; malformed XML throws here, before Create runs.
    ''' </summary>
    Private Shared Function Section(ByVal strXml As String) As XmlNode
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(strXml)
        Return oDoc.DocumentElement
    End Function

    <Fact>
    Public Sub MultiSitesSectionGivesItsSites()
        ' Create gets Nothing for its first two arguments, so the result rests on the section node
        ' alone; entries come back in document order, so index 1 is the second site.
        Dim arrSites As ArrayList = New CustomItemHandler.CustomTagHandler().Create(Nothing, Nothing, Section( _
            "<multiSites><site id=""1"" name=""North"" dsn=""dsn1"" status=""1""/><site id=""2"" name=""South"" dsn=""dsn2"" status=""0""/></multiSites>"))
        Assert.Equal(2, arrSites.Count)
        Dim oSite As CustomItemHandler.CustomTagHandler.Site = arrSites(1)
        Assert.Equal("2", oSite.ID) : Assert.Equal("South", oSite.Name) : Assert.Equal("dsn2", oSite.DSN) : Assert.Equal("0", oSite.Status)
    End Sub

    <Fact>
    Public Sub MultiSitesSiteWithoutAnAttributeFails()
        ' The site omits its dsn attribute; ThrowsAny accepts any exception type.
        Assert.ThrowsAny(Of Exception)(Function() New CustomItemHandler.CustomTagHandler().Create(Nothing, Nothing, _
            Section("<multiSites><site id=""1"" name=""North"" status=""1""/></multiSites>")))
    End Sub

    <Fact>
    Public Sub LicenceKeyMalformedOrWithWrongChecksumIsRefused()
        Dim oLicense As New LicenseCheck
        oLicense.LicenseKey = "ABCDE-12345"
        Assert.False(oLicense.CheckLicenseKey())
        ' 25 characters whose last four are a number that is not the checksum of the first 21
        Dim oUtils As New utils1
        Dim strPlain As String = "ABCDEFGHIJD010S123456"
        ' Adding one to the checksum gives a 25-character key whose four-digit tail is wrong by
        ' one; a checksum of 1234, for example, gives the tail 1235.
        strPlain &= (oUtils.CalcCheckSum(strPlain) + 1).ToString("0000")
        oLicense.LicenseKey = oUtils.SimpleEncryptDecrypt(strPlain, 15, 1)
        ' Mode 1 encodes and mode 2 decodes with the same 15, and the round trip is checked so
        ' that the refusal below can come only from the checksum.
        Assert.Equal(strPlain, oUtils.SimpleEncryptDecrypt(oLicense.LicenseKey, 15, 2))
        Assert.False(oLicense.CheckLicenseKey())
        ' A refused key leaves MaxUsers at 0.
        Assert.Equal(0, oLicense.MaxUsers)
    End Sub

    <Fact>
    Public Sub EncryptedCredentialsDecryptToWhatWasTyped()
        Dim oUtils As New utils1
        ' A space, punctuation and non-ASCII letters must all survive the round trip.
        For Each strText As String In {"pass word!", "Grüße"}
            Assert.Equal(strText, oUtils.DecryptString(oUtils.EncryptString(strText)))
        Next
    End Sub

    <Fact>
    Public Sub DatesFollowTheRegion()
        Dim oDateFormat As New DateFormat
        Dim datDate As New Date(2026, 3, 4, 15, 5, 6)
        ' Region 1 displays month first and Region 2 day first; CorrectFormat turns either into
        ' year-month-day, keeps a time when one is given, and returns an empty string for an
        ' impossible date such as 31 February.
        oDateFormat.Region = 1
        Assert.Equal("03/04/2026 3:05:06 PM", oDateFormat.DisplayFormat(datDate))
        Assert.Equal("2026-03-04", oDateFormat.CorrectFormat("03/04/2026"))
        oDateFormat.Region = 2
        Assert.Equal("04/03/2026 3:05:06 PM", oDateFormat.DisplayFormat(datDate))
        Assert.Equal("2026-03-04 10:30", oDateFormat.CorrectFormat("04/03/2026 10:30"))
        Assert.Equal("", oDateFormat.CorrectFormat("31/02/2026"))
    End Sub

End Class
