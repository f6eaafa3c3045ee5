' Drives the sign-off, incident type, hazard link and search pages of the running site through
' Site sessions, then checks what each post left in the database with direct SqlHelper queries.
' Records are built with HazardDetails and IncidentDetails from a ten-slot Contacts collection, so
' each test starts from freshly numbered rows. SignNext, Audit and Value then read what each page
' post left behind. The administrator's id is looked up on first use and kept in a shared field
' that every helper uses. Search, RowCount and RowIDs post the search form, then count or order
' the result rows by the double-click handler each row carries.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports IxneNix
Imports Microsoft.ApplicationBlocks.Data

' Sign-off, incident types, hazard links and record search through the running site. Records are
' made as manage_hazard/manage_incident save them: ten contact slots, the administrator in slots 2
' and 3, which the seeded contact settings make the signers for hazard risk 2 and incident
' consequence 4 (column B).
Public Class SignOffSearchTests

    ''' <summary>
    ''' Connection string from the test project's app settings; every direct query and every
    ''' business object built here uses it, so it has to name the database the site itself writes
    ''' to, or the checks read the wrong rows.
    ''' </summary>
    Private Shared ReadOnly strDSN As String = ConfigurationManager.AppSettings("DSN")

    Private Shared intAdminID As Integer

    ''' <summary>
    ''' Returns the RecNum of the contact whose username is admin, querying only while the cached
    ''' value is still zero; Rows(0) throws if no such contact is seeded.
    ''' </summary>
    Private Shared Function AdminID() As Integer
        If intAdminID <> 0 Then Return intAdminID
        intAdminID = CInt(SqlHelper.ExecuteDataset(strDSN, CommandType.Text, "SELECT RecNum FROM tbl_Contacts WHERE Username = @Username", New SqlParameter("@Username", "admin")).Tables(0).Rows(0)(0))
        Return intAdminID
    End Function

    ' Slots 1-10 named Slot<n>; slot 3 asks for the closed mail
    Private Shared Function Contacts(ByVal tContact As Type, Optional ByVal intNoEmailSlot As Integer = 0) As Collection
        Dim colContacts As New Collection
        For intSlot As Integer = 1 To 10
            ' Late-bound: tContact is the hazard or the incident contact class, so the property
            ' sets below rely on both exposing the same member names, which needs Option Strict
            ' off.
            Dim oContact As Object = Activator.CreateInstance(tContact)
            oContact.ContactSlotID = intSlot
            ' Only slots 2 and 3 hold a real contact, the administrator; the other eight keep
            ' contact id 0. IIf evaluates both branches, so AdminID() runs from slot 1 on.
            oContact.ContactID = IIf(intSlot = 2 Or intSlot = 3, AdminID(), 0)
            oContact.FirstName = "Slot" & intSlot
            oContact.Surname = "Person"
            ' Passing a slot number blanks that slot's address: intNoEmailSlot = 3 gives slot 3 an
            ' empty Email. The default 0 matches no slot, so all ten get slot<n>@localhost.
            oContact.Email = IIf(intSlot = intNoEmailSlot, "", "slot" & intSlot & "@localhost")
            oContact.ClosedNotification = (intSlot = 3)
            colContacts.Add(oContact)
        Next
        Return colContacts
    End Function

    ''' <summary>
    ''' Saves a hazard the way the hazard page does: a fresh id, site 1, status 1, the administrator
    ''' as logger and updater, and the ten slots. intRiskID defaults to 2;
    ''' SignOffWaitsForTheRiskAssessment passes 0 to get a hazard the sheet treats as not yet risk
    ''' assessed.
    ''' </summary>
    Private Shared Function NewHazard(ByVal strDescription As String, Optional ByVal intRiskID As Integer = 2, Optional ByVal intNoEmailSlot As Integer = 0) As Integer
        Dim oHazard As New HazardDetails With {.ConnectionString = strDSN}
        ' The id is fetched before saving, so SetHazardDetails writes under it and the caller gets
        ' the same number back.
        oHazard.HazardID = New SystemTools With {.ConnectionString = strDSN}.Get_NewHazard()
        oHazard.SiteID = 1 : oHazard.LoggedByID = AdminID() : oHazard.UpdatedByID = AdminID()
        oHazard.Description = strDescription : oHazard.StatusID = 1 : oHazard.RiskID = intRiskID
        oHazard.HazardContacts = Contacts(GetType(HazardDetails.HazardContactDetails), intNoEmailSlot)
        oHazard.SetHazardDetails()
        Return oHazard.HazardID
    End Function

    ''' <summary>
    ''' Same as NewHazard for incidents, with consequence 4 fixed. intLoggedByID 0 means the
    ''' administrator; any other value makes that contact the logger, which the incident type test
    ''' uses to give a plain user an incident of his own.
    ''' </summary>
    Private Shared Function NewIncident(ByVal strDescription As String, Optional ByVal intLoggedByID As Integer = 0, Optional ByVal intNoEmailSlot As Integer = 0) As Integer
        Dim oIncident As New IncidentDetails With {.ConnectionString = strDSN}
        oIncident.IncidentID = New SystemTools With {.ConnectionString = strDSN}.Get_NewIncident()
        oIncident.SiteID = 1 : oIncident.LoggedByID = IIf(intLoggedByID = 0, AdminID(), intLoggedByID) : oIncident.UpdatedByID = AdminID()
        oIncident.Description = strDescription : oIncident.StatusID = 1 : oIncident.ConsequenceID = 4
        oIncident.IncidentContacts = Contacts(GetType(IncidentDetails.IncidentContactDetails), intNoEmailSlot)
        oIncident.SetIncidentDetails()
        Return oIncident.IncidentID
    End Function

    ' Opens the sign-off sheet, signs the slot it offers and returns that slot
    Private Shared Function SignNext(ByVal oSite As Site, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer) As String
        ' The sheet puts the slot it expects next into hdnContactSlotID, and the comment box is
        ' named after that slot, so when slot 2 is offered the post fills txtComments2.
        oSite.GetPage("signoff.aspx?recordid=" & intRecordID & "&recordtypeid=" & intRecordTypeID)
        Dim strSlot As String = oSite.FormFields()("hdnContactSlotID")
        oSite.PostBack(New Hashtable From {{"txtComments" & strSlot, "Signed slot " & strSlot}})
        ' A finished signature is answered with a script that closes the window; if the sheet
        ' refuses the signature this assert fails the test.
        Assert.Contains("top.window.close()", oSite.LastPage)
        Return strSlot
    End Function

    ''' <summary>
    ''' ParentTypeID separates hazards (1) from incidents (2), matching the record type ids passed
    ''' to signoff.aspx; both keys are needed, since a hazard and an incident can share a number.
    ''' </summary>
    Private Shared Function Audit(ByVal intParentID As Integer, ByVal intParentTypeID As Integer) As DataTable
        Return SqlHelper.ExecuteDataset(strDSN, CommandType.Text, "SELECT ActionID, MailTo, Subject, Notes, SendMail FROM tbl_RecordAudit WHERE ParentID = @ParentID AND ParentTypeID = @ParentTypeID", _
            New SqlParameter("@ParentID", intParentID), New SqlParameter("@ParentTypeID", intParentTypeID)).Tables(0)
    End Function

    ' Attributes the server writes have their quotes encoded
    Private Shared Function Decoded(ByVal strPage As String) As String
        Return Net.WebUtility.HtmlDecode(strPage)
    End Function

    Private Shared Function Value(ByVal strSQL As String, ByVal intID As Integer) As Object
        Return SqlHelper.ExecuteDataset(strDSN, CommandType.Text, strSQL, New SqlParameter("@ID", intID)).Tables(0).Rows(0)(0)
    End Function

    <Fact>
    Public Sub HazardSignOffMailsTheNextSignerThenClosesAndAdminUnsigns()
        ' The description carries a contact placeholder, which the mail text fills after it
        Dim intHazardID As Integer = NewHazard("Sign off for [HAZARDCONTACTFIRST]")
        Dim oSite As Site = Site.SignedOn()

        ' The first sheet offers slot 2; signing it writes one 117 row addressed to slot 3 and
        ' sets SignOff to the signer's id while the hazard stays open.
        Assert.Equal("2", SignNext(oSite, intHazardID, 1))
        Dim rowMail() As DataRow = Audit(intHazardID, 1).Select("ActionID = 117")
        Assert.Single(rowMail)
        Assert.Equal("slot3@localhost", rowMail(0)("MailTo"))
        ' The placeholder takes the first name of the addressee, slot 3, not that of the signer in
        ' slot 2.
        Assert.Contains("Sign off for Slot3", CStr(rowMail(0)("Notes")))
        Assert.True(CBool(rowMail(0)("SendMail")))
        Assert.Equal(AdminID(), CInt(Value("SELECT SignOff FROM tbl_Hazards WHERE HazardID = @ID", intHazardID)))

        ' Signing the last required slot turns SignOff to -1 and the status to 3; the count below
        ' also shows the second signature wrote no further 117 row.
        Assert.Equal("3", SignNext(oSite, intHazardID, 1))
        Assert.Equal(-1, CInt(Value("SELECT SignOff FROM tbl_Hazards WHERE HazardID = @ID", intHazardID)))
        Assert.Equal(3, CInt(Value("SELECT StatusID FROM tbl_Hazards WHERE HazardID = @ID", intHazardID)))
        Dim tblAudit As DataTable = Audit(intHazardID, 1)
        Assert.Single(tblAudit.Select("ActionID = 117"))
        Assert.Single(tblAudit.Select("ActionID = 88"))
        ' Slot 3 alone has ClosedNotification set, so it is the only address on the 116 row.
        Assert.Equal("slot3@localhost", Assert.Single(tblAudit.Select("ActionID = 116"))("MailTo"))

        ' Only an administrator sees the unsign button; it clears every signature
        oSite.GetPage("signoff.aspx?recordid=" & intHazardID & "&recordtypeid=1")
        Assert.Contains("btnUnsign", oSite.LastPage)
        ' After this post, SignOff is back to 0, no sign-off row stays signed and one 119 audit
        ' row is written.
        oSite.PostBack(New Hashtable From {{"hdnUnsign", "1"}})
        Assert.Equal(0, CInt(Value("SELECT SignOff FROM tbl_Hazards WHERE HazardID = @ID", intHazardID)))
        Assert.Equal(0, CInt(Value("SELECT COUNT(*) FROM tbl_HazardSignOff WHERE HazardID = @ID AND SignOff = 1", intHazardID)))
        Assert.Single(Audit(intHazardID, 1).Select("ActionID = 119"))
    End Sub

    <Fact>
    Public Sub IncidentSignOffWritesItsRowsUnderTheIncident()
        Dim intIncidentID As Integer = NewIncident("Incident sign off for [INCIDENTCONTACTFIRST]")
        Dim oSite As Site = Site.SignedOn()

        ' Both signatures go through the same sheet with record type 2; the incident writes its
        ' own audit codes (242, 216, 241) in the places where the hazard wrote 117, 88 and 116.
        Assert.Equal("2", SignNext(oSite, intIncidentID, 2))
        Assert.Equal("3", SignNext(oSite, intIncidentID, 2))

        Dim tblAudit As DataTable = Audit(intIncidentID, 2)
        Assert.Contains("Incident sign off for Slot3", CStr(Assert.Single(tblAudit.Select("ActionID = 242"))("Notes")))
        Assert.Single(tblAudit.Select("ActionID = 216"))
        Assert.Equal("slot3@localhost", Assert.Single(tblAudit.Select("ActionID = 241"))("MailTo"))
        ' a hazard of the same number may carry its own 88 rows: only incident codes count here
        Assert.Empty(Audit(intIncidentID, 1).Select("ActionID IN (216, 241, 242)"))
        ' Closing leaves the incident with SignOff -1 and status 3, as for hazards.
        Assert.Equal(-1, CInt(Value("SELECT SignOff FROM tbl_Incidents WHERE IncidentID = @ID", intIncidentID)))
        Assert.Equal(3, CInt(Value("SELECT StatusID FROM tbl_Incidents WHERE IncidentID = @ID", intIncidentID)))
    End Sub

    <Fact>
    Public Sub SignOffWaitsForALaterSignerWithoutAnEmail()
        Dim oSite As Site = Site.SignedOn()
        ' One run for a hazard and one for an incident, each with slot 3 given no email. Each
        ' array holds the record id, its record type, the table suffix and the key column.
        For Each arrRecord() As Object In {New Object() {NewHazard("No mail for slot 3", 2, 3), 1, "Hazards", "HazardID"}, New Object() {NewIncident("No mail for slot 3", 0, 3), 2, "Incidents", "IncidentID"}}
            Dim strSignOff As String = "SELECT SignOff FROM tbl_" & arrRecord(2) & " WHERE " & arrRecord(3) & " = @ID"
            ' Though slot 3 cannot be mailed, the sheet still offers it after slot 2: SignOff
            ' keeps the first signer's id and only turns -1 after the second signature.
            Assert.Equal("2", SignNext(oSite, arrRecord(0), arrRecord(1)))
            Assert.Equal(AdminID(), CInt(Value(strSignOff, arrRecord(0))))
            Assert.Equal("3", SignNext(oSite, arrRecord(0), arrRecord(1)))
            Assert.Equal(-1, CInt(Value(strSignOff, arrRecord(0))))
        Next
    End Sub

    <Fact>
    Public Sub SignOffWaitsForTheRiskAssessment()
        ' With risk 0 the sheet shows its message and offers no slot, so hdnContactSlotID comes
        ' back empty.
        Dim intHazardID As Integer = NewHazard("No risk yet", 0)
        Dim oSite As Site = Site.SignedOn()
        oSite.GetPage("signoff.aspx?recordid=" & intHazardID & "&recordtypeid=1")
        Assert.Contains("Sign Off cannot start until as Risk Assessment has been performed", oSite.LastPage)
        Assert.Equal("", oSite.FormFields()("hdnContactSlotID"))
    End Sub

    <Fact>
    Public Sub IncidentTypeSavedListedAndEditedInPlace()
        Dim intIncidentID As Integer = NewIncident("Incident with types")
        Dim oSite As Site = Site.SignedOn()
        oSite.GetPage("modules/incidenttypes/IncidentType_NearMiss.aspx?incidentid=" & intIncidentID)
        ' The new near-miss form already carries the id the type will be saved under; the test
        ' keeps it to find the row in the list and to reopen the record.
        Dim strTypeID As String = oSite.FormFields()("hdnIncidentTypeID")
        oSite.PostBack(New Hashtable From {{"txtNotes", "Nearly hit"}})
        Assert.Contains("top.window.close()", oSite.LastPage)

        oSite.GetPage("modules/incidenttypes/IncidentType_InjuryIllness.aspx?incidentid=" & intIncidentID)
        ' Medical attention 2 is read back from the injury table to show the list value is stored.
        oSite.PostBack(New Hashtable From {{"txtNotes", "Cut hand"}, {"lstMedicalAttention", "2"}})
        Assert.Equal(2, CInt(Value("SELECT MedicalAttentionID FROM tbl_IncidentType_InjuryIllness WHERE IncidentID = @ID", intIncidentID)))

        oSite.GetPage("incident_types.aspx?incidentid=" & intIncidentID)
        ' The list writes the handler with encoded quotes, hence Decoded; the near-miss row is
        ' found by its type id with '1' as the last argument.
        Assert.Contains("cmdRecordDblClick(this, '" & strTypeID & "', '1');", Decoded(oSite.LastPage))
        Assert.Contains("Injury Illness", oSite.LastPage)

        ' Opened again it shows the record, and saving updates it rather than adding one
        oSite.GetPage("modules/incidenttypes/IncidentType_NearMiss.aspx?incidentid=" & intIncidentID & "&incidenttypeid=" & strTypeID)
        Assert.Contains("Nearly hit", oSite.LastPage)
        oSite.PostBack(New Hashtable From {{"txtNotes", "Nearly hit twice"}})
        Dim tblTypes As DataTable = SqlHelper.ExecuteDataset(strDSN, CommandType.Text, "SELECT IncidentTypeID, Notes FROM tbl_IncidentType_NearMiss WHERE IncidentID = @ID", New SqlParameter("@ID", intIncidentID)).Tables(0)
        ' A single near-miss row still under the first id shows that the second save updated the
        ' record.
        Assert.Equal("Nearly hit twice", Assert.Single(tblTypes.Rows)("Notes"))
        Assert.Equal(strTypeID, tblTypes.Rows(0)("IncidentTypeID").ToString())

        ' A user who is no administrator opens the types of his own incident only, and saves into no other
        Dim strUsername As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim oContact As New OHSContacts With {.SiteID = 1, .Username = strUsername, .Password = "pw", .FirstName = "Una", .Surname = strUsername, _
            .IsUser = True, .LogonStatus = True, .Status = True}
        oContact.Set_ContactDetails()
        Dim oUser As Site = Site.SignedOn(strUsername, "pw")
        oUser.GetPage("modules/incidenttypes/IncidentType_NearMiss.aspx?incidentid=" & intIncidentID)
        Assert.EndsWith("/denied.aspx", oUser.LastURL)
        Dim intUserID As Integer = CInt(SqlHelper.ExecuteDataset(strDSN, CommandType.Text, "SELECT RecNum FROM tbl_Contacts WHERE Username = @Username", New SqlParameter("@Username", strUsername)).Tables(0).Rows(0)(0))
        ' Logging an incident in the user's name gives him a form he may open; the post then names
        ' the administrator's incident in hdnIncidentID instead.
        oUser.GetPage("modules/incidenttypes/IncidentType_NearMiss.aspx?incidentid=" & NewIncident("His incident", intUserID))
        oUser.PostBack(New Hashtable From {{"hdnIncidentID", intIncidentID.ToString}, {"txtNotes", "Not his"}})
        ' The administrator's incident still has just its one near-miss row, so the changed hidden
        ' field wrote nothing there.
        Assert.Equal(1, CInt(Value("SELECT COUNT(*) FROM tbl_IncidentType_NearMiss WHERE IncidentID = @ID", intIncidentID)))
    End Sub

    <Fact>
    Public Sub HazardLinkedAndUnlinked()
        Dim intIncidentID As Integer = NewIncident("Incident with a hazard")
        Dim intHazardID As Integer = NewHazard("Linked hazard")
        Dim oSite As Site = Site.SignedOn()
        oSite.GetPage("HazardLinkMgr.aspx?incidentid=" & intIncidentID)
        Assert.Contains("Incident_Hazards.aspx?incidentid=" & intIncidentID, oSite.LastPage)

        Dim strRemove As String = "cmdDelHazardLink('" & intIncidentID & "', '" & intHazardID & "');"
        ' hdnMode 1 links and 0 unlinks; each post is answered with the list, where a linked
        ' hazard shows a remove call naming both ids.
        oSite.Post("Incident_Hazards.aspx", New Hashtable From {{"hdnMode", "1"}, {"hdnIncidentID", intIncidentID}, {"hdnHazardID", intHazardID}})
        Assert.Contains(strRemove, Decoded(oSite.LastPage))
        ' Reloading by address shows the link was stored, not only echoed in the post's reply.
        Assert.Contains(strRemove, Decoded(oSite.GetPage("Incident_Hazards.aspx?incidentid=" & intIncidentID)))
        oSite.Post("Incident_Hazards.aspx", New Hashtable From {{"hdnMode", "0"}, {"hdnIncidentID", intIncidentID}, {"hdnHazardID", intHazardID}})
        Assert.DoesNotContain(strRemove, Decoded(oSite.LastPage))
        Assert.Equal(0, CInt(Value("SELECT COUNT(*) FROM tbl_IncidentHazards WHERE IncidentID = @ID", intIncidentID)))
        ' a visitor who has not signed on links nothing
        Call New Site().Post("Incident_Hazards.aspx", New Hashtable From {{"hdnMode", "1"}, {"hdnIncidentID", intIncidentID}, {"hdnHazardID", intHazardID}})
        Assert.Equal(0, CInt(Value("SELECT COUNT(*) FROM tbl_IncidentHazards WHERE IncidentID = @ID", intIncidentID)))
    End Sub

    ' Posts the search form as its Search button does, over yesterday to tomorrow
    Private Shared Function Search(ByVal oSite As Site, ByVal strKeywords As String) As String
        ' Loads the form first so PostBack has its fields. The range runs from the start of
        ' yesterday to the end of tomorrow, so records made during the test fall inside it
        ' whatever the hour.
        oSite.GetPage("search.aspx")
        Return oSite.PostBack(New Hashtable From {{"txtKeywords", strKeywords}, {"lstSearchWithin", "1"}, {"lstStatus", "101"}, {"txtPageNum", "1"}, {"txtDir", "0"}, _
            {"startDate", Format(Now.AddDays(-1), "yyyy-MM-dd") & " 00:00:00"}, {"endDate", Format(Now.AddDays(1), "yyyy-MM-dd") & " 23:59:59"}})
    End Function

    Private Shared Function RowCount(ByVal strPage As String) As Integer
        ' Each result row carries one double-click handler, so counting the handler's opening
        ' counts rows; the pattern needs the quotes decoded.
        Return Regex.Matches(Decoded(strPage), "ondblclick=""cmdRecordDblClick\(this, '").Count
    End Function

    ' The ids of the result rows, in the order shown
    Private Shared Function RowIDs(ByVal strPage As String) As Integer()
        ' Same match with the id captured, in page order: rows for 41 then 40 give {41, 40}.
        Return (From oMatch As Match In Regex.Matches(Decoded(strPage), "ondblclick=""cmdRecordDblClick\(this, '(\d+)'") Select CInt(oMatch.Groups(1).Value)).ToArray()
    End Function

    <Fact>
    Public Sub KeywordSearchFindsTheHazardAndPages()
        ' A fresh token matches only the hazard made here, so rows from earlier runs cannot add
        ' results.
        Dim strToken As String = "kw" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim intFound As Integer = NewHazard("Loose cable " & strToken)
        Dim intOther As Integer = NewHazard("Loose cable elsewhere")
        ' One more than the configured page size (20) under a second keyword
        Dim strMany As String = "kw" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The count label then reads 21 and the pages label 2: 20 rows on the first page and 1 on
        ' the second.
        For intCount As Integer = 1 To 21
            NewHazard("Frayed lead " & strMany)
        Next
        Dim oSite As Site = Site.SignedOn()

        ' The date range runs to this year and past it
        oSite.GetPage("search.aspx")
        ' The field7 year list must preselect the year one month ahead, which in December is next
        ' year; newlines become spaces because . does not match them.
        Assert.Matches("<select[^>]*id=""field7""[^>]*>.*<option selected=""selected"" value=""" & Year(Now.AddMonths(1)) & """", oSite.LastPage.Replace(vbLf, " "))

        Search(oSite, strToken)
        Assert.Contains("cmdRecordDblClick(this, '" & intFound & "');", Decoded(oSite.LastPage))
        Assert.DoesNotContain("cmdRecordDblClick(this, '" & intOther & "');", Decoded(oSite.LastPage))
        Assert.Equal(1, RowCount(oSite.LastPage))
        ' spaces around the words add no word that matches everything
        Search(oSite, strToken & "  ")
        Assert.Equal(1, RowCount(oSite.LastPage))

        Search(oSite, strMany)
        Assert.Matches("id=""lblNumRecords"">21<", oSite.LastPage)
        Assert.Matches("id=""lblNumPages"">2<", oSite.LastPage)
        Assert.Equal(20, RowCount(oSite.LastPage))
        ' txtDir 1 moves on from the page shown, so the label reads 2 and one row remains.
        oSite.PostBack(New Hashtable From {{"txtDir", "1"}})
        Assert.Matches("id=""lblPageNum"">2<", oSite.LastPage)
        Assert.Equal(1, RowCount(oSite.LastPage))
    End Sub

    <Fact>
    Public Sub SearchResultsSortByTheirHeaderBothWays()
        Dim strToken As String = "kw" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Made out of order (A, C, B), so a sort cannot pass by creation order: arrIDs(1) is C and
        ' arrIDs(2) is B.
        Dim arrIDs() As Integer = {NewHazard("A " & strToken), NewHazard("C " & strToken), NewHazard("B " & strToken)}
        Dim oSite As Site = Site.SignedOn()
        Search(oSite, strToken)
        ' the Description header sorts descending, then the same header ascending
        For Each arrOrder() As Integer In {New Integer() {arrIDs(1), arrIDs(2), arrIDs(0)}, New Integer() {arrIDs(0), arrIDs(2), arrIDs(1)}}
            ' The sort id is read afresh on each pass, so the second post sends whatever the
            ' re-sorted page offers; the passes expect C, B, A and then A, B, C.
            Dim strSort As String = Regex.Match(Decoded(oSite.LastPage), "javascript:cmdSort\((-?\d+)\);"" title=""Click to sort"">Description<").Groups(1).Value
            oSite.PostBack(New Hashtable From {{"txtOrderByID", strSort}})
            Assert.Equal(arrOrder, RowIDs(oSite.LastPage))
        Next
    End Sub

End Class
