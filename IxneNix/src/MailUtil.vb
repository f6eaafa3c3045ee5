''' <summary>
''' Fills e-mail templates by swapping bracketed placeholder tokens for values taken from a hazard,
''' incident or record-action object. Each Parse method takes the template text, runs a fixed
''' sequence of case-insensitive Replace calls over it, and returns the rewritten string. Nothing is
''' kept between calls, because every method makes its own DateFormat and its own local strings.
''' Dates are rendered through DateFormat after its Region is set from the caller's region ID. A
''' date whose rendered text equals a fixed literal clears its token instead of filling it. Tokens
''' whose source value is absent, such as contact fields for an out-of-range slot, are replaced with
''' empty text, so that token disappears from the output.
''' </summary>
Public Class MailUtil

    ''' <summary>
    ''' Returns the template exactly as given. The region ID is accepted but never read, and no
    ''' placeholders are substituted here. Callers that need hazard, incident or action tokens
    ''' filled must use the specific methods below.
    ''' </summary>
    Public Function ParseMailText(ByVal strMailText As String, ByVal intRegionID As Integer) As String

        Return strMailText

    End Function

    ''' <summary>
    ''' Builds the hazard version of the message. Contact fields come from one numbered contact
    ''' slot, then hazard fields, contact fields and finally the four dates are substituted, in that
    ''' order. Each Replace starts at character 1 and uses count -1, so every occurrence is changed.
    ''' It compares as text, so [hazardid] and [HazardID] are matched too. Because substitution is
    ''' sequential, text inserted by an earlier token is scanned by every later one. A Notes value
    ''' containing [HAZARDOWNER], for instance, would itself be expanded.
    ''' </summary>
    Public Function ParseHazardMailText(ByVal oHazardDetails As HazardDetails, ByVal intContactSlotID As Integer, ByVal strMailText As String, ByVal intRegionID As Integer) As String
        ' A fresh DateFormat is made per call, so the region assigned to it affects only this
        ' message. The region is assigned before the first DisplayFormat call, which the date
        ' section relies on.
        Dim DateFormat As New DateFormat
        ' Holds each formatted date only long enough for its unset-date check, then is overwritten
        ' by the next date.
        Dim strDate As String

        ' Every contact value starts as empty text. This is what the contact tokens receive when
        ' no valid slot is given.
        Dim strHazardContactTitle As String = ""
        Dim strHazardContactFirst As String = ""
        Dim strHazardContactMiddle As String = ""
        Dim strHazardContactLast As String = ""
        Dim strHazardContactKnownAs As String = ""
        Dim strHazardContactPhone As String = ""
        Dim strHazardContactFax As String = ""
        Dim strHazardContactMobile As String = ""
        Dim strHazardContactCompany As String = ""
        Dim strHazardContactPosition As String = ""
        Dim strHazardContactOrg1 As String = ""
        Dim strHazardContactOrg2 As String = ""
        Dim strHazardContactOrg3 As String = ""
        Dim strHazardContactEmployeeID As String = ""
        Dim strHazardContactEmail As String = ""

        ' Only slots 1 through 10 are read. Slot 0, negatives, or 11 and above skip the lookup and
        ' leave all contact tokens blank. For slot 3 the contact is HazardContacts(3), so the
        ' collection is indexed directly by the slot number. The CType requires that entry to be a
        ' HazardContactDetails, and any other stored type makes the cast throw.
        If intContactSlotID > 0 And intContactSlotID <= 10 Then
            With CType(oHazardDetails.HazardContacts(intContactSlotID), HazardDetails.HazardContactDetails)
                ' Values are copied into locals, so the Replace block below reads the same
                ' variables whether or not a slot was used.
                strHazardContactTitle = .Title
                strHazardContactFirst = .FirstName
                strHazardContactMiddle = .MiddleName
                strHazardContactLast = .Surname
                strHazardContactKnownAs = .KnownAs
                strHazardContactPhone = .Phone
                strHazardContactFax = .Fax
                strHazardContactMobile = .Mobile
                strHazardContactCompany = .Company
                strHazardContactPosition = .JobTitle
                strHazardContactOrg1 = .Org1
                strHazardContactOrg2 = .Org2
                strHazardContactOrg3 = .Org3
                strHazardContactEmployeeID = .EmployeeNumber
                strHazardContactEmail = .Email
            End With
        End If

        ' Allow it to find current date format
        DateFormat.Region = intRegionID

        ' Do replacements for simple property name and value pairs first
        strMailText = Replace(strMailText, "[HAZARDID]", oHazardDetails.HazardID.ToString, 1, -1, CompareMethod.Text)
        ' The closing bracket is part of each token. Tokens sharing a prefix, such as [HAZARDDATE]
        ' and [HAZARDDATEENTERED], therefore never match inside each other.
        strMailText = Replace(strMailText, "[HAZARDREFNUM]", oHazardDetails.ReferenceNum, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDDESCRIPTION]", oHazardDetails.Description, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDDETAILS]", oHazardDetails.Details, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDSUGGESTION]", oHazardDetails.Suggestion, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDNOTES]", oHazardDetails.Notes, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDTYPE]", oHazardDetails.HazardType, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDLOGGEDBY]", oHazardDetails.LoggedBy, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDREPORTEDBY]", oHazardDetails.ReportedBy, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDRECEIVEDBY]", oHazardDetails.ReceivedBy, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDLOCATION]", oHazardDetails.Location, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDSTATUS]", oHazardDetails.Status, 1, -1, CompareMethod.Text)
        ' The priority is inserted as its numeric ID via ToString, not as a name. A PriorityID of
        ' 2 puts 2 into the message.
        strMailText = Replace(strMailText, "[HAZARDPRIORITY]", oHazardDetails.PriorityID.ToString, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDOWNER]", oHazardDetails.Owner, 1, -1, CompareMethod.Text)
        ' Contact tokens use the locals filled above, so with slot 0, [HAZARDCONTACTEMAIL] becomes
        ' empty text.
        strMailText = Replace(strMailText, "[HAZARDCONTACTTITLE]", strHazardContactTitle, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTFIRST]", strHazardContactFirst, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTMIDDLE]", strHazardContactMiddle, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTLAST]", strHazardContactLast, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTKNOWNAS]", strHazardContactKnownAs, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTPHONE]", strHazardContactPhone, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTFAX]", strHazardContactFax, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTMOBILE]", strHazardContactMobile, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTCOMPANY]", strHazardContactCompany, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTPOSITION]", strHazardContactPosition, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTORG1]", strHazardContactOrg1, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTORG2]", strHazardContactOrg2, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTORG3]", strHazardContactOrg3, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTEMPLOYEEID]", strHazardContactEmployeeID, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[HAZARDCONTACTEMAIL]", strHazardContactEmail, 1, -1, CompareMethod.Text)

        ' Now format date parts
        strDate = DateFormat.DisplayFormat(oHazardDetails.HazardDate)
        ' A date counts as unset only when its formatted text is exactly this literal, and the
        ' token is then removed. Any other formatted text is inserted as the token's value. The
        ' check therefore depends on DisplayFormat producing exactly this text for an unset date
        ' under the chosen region. The else branch calls DisplayFormat again for insertion rather
        ' than reusing strDate.
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[HAZARDDATE]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[HAZARDDATE]", DateFormat.DisplayFormat(oHazardDetails.HazardDate), 1, -1, CompareMethod.Text)
        End If
        ' The same unset-date check applies to the entry date. strDate is reused for each date in
        ' turn.
        strDate = DateFormat.DisplayFormat(oHazardDetails.DateEntered)
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[HAZARDDATEENTERED]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[HAZARDDATEENTERED]", DateFormat.DisplayFormat(oHazardDetails.DateEntered), 1, -1, CompareMethod.Text)
        End If
        ' The last-updated date follows the same literal check before [HAZARDLASTUPDATED] is
        ' filled or cleared.
        strDate = DateFormat.DisplayFormat(oHazardDetails.LastUpdated)
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[HAZARDLASTUPDATED]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[HAZARDLASTUPDATED]", DateFormat.DisplayFormat(oHazardDetails.LastUpdated), 1, -1, CompareMethod.Text)
        End If
        ' The due date is checked the same way, so an unset due date leaves [HAZARDDUEDATE] empty
        ' rather than showing the literal.
        strDate = DateFormat.DisplayFormat(oHazardDetails.DueDate)
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[HAZARDDUEDATE]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[HAZARDDUEDATE]", DateFormat.DisplayFormat(oHazardDetails.DueDate), 1, -1, CompareMethod.Text)
        End If

        ' The returned string may still hold bracketed text that matches none of the tokens above,
        ' since unknown placeholders are left as they are.
        Return strMailText

    End Function

    ''' <summary>
    ''' Mirrors the hazard method for incidents. It uses the same slot range, the same order of
    ''' contact, field and date passes, and the same case-insensitive replace-all behaviour. The
    ''' tokens carry the INCIDENT prefix, and Witness and Consequence take the place of the hazard's
    ''' Suggestion, Notes and type. Hazard tokens in the template are not touched by this method.
    ''' </summary>
    Public Function ParseIncidentMailText(ByVal oIncidentDetails As IncidentDetails, ByVal intContactSlotID As Integer, ByVal strMailText As String, ByVal intRegionID As Integer) As String
        ' A separate DateFormat instance is used here too, so its region is independent of any
        ' hazard or action message built before.
        Dim DateFormat As New DateFormat
        Dim strDate As String

        ' Empty defaults again stand in for every contact value when the slot is out of range.
        Dim strIncidentContactTitle As String = ""
        Dim strIncidentContactFirst As String = ""
        Dim strIncidentContactMiddle As String = ""
        Dim strIncidentContactLast As String = ""
        Dim strIncidentContactKnownAs As String = ""
        Dim strIncidentContactPhone As String = ""
        Dim strIncidentContactFax As String = ""
        Dim strIncidentContactMobile As String = ""
        Dim strIncidentContactCompany As String = ""
        Dim strIncidentContactPosition As String = ""
        Dim strIncidentContactOrg1 As String = ""
        Dim strIncidentContactOrg2 As String = ""
        Dim strIncidentContactOrg3 As String = ""
        Dim strIncidentContactEmployeeID As String = ""
        Dim strIncidentContactEmail As String = ""

        ' Slots 1 to 10 read IncidentContacts at that index, and outside that range every incident
        ' contact token is cleared. The entry must be an IncidentContactDetails for the cast to
        ' succeed.
        If intContactSlotID > 0 And intContactSlotID <= 10 Then
            With CType(oIncidentDetails.IncidentContacts(intContactSlotID), IncidentDetails.IncidentContactDetails)
                strIncidentContactTitle = .Title
                strIncidentContactFirst = .FirstName
                strIncidentContactMiddle = .MiddleName
                strIncidentContactLast = .Surname
                strIncidentContactKnownAs = .KnownAs
                strIncidentContactPhone = .Phone
                strIncidentContactFax = .Fax
                strIncidentContactMobile = .Mobile
                strIncidentContactCompany = .Company
                strIncidentContactPosition = .JobTitle
                strIncidentContactOrg1 = .Org1
                strIncidentContactOrg2 = .Org2
                strIncidentContactOrg3 = .Org3
                strIncidentContactEmployeeID = .EmployeeNumber
                strIncidentContactEmail = .Email
            End With
        End If

        ' Allow it to find current date format
        DateFormat.Region = intRegionID

        ' Do replacements for simple property name and value pairs first
        strMailText = Replace(strMailText, "[INCIDENTID]", oIncidentDetails.IncidentID.ToString, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTREFNUM]", oIncidentDetails.ReferenceNum, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTDESCRIPTION]", oIncidentDetails.Description, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTDETAILS]", oIncidentDetails.Details, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTLOCATION]", oIncidentDetails.Location, 1, -1, CompareMethod.Text)
        ' Witness and Consequence are substituted in the same simple pass as the other incident
        ' fields, before any contact token.
        strMailText = Replace(strMailText, "[INCIDENTWITNESS]", oIncidentDetails.Witness, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTLOGGEDBY]", oIncidentDetails.LoggedBy, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTREPORTEDBY]", oIncidentDetails.ReportedBy, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTRECEIVEDBY]", oIncidentDetails.ReceivedBy, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONSEQUENCE]", oIncidentDetails.Consequence, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTSTATUS]", oIncidentDetails.Status, 1, -1, CompareMethod.Text)
        ' The priority is again inserted as its numeric ID. A PriorityID of 4 becomes 4, not a
        ' priority name.
        strMailText = Replace(strMailText, "[INCIDENTPRIORITY]", oIncidentDetails.PriorityID.ToString, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTOWNER]", oIncidentDetails.Owner, 1, -1, CompareMethod.Text)
        ' Contact tokens take the locals set from the chosen slot, or empty text when no slot was
        ' read.
        strMailText = Replace(strMailText, "[INCIDENTCONTACTTITLE]", strIncidentContactTitle, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTFIRST]", strIncidentContactFirst, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTMIDDLE]", strIncidentContactMiddle, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTLAST]", strIncidentContactLast, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTKNOWNAS]", strIncidentContactKnownAs, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTPHONE]", strIncidentContactPhone, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTFAX]", strIncidentContactFax, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTMOBILE]", strIncidentContactMobile, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTCOMPANY]", strIncidentContactCompany, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTPOSITION]", strIncidentContactPosition, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTORG1]", strIncidentContactOrg1, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTORG2]", strIncidentContactOrg2, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTORG3]", strIncidentContactOrg3, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTEMPLOYEEID]", strIncidentContactEmployeeID, 1, -1, CompareMethod.Text)
        strMailText = Replace(strMailText, "[INCIDENTCONTACTEMAIL]", strIncidentContactEmail, 1, -1, CompareMethod.Text)

        ' Now format date parts
        strDate = DateFormat.DisplayFormat(oIncidentDetails.IncidentDate)
        ' The same unset-date rule applies as for hazards: only the exact literal is cleared, and
        ' everything else is inserted.
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[INCIDENTDATE]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[INCIDENTDATE]", DateFormat.DisplayFormat(oIncidentDetails.IncidentDate), 1, -1, CompareMethod.Text)
        End If
        strDate = DateFormat.DisplayFormat(oIncidentDetails.DateEntered)
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[INCIDENTDATEENTERED]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[INCIDENTDATEENTERED]", DateFormat.DisplayFormat(oIncidentDetails.DateEntered), 1, -1, CompareMethod.Text)
        End If
        strDate = DateFormat.DisplayFormat(oIncidentDetails.LastUpdated)
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[INCIDENTLASTUPDATED]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[INCIDENTLASTUPDATED]", DateFormat.DisplayFormat(oIncidentDetails.LastUpdated), 1, -1, CompareMethod.Text)
        End If
        strDate = DateFormat.DisplayFormat(oIncidentDetails.DueDate)
        If strDate = "01/01/0001 12:00:00 AM" Then
            strMailText = Replace(strMailText, "[INCIDENTDUEDATE]", "", 1, -1, CompareMethod.Text)
        Else
            strMailText = Replace(strMailText, "[INCIDENTDUEDATE]", DateFormat.DisplayFormat(oIncidentDetails.DueDate), 1, -1, CompareMethod.Text)
        End If

        ' Unknown bracketed text survives into the result unchanged.
        Return strMailText

    End Function

    ''' <summary>
    ''' Fills action tokens from one record-action object. Unlike the other two methods, it has no
    ''' contact slot and takes an escalation level instead, which affects only
    ''' [ACTIONESCALATIONLEVEL]. The region is set before the With block, so every date token inside
    ''' it is formatted for that region.
    ''' </summary>
    Public Function ParseRecordActionMailText(ByVal oRecordActionDetails As RecordActionDetails, ByVal strMailText As String, ByVal intRegionID As Integer, ByVal intEscalationLevel As Integer) As String
        Dim DateFormat As New DateFormat
        Dim strDate As String

        ' Allow it to find current date format
        DateFormat.Region = intRegionID

        ' Inside the With block every .Member refers to oRecordActionDetails. Members are read
        ' directly, without the local copies the other methods make.
        With oRecordActionDetails
            strMailText = Replace(strMailText, "[RECORDACTIONID]", .RecordActionID.ToString, 1, -1, CompareMethod.Text)
            ' [PARENTID] and [PARENTTYPEID] carry only the numeric keys of the owning record, and
            ' no parent text is looked up here.
            strMailText = Replace(strMailText, "[PARENTID]", .ParentID.ToString, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[PARENTTYPEID]", .ParentTypeID.ToString, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONTITLE]", .ActionTitle, 1, -1, CompareMethod.Text)
            ' [ACTIONDETAILS] takes ActionDescription, so the token name and the property name
            ' differ.
            strMailText = Replace(strMailText, "[ACTIONDETAILS]", .ActionDescription, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONNOTES]", .Notes, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONRESOLUTION]", .Resolution, 1, -1, CompareMethod.Text)
            ' [ACTIONTYPE] runs before [ACTIONTYPEID], and the closing bracket stops the first
            ' from matching inside the second, so each gets its own value. The same holds for the
            ' status, risk and three custom pairs.
            strMailText = Replace(strMailText, "[ACTIONTYPE]", .ActionType, 1, -1, CompareMethod.Text)
            ' IDs are turned into text with CStr. An ActionTypeID of 7 becomes 7.
            strMailText = Replace(strMailText, "[ACTIONTYPEID]", CStr(.ActionTypeID), 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONSTATUS]", .ActionStatus, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONSTATUSID]", CStr(.ActionStatusID), 1, -1, CompareMethod.Text)
            ' PercentComplete is inserted as its ToString text with no percent sign added. A value
            ' of 50 becomes 50.
            strMailText = Replace(strMailText, "[ACTIONPERCENTCOMPLETE]", .PercentComplete.ToString, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONRISK]", .Risk, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONRISKID]", CStr(.RiskID), 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONCUSTOM1]", .ActionCustom1, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONCUSTOM1ID]", CStr(.ActionCustom1ID), 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONCUSTOM2]", .ActionCustom2, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONCUSTOM2ID]", CStr(.ActionCustom2ID), 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONCUSTOM3]", .ActionCustom3, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONCUSTOM3ID]", CStr(.ActionCustom3ID), 1, -1, CompareMethod.Text)

            ' Entry, update, due and completion dates each use the unset-date literal check. An
            ' unfinished action whose DateCompleted formats to that literal leaves
            ' [ACTIONDATECOMPLETED] empty.
            strDate = DateFormat.DisplayFormat(.DateEntered)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONDATEENTERED]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONDATEENTERED]", DateFormat.DisplayFormat(.DateEntered), 1, -1, CompareMethod.Text)
            End If
            strDate = DateFormat.DisplayFormat(.LastUpdated)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONLASTUPDATED]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONLASTUPDATED]", DateFormat.DisplayFormat(.LastUpdated), 1, -1, CompareMethod.Text)
            End If
            strDate = DateFormat.DisplayFormat(.DueDate)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONDUEDATE]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONDUEDATE]", DateFormat.DisplayFormat(.DueDate), 1, -1, CompareMethod.Text)
            End If
            strDate = DateFormat.DisplayFormat(.DateCompleted)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONDATECOMPLETED]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONDATECOMPLETED]", DateFormat.DisplayFormat(.DateCompleted), 1, -1, CompareMethod.Text)
            End If
            ' Assignee fields are inserted straight from the object, with no empty-slot handling
            ' of their own.
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOCOMPANY]", .AssignedToCompanyName, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOFIRSTNAME]", .AssignedToFirstName, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOLASTNAME]", .AssignedToLastName, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOPHONE]", .AssignedToPhone, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTODIVISION]", .AssignedToDivision, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTODEPARTMENT]", .AssignedToDepartment, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOLOCATION]", .AssignedToLocation, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOCOMPUTER]", .AssignedToComputer, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOUSERNAME]", .AssignedToUsername, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONASSIGNEDTOEMAIL]", .AssignedToEmail, 1, -1, CompareMethod.Text)


            ' The five trigger dates follow the same rule, each checked on its own. If Trigger3
            ' formats to the literal, [ACTIONTRIGGER3] is cleared while the others still fill.
            strDate = DateFormat.DisplayFormat(.Trigger1)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONTRIGGER1]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONTRIGGER1]", DateFormat.DisplayFormat(.Trigger1), 1, -1, CompareMethod.Text)
            End If
            strDate = DateFormat.DisplayFormat(.Trigger2)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONTRIGGER2]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONTRIGGER2]", DateFormat.DisplayFormat(.Trigger2), 1, -1, CompareMethod.Text)
            End If
            strDate = DateFormat.DisplayFormat(.Trigger3)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONTRIGGER3]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONTRIGGER3]", DateFormat.DisplayFormat(.Trigger3), 1, -1, CompareMethod.Text)
            End If
            strDate = DateFormat.DisplayFormat(.Trigger4)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONTRIGGER4]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONTRIGGER4]", DateFormat.DisplayFormat(.Trigger4), 1, -1, CompareMethod.Text)
            End If
            strDate = DateFormat.DisplayFormat(.Trigger5)
            If strDate = "01/01/0001 12:00:00 AM" Then
                strMailText = Replace(strMailText, "[ACTIONTRIGGER5]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONTRIGGER5]", DateFormat.DisplayFormat(.Trigger5), 1, -1, CompareMethod.Text)
            End If

            ' Recipient lists are inserted as stored, one token for each trigger number from 1 to
            ' 5.
            strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS1]", .Recipients1, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS2]", .Recipients2, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS3]", .Recipients3, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS4]", .Recipients4, 1, -1, CompareMethod.Text)
            strMailText = Replace(strMailText, "[ACTIONTRIGGERRECIPIENTS5]", .Recipients5, 1, -1, CompareMethod.Text)
            ' Zero clears the token. Any other value, including a negative one, is written as its
            ' number, so level 2 inserts 2.
            If intEscalationLevel = 0 Then
                strMailText = Replace(strMailText, "[ACTIONESCALATIONLEVEL]", "", 1, -1, CompareMethod.Text)
            Else
                strMailText = Replace(strMailText, "[ACTIONESCALATIONLEVEL]", intEscalationLevel.ToString, 1, -1, CompareMethod.Text)
            End If
        End With

        ' Like the other methods, this leaves unknown bracketed text untouched.
        Return strMailText

    End Function

End Class
