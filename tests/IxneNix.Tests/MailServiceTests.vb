' Runs the two mail services one processing cycle at a time against the site's database and real
' SMTP and POP3 servers, then checks the results in the mailbox and the audit tables. Each test
' creates its records through the site's own classes or pages and runs SendCycle or FileCycle
' once. Collect then pulls the matching messages back and deletes them from the server. Deliver
' and Collect find their servers through Server, which reads the registry settings the services
' read. Every subject or description carries a fresh unique value, so queries and mailbox searches
' match only what the current test made.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports IxneNix
Imports MimeKit

''' <summary>
''' xUnit keeps a collection with DisableParallelization apart from all other collections, so no
''' other test sends or deletes mail while a cycle runs.
''' </summary>
<CollectionDefinition("Mail services", DisableParallelization:=True)>
Public Class MailServicesCollection
End Class

' The mail services through their own classes, one timer cycle at a time, on the site's database and
' the mail servers of run/mail.sh, with the settings run/services.sh config puts in the registry, under
' MONO_IOMAP=all as the services run. The services themselves must be stopped (they would take the
' mail first). Run alone, after the other tests, because a cycle sends or files whatever is waiting.
<Collection("Mail services")>
Public Class MailServiceTests

    ''' <summary>
    ''' Both are read once, when the class is first used; OpenSubKey gives Nothing when the
    ''' configured registry key is absent, and every later GetValue on oSettings then fails.
    ''' </summary>
    Private Shared ReadOnly strDSN As String = System.Configuration.ConfigurationManager.AppSettings("DSN")
    Private Shared ReadOnly oSettings As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(System.Configuration.ConfigurationManager.AppSettings("RegistryKeyName"))


    ''' <summary>
    ''' Queried again on each call; Rows(0) throws when no contact has the username admin, so the
    ''' database must hold that account.
    ''' </summary>
    Private Shared Function Admin() As DataRow
        Return Query("SELECT RecNum, BEmail FROM tbl_Contacts WHERE Username = 'admin'").Rows(0)
    End Function

    Private Shared Function Unique(ByVal strPrefix As String) As String
        ' Guid "N" format gives 32 hex digits without hyphens, and the first ten are kept, so
        ' Unique("Hazard") gives something like "Hazard 3f9a1c0b2e".
        Return strPrefix & " " & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ' An open hazard owned by admin, saved as the hazard page saves one
    Private Shared Function NewHazard(Optional ByVal datDue As Date = Nothing) As Integer
        ' An omitted datDue leaves the VB default Date (Date.MinValue); the hazard starts with an
        ' empty contact collection and admin as both logger and owner.
        Dim oHazard As New HazardDetails With {.ConnectionString = strDSN, .SiteID = 1, .LoggedByID = Admin()("RecNum"), .OwnerID = Admin()("RecNum"), _
            .StatusID = 2, .Description = Unique("Hazard"), .DueDate = datDue, .HazardContacts = New Collection}
        ' The ID is fetched before SetHazardDetails, which saves the hazard under whatever
        ' HazardID holds.
        oHazard.HazardID = New SystemTools With {.ConnectionString = strDSN}.Get_NewHazard()
        oHazard.SetHazardDetails()
        Return oHazard.HazardID
    End Function

    ' One cycle of ValreRa and of MelleRio, as their timers run them
    Private Shared Sub SendCycle()
        ' A fresh service object per cycle, so no state from an earlier cycle carries into this
        ' one.
        Dim oMailOut As New ValreRa.MailOut
        oMailOut.Initialize()
        oMailOut.CheckForProcessing()
    End Sub

    ''' <summary>
    ''' Same pattern for the inbound service: a new MailIn, Initialize, then one CheckForProcessing
    ''' pass.
    ''' </summary>
    Private Shared Sub FileCycle()
        Dim oMailIn As New MelleRio.MailIn
        oMailIn.Initialize()
        oMailIn.CheckForProcessing()
    End Sub

    ' "host" or "host:port" from the registry
    Private Shared Function Server(ByVal strName As String, ByVal intPort As Integer) As String()
        ' A value with a colon comes back already split, e.g. "mailhost:2525" gives {"mailhost",
        ' "2525"}; a bare "mailhost" with intPort 25 gives {"mailhost", "25"}. A missing registry
        ' value becomes an empty host, since CStr(Nothing) is "".
        Dim arrServer() As String = CStr(oSettings.GetValue(strName)).Split(":"c)
        Return If(arrServer.Length > 1, arrServer, New String() {arrServer(0), intPort.ToString})
    End Function

    ' Mails a message from ann@example.com into the mailbox, through the SMTP server ValreRa uses
    Private Shared Sub Deliver(ByVal strSubject As String, ByVal strHtml As String, Optional ByVal strFile As String = "", Optional ByVal bytFile() As Byte = Nothing)
        ' Only HtmlBody is set, so the message has no plain-text part; Attachments.Add infers the
        ' MIME type from the file name.
        Dim oBody As New BodyBuilder With {.HtmlBody = strHtml}
        ' With an empty strFile no attachment is added and bytFile is ignored.
        If strFile <> "" Then oBody.Attachments.Add(strFile, bytFile)
        Dim oMessage As New MimeMessage With {.Subject = strSubject, .Body = oBody.ToMessageBody()}
        oMessage.From.Add(New MailboxAddress("Ann Lee", "ann@example.com"))
        oMessage.To.Add(New MailboxAddress("", "safety@localhost"))
        Using oClient As New MailKit.Net.Smtp.SmtpClient
            ' Plain connection without TLS; Server is read twice, once for the host and once for
            ' the port.
            oClient.Connect(Server("SMTPServer", 25)(0), CInt(Server("SMTPServer", 25)(1)), MailKit.Security.SecureSocketOptions.None)
            oClient.Send(oMessage)
            oClient.Disconnect(True)
        End Using
    End Sub

    ' Takes the messages whose subject contains strSubject out of MelleRio's mailbox
    Private Shared Function Collect(ByVal strSubject As String) As List(Of MimeMessage)
        Dim colFound As New List(Of MimeMessage)
        Using oClient As New MailKit.Net.Pop3.Pop3Client
            oClient.Connect(Server("POP3Server", 110)(0), CInt(Server("POP3Server", 110)(1)), MailKit.Security.SecureSocketOptions.None)
            ' Logs in with the POP3Profile and POP3Password registry values.
            oClient.Authenticate(CStr(oSettings.GetValue("POP3Profile")), CStr(oSettings.GetValue("POP3Password")))
            For i As Integer = 0 To oClient.Count - 1
                Dim oMessage As MimeMessage = oClient.GetMessage(i)
                ' Case-sensitive substring match; each hit is marked for deletion, and POP3
                ' removes marked messages only when the session quits, so indexes stay valid
                ' through the loop and non-matching messages stay on the server.
                If oMessage.Subject.Contains(strSubject) Then colFound.Add(oMessage) : oClient.DeleteMessage(i)
            Next
            ' Disconnect(True) sends QUIT, which commits the deletions; without it the matched
            ' messages would stay for later tests and cycles.
            oClient.Disconnect(True)
        End Using
        ' An empty list when nothing matched, which the Assert.Empty checks rely on to show a
        ' message was not sent or was already removed.
        Return colFound
    End Function

    Private Shared Function Bytes(ByVal oPart As MimePart) As Byte()
        Using oStream As New System.IO.MemoryStream
            ' DecodeTo undoes the transfer encoding (base64 for binary parts), so the result
            ' compares byte for byte with what was attached.
            oPart.Content.DecodeTo(oStream)
            Return oStream.ToArray()
        End Using
    End Function

    Private Shared Sub AssertStamped(ByVal strService As String)
        ' The column named by strService in the RecID 1 row must hold a time from five minutes
        ' before to one minute after now. The name is spliced into the SQL, so only literal
        ' service names are passed.
        Assert.InRange(CDate(Query("SELECT " & strService & " FROM tbl_ServiceState WHERE RecID = 1").Rows(0)(0)), Now.AddMinutes(-5), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub HazardNotificationArrivesInTheMailboxWithItsAttachment()
        ' The hazard page queues the reporter's new-hazard mail ...
        Dim oSite As Site = Site.SignedOn()
        ' hazardid=0 opens an empty form whose hidden hdnHazardID field already carries the ID the
        ' save will use.
        oSite.GetPage("manage_hazard.aspx?hazardid=0")
        Dim intHazardID As Integer = CInt(oSite.FormFields()("hdnHazardID"))
        Dim strDescription As String = Unique("Frayed cable")
        oSite.PostBack(New Hashtable From {{"txtDescription", strDescription}, {"hdnSaveMode", "0"}, _
            {"ucContact1$txtEmail", "reporter@localhost"}, {"ucContact1$cboxNewNotification", "on"}})
        ' The save writes an ActionID 115 audit row for the hazard; its ActionCount is the key the
        ' upload is committed under and the row the send cycle later updates.
        Dim intActionCount As Integer = CInt(Query("SELECT ActionCount FROM tbl_RecordAudit WHERE ParentID = @P AND ParentTypeID = 1 AND ActionID = 115", _
            New SqlParameter("@P", intHazardID)).Rows(0)(0))
        ' ... and a file uploaded as the pages upload one is committed to it
        Dim strGUID As String = Guid.NewGuid().ToString()
        ' The GUID makes the content unique to this run, so an older file can't satisfy the byte
        ' comparison on the received attachment.
        Dim bytFile() As Byte = System.Text.Encoding.ASCII.GetBytes("plan " & strGUID)
        ' The page is loaded first so PostFile can resend its form fields to the same URL with the
        ' file added.
        oSite.GetPage("AttachmentMgr.aspx?recordid=" & intHazardID & "&recordtypeid=1&UpdateGuid=" & strGUID)
        oSite.PostFile(oSite.LastURL, oSite.FormFields(), "txtFilename", "plan.txt", bytFile)
        ' Moves the files pending under strGUID onto the audit row and returns how many there
        ' were; this has to happen before SendCycle for the mail to carry the file.
        Assert.Equal(1, New AuditLog With {.ConnectionString = strDSN}.CommitAttachments(strGUID, intActionCount))

        SendCycle()
        ' e.g. "New hazard [Hazard #42]"; Collect also clears the message from the mailbox.
        Dim colMail As List(Of MimeMessage) = Collect("New hazard [Hazard #" & intHazardID & "]")
        Assert.Single(colMail)
        Assert.Equal("hazards@localhost", colMail(0).From.Mailboxes(0).Address)
        Assert.Equal("reporter@localhost", colMail(0).To.Mailboxes(0).Address)
        Assert.Contains(strDescription, colMail(0).HtmlBody)
        Dim oAttachment As MimePart = colMail(0).Attachments.OfType(Of MimePart)().Single()
        Assert.Equal("plan.txt", oAttachment.FileName)
        Assert.Equal(bytFile, Bytes(oAttachment))
        ' SendMail on the audit row is cleared once the mail has gone.
        Assert.False(CBool(Query("SELECT SendMail FROM tbl_RecordAudit WHERE ActionCount = " & intActionCount).Rows(0)(0)))
        AssertStamped("ValreRa")
    End Sub

    <Fact>
    Public Sub OverdueHazardAndIncidentGetTheirDueDateMail()
        ' Due a day ago, so the first cycle finds it overdue.
        Dim intHazardID As Integer = NewHazard(Now.AddDays(-1))
        Dim oIncident As New IncidentDetails With {.ConnectionString = strDSN, .SiteID = 1, .LoggedByID = Admin()("RecNum"), .OwnerID = Admin()("RecNum"), _
            .StatusID = 2, .Description = Unique("Incident"), .DueDate = Now.AddDays(-1), .IncidentContacts = New Collection}
        oIncident.IncidentID = New SystemTools With {.ConnectionString = strDSN}.Get_NewIncident()
        oIncident.SetIncidentDetails()

        SendCycle()
        ' Each entry holds the record name, its ID, the ParentTypeID and the due-date ActionID to
        ' expect; the name also forms the table and key column in the query below.
        For Each arrRecord As Object() In New Object() {New Object() {"Hazard", intHazardID, 1, 124}, New Object() {"Incident", oIncident.IncidentID, 2, 246}}
            ' flagged, logged and mailed to the owner
            Dim colMail As List(Of MimeMessage) = Collect(arrRecord(0) & " due soon [" & arrRecord(0) & " #" & arrRecord(1) & "]")
            Assert.Single(colMail)
            Assert.Equal(Admin()("BEmail"), colMail(0).To.Mailboxes(0).Address)
            ' Builds tbl_Hazards with HazardID, or tbl_Incidents with IncidentID.
            Assert.True(CBool(Query("SELECT DueDateNotification FROM tbl_" & arrRecord(0) & "s WHERE " & arrRecord(0) & "ID = " & arrRecord(1)).Rows(0)(0)))
            ' Exactly one such audit row, and it is already marked as not to be mailed.
            Assert.Equal(1, Query("SELECT * FROM tbl_RecordAudit WHERE ParentID = @P AND ParentTypeID = @T AND ActionID = @A AND SendMail = 0", _
                New SqlParameter("@P", arrRecord(1)), New SqlParameter("@T", arrRecord(2)), New SqlParameter("@A", arrRecord(3))).Rows.Count)
        Next
        ' the next cycle sends them no more
        SendCycle()
        ' Only the hazard is rechecked; the Collect in the loop took the first mail off the
        ' server, so any match now would be a fresh send.
        Assert.Empty(Collect("due soon [Hazard #" & intHazardID & "]"))
    End Sub

    <Fact>
    Public Sub ReplyTaggedWithAHazardLandsOnItsAuditTrailWithItsAttachment()
        Dim intHazardID As Integer = NewHazard()
        Dim strSubject As String = "RE: New hazard [Hazard #" & intHazardID & "]"
        ' Bytes 250 and 255 fall outside ASCII, so the check shows the attachment passes through
        ' transfer encoding unchanged.
        Dim bytFile() As Byte = {0, 1, 2, 250, 255}
        ' The "[Hazard #n]" tag in the subject is what ties the reply to the hazard.
        Deliver(strSubject, "<p>Photo of the cable attached.</p>", "photo.jpg", bytFile)

        FileCycle()
        ' The filed reply is an ActionID 114 audit row on the hazard, with subject, sender and
        ' body text as Notes.
        Dim tblAudit As DataTable = Query("SELECT * FROM tbl_RecordAudit WHERE ParentID = @P AND ParentTypeID = 1 AND ActionID = 114", New SqlParameter("@P", intHazardID))
        Assert.Equal(1, tblAudit.Rows.Count)
        Assert.Equal(strSubject, tblAudit.Rows(0)("Subject"))
        Assert.Equal("ann@example.com", tblAudit.Rows(0)("MailFrom"))
        Assert.Contains("Photo of the cable attached.", CStr(tblAudit.Rows(0)("Notes")))
        ' Stored attachments hang off the audit row by its ActionCount.
        Dim tblFiles As DataTable = Query("SELECT * FROM tbl_RecordAuditAttach WHERE ActionCount = " & tblAudit.Rows(0)("ActionCount"))
        Assert.Equal(1, tblFiles.Rows.Count)
        Assert.Equal("photo.jpg", tblFiles.Rows(0)("Filename"))
        Assert.Equal(bytFile, tblFiles.Rows(0)("FileObject"))
        ' filed mail is deleted from the server
        Assert.Empty(Collect(strSubject))
    End Sub

    ' Untagged mail, and mail tagged with a hazard that doesn't exist, are filed as new mail (ParentTypeID 0)
    <Fact>
    Public Sub UntaggedMailIsFiledAsNewMail()
        ' The second subject tags hazard 999999, expected not to exist; Unique appends after the
        ' text, so the tag stays in the subject.
        For Each strSubject As String In {Unique("Loose rail"), Unique("RE: [Hazard #999999] Loose rail")}
            Deliver(strSubject, "<p>" & strSubject & " on level 2.</p>", "rail.txt", System.Text.Encoding.ASCII.GetBytes("photo"))

            FileCycle()
            Dim tblMail As DataTable = Query("SELECT * FROM tbl_Mailbox WHERE Subject = @S", New SqlParameter("@S", strSubject))
            Assert.Equal(1, tblMail.Rows.Count)
            Assert.Equal("ann@example.com", tblMail.Rows(0)("MailFrom"))
            Assert.Equal("safety@localhost", tblMail.Rows(0)("MailTo"))
            Dim tblAudit As DataTable = Query("SELECT ActionCount, ParentID, ParentTypeID FROM tbl_RecordAudit WHERE Subject = @S", New SqlParameter("@S", strSubject))
            Assert.Equal(1, tblAudit.Rows.Count)
            ' For new mail the audit row's ParentID is the mailbox row's MailID, not a record ID.
            Assert.Equal(CInt(tblMail.Rows(0)("MailID")), CInt(tblAudit.Rows(0)("ParentID")))
            Assert.Equal(0, CInt(tblAudit.Rows(0)("ParentTypeID")))
            Assert.Equal("rail.txt", Query("SELECT Filename FROM tbl_RecordAuditAttach WHERE ActionCount = " & tblAudit.Rows(0)("ActionCount")).Rows(0)(0))
            Dim oSite As Site = Site.SignedOn()
            Dim strPage As String = oSite.GetPage("email_details.aspx?mailid=" & tblMail.Rows(0)("MailID"))
            Assert.Contains(strSubject & " on level 2.", strPage)
            ' Takes the first getattachment.aspx link in the page up to a quote; HtmlDecode turns
            ' &amp; back into &, and the downloaded bytes must spell the attached text.
            Assert.Equal("photo", System.Text.Encoding.ASCII.GetString(oSite.GetBytes(System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Match(strPage, "getattachment.aspx[^'""]*").Value))))
        Next
        AssertStamped("MelleRio")
    End Sub

    <Fact>
    Public Sub ActionUpdateReplyChangesTheActionsStatusAndPercentComplete()
        Dim intHazardID As Integer = NewHazard()
        Dim oAction As New RecordActionDetails With {.ConnectionString = strDSN}
        oAction.Clear()
        oAction.RecordActionID = New SystemTools With {.ConnectionString = strDSN}.Get_NewRecordAction()
        oAction.ParentID = intHazardID : oAction.ParentTypeID = 1 : oAction.SiteID = 1 : oAction.LoggedByID = Admin()("RecNum")
        ' Starts at ActionStatusID 2 and 10 percent, so both values visibly change.
        oAction.ActionTitle = "Replace the cable" : oAction.ActionStatusID = 2 : oAction.PercentComplete = 10
        oAction.SetRecordActionDetails()
        ' The subject tags both the hazard and the action; the ActionUpdate element in the HTML
        ' body carries the new StatusID and PercentComplete.
        Deliver("RE: Action assigned [Hazard #" & intHazardID & "] [Action #" & oAction.RecordActionID & "]", _
            "<p>Nearly there.</p><ActionUpdate><StatusID>4</StatusID><PercentComplete>60</PercentComplete></ActionUpdate>")

        FileCycle()
        Dim oRead As New RecordActionDetails With {.ConnectionString = strDSN, .RecordActionID = oAction.RecordActionID}
        Assert.True(oRead.GetRecordActionDetails())
        Assert.Equal(4, oRead.ActionStatusID)
        Assert.Equal(60, oRead.PercentComplete)
        ' The title isn't in the update, so it must stay as saved.
        Assert.Equal("Replace the cable", oRead.ActionTitle)
        ' the mail and each change are on the action's audit trail
        For Each intCode As Integer In New Integer() {76, 55, 56}
            Assert.Equal(1, Query("SELECT * FROM tbl_RecordAudit WHERE ParentID = @P AND ParentTypeID = 1 AND LinkID = @L AND ActionID = @A", _
                New SqlParameter("@P", intHazardID), New SqlParameter("@L", oAction.RecordActionID), New SqlParameter("@A", intCode)).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub BounceIsFiledOnlyWhenItCarriesARecordTag()
        Dim intHazardID As Integer = NewHazard()
        Dim strTagged As String = "Undeliverable: New hazard [Hazard #" & intHazardID & "]"
        ' No record tag, so nothing links this bounce to a record.
        Dim strJunk As String = Unique("Undeliverable: Welcome")
        Deliver(strTagged, "<p>Delivery failed.</p>")
        Deliver(strJunk, "<p>Delivery failed.</p>")

        FileCycle()
        ' the tagged one is on the hazard's trail, not to be mailed on; the other is dropped
        Dim tblAudit As DataTable = Query("SELECT SendMail FROM tbl_RecordAudit WHERE ParentID = @P AND ParentTypeID = 1 AND ActionID = 114", New SqlParameter("@P", intHazardID))
        Assert.Equal(1, tblAudit.Rows.Count)
        ' SendMail is false, so the filed bounce is not mailed on.
        Assert.False(CBool(tblAudit.Rows(0)(0)))
        Assert.Equal(0, Query("SELECT * FROM tbl_RecordAudit WHERE Subject = @S", New SqlParameter("@S", strJunk)).Rows.Count)
        Assert.Equal(0, Query("SELECT * FROM tbl_Mailbox WHERE Subject = @S", New SqlParameter("@S", strJunk)).Rows.Count)
        ' The dropped bounce is still removed from the server.
        Assert.Empty(Collect(strJunk))
    End Sub

    <Fact>
    Public Sub ErrorNoticeReachesTheErrorAddressThroughTheLocalSmtpServer()
        Dim strError As String = Unique("POP3 server refused the count")
        Dim oMailIn As New MelleRio.MailIn
        oMailIn.Initialize()
        ' Sends straight through the service object after Initialize, with no processing cycle.
        oMailIn.SendErrorEmail(strError, CStr(oSettings.GetValue("ErrorEmail")))
        ' Collect removes every waiting error notification, older ones included; FindAll keeps
        ' only the one carrying this test's unique text.
        Dim colMail As List(Of MimeMessage) = Collect("MelleRio Error Notification").FindAll(Function(m) m.TextBody.Contains(strError))
        Assert.Single(colMail)
        Assert.Equal(CStr(oSettings.GetValue("ErrorEmail")), colMail(0).To.Mailboxes(0).Address)
    End Sub

End Class
