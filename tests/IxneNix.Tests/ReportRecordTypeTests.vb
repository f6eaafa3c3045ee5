' Exercises report management, the reporting dashboard, record type editing and update templates
' through the running site, as a signed-on user would. Hazards go straight into tbl_Hazards under
' a unique description, and Template builds a report whose query counts only those hazards.
' CreateReport or RunReport then posts the template through the pages. Rows scrapes the first
' result table out of the returned HTML, so the tests compare cell text, not markup. Database
' state is checked directly with Scalar, and names from Unique keep each test's rows apart.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.ApplicationBlocks.Data
Imports IxneNix

' Reports and the reporting dashboard, record types and update templates through the running site.
Public Class ReportRecordTypeTests

    ''' <summary>
    ''' Read once from the config file and handed to every data class and insert below.
    ''' </summary>
    Private Shared ReadOnly DSN As String = System.Configuration.ConfigurationManager.AppSettings("DSN")


    ' A name starting with strLetter and a word found nowhere else
    Private Shared Function Unique(ByVal strLetter As String) As String
        ' Unique("H") gives "Hr" followed by ten characters from 0-9 and a-f; no quote can appear,
        ' so the value can be spliced into quoted SQL literals without breaking them.
        Return strLetter & "r" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ' Hazards of a type on a date, as a hazard page would have saved them; the report below counts them
    Private Shared Sub AddHazard(ByVal strTag As String, ByVal intTypeID As Integer, ByVal strDate As String)
        Dim oSystemTools As New SystemTools With {.ConnectionString = DSN}
        ' The ID comes from Get_NewHazard; SiteID 1 and StatusID 2 are fixed, and SQL Server
        ' converts the date string.
        SqlHelper.ExecuteNonQuery(DSN, CommandType.Text, "INSERT INTO tbl_Hazards (HazardID, SiteID, DateEntered, Description, HazardDate, HazardTypeID, StatusID) VALUES (@ID, 1, GETDATE(), @Description, @Date, @TypeID, 2)",
            New SqlClient.SqlParameter("@ID", oSystemTools.Get_NewHazard()), New SqlClient.SqlParameter("@Description", strTag),
            New SqlClient.SqlParameter("@Date", strDate), New SqlClient.SqlParameter("@TypeID", intTypeID))
    End Sub

    ' A template counting the hazards described strTag by type over the chosen dates, with a total
    Private Shared Function Template(ByVal strTag As String) As String
        ' The description filter limits the count to this test's hazards. [STARTDATE1] and
        ' [ENDDATE1] take the posted dashboard dates, as runs over different ranges show. Totals
        ' plus total="true" on the count column add a last row whose first cell is empty.
        Return "<SystemReport><ReportTitle>Hazards by type</ReportTitle><Report><Title>Hazards " & strTag & "</Title>" &
            "<Query>SELECT HazardTypeID, COUNT(HazardID) AS Num FROM tbl_Hazards WHERE Description = '" & strTag & "' AND HazardDate BETWEEN '[STARTDATE1]' AND '[ENDDATE1]' GROUP BY HazardTypeID ORDER BY HazardTypeID</Query>" &
            "<Totals>true</Totals><Columns><Column id=""1"">Type</Column><Column id=""2"" total=""true"">Hazards</Column></Columns></Report></SystemReport>"
    End Function

    ' Saves a new report through manage_report as its OK button posts it; returns its ReportID
    Private Shared Function CreateReport(ByVal oSite As Site, ByVal strName As String, ByVal strTemplate As String) As Integer
        ' The page is loaded first so PostBack can send its form back with these fields set.
        oSite.GetPage("manage_report.aspx")
        oSite.PostBack(New Hashtable From {{"txtReportName", strName}, {"txtDescription", "Hazard counts"}, {"txtReport", strTemplate}, {"lstType", "2"}, {"cboxStatus", "on"}})
        ' A successful save answers with script that closes the window; any other answer fails
        ' here, before the ID lookup.
        Assert.Contains("top.window.close()", oSite.LastPage)
        Return CInt(Scalar("SELECT ReportID FROM tbl_Reports WHERE ReportName = '" & strName & "'"))
    End Function

    ' Runs a template in the dashboard over a date range as its Run (or Print) button posts it
    Private Shared Function RunReport(ByVal oSite As Site, ByVal strTemplate As String, ByVal strStart As String, ByVal strEnd As String, Optional ByVal hshChanges As Hashtable = Nothing) As String
        oSite.GetPage("reporting-dashboard.aspx")
        ' Defaults for a plain run, with txtPrint "0"; any key in hshChanges replaces or adds to
        ' them, e.g. txtPrint "1" for Print.
        Dim hshFields As New Hashtable From {{"txtReport", strTemplate}, {"startDate", strStart}, {"endDate", strEnd}, {"txtPrint", "0"}}
        If Not hshChanges Is Nothing Then
            For Each strKey As String In hshChanges.Keys
                hshFields(strKey) = hshChanges(strKey)
            Next
        End If
        ' Returns the response page, which the tests read back through LastPage.
        Return oSite.PostBack(hshFields)
    End Function

    ' The cells of the rows of a result table, header row first
    Private Shared Function Rows(ByVal strPage As String) As List(Of String())
        Dim lstRows As New List(Of String())
        ' Lazy match from the table whose tag holds tblResults_1_0 to the first </table> after it;
        ' with no such table the string is empty and the list has no rows.
        Dim strTable As String = Regex.Match(strPage, "<table[^>]*tblResults_1_0.*?</table>", RegexOptions.Singleline).Value
        For Each oRow As Match In Regex.Matches(strTable, "<tr.*?</tr>", RegexOptions.Singleline)
            ' Header cells are matched as td too, which is why the header row comes back first;
            ' cell text is trimmed but not HTML-decoded.
            lstRows.Add((From oCell As Match In Regex.Matches(oRow.Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline) Select oCell.Groups(1).Value.Trim()).ToArray())
        Next
        Return lstRows
    End Function

    <Fact>
    Public Sub ReportSavedThroughManageReportIsListedAndRunsOverADateRange()
        Dim oSite As Site = Site.SignedOn()
        Dim strTag As String = Unique("H")
        ' Two hazards of type 2 in one month and one of type 3 in the next.
        AddHazard(strTag, 2, "2021-03-10")
        AddHazard(strTag, 2, "2021-03-20")
        AddHazard(strTag, 3, "2021-04-05")
        Dim strName As String = Unique("Q")
        Dim intID As Integer = CreateReport(oSite, strName, Template(strTag))
        Dim strList As String = Net.WebUtility.HtmlDecode(oSite.GetPage("report_list.aspx?dmode=1&alpha=17"))
        Assert.Contains(strName, strList)
        Assert.Contains("cmdSelect(this, '" & intID & "', '" & strName & "')", strList)

        ' Runs the stored copy of the template, so the saved text is what gets tested, not only
        ' the local string.
        RunReport(oSite, CStr(Scalar("SELECT Report FROM tbl_Reports WHERE ReportID = " & intID)), "2021-03-01", "2021-03-31")
        Dim lstRows As List(Of String()) = Rows(oSite.LastPage)
        Assert.Equal({"Type", "Hazards"}, lstRows(0))
        ' Over the first month only: type 2 with two hazards, then the total row with an empty
        ' type and 2.
        Assert.Equal({"2", "2"}, lstRows(1))
        Assert.Equal({"", "2"}, lstRows(2))
        ' Over both months a type 3 row with one hazard appears, giving four rows: header, type 2,
        ' type 3 and a total of 3.
        RunReport(oSite, Template(strTag), "2021-03-01", "2021-04-30")
        lstRows = Rows(oSite.LastPage)
        Assert.Equal(4, lstRows.Count)
        Assert.Equal({"3", "1"}, lstRows(2))
        Assert.Equal({"", "3"}, lstRows(3))

        ' a user who runs reports but is no administrator runs the stored templates only
        Dim strUsername As String = Unique("u")
        ' A plain user with CanRunReports set and no administrator flag.
        Dim oUser As New OHSContacts With {.SiteID = 1, .Username = strUsername, .Password = "pw", .FirstName = "Rex", .Surname = strUsername, _
            .IsUser = True, .LogonStatus = True, .Status = True, .CanRunReports = True}
        oUser.Set_ContactDetails()
        Dim oReporter As Site = Site.SignedOn(strUsername, "pw")
        RunReport(oReporter, CStr(Scalar("SELECT Report FROM tbl_Reports WHERE ReportID = " & intID)), "2021-03-01", "2021-03-31")
        Assert.Equal({"2", "2"}, Rows(oReporter.LastPage)(1))
        ' Appending "x" yields a template that matches no stored report, and this user is refused
        ' it.
        RunReport(oReporter, Template(strTag & "x"), "2021-03-01", "2021-03-31")
        Assert.Contains("Invalid Report", oReporter.LastPage)
    End Sub

    <Fact>
    Public Sub Report1ServiceReturnsTheReportTemplate()
        Dim oSite As Site = Site.SignedOn()
        Dim strName As String = Unique("Q")
        ' "x & y" puts an ampersand in the template, so the strings match only if escaping in the
        ' service's XML round-trips through XmlDocument.
        Dim intID As Integer = CreateReport(oSite, strName, Template("x & y"))
        Dim oDoc As New XmlDocument
        ' Posts intReportID as a form field to the web method and parses the XML answer.
        oDoc.LoadXml(oSite.Post("report1.asmx/GetReportByID", New Hashtable From {{"intReportID", intID.ToString}}))
        Assert.Equal(strName, oDoc.GetElementsByTagName("ReportName")(0).InnerText)
        Assert.Equal(Template("x & y"), oDoc.GetElementsByTagName("Report")(0).InnerText)
    End Sub

    <Fact>
    Public Sub DashboardExportsTheReportToWordWithoutItsForm()
        Dim oSite As Site = Site.SignedOn()
        Dim strTag As String = Unique("H")
        AddHazard(strTag, 4, "2022-06-15")
        ' txtPrint "1" with the rbExport2 choice asks for the Word export.
        RunReport(oSite, Template(strTag), "2022-06-01", "2022-06-30", New Hashtable From {{"txtPrint", "1"}, {"rbExport", "rbExport2"}})
        ' The export still holds the result table, but the page's form and view state are gone.
        Assert.Equal({"4", "1"}, Rows(oSite.LastPage)(1))
        Assert.DoesNotContain("<form", oSite.LastPage)
        Assert.DoesNotContain("__VIEWSTATE", oSite.LastPage)
    End Sub

    <Fact>
    Public Sub DashboardRefusesATemplateThatChangesData()
        Dim oSite As Site = Site.SignedOn()
        Dim strName As String = Unique("Q")
        Dim intID As Integer = CreateReport(oSite, strName, Template("z"))
        ' A SELECT followed by a DELETE; the row count below proves the DELETE never ran.
        RunReport(oSite, "<SystemReport><Report><Title>t</Title><Query>SELECT 1; DELETE FROM tbl_Reports WHERE ReportID = " & intID & "</Query></Report></SystemReport>", "2021-01-01", "2021-12-31")
        Assert.Contains("Invalid Report", oSite.LastPage)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_Reports WHERE ReportID = " & intID)))
        ' the parameters query is checked as well
        RunReport(oSite, "<SystemReport><ParametersQuery>DELETE FROM tbl_Reports WHERE ReportID = " & intID & "</ParametersQuery><Report><Title>t</Title><Query>SELECT 1</Query></Report></SystemReport>", "2021-01-01", "2021-12-31")
        Assert.Contains("Invalid Report", oSite.LastPage)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tbl_Reports WHERE ReportID = " & intID)))
        ' a column named LastUpdated is no UPDATE, and a value is shown as text
        RunReport(oSite, "<SystemReport><Report><Title>t</Title><Query><![CDATA[SELECT LastUpdated, '<b>bold</b>' AS Name FROM tbl_Reports WHERE ReportID = " & intID & "]]></Query></Report></SystemReport>", "2021-01-01", "2021-12-31")
        Assert.Contains("&lt;b&gt;bold&lt;/b&gt;", oSite.LastPage)
    End Sub

    <Fact>
    Public Sub DashboardChartsANullCellAsEmpty()
        Dim oSite As Site = Site.SignedOn()
        RunReport(oSite, "<SystemReport><ReportTitle>Chart</ReportTitle><Report><Title>Types</Title><Query>SELECT 'A' AS Name, 4 AS Num UNION ALL SELECT 'B', NULL</Query>" &
            "<ChartData xcol=""1"" ycol=""2"">true</ChartData></Report></SystemReport>", "2021-01-01", "2021-12-31")
        ' After decoding &amp;, the chart URL lists x values A and B and y values 4 and an empty
        ' entry for the NULL.
        Assert.Contains("xValues=A|B&yValues=4|&", Net.WebUtility.HtmlDecode(oSite.LastPage))
    End Sub

    <Fact>
    Public Sub DashboardShowsTheRowsOfEveryAggregateQuery()
        Dim oSite As Site = Site.SignedOn()
        ' Two queries under AggregateQuery; their rows land in one table, in order.
        RunReport(oSite, "<SystemReport><Report><Title>Counts</Title><AggregateQuery><Query>SELECT 'Open' AS Name, 2 AS Num</Query><Query>SELECT 'Closed' AS Name, 3 AS Num</Query></AggregateQuery></Report></SystemReport>", "2021-01-01", "2021-12-31")
        Assert.Equal({"Open", "2"}, Rows(oSite.LastPage)(1))
        Assert.Equal({"Closed", "3"}, Rows(oSite.LastPage)(2))
    End Sub

    <Fact>
    Public Sub DashboardDateRangeOffersTheCurrentYear()
        Dim oSite As Site = Site.SignedOn()
        oSite.GetPage("reporting-dashboard.aspx")
        ' field7 must hold the current year by the test machine's clock, so site and test must
        ' agree on the year.
        Assert.Equal(Year(Now).ToString, oSite.FormFields()("field7"))
    End Sub

    <Fact>
    Public Sub AdministratorDeletesAReportFromTheList()
        Dim oSite As Site = Site.SignedOn()
        Dim strName As String = Unique("Q")
        Dim intID As Integer = CreateReport(oSite, strName, Template("z"))
        ' The list request with del=1 deletes the report and returns the list without it.
        Assert.DoesNotContain(strName, oSite.GetPage("report_list.aspx?alpha=17&del=1&reportid=" & intID))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_Reports WHERE ReportID = " & intID)))
    End Sub

    <Fact>
    Public Sub RecordTypeEditorSavesANewTypeAndReadsBackItsEdits()
        Dim oSite As Site = Site.SignedOn()
        Dim strName As String = Unique("N")
        oSite.GetPage("manage_recordtype.aspx?recordtypeid=0")
        ' Label and minutes for slot 1 with its absolute box ticked, an alert level 2 of 60 with
        ' its colour, and a start hour.
        oSite.PostBack(New Hashtable From {{"txtRecordType", strName}, {"txtPrimaryAdd", "nearmiss@localhost"}, {"txtDisplayLabel1", "Urgent"},
            {"txtNumMins1", "120"}, {"cboxAbsolute1", "on"}, {"lstAlert2", "60"}, {"txtAlert2Colour", "FF9999"}, {"lstStartHour", "8"}})
        Assert.Contains("top.window.close()", oSite.LastPage)
        Dim intID As Integer = CInt(Scalar("SELECT RecordTypeID FROM tbl_RecordTypes WHERE RecordType = '" & strName & "'"))
        ' The alert and its colour are stored in tbl_VisualAlerts under the new type's ID.
        Assert.Equal("FF9999", Scalar("SELECT Alert2Colour FROM tbl_VisualAlerts WHERE Alert2 = 60 AND RecordTypeID = " & intID))

        ' Reloaded so the second PostBack posts the saved type's form, not the new-type form.
        oSite.GetPage("manage_recordtype.aspx?recordtypeid=" & intID)
        Dim hshFields As Hashtable = oSite.FormFields()
        Assert.Equal({"nearmiss@localhost", "120", "8"}, {hshFields("txtPrimaryAdd"), hshFields("txtNumMins1"), hshFields("lstStartHour")})
        ' Only three fields change; the rest keep the values the page just rendered.
        oSite.PostBack(New Hashtable From {{"txtPrimaryAdd", "escalate@localhost"}, {"txtNumMins1", "90"}, {"txtDisplayLabel2", "High"}})
        oSite.GetPage("manage_recordtype.aspx?recordtypeid=" & intID)
        hshFields = oSite.FormFields()
        Assert.Equal({"escalate@localhost", "90", "High", "60", "FF9999"}, {hshFields("txtPrimaryAdd"), hshFields("txtNumMins1"), hshFields("txtDisplayLabel2"), hshFields("lstAlert2"), hshFields("txtAlert2Colour")})
        ' A ticked checkbox appears as a key in the form fields; an unticked one is absent.
        Assert.True(hshFields.ContainsKey("cboxAbsolute1"))
        ' Two due-date rows exist once labels for slots 1 and 2 are saved.
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tbl_RecordTypeDueDates WHERE RecordTypeID = " & intID)))
    End Sub

    <Fact>
    Public Sub RecordTypeEditorSavesAContactSlotSignOffBox()
        Dim oSite As Site = Site.SignedOn()
        ' Record type 2 already exists, so the test flips one checkbox and restores it afterwards.
        oSite.GetPage("manage_recordtype.aspx?recordtypeid=2")
        Dim strURL As String = oSite.LastURL
        Dim hshOriginal As Hashtable = oSite.FormFields()
        ' Presence of the key means the slot 10 sign-off box is ticked; blnWas decides which way
        ' it is flipped.
        Dim blnWas As Boolean = hshOriginal.ContainsKey("cboxSignOff10_5")
        Try
            ' A second copy from FormFields is edited, leaving hshOriginal as read for the
            ' restore.
            Dim hshFields As Hashtable = oSite.FormFields()
            If blnWas Then hshFields.Remove("cboxSignOff10_5") Else hshFields("cboxSignOff10_5") = "on"
            ' Posts every field of the form, so only the one box changes.
            oSite.Post(strURL, hshFields)
            Assert.Contains("top.window.close()", oSite.LastPage)
            Assert.Equal(Not blnWas, CBool(Scalar("SELECT ESignOff FROM tbl_IncidentContactSettings WHERE ContactSlotID = 10")))
            ' the page reads back the changed box, and every other field as it was
            oSite.GetPage(strURL)
            Dim hshAfter As Hashtable = oSite.FormFields()
            Assert.Equal(Not blnWas, hshAfter.ContainsKey("cboxSignOff10_5"))
            For Each strKey As String In hshOriginal.Keys
                ' Keys starting "__" are skipped because the page's hidden state fields change
                ' between renders; key and value are joined so a failure names the field.
                If Not strKey.StartsWith("__") AndAlso strKey <> "cboxSignOff10_5" Then Assert.Equal(strKey & "=" & CStr(hshOriginal(strKey)), strKey & "=" & CStr(hshAfter(strKey)))
            Next
        Finally
            ' Posting the original fields back runs even when an assertion fails, so the shared
            ' record type is left as it was.
            oSite.Post(strURL, hshOriginal)
        End Try
        Assert.Equal(blnWas, CBool(Scalar("SELECT ESignOff FROM tbl_IncidentContactSettings WHERE ContactSlotID = 10")))
    End Sub

    <Fact>
    Public Sub AdministratorDeletesARecordType()
        Dim oSite As Site = Site.SignedOn()
        Dim strName As String = Unique("D")
        oSite.GetPage("manage_recordtype.aspx")
        ' Only the name is posted.
        oSite.PostBack(New Hashtable From {{"txtRecordType", strName}})
        Dim intID As Integer = CInt(Scalar("SELECT RecordTypeID FROM tbl_RecordTypes WHERE RecordType = '" & strName & "'"))
        ' HtmlDecode lets the onclick text, with its quoted ID and name, match as written.
        Assert.Contains("cmdSelect(this, '" & intID & "', '" & strName & "')", Net.WebUtility.HtmlDecode(oSite.GetPage("recordtype_list.aspx")))
        Assert.DoesNotContain(strName, oSite.GetPage("recordtype_list.aspx?del=1&recordtypeid=" & intID))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_RecordTypes WHERE RecordTypeID = " & intID)))
    End Sub

    <Fact>
    Public Sub UpdateTemplateServiceReturnsTheSeededTemplate()
        Dim oSite As Site = Site.SignedOn()
        ' The lowest ID among templates named Acknowledgement, in case there are several.
        Dim intID As Integer = CInt(Scalar("SELECT MIN(TemplateID) FROM tbl_RecordUpdateTemplates WHERE TemplateName = 'Acknowledgement'"))
        Assert.Contains("cmdSelect(this, '" & intID & "', 'Acknowledgement')", Net.WebUtility.HtmlDecode(oSite.GetPage("updatetemplate_list.aspx?alpha=1")))
        Dim oDoc As New XmlDocument
        ' A GET with intTemplateID in the query string; the answer is XML.
        oDoc.LoadXml(oSite.GetPage("updatetemplate.asmx/UpdateTemplate?intTemplateID=" & intID))
        Assert.Equal("Acknowledgement", oDoc.GetElementsByTagName("TemplateName")(0).InnerText)
        ' The subject keeps its [HAZARDID] placeholder unfilled.
        Assert.Equal("We have received your report [HAZARDID]", oDoc.GetElementsByTagName("Subject")(0).InnerText)
        Assert.StartsWith("<p>Thank you", oDoc.GetElementsByTagName("Body")(0).InnerText)
    End Sub

    <Fact>
    Public Sub AdministratorDeletesAnUpdateTemplate()
        Dim oSite As Site = Site.SignedOn()
        Dim oTemplate As New RecordUpdateTemplateDetails With {.ConnectionString = DSN, .TemplateName = Unique("T"), .Subject = "Closed"}
        ' SetTemplateDetails returns the new template's ID.
        Dim intID As Integer = oTemplate.SetTemplateDetails()
        Assert.Contains(oTemplate.TemplateName, oSite.GetPage("updatetemplate_list.aspx?alpha=20"))
        ' del=1 removes the template and returns the list without it.
        Assert.DoesNotContain(oTemplate.TemplateName, oSite.GetPage("updatetemplate_list.aspx?alpha=20&del=1&templateid=" & intID))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tbl_RecordUpdateTemplates WHERE TemplateID = " & intID)))
    End Sub

End Class
