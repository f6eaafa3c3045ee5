' End-to-end tests of the knowledge base, hot news, events and calendar pages, run through a Site
' client and checked against the database and the pages' HTML. The helpers post forms the way the
' pages' own scripts fill them: CreateArticle and CreateItem save a record and look up its ID by
' its unique title, and Search posts kb_main's second form to kb_search.aspx. Each test makes its
' own records, with titles from Unique whose first letter drives the letter lists. Some tests
' grant queue membership or publishing rows directly through SqlHelper.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.ApplicationBlocks.Data
Imports IxneNix

' Knowledge base, hot news, events and the calendar through the running site.
Public Class KnowledgeNewsEventTests

    ' A title starting with strLetter and a word found nowhere else
    Private Shared Function Unique(ByVal strLetter As String) As String
        ' The lowercase w and ten GUID hex characters join the letter into one word, so the title
        ' files under its letter and matches no other record's text.
        Return strLetter & "w" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ' Saves a new article through manage_article as the page posts it; returns its ArticleID
    Private Shared Function CreateArticle(ByVal oSite As Site, ByVal strTitle As String, ByVal strSummary As String) As Integer
        oSite.GetPage("modules/helpdesk_kb/manage_article.aspx")
        oSite.PostBack(New Hashtable From {{"txtTitle", strTitle}, {"txtSection1", strSummary}, {"lstCategory", "2"}, {"lstOwner", "1"}})
        Assert.Contains("top.window.close()", oSite.LastPage)
        ' The reply is only a closing script, so the new ID is looked up by the unique title.
        Return CInt(Scalar("SELECT ArticleID FROM tbl_kbarticles WHERE ArticleTitle = '" & strTitle & "'"))
    End Function

    ' Saves a news item or an event (manage_news / manage_events) with the dates the page offers,
    ' filled into the hidden fields as its cmdOK() does, published to strRecordTypes; returns its ID
    Private Shared Function CreateItem(ByVal oSite As Site, ByVal strPage As String, ByVal strTitle As String, ByVal strRecordTypes As String, Optional ByVal hshChanges As Hashtable = Nothing) As Integer
        oSite.GetPage(strPage)
        ' Starting from every field the page served means hidden defaults are posted as well;
        ' hshChanges then overrides chosen fields before the dates are built from them.
        Dim hshFields As Hashtable = oSite.FormFields()
        If Not hshChanges Is Nothing Then
            For Each strKey As String In hshChanges.Keys
                hshFields(strKey) = hshChanges(strKey)
            Next
        End If
        ' The six date fields are joined into two hyphenated strings, start from field4, field3,
        ' field2 and end from field7, field6, field5; a change to field7 passed in hshChanges
        ' therefore alters the end date.
        hshFields("startDate") = hshFields("field4") & "-" & hshFields("field3") & "-" & hshFields("field2")
        hshFields("endDate") = hshFields("field7") & "-" & hshFields("field6") & "-" & hshFields("field5")
        hshFields("txtTitle") = strTitle
        ' Comma-separated record type IDs to publish to, such as "1,2".
        hshFields("hdnMemlist") = strRecordTypes
        hshFields("lstOwner") = "1"
        hshFields("lstCategory") = "1"
        hshFields("cboxPublish") = "on"
        ' The full field set built above is posted to the page just loaded.
        oSite.Post(oSite.LastURL, hshFields)
        Assert.Contains("top.window.close()", oSite.LastPage)
        ' The page path decides whether the ID is read from the news table or the events table.
        If strPage.Contains("news") Then Return CInt(Scalar("SELECT NewsID FROM tbl_HotNews WHERE NewsTitle = '" & strTitle & "'"))
        Return CInt(Scalar("SELECT EventID FROM tbl_Events WHERE EventTitle = '" & strTitle & "'"))
    End Function

    ' kb_main's second form, posted as its cmdSearch() fills it
    Private Shared Function Search(ByVal oSite As Site, ByVal strKeyWords As String, ByVal strCategories As String, ByVal strUsing As String) As String
        ' The categories are a comma list or empty; the search test below shows that strUsing 1
        ' matches the words separately and 2 matches the exact phrase.
        Return oSite.Post("kb_search.aspx", New Hashtable From {{"txtFRM2KBMode", "0"}, {"txtFRM2KeyWords", strKeyWords}, {"txtFRM2SearchCats", strCategories}, {"txtFRM2SearchUsing", strUsing}})
    End Function

    <Fact>
    Public Sub ArticleIsFoundByTheSearchOpensInKbviewAndCountsAVote()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("K")
        Dim intID As Integer = CreateArticle(oSite, strTitle, "Lock out the press first")
        ' The article number is KB followed by the ID.
        Assert.Equal("KB" & intID, Scalar("SELECT ArticleNum FROM tbl_kbarticles WHERE ArticleID = " & intID))
        ' the editor lists the article's own record type, not those of the news item with its number
        SqlHelper.ExecuteNonQuery(System.Configuration.ConfigurationManager.AppSettings("DSN"), CommandType.Text, "INSERT INTO tbl_HotNewsPublishing (NewsID, RecordTypeID) SELECT @ID, 2 WHERE NOT EXISTS (SELECT 1 FROM tbl_HotNewsPublishing WHERE NewsID = @ID AND RecordTypeID = 2)", New SqlClient.SqlParameter("@ID", intID))
        oSite.GetPage("modules/helpdesk_kb/manage_article.aspx?articleid=" & intID)
        Assert.Matches("<select[^>]*lstCurrent[^>]*>\s*<option value=""1"">[^<]*</option>\s*</select>", oSite.LastPage)
        ' kb_main carries the search fields kb_search reads and the category ids to tick
        Dim strMain As String = oSite.GetPage("kb_main.aspx")
        Assert.Matches("<form[^>]*action=""kb_search.aspx""", strMain)
        For Each strField As String In {"txtFRM2KBMode", "txtFRM2KeyWords", "txtFRM2SearchCats", "txtFRM2SearchUsing"}
            Assert.Contains("name=""" & strField & """", strMain)
        Next
        ' FormFields reads kb_main, whose txtCategoryID2 must carry the value 2.
        Assert.Equal("2", oSite.FormFields()("txtCategoryID2"))
        Dim strResults As String = Search(oSite, "press " & strTitle, "2", "1")
        ' The closing quote stops ID 12 from matching a link to 123.
        Assert.Contains("kbview.aspx?kbaid=" & intID & """", strResults)
        Dim strView As String = oSite.GetPage("kbview.aspx?kbaid=" & intID)
        Assert.Contains(strTitle, strView)
        Assert.Contains("Lock out the press first", strView)
        Assert.Contains("IxneNix Knowledge Base", strView)
        ' Picking the first radio counts a yes vote, so ArticleYes becomes 1 while ArticleNo stays
        ' 0.
        oSite.PostBack(New Hashtable From {{"rbVote", "rbRadio1"}})
        Assert.Contains("Thank you", oSite.LastPage)
        Assert.Equal(1, CInt(Scalar("SELECT ArticleYes FROM tbl_kblog WHERE ArticleID = " & intID)))
        Assert.Equal(0, CInt(Scalar("SELECT ArticleNo FROM tbl_kblog WHERE ArticleID = " & intID)))
    End Sub

    <Fact>
    Public Sub RecordTypeUserListsTheArticlesOfHisRecordType()
        Dim strTitle As String = Unique("A")
        CreateArticle(Site.SignedOn(), strTitle, "x")
        Dim strUsername As String = Unique("u")
        ' A fresh contact with logon rights; once Set_ContactDetails saves it, it signs on with
        ' its own username and password.
        Dim oUser As New OHSContacts With {.SiteID = 1, .Username = strUsername, .Password = "pw", .FirstName = "Rita", .Surname = strUsername, _
            .IsUser = True, .LogonStatus = True, .Status = True}
        oUser.Set_ContactDetails()
        Dim oSite As Site = Site.SignedOn(strUsername, "pw")
        ' the frames of a record type are open to its queue's members only
        oSite.GetPage("modules/helpdesk_kb/articlesmain.aspx?queueid=1")
        ' Without queue membership, the user is sent to denied.aspx.
        Assert.EndsWith("/denied.aspx", oSite.LastURL)
        ' Joins queue 1 only, by the contact's RecNum.
        SqlHelper.ExecuteNonQuery(System.Configuration.ConfigurationManager.AppSettings("DSN"), CommandType.Text, "INSERT INTO tbl_QueueUsers (UserID, QueueID) SELECT RecNum, 1 FROM tbl_Contacts WHERE Username = @Username", New SqlClient.SqlParameter("@Username", strUsername))
        ' Each page must open for record type 1 and be denied for 2.
        For Each strPage As String In {"hotnews/hotnewsmain.aspx?recordtypeid=", "hotnews/news_list.aspx?recordtypeid=", "events/eventsmain.aspx?queueid="}
            oSite.GetPage("modules/" & strPage & "1")
            Assert.DoesNotContain("denied.aspx", oSite.LastURL)
            oSite.GetPage("modules/" & strPage & "2")
            Assert.EndsWith("/denied.aspx", oSite.LastURL)
        Next
        ' the articles frame of record type 1 opens its list, which holds that type's articles only
        Dim strList As String = Regex.Match(oSite.GetPage("modules/helpdesk_kb/articlesmain.aspx?queueid=1"), "<iframe[^>]*src=""([^""]*)""").Groups(1).Value
        ' The iframe's src is HTML-encoded in the page, so it is decoded before the list is
        ' fetched.
        Assert.Contains(strTitle, oSite.GetPage("modules/helpdesk_kb/" & Net.WebUtility.HtmlDecode(strList)))
        Assert.DoesNotContain(strTitle, oSite.GetPage("modules/helpdesk_kb/list.aspx?recordtypeid=2"))
    End Sub

    <Fact>
    Public Sub KbSearchExactPhraseAndCategoriesNarrowTheResults()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("K")
        Dim intID As Integer = CreateArticle(oSite, strTitle, "guard rails missing")
        Dim strLink As String = "kbaid=" & intID & """"
        Assert.Contains(strLink, Search(oSite, "missing " & strTitle, "", "1"))
        Assert.DoesNotContain(strLink, Search(oSite, "missing " & strTitle, "", "2"))
        Assert.Contains(strLink, Search(oSite, "rails missing", "1,2", "2"))
        ' Categories 1 and 3 leave out category 2, which CreateArticle posts.
        Assert.DoesNotContain(strLink, Search(oSite, strTitle, "1,3", "1"))
        ' a doubled space adds no empty keyword that matches every article
        Assert.DoesNotContain(strLink, Search(oSite, "zzqx  qqzz", "", "1"))
    End Sub

    <Fact>
    Public Sub KnowledgeBaseServiceGivesTheArticle()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("K")
        Dim intID As Integer = CreateArticle(oSite, strTitle, "Check & tag")
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(oSite.Post("KnowledgeBaseWS.asmx/GetKnowledgeBaseArticleByID", New Hashtable From {{"intArticleID", intID.ToString}}))
        Assert.Equal(strTitle, oDoc.GetElementsByTagName("ArticleTitle")(0).InnerText)
        Assert.Equal("Procedures", oDoc.GetElementsByTagName("Category")(0).InnerText)
        ' InnerText undoes the XML escaping once, so the ampersand arrives as &amp; in the
        ' section's text.
        Assert.Equal("Check &amp; tag", oDoc.GetElementsByTagName("Section1")(0).InnerText)
    End Sub

    <Fact>
    Public Sub NewsPublishedTodayShowsInHotNewsForItsRecordTypeOnly()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("N")
        CreateItem(oSite, "modules/hotnews/manage_news.aspx", strTitle, "1")
        ' Published to type 1 only, with the dates the page offers, the item shows under type 1
        ' and not under type 2.
        Assert.Contains(strTitle, oSite.GetPage("HotNews.aspx?recordtypeid=1"))
        Assert.DoesNotContain(strTitle, oSite.GetPage("HotNews.aspx?recordtypeid=2"))
    End Sub

    <Fact>
    Public Sub UnpublishedOrEndedNewsIsNotShown()
        Dim oSite As Site = Site.SignedOn()
        Dim strHidden As String = Unique("N"), strEnded As String = Unique("N")
        Dim intID As Integer = CreateItem(oSite, "modules/hotnews/manage_news.aspx", strHidden, "1,2")
        ' editing keeps the publishing rows the page lists; unticking Publish hides the item
        oSite.GetPage("modules/hotnews/manage_news.aspx?newsid=" & intID)
        Assert.Matches("<select[^>]*lstCurrent[^>]*>\s*<option value=""1"">", oSite.LastPage)
        Dim hshFields As Hashtable = oSite.FormFields()
        ' A browser leaves an unticked box out of the post, so removing cboxPublish unticks
        ' Publish.
        hshFields.Remove("cboxPublish")
        hshFields("hdnMemlist") = "1,2"
        oSite.Post(oSite.LastURL, hshFields)
        ' Moving field7 to last year puts the end date in the past.
        CreateItem(oSite, "modules/hotnews/manage_news.aspx", strEnded, "1", New Hashtable From {{"field7", (Year(Now) - 1).ToString}})
        Dim strNews As String = oSite.GetPage("HotNews.aspx?recordtypeid=1")
        Assert.DoesNotContain(strHidden, strNews)
        Assert.DoesNotContain(strEnded, strNews)
    End Sub

    <Fact>
    Public Sub EventShowsOnItsDayInTheCalendarAndIsFoundByItsSearch()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("E")
        Dim intID As Integer = CreateItem(oSite, "modules/events/manage_events.aspx", strTitle, "1")
        ' the owner is saved as the record type id
        Dim oEvent As New EventDetails With {.EventID = intID}
        Assert.True(oEvent.GetEvent())
        Assert.Equal(1, oEvent.RecordTypeID)
        Dim strCalendar As String = oSite.GetPage("IxvadorCalendar.aspx?recordtypeid=1")
        ' The match cuts the calendar from today's day link to the end of its table, so the event
        ' must sit in today's cell; the leading > stops day 4 from matching 14, and Singleline
        ' lets the dot cross lines.
        Dim strDay As String = Regex.Match(strCalendar, ">" & Day(Now) & "</a>.*?</table>", RegexOptions.Singleline).Value
        Assert.Contains("cmdViewEvent(" & intID & ");", strDay)
        Assert.Contains(MonthName(Month(Now)) & " " & Year(Now), strCalendar)
        Assert.DoesNotContain(strTitle, oSite.GetPage("IxvadorCalendar.aspx?recordtypeid=2"))
        oSite.GetPage("IxvadorCalendar.aspx?recordtypeid=1")
        oSite.PostBack(New Hashtable From {{"CalendarModule1$txtKeyWords", strTitle}, {"CalendarModule1$chkNewsCat_1", "on"}, {"CalendarModule1$btnSearch", "Search"}})
        ' The search results call cmdViewEvent with a quoted ID, which shows only after HTML
        ' decoding.
        Assert.Contains("cmdViewEvent('" & intID & "')", Net.WebUtility.HtmlDecode(oSite.LastPage))
        Assert.Contains(strTitle, oSite.LastPage)
        ' another category finds nothing
        oSite.GetPage("IxvadorCalendar.aspx?recordtypeid=1")
        oSite.PostBack(New Hashtable From {{"CalendarModule1$txtKeyWords", strTitle}, {"CalendarModule1$chkNewsCat_2", "on"}, {"CalendarModule1$btnSearch", "Search"}})
        Assert.DoesNotContain("cmdViewEvent('" & intID & "')", Net.WebUtility.HtmlDecode(oSite.LastPage))
    End Sub

    <Fact>
    Public Sub NavigationBarCalendarShowsTheEventsOfEveryRecordType()
        Dim oSite As Site = Site.SignedOn()
        Dim intID As Integer = CreateItem(oSite, "modules/events/manage_events.aspx", Unique("E"), "2")
        ' The calendar URL is taken from the navigation bar's cmdNavigate call, and that calendar
        ' must list an event published to type 2.
        Dim strCalendar As String = Regex.Match(oSite.GetPage("navbar.aspx"), "cmdNavigate\('(IxvadorCalendar[^']*)'\)").Groups(1).Value
        Assert.Contains("cmdViewEvent(" & intID & ");", oSite.GetPage(strCalendar))
    End Sub

    <Fact>
    Public Sub CalendarMovesToTheNextAndPreviousMonth()
        Dim oSite As Site = Site.SignedOn()
        Dim datNext As Date = Now.AddMonths(1)
        oSite.GetPage("IxvadorCalendar.aspx?recordtypeid=1")
        oSite.PostBack(New Hashtable From {{"hdnMonthDir", "1"}})
        Assert.Contains(MonthName(Month(datNext)) & " " & Year(datNext), oSite.LastPage)
        ' Each post moves one month from the page the last post returned, so after +1 and then -1
        ' the page is back on the current month.
        oSite.PostBack(New Hashtable From {{"hdnMonthDir", "-1"}})
        Assert.Contains(MonthName(Month(Now)) & " " & Year(Now), oSite.LastPage)
    End Sub

    ' A title under its letter and not under another, then gone after the list's delete
    Private Shared Sub CheckLetterListAndDelete(ByVal oSite As Site, ByVal strList As String, ByVal strKey As String, ByVal intID As Integer, ByVal strTitle As String)
        ' alpha is the letter's place in the alphabet, so Asc("Q") - 64 gives 17; the title must
        ' be absent under alpha 1, listed under 27, and gone from 27 after the delete request.
        Assert.Contains(strTitle, oSite.GetPage(strList & "?alpha=" & (Asc(strTitle(0)) - 64)))
        Assert.Contains("cmdSelect(this, '" & intID & "', '" & strTitle & "');", Net.WebUtility.HtmlDecode(oSite.LastPage))
        Assert.DoesNotContain(strTitle, oSite.GetPage(strList & "?alpha=1"))
        Assert.Contains(strTitle, oSite.GetPage(strList & "?alpha=27"))
        Assert.DoesNotContain(strTitle, oSite.GetPage(strList & "?alpha=27&del=1&" & strKey & "=" & intID))
    End Sub

    <Fact>
    Public Sub ArticleListByLetterAndDelete()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("Q")
        CheckLetterListAndDelete(oSite, "modules/helpdesk_kb/list.aspx", "articleid", CreateArticle(oSite, strTitle, "x"), strTitle)
    End Sub

    <Fact>
    Public Sub NewsListByLetterAndDelete()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("R")
        CheckLetterListAndDelete(oSite, "modules/hotnews/news_list.aspx", "newsid", CreateItem(oSite, "modules/hotnews/manage_news.aspx", strTitle, "1"), strTitle)
    End Sub

    <Fact>
    Public Sub EventListByLetterAndDelete()
        Dim oSite As Site = Site.SignedOn()
        Dim strTitle As String = Unique("S")
        CheckLetterListAndDelete(oSite, "modules/events/events_list.aspx", "eventid", CreateItem(oSite, "modules/events/manage_events.aspx", strTitle, "1"), strTitle)
    End Sub

End Class
