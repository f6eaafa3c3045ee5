' End-to-end tests that drive the running site through a Site client, either signed on or as a
' visitor, then check what the pages wrote by querying the database named by DSN. CreateRecord is
' the shared path: it opens a blank hazard or incident page, reads the record's ID from the page's
' hidden field, and posts the given fields back with save mode 0. Later steps reopen the record by
' that ID, post edits, and count audit rows by parent, parent type and action. The web-service
' tests load each reply as XML and read single elements by tag name.
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.ApplicationBlocks.Data

' Hazards and incidents through the running site: the record pages, their lists and web services.
Public Class HazardIncidentTests

    ''' <summary>
    ''' Connection string for the direct SQL setup and checks.
    ''' </summary>
    Private Shared ReadOnly DSN As String = System.Configuration.ConfigurationManager.AppSettings("DSN")


    ''' <summary>
    ''' Counts the audit rows of one record and one action; these tests pass parent type 1 with
    ''' hazard IDs and 2 with incident IDs, so a hazard and an incident that share a number are
    ''' counted apart.
    ''' </summary>
    Private Shared Function AuditCount(ByVal intParentID As Integer, ByVal intParentTypeID As Integer, ByVal intActionID As Integer) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM tbl_RecordAudit WHERE ParentID = " & intParentID & " AND ParentTypeID = " & intParentTypeID & " AND ActionID = " & intActionID))
    End Function

    Private Shared Function Unique(ByVal strPrefix As String) As String
        ' Ten hex characters of a new GUID make the text unique per run, so list and database
        ' checks find this test's record among older ones.
        Return strPrefix & " " & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ' Opens a new record page, fills it with hshFields and saves it; returns the record's ID
    Private Shared Function CreateRecord(ByVal oSite As Site, ByVal strPage As String, ByVal hshFields As Hashtable) As Integer
        ' The blank page must be fetched first, because the ID is read from its hidden hdnHazardID
        ' or hdnIncidentID input before anything is saved, and the postback answers that page.
        oSite.GetPage(strPage)
        Dim intID As Integer = CInt(Site.Attribute(Regex.Match(oSite.LastPage, "<input[^>]*id=""hdn(Hazard|Incident)ID""[^>]*>").Value, "value"))
        ' This writes into the caller's hashtable; the edit test below posts 2 instead, which
        ' saves and closes the window.
        hshFields("hdnSaveMode") = "0"
        oSite.PostBack(hshFields)
        Return intID
    End Function

    Private Shared Function Service(ByVal oSite As Site, ByVal strURL As String) As XmlDocument
        Dim oDoc As New XmlDocument
        oDoc.LoadXml(oSite.GetPage(strURL))
        Return oDoc
    End Function

    Private Shared Function Value(ByVal oDoc As XmlDocument, ByVal strTag As String) As String
        Return oDoc.GetElementsByTagName(strTag)(0).InnerText
    End Function

    <Fact>
    Public Sub NewHazardIsSavedQueuesItsMailAndIsListed()
        Dim oSite As Site = Site.SignedOn()
        Dim strDescription As String = Unique("Loose cable")
        Dim intID As Integer = CreateRecord(oSite, "manage_hazard.aspx?hazardid=0", New Hashtable From {
            {"txtDescription", strDescription}, {"lstHazardType", "2"}, {"lstStatus", "2"},
            {"ucContact1$txtEmail", "reporter@localhost"}, {"ucContact1$cboxNewNotification", "on"}})
        ' The saved page shows the same number that the blank page carried.
        Assert.Contains("Hazard No. " & intID, oSite.LastPage)
        Assert.Equal(strDescription, Scalar("SELECT Description FROM tbl_Hazards WHERE HazardID = " & intID))
        ' The new hazard gets exactly one action-78 row, and because the new-notification box was
        ' ticked, an action-115 row carries the contact's address.
        Assert.Equal(1, AuditCount(intID, 1, 78))
        Assert.Equal("reporter@localhost", Scalar("SELECT MailTo FROM tbl_RecordAudit WHERE ParentTypeID = 1 AND ActionID = 115 AND ParentID = " & intID))
        ' the record stays locked to its user while open
        Assert.Equal(1, CInt(Scalar("SELECT HazardLocked FROM tbl_Hazards WHERE HazardID = " & intID)))
        Dim strList As String = oSite.GetPage("hazards.aspx?orderbyid=1")
        Assert.Contains(strDescription, strList)
        ' The list wires each row to cmdRecordClick with its ID in HTML-encoded quotes (&#39;), so
        ' the raw markup is matched.
        Assert.Contains("cmdRecordClick(this, &#39;" & intID & "&#39;)", strList)
    End Sub

    <Fact>
    Public Sub NewIncidentIsSavedQueuesItsMailAndIsListed()
        Dim oSite As Site = Site.SignedOn()
        Dim strDescription As String = Unique("Slipped on stairs")
        Dim intID As Integer = CreateRecord(oSite, "manage_incident.aspx?incidentid=0", New Hashtable From {
            {"txtDescription", strDescription}, {"lstConsequence", "2"}, {"lstStatus", "2"},
            {"ucContact2$txtEmail", "supervisor@localhost"}, {"ucContact2$cboxNewNotification", "on"}})
        Assert.Contains("Incident No. " & intID, oSite.LastPage)
        Assert.Equal(2, CInt(Scalar("SELECT ConsequenceID FROM tbl_Incidents WHERE IncidentID = " & intID)))
        ' Incidents use action 200 for creation and 240 for the mail row, in place of the hazard's
        ' 78 and 115.
        Assert.Equal(1, AuditCount(intID, 2, 200))
        Assert.Equal("supervisor@localhost", Scalar("SELECT MailTo FROM tbl_RecordAudit WHERE ParentTypeID = 2 AND ActionID = 240 AND ParentID = " & intID))
        Assert.Contains(strDescription, oSite.GetPage("incidents.aspx?orderbyid=1"))
        ' the print view shows it to those who may open it, and to no visitor
        Assert.Contains(strDescription, oSite.GetPage("printincident.aspx?incidentid=" & intID))
        ' A new Site has not signed on, so the same print URL must not show the description.
        Assert.DoesNotContain(strDescription, New Site().GetPage("printincident.aspx?incidentid=" & intID))
    End Sub

    <Fact>
    Public Sub HazardPrintShowsItsRichTextAsMarkup()
        Dim oSite As Site = Site.SignedOn()
        Dim intID As Integer = CreateRecord(oSite, "manage_hazard.aspx?hazardid=0", New Hashtable From {{"txtDescription", Unique("Trip hazard")}, {"hdnDetails", "<p>Cable across the <b>doorway</b></p>"}})
        ' The rich text posted in hdnDetails must come back as live markup, not as encoded text,
        ' and a visitor must see none of it.
        Assert.Contains("<p>Cable across the <b>doorway</b></p>", oSite.GetPage("printhazard.aspx?hazardid=" & intID))
        Assert.DoesNotContain("doorway", New Site().GetPage("printhazard.aspx?hazardid=" & intID))
    End Sub

    <Fact>
    Public Sub HazardEditAuditsOnlyTheChangedFieldsOnTheHazard()
        Dim oSite As Site = Site.SignedOn()
        Dim intID As Integer = CreateRecord(oSite, "manage_hazard.aspx?hazardid=0", New Hashtable From {{"txtDescription", Unique("Wet floor")}, {"lstPriority", "3"}, {"lstStatus", "2"}})
        oSite.GetPage("manage_hazard.aspx?hazardid=" & intID)
        ' The description and priority change and a due date is added; save mode 2 saves and
        ' closes, which the window.close() script in the reply shows.
        oSite.PostBack(New Hashtable From {{"txtDescription", Unique("Wet floor, mopped")}, {"lstPriority", "1"}, {"txtDueDate", "03/04/2030 10:00:00 AM"}, {"hdnSaveMode", "2"}})
        Assert.Contains("window.close()", oSite.LastPage)
        Assert.Equal(1, AuditCount(intID, 1, 79))
        ' priority and due date changes are filed on the hazard, not on the incident with its number
        Assert.Equal(1, AuditCount(intID, 1, 121))
        ' The priority row names the old and new levels, so priority 3 reads Medium and 1 reads
        ' Urgent.
        Assert.Equal("Hazard Priority changed from<br><br>Medium<br><br>to<br><br>Urgent", Scalar("SELECT Description FROM tbl_RecordAudit WHERE ParentTypeID = 1 AND ActionID = 121 AND ParentID = " & intID))
        Assert.Equal(1, AuditCount(intID, 1, 122))
        ' The same actions under parent type 2 must be absent, and no rows may exist for actions
        ' 83 or 88.
        Assert.Equal(0, AuditCount(intID, 2, 121) + AuditCount(intID, 2, 122))
        Assert.Equal(0, AuditCount(intID, 1, 83) + AuditCount(intID, 1, 88))
        ' saving and closing releases the lock
        Assert.Equal(0, CInt(Scalar("SELECT HazardLocked FROM tbl_Hazards WHERE HazardID = " & intID)))
    End Sub

    <Fact>
    Public Sub IncidentEditAuditsTheChangedFieldsAndQueuesTheClosedMail()
        Dim oSite As Site = Site.SignedOn()
        Dim intID As Integer = CreateRecord(oSite, "manage_incident.aspx?incidentid=0", New Hashtable From {{"txtDescription", Unique("Forklift")}, {"lstStatus", "2"}, {"lstPriority", "3"}})
        oSite.GetPage("manage_incident.aspx?incidentid=" & intID)
        ' The status goes from 2 to 3, the priority from Medium to Urgent, and a reference number
        ' is set; with the closed-notification box ticked, one action-241 row is expected.
        oSite.PostBack(New Hashtable From {{"lstStatus", "3"}, {"lstPriority", "1"}, {"txtReferenceNum", "REF-1"},
            {"ucContact3$txtEmail", "manager@localhost"}, {"ucContact3$cboxClosedNotification", "on"}})
        Assert.Equal(1, AuditCount(intID, 2, 216))
        Assert.Equal("Incident Priority changed from<br><br>Medium<br><br>to<br><br>Urgent", Scalar("SELECT Description FROM tbl_RecordAudit WHERE ParentTypeID = 2 AND ActionID = 217 AND ParentID = " & intID))
        Assert.Equal(1, AuditCount(intID, 2, 205))
        ' This edit must add no rows for actions 201 or 248.
        Assert.Equal(0, AuditCount(intID, 2, 201) + AuditCount(intID, 2, 248))
        Assert.Equal(1, AuditCount(intID, 2, 241))
        ' saving the closed incident again sends no second closed mail
        oSite.GetPage("manage_incident.aspx?incidentid=" & intID)
        oSite.PostBack(New Hashtable From {{"txtReferenceNum", "REF-2"}})
        ' The 241 count stays at 1 after the second save.
        Assert.Equal(1, AuditCount(intID, 2, 241))
    End Sub

    <Fact>
    Public Sub HazardListFiltersByStatusAndSortsBothWays()
        Dim oSite As Site = Site.SignedOn()
        ' a fresh owner number keeps the list to this test's hazards
        Dim strOwner As String = (1000000 + New Random().Next(1000000)).ToString
        Dim strA As String = Unique("A hazard"), strB As String = Unique("B hazard")
        CreateRecord(oSite, "manage_hazard.aspx?hazardid=0", New Hashtable From {{"txtDescription", strA}, {"lstStatus", "4"}, {"hdnOwnerID", strOwner}})
        ' B was due late yesterday: overdue today, though less than a day has passed
        CreateRecord(oSite, "manage_hazard.aspx?hazardid=0", New Hashtable From {{"txtDescription", strB}, {"lstStatus", "7"}, {"hdnOwnerID", strOwner},
            {"txtDueDate", Today.AddDays(-1).ToString("MM/dd/yyyy") & " 11:59:00 PM"}})
        ' Status filter 7 keeps B, which has status 7, and drops A, which has status 4.
        Dim strList As String = oSite.GetPage("hazards.aspx?userid=" & strOwner & "&hazardstatusid=7")
        Assert.Contains(strB, strList)
        Assert.Contains("Overdue", strList)
        Assert.DoesNotContain(strA, strList)
        strList = oSite.GetPage("hazards.aspx?userid=" & strOwner & "&orderbyid=-4")
        ' orderbyid -4 and 4 sort the same column in opposite directions: A comes before B in one
        ' and after it in the other, and each page's header offers the reverse order through
        ' cmdSort.
        Assert.True(strList.IndexOf(strA) < strList.IndexOf(strB))
        Assert.Contains("cmdSort(4)", strList)
        strList = oSite.GetPage("hazards.aspx?userid=" & strOwner & "&orderbyid=4")
        Assert.True(strList.IndexOf(strB) < strList.IndexOf(strA))
        Assert.Contains("cmdSort(-4)", strList)
        ' the header link posts the new order back
        oSite.PostBack(New Hashtable From {{"txtOrderByID", "-4"}})
        Assert.True(oSite.LastPage.IndexOf(strA) < oSite.LastPage.IndexOf(strB))
    End Sub

    <Fact>
    Public Sub UserReleasesOnlyTheLockHeHolds()
        Dim oSite As Site = Site.SignedOn()
        Dim intID As Integer = CreateRecord(oSite, "manage_incident.aspx?incidentid=0", New Hashtable From {{"txtDescription", Unique("Locked")}})
        oSite.GetPage("incidents.aspx?orderbyid=1")
        ' Posting the ID from the incident list clears a lock that this user holds.
        oSite.PostBack(New Hashtable From {{"txtUnlockIncidentID", intID.ToString}})
        Assert.Equal(0, CInt(Scalar("SELECT IncidentLocked FROM tbl_Incidents WHERE IncidentID = " & intID)))
        ' The lock is set directly to another user's number, so the same post must now leave it in
        ' place.
        SqlHelper.ExecuteNonQuery(DSN, CommandType.Text, "UPDATE tbl_Incidents SET IncidentLocked = 999999 WHERE IncidentID = " & intID)
        oSite.PostBack(New Hashtable From {{"txtUnlockIncidentID", intID.ToString}})
        Assert.Equal(999999, CInt(Scalar("SELECT IncidentLocked FROM tbl_Incidents WHERE IncidentID = " & intID)))
    End Sub

    <Fact>
    Public Sub LevelOfRiskComesFromTheMatrixAndSlotsFromTheRiskOrConsequence()
        Dim oSite As Site = Site.SignedOn()
        ' consequence 5 x likelihood 1 is high risk (2); hazard slots follow the risk (columns B)
        Dim oDoc As XmlDocument = Service(oSite, "LevelOfRiskWS_vb.asmx/GetLevelOfRiskData?intRecordTypeID=1&intConsequenceID=5&intLikelihoodID=1")
        Assert.Equal("2", Value(oDoc, "riskid"))
        Assert.Equal("High risk", Value(oDoc, "description"))
        Assert.Equal("true", Value(oDoc, "contactsignoff3"))
        Assert.Equal("false", Value(oDoc, "contactsignoff4"))
        ' incident slots follow the consequence (5 gives columns A)
        oDoc = Service(oSite, "LevelOfRiskWS_vb.asmx/GetLevelOfRiskData?intRecordTypeID=2&intConsequenceID=5&intLikelihoodID=1")
        Assert.Equal("true", Value(oDoc, "contactsignoff4"))
        ' A consequence and likelihood of 0 give risk id 0.
        Assert.Equal("0", Value(Service(oSite, "LevelOfRiskWS_vb.asmx/GetLevelOfRiskData?intRecordTypeID=1&intConsequenceID=0&intLikelihoodID=0"), "riskid"))
    End Sub

    <Fact>
    Public Sub PriorityGivesTheDueDateOffWeekends()
        Dim oSite As Site = Site.SignedOn()
        ' hazard priority 2 is 1440 absolute minutes on weekdays only; Wednesday 4 March 2026
        Dim oDoc As XmlDocument = Service(oSite, "priority.asmx/Priority?intReqPriority=2&intRecordTypeID=1&strLoggedDate=2026-03-04%2010:00:00%20AM")
        ' Wednesday 10:00 plus 1440 minutes is Thursday 10:00, returned month first.
        Assert.Equal("03/05/2026 10:00:00 AM", Value(oDoc, "duedate"))
        ' from Friday it lands on Saturday and moves to Monday
        oDoc = Service(oSite, "priority.asmx/Priority?intReqPriority=2&intRecordTypeID=1&strLoggedDate=2026-03-06%2010:00:00%20AM")
        ' Friday 10:00 plus a day lands on Saturday and is carried to Monday 9 March at the same
        ' time.
        Assert.Equal("03/09/2026 10:00:00 AM", Value(oDoc, "duedate"))
        ' The hazard priority list has four listdata entries.
        Assert.Equal(4, Service(oSite, "priority.asmx/PriorityList?intRecordTypeID=1").GetElementsByTagName("listdata").Count)
    End Sub

    <Fact>
    Public Sub GotoHazardReportsAMissingRecordAndTheLockHolder()
        Dim oSite As Site = Site.SignedOn()
        ' A negative ID matches no hazard.
        Dim oDoc As XmlDocument = Service(oSite, "GotoHazardWS_vb.asmx/CheckHazard?intHazardID=-5&intUserID=1&intFMode=0")
        Assert.Equal("false", Value(oDoc, "hazardvalid"))
        ' opening the record locks it to the administrator (1); another user sees who holds it
        Dim intID As Integer = CreateRecord(oSite, "manage_hazard.aspx?hazardid=0", New Hashtable From {{"txtDescription", Unique("Goto")}})
        ' User 999999 does not hold the lock, so uservalid is false while lockedby names the
        ' holder; the fmode passed in comes back unchanged.
        oDoc = Service(oSite, "GotoHazardWS_vb.asmx/CheckHazard?intHazardID=" & intID & "&intUserID=999999&intFMode=3")
        Assert.Equal("true", Value(oDoc, "hazardvalid"))
        Assert.Equal("false", Value(oDoc, "uservalid"))
        Assert.Equal("1", Value(oDoc, "hazardlocked"))
        Assert.Equal("System Administrator", Value(oDoc, "lockedby"))
        Assert.Equal("3", Value(oDoc, "fmode"))
    End Sub

    <Fact>
    Public Sub GotoMailOpensAMailToItsSignedOnUserOnly()
        Dim intMailID As Integer = 1000000000 + New Random().Next(100000000) ' far above the IDs the mail services hand out
        ' The mail row is inserted directly for site 1 with an ID outside the range that the
        ' services use.
        SqlHelper.ExecuteNonQuery(DSN, CommandType.Text, "INSERT INTO tbl_Mailbox (MailID, SiteID, Subject) VALUES (@ID, 1, 'Goto')", New SqlClient.SqlParameter("@ID", intMailID))
        Dim strURL As String = "GotoMailWS_vb.asmx/CheckMail?intMailID=" & intMailID & "&intUserID=1&intFMode=0"
        Dim oDoc As XmlDocument = Service(Site.SignedOn(), strURL)
        Assert.Equal({"true", "true"}, {Value(oDoc, "mailvalid"), Value(oDoc, "uservalid")})
        ' The same URL from an unsigned visitor must report uservalid false.
        Assert.Equal("false", Value(Service(New Site(), strURL), "uservalid"))
    End Sub

End Class
