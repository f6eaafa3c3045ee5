' Drives the web site as a signed-on user through Site's page loads and form posts. It checks each
' outcome both in the returned HTML and directly in the database with Query and SqlHelper. Records
' are first created through the site's own classes (HazardDetails, OHSContacts, MailDetails,
' AuditLog) using the shared DSN, and then pages are opened on them. NewHazard and NewAction give
' each test fresh rows, and AuditRows selects a hazard action's audit entries by code, so a test
' can count what each save wrote. Every PostBack follows the page whose form it submits.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.ApplicationBlocks.Data
Imports IxneNix

' Corrective actions, the audit trail, attachments and filed mail, through the running site.
Public Class ActionAttachmentTests

    ''' <summary>
    ''' Passed to each site class through ConnectionString, and also used by the direct queries that
    ''' check what the pages wrote.
    ''' </summary>
    Private Shared ReadOnly strDSN As String = System.Configuration.ConfigurationManager.AppSettings("DSN")


    ''' <summary>
    ''' Rows(0) throws if no contact has the username admin, and that fails every test that calls
    ''' this.
    ''' </summary>
    Private Shared Function AdminID() As Integer
        Return CInt(Query("SELECT RecNum FROM tbl_Contacts WHERE Username = 'admin'").Rows(0)(0))
    End Function

    ' A hazard logged by admin, saved as the hazard page saves one
    Private Shared Function NewHazard() As Integer
        Dim oTools As New SystemTools With {.ConnectionString = strDSN}
        Dim oHazard As New HazardDetails With {.ConnectionString = strDSN, .SiteID = 1, .LoggedByID = AdminID(), .StatusID = 1, _
            .Description = "Hazard " & Guid.NewGuid().ToString("N"), .HazardContacts = New Collection}
        ' The hazard gets its number from Get_NewHazard before it is saved. The GUID in the
        ' description keeps hazards from different runs apart.
        oHazard.HazardID = oTools.Get_NewHazard()
        oHazard.SetHazardDetails()
        Return oHazard.HazardID
    End Function

    ' Opens a new action on the hazard, saves it with the given fields and returns its number
    Private Shared Function NewAction(ByVal oSite As Site, ByVal intHazardID As Integer, ByVal hshFields As Hashtable) As Integer
        oSite.GetPage("manage_action_rich.aspx?parentid=" & intHazardID & "&parenttypeid=1")
        ' The page assigns the action's number as soon as it opens, so the number is read from the
        ' hidden field first, and the post that follows saves under it.
        Dim intActionID As Integer = CInt(oSite.FormFields()("txtRecordActionID"))
        oSite.PostBack(hshFields)
        Return intActionID
    End Function

    ''' <summary>
    ''' Parent type 1 is a hazard throughout these tests. The last filter picks entries by code: the
    ''' tests count 50 as field-change rows and 74 as notification rows.
    ''' </summary>
    Private Shared Function AuditRows(ByVal intHazardID As Integer, ByVal intActionID As Integer, ByVal intCode As Integer) As DataTable
        Return Query("SELECT * FROM tbl_RecordAudit WHERE ParentID = @P AND ParentTypeID = 1 AND LinkID = @L AND ActionID = @C", _
            New SqlParameter("@P", intHazardID), New SqlParameter("@L", intActionID), New SqlParameter("@C", intCode))
    End Function

    <Fact>
    Public Sub ActionIsSavedOnAHazardAndListed()
        ' A user added as the contact pages add one: its RecNum is not its CID
        Dim strUsername As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The random 12-character username keeps reruns from clashing on Username.
        Dim oUser As New OHSContacts With {.SiteID = 1, .Username = strUsername, .Password = "pw", .FirstName = "Rita", .Surname = strUsername, _
            .IsUser = True, .LogonStatus = True, .Status = True}
        oUser.Set_ContactDetails()
        Dim oSite As Site = Site.SignedOn(strUsername, "pw")
        Dim intHazardID As Integer = NewHazard()
        Dim intActionID As Integer = NewAction(oSite, intHazardID, New Hashtable From {{"txtTitle", "Fence the pit"}, _
            {"txtDueDate", "12/30/2030"}, {"txtTrigger1", "12/31/2030 10:30"}, {"txtRecipients1", "boss@example.com"}, _
            {"txtTrigger5", "01/15/2031"}, {"txtFirstName", "Ann"}, {"txtLastName", "Lee"}})

        ' the hazard's actions are listed to those who may open the hazard
        oSite.GetPage("actions.aspx?parentid=" & intHazardID & "&parenttypeid=1")
        ' Until the user has a tbl_HazardACL row, the list redirects to denied.aspx. The INSERT
        ' then grants access by the user's RecNum, looked up by username, which is why RecNum and
        ' CID must not be confused.
        Assert.EndsWith("/denied.aspx", oSite.LastURL)
        SqlHelper.ExecuteNonQuery(strDSN, CommandType.Text, "INSERT INTO tbl_HazardACL (HazardID, SiteID, RecNum) SELECT @ID, 1, RecNum FROM tbl_Contacts WHERE Username = @Username", _
            New SqlParameter("@ID", intHazardID), New SqlParameter("@Username", strUsername))
        Dim strList As String = Net.WebUtility.HtmlDecode(oSite.GetPage("actions.aspx?parentid=" & intHazardID & "&parenttypeid=1"))
        ' The page is decoded first so that the quotes inside the onclick script match.
        Assert.Contains("cmdRecordClick(this, '" & intActionID & "');", strList)
        Assert.Contains("Fence the pit", strList)
        Assert.Contains("Ann Lee", strList)
        ' The date-only due date comes back as month/day/year with a midnight time and AM/PM, the
        ' same format the trigger fields show below.
        Assert.Matches("id=""[^""]*datedue[^""]*"">12/30/2030 12:00:00 AM<", strList)

        oSite.GetPage("manage_action_rich.aspx?parentid=" & intHazardID & "&parenttypeid=1&recordactionid=" & intActionID)
        Dim hshFields As Hashtable = oSite.FormFields()
        Assert.Equal("Fence the pit", hshFields("txtTitle"))
        ' A trigger keeps its time of day, and a date-only trigger gets 12:00:00 AM. txtTrigger2
        ' was never posted, and "" & turns its missing value into "".
        Assert.Equal("12/31/2030 10:30:00 AM", hshFields("txtTrigger1"))
        Assert.Equal("boss@example.com", hshFields("txtRecipients1"))
        Assert.Equal("01/15/2031 12:00:00 AM", hshFields("txtTrigger5"))
        Assert.Equal("", "" & hshFields("txtTrigger2"))
        ' Logged by names the user who saved it, whose RecNum the action holds
        Assert.Contains("id=""lblLoggedBy"">Rita " & strUsername & "<", oSite.LastPage)
        ' No notification unless it is ticked
        Assert.Equal(0, AuditRows(intHazardID, intActionID, 74).Rows.Count)
    End Sub

    <Fact>
    Public Sub ActionNotificationIsQueuedWithTheRecordAndActionTags()
        Dim oSite As Site = Site.SignedOn()
        Dim intHazardID As Integer = NewHazard()
        Dim intActionID As Integer = NewAction(oSite, intHazardID, New Hashtable From {{"txtTitle", "Replace guard"}, _
            {"txtEmail", "ann@example.com"}, {"cboxActionNotification", "on"}})

        Dim tblRows As DataTable = AuditRows(intHazardID, intActionID, 74)
        Assert.Equal(1, tblRows.Rows.Count)
        Dim oRow As DataRow = tblRows.Rows(0)
        ' For hazard 12 and action 5, the subject would contain [Hazard #12] [Action #5].
        Assert.Contains("[Hazard #" & intHazardID & "] [Action #" & intActionID & "]", CStr(oRow("Subject")))
        Assert.Equal("ann@example.com", CStr(oRow("MailTo")))
        Assert.True(CBool(oRow("SendMail")))
        ' The tick is cleared after the save, so saving again queues nothing more
        oSite.PostBack(New Hashtable)
        Assert.Equal(1, AuditRows(intHazardID, intActionID, 74).Rows.Count)
    End Sub

    <Fact>
    Public Sub AuditTrailShowsTheActionsChangesAndFiltersByMode()
        Dim oSite As Site = Site.SignedOn()
        Dim intHazardID As Integer = NewHazard()
        Dim intActionID As Integer = NewAction(oSite, intHazardID, New Hashtable From {{"txtTitle", "First title"}})
        ' A new action writes no change rows; editing it writes one per changed field
        Assert.Equal(0, AuditRows(intHazardID, intActionID, 50).Rows.Count)
        oSite.GetPage("manage_action_rich.aspx?parentid=" & intHazardID & "&parenttypeid=1&recordactionid=" & intActionID)
        oSite.PostBack(New Hashtable From {{"txtTitle", "Second title"}})
        ' Changing only the title writes exactly one change row.
        Assert.Equal(1, AuditRows(intHazardID, intActionID, 50).Rows.Count)
        Dim oAuditLog As New AuditLog With {.ConnectionString = strDSN}
        ' Two entries with codes 112 and 113 are added directly. The pages below show that almode
        ' 1 keeps the 113 line and hides the change and 112 rows, while almode 2 keeps the 112
        ' line and hides the 113 one.
        oAuditLog.Update_AuditLog(intHazardID, 1, intActionID, 1, 112, AdminID(), "A comment line", "", "", "", "", "", "", "", 0, 0, 0, 0)
        oAuditLog.Update_AuditLog(intHazardID, 1, intActionID, 1, 113, AdminID(), "A log line", "", "", "", "", "", "", "", 0, 0, 0, 0)

        Dim strURL As String = "action_log.aspx?parentid=" & intHazardID & "&parenttypeid=1&linkid=" & intActionID
        Dim strPage As String = oSite.GetPage(strURL)
        Assert.Contains("First title<br><br>to<br><br>Second title", strPage)
        Assert.Contains("A comment line", strPage) : Assert.Contains("A log line", strPage)
        strPage = oSite.GetPage(strURL & "&almode=1")
        Assert.DoesNotContain("Second title", strPage) : Assert.DoesNotContain("A comment line", strPage) : Assert.Contains("A log line", strPage)
        strPage = oSite.GetPage(strURL & "&almode=2")
        Assert.DoesNotContain("A log line", strPage) : Assert.Contains("A comment line", strPage)
        ' Another action's trail does not show them
        Assert.DoesNotContain("A comment line", oSite.GetPage("action_log.aspx?parentid=" & intHazardID & "&parenttypeid=1&linkid=" & intActionID + 1))

        ' Opening the change row shows it and marks it read
        Dim intCount As Integer = CInt(AuditRows(intHazardID, intActionID, 50).Rows(0)("ActionCount"))
        ' The change row's ActionCount is its key: the list passes it to cmdRecordClick, and
        ' audit_details.aspx opens the entry by it.
        Assert.Contains("cmdRecordClick(this, '" & intCount & "');", Net.WebUtility.HtmlDecode(oSite.GetPage(strURL)))
        Assert.Contains("Second title", oSite.GetPage("audit_details.aspx?actioncount=" & intCount))
        ' Viewing the entry cleared IsUnRead.
        Assert.False(CBool(AuditRows(intHazardID, intActionID, 50).Rows(0)("IsUnRead")))
    End Sub

    ' Uploads a file through AttachmentMgr as a pending attachment of the update its query names
    Private Shared Sub Upload(ByVal oSite As Site, ByVal strQuery As String, ByVal strName As String, ByVal bytFile() As Byte)
        ' Loading AttachmentMgr first supplies its form fields, and posting to LastURL keeps
        ' whatever address the page ended on after any redirect.
        oSite.GetPage("AttachmentMgr.aspx?" & strQuery)
        oSite.PostFile(oSite.LastURL, oSite.FormFields(), "txtFilename", strName, bytFile)
    End Sub

    Private Shared Function Link(ByVal strPage As String, ByVal strName As String) As String
        ' Takes the href of the first anchor whose text is exactly strName, and decodes it so the
        ' URL can be fetched.
        Return Net.WebUtility.HtmlDecode(Regex.Match(strPage, "href=""([^""]*)""[^>]*>" & Regex.Escape(strName) & "<").Groups(1).Value)
    End Function

    <Fact>
    Public Sub AttachmentIsUploadedListedDownloadedAndDeleted()
        Dim oSite As Site = Site.SignedOn()
        Dim intHazardID As Integer = NewHazard()
        Dim strGUID As String = Guid.NewGuid().ToString()
        Dim strQuery As String = "recordid=" & intHazardID & "&recordtypeid=1&UpdateGuid=" & strGUID
        Dim bytFile(1023) As Byte
        ' Each byte is (i * 7) mod 256, for example i = 40 gives 280 mod 256 = 24. Because 7 and
        ' 256 share no factor, every 256 bytes run through all values once, so the 1024-byte file
        ' holds each value four times, and any byte altered or dropped on the way fails the
        ' download comparison.
        For i As Integer = 0 To 1023 : bytFile(i) = CByte((i * 7) Mod 256) : Next
        Upload(oSite, strQuery, "report.bin", bytFile)
        Upload(oSite, strQuery, "draft.bin", New Byte() {1, 2, 3})
        ' The TRIM reference TR-42 becomes a third pending entry alongside the two files.
        oSite.PostBack(New Hashtable From {{"chkTrimRef", "on"}, {"txtTrimRef", "TR-42"}})

        ' The pending list: the link of an uncommitted file is refused, the TRIM reference links to the store
        Dim strURL As String = "attachments.aspx?updateguid=" & strGUID & "&recordid=" & intHazardID & "&recordtypeid=1"
        ' Before the commit, the file's own link answers Access denied.
        Assert.Contains("Access denied", oSite.GetPage(Link(oSite.GetPage(strURL), "report.bin")))
        Dim strList As String = oSite.GetPage(strURL)
        Assert.Contains("draft.bin", strList)
        Assert.Equal("http://127.0.0.1:8080/trim/TR-42", Link(strList, "TR-42"))
        ' Delete the draft from the pending list (by GUID and sequence number)
        oSite.PostBack(New Hashtable From {{"actioncount", "0"}, {"seqnum", "2"}})
        Assert.DoesNotContain("draft.bin", oSite.LastPage)
        Assert.Contains("report.bin", oSite.LastPage)

        ' Saving the update commits them to its audit entry
        Dim oAuditLog As New AuditLog With {.ConnectionString = strDSN}
        Dim intActionCount As Integer = oAuditLog.Update_AuditLog(intHazardID, 1, 0, 1, 113, AdminID(), "Update", "", "", "", "", "", "", "", 0, 0, 0, 0)
        ' Three entries were added and one was deleted, so 2 are committed: report.bin and the
        ' TR-42 reference. Update_AuditLog returns the new entry's ActionCount, which ties them to
        ' it.
        Assert.Equal(2, oAuditLog.CommitAttachments(strGUID, intActionCount))

        strList = oSite.GetPage("attachments.aspx?recordid=" & intHazardID & "&recordtypeid=1")
        Assert.Equal("getattachment.aspx?siteid=1&actioncount=" & intActionCount & "&seqnum=1", Link(strList, "report.bin"))
        Assert.Equal(bytFile, oSite.GetBytes(Link(strList, "report.bin")))
        ' Delete it from the record's list (by record, audit entry and sequence number)
        oSite.PostBack(New Hashtable From {{"actioncount", CStr(intActionCount)}, {"seqnum", "1"}})
        Assert.DoesNotContain("report.bin", oSite.LastPage)
        Assert.Contains("TR-42", oSite.LastPage)
        ' Deleting report.bin leaves only the TR-42 entry under that audit entry.
        Assert.Equal(1, Query("SELECT * FROM tbl_RecordAuditAttach WHERE ActionCount = @A", New SqlParameter("@A", intActionCount)).Rows.Count)
    End Sub

    <Fact>
    Public Sub FiledMailOpensWithItsAttachmentAndIsMarkedRead()
        Dim oSite As Site = Site.SignedOn()
        Dim oTools As New SystemTools With {.ConnectionString = strDSN}
        ' IsUnread starts at 1 so that the final check can see opening the page clear it.
        Dim oMail As New MailDetails With {.ConnectionString = strDSN, .MailID = oTools.Get_NewMail(), .SiteID = 1, .IsUnread = 1, _
            .MailFrom = "ann@example.com", .MailTo = "safety@example.com", .MailCc = "cc@example.com", .MailBcc = "bcc@example.com", _
            .Subject = "Loose rail", .Body = "The rail on level 2 is loose."}
        Assert.True(oMail.Set_Details())
        ' Its attachment is filed as MelleRio files one: under an audit entry of parent type 0
        Dim strGUID As String = Guid.NewGuid().ToString()
        ' The upload uses record type 0 and the mail's number, the same pair the audit entry is
        ' given on the next lines.
        Upload(oSite, "recordid=" & oMail.MailID & "&recordtypeid=0&UpdateGuid=" & strGUID, "rail.txt", Text.Encoding.ASCII.GetBytes("photo"))
        Dim oAuditLog As New AuditLog With {.ConnectionString = strDSN}
        oAuditLog.CommitAttachments(strGUID, oAuditLog.Update_AuditLog(oMail.MailID, 0, 0, 1, 114, AdminID(), "New mail", "", "", "", "", "", "", "", 0, 0, 0, 1))

        Dim strPage As String = oSite.GetPage("email_details.aspx?mailid=" & oMail.MailID)
        Assert.Contains("Mail #" & oMail.MailID, strPage)
        For Each strAddress As String In New String() {"ann@example.com", "safety@example.com", "cc@example.com", "bcc@example.com", "The rail on level 2 is loose."}
            Assert.Contains(strAddress, strPage)
        Next
        ' Takes the first getattachment link on the page, since the mail has only one attachment.
        Dim strLink As String = Regex.Match(strPage, "href=""(getattachment\.aspx[^""]*)""").Groups(1).Value
        Assert.Equal("photo", Text.Encoding.ASCII.GetString(oSite.GetBytes(Net.WebUtility.HtmlDecode(strLink))))
        Dim oRead As New MailDetails With {.ConnectionString = strDSN}
        Assert.True(oRead.Get_Details(oMail.MailID))
        ' Opening email_details.aspx set IsUnread to 0.
        Assert.Equal(0, oRead.IsUnread)
    End Sub

End Class
