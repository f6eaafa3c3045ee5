' Holds one action record and its escalation settings in memory and moves them to and from SQL
' Server tables tbl_Actions and tbl_ActionEscalations, building SQL text from the fields and
' running it through SqlHelper. A caller sets ConnectionString and RecordActionID, then calls
' GetRecordActionDetails and GetRecordActionEscalations to fill the properties. After editing,
' SetRecordActionDetails and SetRecordActionEscalations each insert a row when none exists for the
' ID and update it otherwise. The lookup methods turn a type, status, risk or custom ID into its
' display text, falling back to Unassigned. GenerateAuditLogs compares a before copy with an after
' copy and writes one audit entry per change, and Clear resets every field but the connection
' string so an instance can be reused.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports CustomItemHandler

Public Class RecordActionDetails

    ''' <summary>
    ''' Handed unchanged to every SqlHelper call in this class. The class never assigns it and Clear
    ''' leaves it in place, so it must be set through ConnectionString before any load, save or
    ''' lookup method runs.
    ''' </summary>
    Dim strConnectionString As String

    ' ** RECORD DETAILS
    Dim intRecordActionID As Int32
    ''' <summary>
    ''' The parent fields tie the action to the record it belongs to. They reach the table only
    ''' through the insert in SetRecordActionDetails; the update statement there leaves ParentID,
    ''' ParentTypeID, SiteID and LoggedByID as they were first stored.
    ''' </summary>
    Dim intParentID As Int32
    Dim intParentTypeID As Int32
    ''' <summary>
    ''' Both Set methods derive the replication value 2 ^ SiteID from this field, and
    ''' GenerateAuditLogs passes this instance's value as the site of every audit entry it writes.
    ''' GetRecordActionDetails and GetRecordActionEscalations both overwrite it, so whichever of the
    ''' two runs last decides its value.
    ''' </summary>
    Dim intSiteID As Int32
    Dim intActionTypeID As Int32
    Dim intActionStatusID As Int32
    Dim intPercentComplete As Int32
    Dim intActionCustom1ID As Int32
    Dim intActionCustom2ID As Int32
    Dim intActionCustom3ID As Int32
    Dim intRiskID As Int32
    ''' <summary>
    ''' Holds the replication value read from whichever table was loaded last. Both Set methods
    ''' declare a local of the same name that hides this field, so saving never changes it; the
    ''' value they write is computed from SiteID instead.
    ''' </summary>
    Dim intSysReplication As Int32
    ''' <summary>
    ''' The date fields use Nothing, the zero Date 0001-01-01 00:00:00, to mean no date. Loading
    ''' turns a NULL column into that value, and the Set methods turn any value falling on that
    ''' calendar day back into NULL.
    ''' </summary>
    Dim datDateEntered As Date
    Dim datLastUpdated As Date
    Dim datDateStarted As Date
    Dim datDueDate As Date
    Dim datDateCompleted As Date
    ''' <summary>
    ''' Five escalation slots, each made of a trigger date, a recipients string and a trigger
    ''' status. They live in tbl_ActionEscalations rather than tbl_Actions and are moved only by
    ''' GetRecordActionEscalations and SetRecordActionEscalations.
    ''' </summary>
    Dim datTrigger1 As Date
    Dim datTrigger2 As Date
    Dim datTrigger3 As Date
    Dim datTrigger4 As Date
    Dim datTrigger5 As Date
    ''' <summary>
    ''' Each recipients value is kept as one string. This class neither splits nor checks it, and it
    ''' doubles single quotes only while building SQL text.
    ''' </summary>
    Dim strRecipients1 As String
    Dim strRecipients2 As String
    Dim strRecipients3 As String
    Dim strRecipients4 As String
    Dim strRecipients5 As String
    ''' <summary>
    ''' Trigger statuses are plain integers, with a NULL column loaded as 0. Only the property
    ''' setters and Clear change them, and GenerateAuditLogs never compares them.
    ''' </summary>
    Dim intTriggerStatus1 As Int32
    Dim intTriggerStatus2 As Int32
    Dim intTriggerStatus3 As Int32
    Dim intTriggerStatus4 As Int32
    Dim intTriggerStatus5 As Int32
    ''' <summary>
    ''' Contact key of the person who logged the action. GetRecordActionDetails matches it against
    ''' RecNum in tbl_Contacts to fetch first and last names, and GenerateAuditLogs passes this
    ''' instance's value as the user of each audit entry.
    ''' </summary>
    Dim intLoggedByID As Int32
    Dim strOHSUserFirstName As String
    Dim strOHSUserLastName As String
    ''' <summary>
    ''' Built as first name, a space, then last name, and only when the loaded row has a LoggedByID.
    ''' For example, first name A and last name B give A B, while two empty names give a single
    ''' space.
    ''' </summary>
    Dim strOHSUserFullName As String

    ' Drop Down Fields
    Dim strActionTitle As String
    ''' <summary>
    ''' Free text fields. Loading turns a NULL column into an empty string, and saving doubles each
    ''' embedded single quote.
    ''' </summary>
    Dim strActionDescription As String
    Dim strNotes As String
    Dim strResolution As String
    ''' <summary>
    ''' Display texts for the lookup IDs, filled by subqueries in GetRecordActionDetails. Neither
    ''' Set method writes them, because only the matching ID fields are saved, so changing one of
    ''' these strings alone changes nothing in the database.
    ''' </summary>
    Dim strActionType As String
    Dim strActionStatus As String
    Dim strActionCustom1 As String
    Dim strActionCustom2 As String
    Dim strActionCustom3 As String
    Dim strRisk As String

    ' Assigned To Structure
    Dim intAssignedToCompanyID As Int32
    ''' <summary>
    ''' The assigned-to values are read from and written to columns of the action row itself, not
    ''' joined from another table. Editing them here and saving therefore overwrites the stored copy
    ''' directly.
    ''' </summary>
    Dim intAssignedToContactID As Int32
    Dim strAssignedToCompanyName As String
    Dim strAssignedToFirstName As String
    Dim strAssignedToLastName As String
    Dim strAssignedToEmail As String
    Dim strAssignedToUsername As String
    Dim strAssignedToPhone As String
    Dim strAssignedToDivision As String
    Dim strAssignedToDepartment As String
    Dim strAssignedToLocation As String
    Dim strAssignedToComputer As String

    'Action Custom Check
    Dim blnActionCheck1 As Boolean

    Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(value As String)
            strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Used in the WHERE clause of every load, existence check and update in this class, and
    ''' inserted as RecordActionID for a new row. The class never generates it. The existence check
    ''' sends an ID that is already stored down the update path instead of the insert.
    ''' </summary>
    Property RecordActionID() As Int32
        Get
            Return intRecordActionID
        End Get
        Set(ByVal Value As Int32)
            intRecordActionID = Value
        End Set
    End Property

    Property ParentID() As Int32
        Get
            Return intParentID
        End Get
        Set(ByVal Value As Int32)
            intParentID = Value
        End Set
    End Property

    Property ParentTypeID() As Int32
        Get
            Return intParentTypeID
        End Get
        Set(ByVal Value As Int32)
            intParentTypeID = Value
        End Set
    End Property

    Property SiteID() As Int32
        Get
            Return intSiteID
        End Get
        Set(ByVal Value As Int32)
            intSiteID = Value
        End Set
    End Property

    Property LoggedByID() As Int32
        Get
            Return intLoggedByID
        End Get
        Set(ByVal Value As Int32)
            intLoggedByID = Value
        End Set
    End Property

    Property OHSUserFirstName() As String
        Get
            Return strOHSUserFirstName
        End Get
        Set(ByVal Value As String)
            strOHSUserFirstName = Value
        End Set
    End Property

    Property OHSUserLastName() As String
        Get
            Return strOHSUserLastName
        End Get
        Set(ByVal Value As String)
            strOHSUserLastName = Value
        End Set
    End Property

    Property OHSUserFullName() As String
        Get
            Return strOHSUserFullName
        End Get
        Set(ByVal Value As String)
            strOHSUserFullName = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the ID is saved. The ActionType text is refreshed only by the next
    ''' GetRecordActionDetails.
    ''' </summary>
    Property ActionTypeID() As Int32
        Get
            Return intActionTypeID
        End Get
        Set(ByVal Value As Int32)
            intActionTypeID = Value
        End Set
    End Property

    ''' <summary>
    ''' The custom IDs follow the same rule as ActionTypeID. In audit text their headings come from
    ''' system labels rather than fixed words.
    ''' </summary>
    Property ActionCustom1ID() As Int32
        Get
            Return intActionCustom1ID
        End Get
        Set(ByVal Value As Int32)
            intActionCustom1ID = Value
        End Set
    End Property

    Property ActionCustom2ID() As Int32
        Get
            Return intActionCustom2ID
        End Get
        Set(ByVal Value As Int32)
            intActionCustom2ID = Value
        End Set
    End Property

    Property ActionCustom3ID() As Int32
        Get
            Return intActionCustom3ID
        End Get
        Set(ByVal Value As Int32)
            intActionCustom3ID = Value
        End Set
    End Property

    ''' <summary>
    ''' If the new copy's status differs from the old one and equals 1, GenerateAuditLogs stamps the
    ''' new copy's DateCompleted with the current time.
    ''' </summary>
    Property ActionStatusID() As Int32
        Get
            Return intActionStatusID
        End Get
        Set(ByVal Value As Int32)
            intActionStatusID = Value
        End Set
    End Property

    ''' <summary>
    ''' No range is enforced. Whatever integer is set is saved as it is and compared as a plain
    ''' number in GenerateAuditLogs.
    ''' </summary>
    Property PercentComplete() As Int32
        Get
            Return intPercentComplete
        End Get
        Set(ByVal Value As Int32)
            intPercentComplete = Value
        End Set
    End Property

    Property RiskID() As Int32
        Get
            Return intRiskID
        End Get
        Set(ByVal Value As Int32)
            intRiskID = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes only the stored field. Setting it has no effect on what SetRecordActionDetails or
    ''' SetRecordActionEscalations write, since both compute their own value from SiteID.
    ''' </summary>
    Property SysReplication() As Int32
        Get
            Return intSysReplication
        End Get
        Set(ByVal Value As Int32)
            intSysReplication = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved as 1 for True and 0 for False. On load, a NULL column reads back as False.
    ''' </summary>
    Property ActionCheck1() As Boolean
        Get
            Return blnActionCheck1
        End Get
        Set(ByVal Value As Boolean)
            blnActionCheck1 = Value
        End Set
    End Property

    Property ActionTitle() As String
        Get
            Return strActionTitle
        End Get
        Set(ByVal Value As String)
            strActionTitle = Value
        End Set
    End Property

    Property ActionDescription() As String
        Get
            Return strActionDescription
        End Get
        Set(ByVal Value As String)
            strActionDescription = Value
        End Set
    End Property

    Property Notes() As String
        Get
            Return strNotes
        End Get
        Set(ByVal Value As String)
            strNotes = Value
        End Set
    End Property

    Property Resolution() As String
        Get
            Return strResolution
        End Get
        Set(ByVal Value As String)
            strResolution = Value
        End Set
    End Property

    Property ActionType() As String
        Get
            Return strActionType
        End Get
        Set(ByVal Value As String)
            strActionType = Value
        End Set
    End Property

    Property ActionStatus() As String
        Get
            Return strActionStatus
        End Get
        Set(ByVal Value As String)
            strActionStatus = Value
        End Set
    End Property

    Property ActionCustom1() As String
        Get
            Return strActionCustom1
        End Get
        Set(ByVal Value As String)
            strActionCustom1 = Value
        End Set
    End Property

    Property ActionCustom2() As String
        Get
            Return strActionCustom2
        End Get
        Set(ByVal Value As String)
            strActionCustom2 = Value
        End Set
    End Property

    Property ActionCustom3() As String
        Get
            Return strActionCustom3
        End Get
        Set(ByVal Value As String)
            strActionCustom3 = Value
        End Set
    End Property

    Property Risk() As String
        Get
            Return strRisk
        End Get
        Set(ByVal Value As String)
            strRisk = Value
        End Set
    End Property

    ''' <summary>
    ''' The insert sets DateEntered to the current local time, and the update statement never writes
    ''' it. Assigning this property before saving therefore leaves the stored value as it was.
    ''' </summary>
    Property DateEntered() As Date
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As Date)
            datDateEntered = Value
        End Set
    End Property

    ''' <summary>
    ''' Every insert and update replaces LastUpdated with the current local time, so this property
    ''' only reflects the table after a load.
    ''' </summary>
    Property LastUpdated() As Date
        Get
            Return datLastUpdated
        End Get
        Set(ByVal Value As Date)
            datLastUpdated = Value
        End Set
    End Property

    Property DateStarted() As Date
        Get
            Return datDateStarted
        End Get
        Set(ByVal Value As Date)
            datDateStarted = Value
        End Set
    End Property

    Property DueDate() As Date
        Get
            Return datDueDate
        End Get
        Set(ByVal Value As Date)
            datDueDate = Value
        End Set
    End Property

    Property DateCompleted() As Date
        Get
            Return datDateCompleted
        End Get
        Set(ByVal Value As Date)
            datDateCompleted = Value
        End Set
    End Property

    Property AssignedToCompanyID() As Int32
        Get
            Return intAssignedToCompanyID
        End Get
        Set(ByVal Value As Int32)
            intAssignedToCompanyID = Value
        End Set
    End Property

    Property AssignedToContactID() As Int32
        Get
            Return intAssignedToContactID
        End Get
        Set(ByVal Value As Int32)
            intAssignedToContactID = Value
        End Set
    End Property

    ''' <summary>
    ''' A difference in any of the ten assigned-to text properties between two copies triggers one
    ''' combined audit entry in GenerateAuditLogs.
    ''' </summary>
    Property AssignedToCompanyName() As String
        Get
            Return strAssignedToCompanyName
        End Get
        Set(ByVal Value As String)
            strAssignedToCompanyName = Value
        End Set
    End Property

    Property AssignedToFirstName() As String
        Get
            Return strAssignedToFirstName
        End Get
        Set(ByVal Value As String)
            strAssignedToFirstName = Value
        End Set
    End Property

    Property AssignedToLastName() As String
        Get
            Return strAssignedToLastName
        End Get
        Set(ByVal Value As String)
            strAssignedToLastName = Value
        End Set
    End Property

    Property AssignedToEmail() As String
        Get
            Return strAssignedToEmail
        End Get
        Set(ByVal Value As String)
            strAssignedToEmail = Value
        End Set
    End Property


    Property AssignedToUsername() As String
        Get
            Return strAssignedToUsername
        End Get
        Set(ByVal Value As String)
            strAssignedToUsername = Value
        End Set
    End Property

    Property AssignedToPhone() As String
        Get
            Return strAssignedToPhone
        End Get
        Set(ByVal Value As String)
            strAssignedToPhone = Value
        End Set
    End Property

    Property AssignedToDivision() As String
        Get
            Return strAssignedToDivision
        End Get
        Set(ByVal Value As String)
            strAssignedToDivision = Value
        End Set
    End Property

    Property AssignedToDepartment() As String
        Get
            Return strAssignedToDepartment
        End Get
        Set(ByVal Value As String)
            strAssignedToDepartment = Value
        End Set
    End Property

    Property AssignedToLocation() As String
        Get
            Return strAssignedToLocation
        End Get
        Set(ByVal Value As String)
            strAssignedToLocation = Value
        End Set
    End Property

    Property AssignedToComputer() As String
        Get
            Return strAssignedToComputer
        End Get
        Set(ByVal Value As String)
            strAssignedToComputer = Value
        End Set
    End Property

    ''' <summary>
    ''' A NULL Trigger1 column loads as the zero Date. When that slot is later given a date,
    ''' GenerateAuditLogs prints the old value as the minimum date.
    ''' </summary>
    Property Trigger1() As Date
        Get
            Return datTrigger1
        End Get
        Set(ByVal Value As Date)
            datTrigger1 = Value
        End Set
    End Property

    Property Trigger2() As Date
        Get
            Return datTrigger2
        End Get
        Set(ByVal Value As Date)
            datTrigger2 = Value
        End Set
    End Property

    Property Trigger3() As Date
        Get
            Return datTrigger3
        End Get
        Set(ByVal Value As Date)
            datTrigger3 = Value
        End Set
    End Property

    Property Trigger4() As Date
        Get
            Return datTrigger4
        End Get
        Set(ByVal Value As Date)
            datTrigger4 = Value
        End Set
    End Property

    Property Trigger5() As Date
        Get
            Return datTrigger5
        End Get
        Set(ByVal Value As Date)
            datTrigger5 = Value
        End Set
    End Property

    Property Recipients1() As String
        Get
            Return strRecipients1
        End Get
        Set(ByVal Value As String)
            strRecipients1 = Value
        End Set
    End Property

    Property Recipients2() As String
        Get
            Return strRecipients2
        End Get
        Set(ByVal Value As String)
            strRecipients2 = Value
        End Set
    End Property

    Property Recipients3() As String
        Get
            Return strRecipients3
        End Get
        Set(ByVal Value As String)
            strRecipients3 = Value
        End Set
    End Property

    Property Recipients4() As String
        Get
            Return strRecipients4
        End Get
        Set(ByVal Value As String)
            strRecipients4 = Value
        End Set
    End Property

    Property Recipients5() As String
        Get
            Return strRecipients5
        End Get
        Set(ByVal Value As String)
            strRecipients5 = Value
        End Set
    End Property

    Property TriggerStatus1() As Int32
        Get
            Return intTriggerStatus1
        End Get
        Set(ByVal Value As Int32)
            intTriggerStatus1 = Value
        End Set
    End Property

    Property TriggerStatus2() As Int32
        Get
            Return intTriggerStatus2
        End Get
        Set(ByVal Value As Int32)
            intTriggerStatus2 = Value
        End Set
    End Property

    Property TriggerStatus3() As Int32
        Get
            Return intTriggerStatus3
        End Get
        Set(ByVal Value As Int32)
            intTriggerStatus3 = Value
        End Set
    End Property

    Property TriggerStatus4() As Int32
        Get
            Return intTriggerStatus4
        End Get
        Set(ByVal Value As Int32)
            intTriggerStatus4 = Value
        End Set
    End Property

    Property TriggerStatus5() As Int32
        Get
            Return intTriggerStatus5
        End Get
        Set(ByVal Value As Int32)
            intTriggerStatus5 = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the tbl_Actions row for RecordActionID into the fields and returns True when a row was
    ''' found. Otherwise it returns False and every field keeps its previous value. Lookup texts
    ''' come from correlated subqueries in the same statement, so one round trip fills both the IDs
    ''' and their display names.
    ''' </summary>
    Public Function GetRecordActionDetails() As Boolean

        Dim drAction As SqlDataReader
        Dim strSQL As String
        Dim blnResult As Boolean

        blnResult = False

        ' Each subquery yields NULL when no lookup row matches, for example for an ActionTypeID of
        ' 0, and the string fields below turn that NULL into an empty string. The logged-by names
        ' are matched on tbl_Contacts.RecNum. The fragment ends with a space and no comma because
        ' FROM follows it directly.
        Dim strAssignedToSQL As String = "(SELECT FirstName FROM tbl_Contacts WHERE RecNum = tbl_Actions.LoggedByID) AS OHSFirstName, " & _
                          "(SELECT Surname FROM tbl_Contacts WHERE RecNum = tbl_Actions.LoggedByID) AS OHSLastName, " & _
                          "(SELECT ActionType FROM tbl_ActionTypes WHERE ActionTypeID = tbl_Actions.ActionTypeID) AS ActionType, " & _
                          "(SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = tbl_Actions.ActionStatusID) AS ActionStatus, " & _
                          "(SELECT Risk FROM tbl_ActionRisk WHERE RiskID = tbl_Actions.RiskID) AS Risk, " & _
                          "(SELECT ActionCustom1 FROM tbl_ActionCustom1 WHERE ActionCustom1ID = tbl_Actions.ActionCustom1ID) AS ActionCustom1, " & _
                          "(SELECT ActionCustom2 FROM tbl_ActionCustom2 WHERE ActionCustom2ID = tbl_Actions.ActionCustom2ID) AS ActionCustom2, " & _
                          "(SELECT ActionCustom3 FROM tbl_ActionCustom3 WHERE ActionCustom3ID = tbl_Actions.ActionCustom3ID) AS ActionCustom3 "

        ' The plain column list ends with a comma so the subquery fragment can be appended
        ' straight after it. The key is inserted as its decimal text, so an ID of 42 yields WHERE
        ' RecordActionID = 42.
        strSQL = "SELECT ParentID, ParentTypeID, SiteID, LoggedByID, ActionTitle, ActionDescription, ActionTypeID, " & _
                 "ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, PercentComplete, " & _
                 "DateEntered, LastUpdated, DateStarted, DueDate, DateCompleted, RiskID, ActionCheck1, Resolution, SysReplication, " & _
                 "AssignedToCompanyName, AssignedToCompanyID, AssignedToContactID, AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer, " & _
                 strAssignedToSQL & _
                 "FROM tbl_Actions " & _
                 "WHERE RecordActionID = " & intRecordActionID.ToString

        ' When given a connection string, SqlHelper opens its own connection for this reader, and
        ' closing the reader below releases it. The reader is closed on both the found and the
        ' not-found paths.
        drAction = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' Only the first row is read; any further rows with the same key would be ignored.
        If drAction.Read() Then

            'Indicate that a record was found
            blnResult = True

            ' Every integer column follows this pattern: a NULL becomes 0, and any other value
            ' arrives as an Object and is converted implicitly to Int32.
            If Not (IsDBNull(drAction.Item("ParentID"))) Then
                intParentID = drAction.Item("ParentID")
            Else
                intParentID = 0
            End If

            If Not (IsDBNull(drAction.Item("ParentTypeID"))) Then
                intParentTypeID = drAction.Item("ParentTypeID")
            Else
                intParentTypeID = 0
            End If

            If Not (IsDBNull(drAction.Item("SiteID"))) Then
                intSiteID = drAction.Item("SiteID")
            Else
                intSiteID = 0
            End If

            If Not (IsDBNull(drAction.Item("ActionTypeID"))) Then
                intActionTypeID = drAction.Item("ActionTypeID")
            Else
                intActionTypeID = 0
            End If

            If Not (IsDBNull(drAction.Item("ActionCustom1ID"))) Then
                intActionCustom1ID = drAction.Item("ActionCustom1ID")
            Else
                intActionCustom1ID = 0
            End If

            If Not (IsDBNull(drAction.Item("ActionCustom2ID"))) Then
                intActionCustom2ID = drAction.Item("ActionCustom2ID")
            Else
                intActionCustom2ID = 0
            End If

            If Not (IsDBNull(drAction.Item("ActionCustom3ID"))) Then
                intActionCustom3ID = drAction.Item("ActionCustom3ID")
            Else
                intActionCustom3ID = 0
            End If

            If Not (IsDBNull(drAction.Item("ActionStatusID"))) Then
                intActionStatusID = drAction.Item("ActionStatusID")
            Else
                intActionStatusID = 0
            End If

            If Not (IsDBNull(drAction.Item("PercentComplete"))) Then
                intPercentComplete = drAction.Item("PercentComplete")
            Else
                intPercentComplete = 0
            End If

            If Not (IsDBNull(drAction.Item("RiskID"))) Then
                intRiskID = drAction.Item("RiskID")
            Else
                intRiskID = 0
            End If

            ' Concatenating with an empty string turns a DBNull into an empty string and any other
            ' value into its text, so after a load these fields are never Nothing.
            strActionTitle = "" & drAction.Item("ActionTitle")
            strActionDescription = "" & drAction.Item("ActionDescription")
            strNotes = "" & drAction.Item("Notes")
            strResolution = "" & drAction.Item("Resolution")

            'Use the LoggedByID to get the user name from the Contacts table
            If Not (IsDBNull(drAction.Item("LoggedByID"))) Then
                ' Reached only when LoggedByID is not NULL. With a NULL there is no else branch,
                ' so this ID and the three name fields keep whatever an earlier load, setter or
                ' Clear left in them.
                intLoggedByID = drAction.Item("LoggedByID")
                strOHSUserFirstName = "" & drAction.Item("OHSFirstName")
                strOHSUserLastName = "" & drAction.Item("OHSLastName")
                strOHSUserFullName = strOHSUserFirstName & " " & strOHSUserLastName
            End If

            If Not (IsDBNull(drAction.Item("DateEntered"))) Then
                datDateEntered = drAction.Item("DateEntered")
            Else
                ' A NULL date becomes the zero Date, which both Set methods write back as NULL, so
                ' a missing date survives a load and save unchanged.
                datDateEntered = Nothing
            End If

            If Not (IsDBNull(drAction.Item("LastUpdated"))) Then
                datLastUpdated = drAction.Item("LastUpdated")
            Else
                datLastUpdated = Nothing
            End If

            If Not (IsDBNull(drAction.Item("DateStarted"))) Then
                datDateStarted = drAction.Item("DateStarted")
            Else
                datDateStarted = Nothing
            End If

            If Not (IsDBNull(drAction.Item("DueDate"))) Then
                datDueDate = drAction.Item("DueDate")
            Else
                datDueDate = Nothing
            End If

            If Not (IsDBNull(drAction.Item("DateCompleted"))) Then
                datDateCompleted = drAction.Item("DateCompleted")
            Else
                datDateCompleted = Nothing
            End If

            If Not (IsDBNull(drAction.Item("SysReplication"))) Then
                ' The stored replication value is kept only for reading. The Set methods below
                ' never write it back from this field.
                intSysReplication = drAction.Item("SysReplication")
            Else
                intSysReplication = 0
            End If

            If Not (IsDBNull(drAction.Item("AssignedToCompanyID"))) Then
                intAssignedToCompanyID = drAction.Item("AssignedToCompanyID")
            Else
                intAssignedToCompanyID = 0
            End If

            If Not (IsDBNull(drAction.Item("AssignedToContactID"))) Then
                intAssignedToContactID = drAction.Item("AssignedToContactID")
            Else
                intAssignedToContactID = 0
            End If

            ' A lookup ID with no matching row makes its subquery return NULL, which becomes an
            ' empty string here rather than the Unassigned text returned by the separate lookup
            ' methods.
            strActionType = "" & drAction.Item("ActionType")
            strActionCustom1 = "" & drAction.Item("ActionCustom1")
            strActionCustom2 = "" & drAction.Item("ActionCustom2")
            strActionCustom3 = "" & drAction.Item("ActionCustom3")
            strActionStatus = "" & drAction.Item("ActionStatus")
            strRisk = "" & drAction.Item("Risk")

            ' A NULL flag reads as False. Otherwise the bit value is compared with True so the
            ' field always ends up as a plain Boolean.
            If Not (IsDBNull(drAction.Item("ActionCheck1"))) Then
                If drAction.Item("ActionCheck1") = True Then
                    blnActionCheck1 = True
                Else
                    blnActionCheck1 = False
                End If
            Else
                blnActionCheck1 = False
            End If

            ' These are direct columns of tbl_Actions, so NULLs simply become empty strings and no
            ' lookup is involved.
            strAssignedToCompanyName = "" & drAction.Item("AssignedToCompanyName")
            strAssignedToFirstName = "" & drAction.Item("AssignedToFirstName")
            strAssignedToLastName = "" & drAction.Item("AssignedToLastName")
            strAssignedToEmail = "" & drAction.Item("AssignedToEmail")
            strAssignedToUsername = "" & drAction.Item("AssignedToUsername")
            strAssignedToPhone = "" & drAction.Item("AssignedToPhone")
            strAssignedToDivision = "" & drAction.Item("AssignedToDivision")
            strAssignedToDepartment = "" & drAction.Item("AssignedToDepartment")
            strAssignedToLocation = "" & drAction.Item("AssignedToLocation")
            strAssignedToComputer = "" & drAction.Item("AssignedToComputer")

        End If

        ' Close the DataReader
        drAction.Close()
        drAction = Nothing

        ' True means a row was found and the fields were overwritten from it. False means no field
        ' was touched.
        Return blnResult

    End Function

    ''' <summary>
    ''' Saves the fields to tbl_Actions. A count query chooses between INSERT and UPDATE, then one
    ''' statement runs through SqlHelper, and the method returns True when that statement reports at
    ''' least one affected row. The check and the write are separate commands on separate
    ''' connections.
    ''' </summary>
    Public Function SetRecordActionDetails() As Boolean

        Dim blnResult As Boolean
        Dim blnNew As Boolean

        Dim drResult As SqlDataReader
        Dim strSQL As String

        Dim intRecCount As Int32
        Dim intRowsAffected As Int32

        blnNew = True
        blnResult = False

        ' This local hides the field of the same name for the rest of the method. The ^ operator
        ' yields a Double, which is converted to Int32: SiteID 0 gives 1, 3 gives 8 and 10 gives
        ' 1024. A SiteID of 31 or more exceeds Int32 and throws an OverflowException before any
        ' SQL runs, while negative SiteIDs give fractions that round to 0.
        Dim intSysReplication As Int32

        'CHANGE THE ORIGINAL SYS REP FOR THE SPECIFIC SITE VALUE
        intSysReplication = 2 ^ intSiteID

        ' CHECK TO SEE IF RECORD EXISTS IN ACTIONS TABLE
        strSQL = "SELECT COUNT(RecordActionID) AS NumRec FROM tbl_Actions " & _
        "WHERE RecordActionID = " & intRecordActionID.ToString()
        ' COUNT returns exactly one row even when nothing matches, so Read normally succeeds. A
        ' count of 0 leads to the insert, and any other count leads to the update.
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
        intRecCount = 0

        If drResult.Read() Then
            intRecCount = drResult.Item("NumRec")
        End If

        ' blnNew stays True only when no row with this RecordActionID exists yet.
        If intRecCount <> 0 Then blnNew = False

        'Close the DataReader
        drResult.Close()
        drResult = Nothing

        ' INSERT -------------------------------------------------------------------------------------------

        If blnNew = True Then

            ' Unlike the update below, the insert column list includes RecordActionID, ParentID,
            ' ParentTypeID, SiteID, LoggedByID and DateEntered, so those columns are set only when
            ' the row is first created.
            Dim strInsertIntoSQL As String

            ' Values are appended in exactly the order of the 35 columns in the list above.
            ' Adding, removing or moving a column in one string without the other shifts every
            ' later value into the wrong column. Text values are wrapped in single quotes with
            ' each embedded quote doubled, so it's becomes 'it''s' and the quote does not end the
            ' SQL literal early. DateEntered and LastUpdated both receive the current local time,
            ' formatted on a 24-hour clock. For example, five past two in the afternoon becomes
            ' 14:05:00.
            Dim strCommaSeperatedValues As String

            ' Build Comma Seperated Insert SQL Statement
            strInsertIntoSQL = "(RecordActionID, ParentID, ParentTypeID, SiteID, LoggedByID, ActionTitle, ActionDescription, " & _
                                    "ActionTypeID, ActionCustom1ID, ActionCustom2ID, ActionCustom3ID, Notes, ActionStatusID, " & _
                                    "PercentComplete, DateEntered, LastUpdated, DateStarted, DueDate, DateCompleted, RiskID, " & _
                                    "ActionCheck1, Resolution, AssignedToCompanyID, AssignedToContactID, AssignedToCompanyName, " & _
                                    "AssignedToFirstName, AssignedToLastName, AssignedToEmail, AssignedToUsername, AssignedToPhone, " & _
                                    "AssignedToDivision, AssignedToDepartment, AssignedToLocation, AssignedToComputer, SysReplication)"

            ' Build the First set of Comma Seperated Values
            strCommaSeperatedValues = "(" & intRecordActionID.ToString() & ", " & _
                                    intParentID.ToString() & ", " & _
                                    intParentTypeID.ToString() & ", " & _
                                    intSiteID.ToString() & ", " & _
                                    LoggedByID.ToString() & ", '" & _
                                    Replace(strActionTitle, "'", "''") & "', '" & _
                                    Replace(strActionDescription, "'", "''") & "', " & _
                                    intActionTypeID.ToString() & ", " & _
                                    intActionCustom1ID.ToString() & ", " & _
                                    intActionCustom2ID.ToString() & ", " & _
                                    intActionCustom3ID.ToString() & ", '" & _
                                    Replace(strNotes, "'", "''") & "', " & _
                                    intActionStatusID.ToString() & ", " & _
                                    intPercentComplete.ToString() & ", '" & _
                                    Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', '" & _
                                    Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', "

            ' Handle "0" Dates
            If Format(datDateStarted, "yyyy-MM-dd") = "0001-01-01" Then
                ' The check compares only the formatted day, so the zero Date and any time on
                ' 0001-01-01 become NULL. A DateStarted that was never set stays 0001-01-01
                ' 00:00:00 and is saved as NULL.
                strCommaSeperatedValues &= "NULL, "
            Else
                ' In a .NET custom format the / stands for the current culture's date separator
                ' and HH is the 24-hour clock, so the literal sent to SQL Server follows the
                ' culture of the thread running this code.
                strCommaSeperatedValues &= "'" & Format(datDateStarted, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Handle "0" Dates
            If Format(datDueDate, "yyyy-MM-dd") = "0001-01-01" Then
                strCommaSeperatedValues &= "NULL, "
            Else
                strCommaSeperatedValues &= "'" & Format(datDueDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Handle "0" Dates
            If Format(datDateCompleted, "yyyy-MM-dd") = "0001-01-01" Then
                strCommaSeperatedValues &= "NULL, "
            Else
                strCommaSeperatedValues &= "'" & Format(datDateCompleted, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' RiskID goes in unquoted as a number. When no risk was set, its default of 0 is
            ' written.
            strCommaSeperatedValues &= intRiskID.ToString & ", "

            ' Handle Action Check boolean
            If blnActionCheck1 = True Then
                ' True is written as 1 and False as 0. On load, a value equal to True reads back
                ' as True.
                strCommaSeperatedValues &= "1, "
            Else
                strCommaSeperatedValues &= "0, "
            End If

            ' Build the Second set of Comma Seperated Values
            strCommaSeperatedValues &= "'" & Replace(strResolution, "'", "''") & "', " & _
                                        intAssignedToCompanyID.ToString & ", " & _
                                        intAssignedToContactID.ToString & ", '" & _
                                        Replace(strAssignedToCompanyName, "'", "''") & "', '" & _
                                        Replace(strAssignedToFirstName, "'", "''") & "', '" & _
                                        Replace(strAssignedToLastName, "'", "''") & "', '" & _
                                        Replace(strAssignedToEmail, "'", "''") & "', '" & _
                                        Replace(strAssignedToUsername, "'", "''") & "', '" & _
                                        Replace(strAssignedToPhone, "'", "''") & "', '" & _
                                        Replace(strAssignedToDivision, "'", "''") & "', '" & _
                                        Replace(strAssignedToDepartment, "'", "''") & "', '" & _
                                        Replace(strAssignedToLocation, "'", "''") & "', '" & _
                                        Replace(strAssignedToComputer, "'", "''") & "', " & _
                                        intSysReplication.ToString() & ")"

            ' The Values Statement
            strSQL = "INSERT INTO tbl_Actions " & strInsertIntoSQL & _
                " VALUES " & strCommaSeperatedValues

        Else
            ' Build the Update SQL
            strSQL = "UPDATE tbl_Actions " & _
                 "Set SysReplication = " & intSysReplication.ToString() & ", " & _
                 "LastUpdated = '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _
                 "ActionTitle = '" & Replace(strActionTitle, "'", "''") & "', " & _
                 "ActionDescription = '" & Replace(strActionDescription, "'", "''") & "', " & _
                 "ActionTypeID = " & intActionTypeID.ToString() & ", " & _
                 "ActionCustom1ID = " & intActionCustom1ID.ToString() & ", " & _
                 "ActionCustom2ID = " & intActionCustom2ID.ToString() & ", " & _
                 "ActionCustom3ID = " & intActionCustom3ID.ToString() & ", " & _
                 "Notes = '" & Replace(strNotes, "'", "''") & "', " & _
                 "Resolution = '" & Replace(strResolution, "'", "''") & "', " & _
                 "ActionStatusID = " & intActionStatusID.ToString() & ", " & _
                 "PercentComplete = " & intPercentComplete.ToString() & ", " & _
                 "RiskID = " & intRiskID.ToString() & ", "

            ' Update DateStarted
            ' Handle "0" Dates
            If Format(datDateStarted, "yyyy-MM-dd") = "0001-01-01" Then
                ' By this point the update has set SysReplication, LastUpdated and the text,
                ' lookup-ID, percent and risk columns. It never sets ParentID, ParentTypeID,
                ' SiteID, LoggedByID or DateEntered, which keep the values from the insert.
                strSQL &= "DateStarted = NULL, "
            Else
                strSQL &= "DateStarted = '" & Format(datDateStarted, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Update DueDate
            ' Handle "0" Dates
            If Format(datDueDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL &= "DueDate = NULL, "
            Else
                strSQL &= "DueDate = '" & Format(datDueDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Update DateCompleted
            ' Handle "0" Dates
            If Format(datDateCompleted, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL &= "DateCompleted = NULL, "
            Else
                ' When GenerateAuditLogs stamped DateCompleted on the new copy after a change to
                ' status 1, saving that copy here writes the stamp to the table.
                strSQL &= "DateCompleted = '" & Format(datDateCompleted, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Handle Action Check boolean
            If blnActionCheck1 = True Then
                ' The flag uses the same 1 or 0 encoding as the insert, so both paths store the
                ' same value for the same flag.
                strSQL &= "ActionCheck1 = 1, "
            Else
                strSQL &= "ActionCheck1 = 0, "
            End If


            ' Finish the Update SQL
            strSQL &= "AssignedToCompanyID = " & intAssignedToCompanyID.ToString & ", " & _
                        "AssignedToContactID = " & intAssignedToContactID.ToString & ", " & _
                        "AssignedToCompanyName = '" & Replace(strAssignedToCompanyName, "'", "''") & "', " & _
                        "AssignedToFirstName = '" & Replace(strAssignedToFirstName, "'", "''") & "', " & _
                        "AssignedToLastName = '" & Replace(strAssignedToLastName, "'", "''") & "', " & _
                        "AssignedToEmail = '" & Replace(strAssignedToEmail, "'", "''") & "', " & _
                        "AssignedToUsername = '" & Replace(strAssignedToUsername, "'", "''") & "', " & _
                        "AssignedToPhone = '" & Replace(strAssignedToPhone, "'", "''") & "', " & _
                        "AssignedToDivision = '" & Replace(strAssignedToDivision, "'", "''") & "', " & _
                        "AssignedToDepartment = '" & Replace(strAssignedToDepartment, "'", "''") & "', " & _
                        "AssignedToLocation = '" & Replace(strAssignedToLocation, "'", "''") & "', " & _
                        "AssignedToComputer = '" & Replace(strAssignedToComputer, "'", "''") & "' " & _
                        "WHERE RecordActionID = " & intRecordActionID.ToString()
        End If

        ' Execute SQL Insert or Update
        intRowsAffected = 0
        ' ExecuteNonQuery returns the number of rows the INSERT or UPDATE touched, and any nonzero
        ' count, normally 1, counts as success. A SQL Server error surfaces as an exception from
        ' this call rather than as a False result, since nothing here catches it.
        intRowsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)

        If intRowsAffected <> 0 Then blnResult = True

        Return blnResult

    End Function

    ''' <summary>
    ''' Loads the tbl_ActionEscalations row for RecordActionID into the five trigger slots and
    ''' returns True when one was found. It also overwrites SiteID and SysReplication, so after
    ''' calling it following GetRecordActionDetails, those two fields reflect the escalation row.
    ''' </summary>
    Public Function GetRecordActionEscalations() As Boolean

        Dim drAction As SqlDataReader
        Dim strSQL As String
        Dim blnResult As Boolean

        blnResult = False

        strSQL = "SELECT SiteID, SysReplication, Trigger1, " & _
                 "Recipients1, TriggerStatus1, Trigger2, Recipients2, TriggerStatus2, Trigger3, Recipients3, " & _
                 "TriggerStatus3, Trigger4, Recipients4, TriggerStatus4, Trigger5, Recipients5, TriggerStatus5 " & _
                 "FROM tbl_ActionEscalations " & _
                 "WHERE RecordActionID = " & intRecordActionID.ToString

        drAction = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        If drAction.Read() Then

            'Indicate that a record was found
            blnResult = True

            If Not (IsDBNull(drAction.Item("SiteID"))) Then
                ' A NULL SiteID here sets the field to 0, which a later save would turn into a
                ' replication value of 2 ^ 0 = 1.
                intSiteID = drAction.Item("SiteID")
            Else
                intSiteID = 0
            End If

            If Not (IsDBNull(drAction.Item("SysReplication"))) Then
                intSysReplication = drAction.Item("SysReplication")
            Else
                intSysReplication = 0
            End If

            ' Every slot follows the same pattern: a NULL trigger date becomes the zero Date, NULL
            ' recipients become an empty string, and a NULL status becomes 0.
            If Not (IsDBNull(drAction.Item("Trigger1"))) Then
                datTrigger1 = drAction.Item("Trigger1")
            Else
                datTrigger1 = Nothing
            End If

            strRecipients1 = "" & drAction.Item("Recipients1")

            If Not (IsDBNull(drAction.Item("TriggerStatus1"))) Then
                intTriggerStatus1 = drAction.Item("TriggerStatus1")
            Else
                intTriggerStatus1 = 0
            End If

            If Not (IsDBNull(drAction.Item("Trigger2"))) Then
                datTrigger2 = drAction.Item("Trigger2")
            Else
                datTrigger2 = Nothing
            End If

            strRecipients2 = "" & drAction.Item("Recipients2")

            If Not (IsDBNull(drAction.Item("TriggerStatus2"))) Then
                intTriggerStatus2 = drAction.Item("TriggerStatus2")
            Else
                intTriggerStatus2 = 0
            End If

            If Not (IsDBNull(drAction.Item("Trigger3"))) Then
                datTrigger3 = drAction.Item("Trigger3")
            Else
                datTrigger3 = Nothing
            End If

            strRecipients3 = "" & drAction.Item("Recipients3")

            If Not (IsDBNull(drAction.Item("TriggerStatus3"))) Then
                intTriggerStatus3 = drAction.Item("TriggerStatus3")
            Else
                intTriggerStatus3 = 0
            End If

            If Not (IsDBNull(drAction.Item("Trigger4"))) Then
                datTrigger4 = drAction.Item("Trigger4")
            Else
                datTrigger4 = Nothing
            End If

            strRecipients4 = "" & drAction.Item("Recipients4")

            If Not (IsDBNull(drAction.Item("TriggerStatus4"))) Then
                intTriggerStatus4 = drAction.Item("TriggerStatus4")
            Else
                intTriggerStatus4 = 0
            End If

            If Not (IsDBNull(drAction.Item("Trigger5"))) Then
                datTrigger5 = drAction.Item("Trigger5")
            Else
                datTrigger5 = Nothing
            End If

            strRecipients5 = "" & drAction.Item("Recipients5")

            If Not (IsDBNull(drAction.Item("TriggerStatus5"))) Then
                intTriggerStatus5 = drAction.Item("TriggerStatus5")
            Else
                intTriggerStatus5 = 0
            End If

        End If

        ' Close the DataReader
        drAction.Close()
        drAction = Nothing

        ' False leaves every escalation field as it was, so an action with no escalation row keeps
        ' the values from Clear or from a previous load.
        Return blnResult

    End Function

    ''' <summary>
    ''' Saves the five trigger slots to tbl_ActionEscalations with the same
    ''' count-then-insert-or-update pattern as SetRecordActionDetails, returning True when a row was
    ''' affected. The insert writes RecordActionID and SiteID, while the update rewrites only
    ''' SysReplication and the slot columns, so SiteID keeps the value first stored.
    ''' </summary>
    Public Function SetRecordActionEscalations() As Boolean

        Dim blnResult As Boolean
        Dim blnNew As Boolean

        Dim drResult As SqlDataReader
        Dim strSQL As String

        Dim intRecCount As Int32
        Dim intRowsAffected As Int32

        blnNew = True
        blnResult = False

        ' A local that hides the field, computed from SiteID exactly as in SetRecordActionDetails.
        ' For SiteID 2, both tables receive 4.
        Dim intSysReplication As Int32

        'CHANGE THE ORIGINAL SYS REP FOR THE SPECIFIC SITE VALUE
        intSysReplication = 2 ^ intSiteID

        ' CHECK TO SEE IF RECORD EXISTS IN ESCALATIONS TABLE
        strSQL = "SELECT COUNT(RecordActionID) AS NumRec FROM tbl_ActionEscalations " & _
        "WHERE RecordActionID = " & intRecordActionID.ToString()
        ' The existence check runs against the escalation table only. An action row in tbl_Actions
        ' does not make this method choose the update.
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)
        intRecCount = 0

        If drResult.Read() Then
            intRecCount = drResult.Item("NumRec")
        End If

        If intRecCount <> 0 Then blnNew = False

        'Close the DataReader
        drResult.Close()
        drResult = Nothing

        ' INSERT -------------------------------------------------------------------------------------------

        If blnNew = True Then

            ' This column list and the values appended below must stay in step. The order is
            ' RecordActionID, SiteID, then date, recipients and status for slots 1 to 5, then
            ' SysReplication, eighteen values in all.
            Dim strInsertIntoSQL As String

            Dim strCommaSeperatedValues As String

            ' Build Comma Seperated Insert SQL Statement
            strInsertIntoSQL = "(RecordActionID, SiteID, Trigger1, Recipients1, TriggerStatus1, Trigger2, " & _
                            "Recipients2, TriggerStatus2, Trigger3, Recipients3, TriggerStatus3, Trigger4, Recipients4, " & _
                            "TriggerStatus4, Trigger5, Recipients5, TriggerStatus5, SysReplication)"

            ' Build the First set of Comma Seperated Values
            strCommaSeperatedValues = "(" & intRecordActionID.ToString() & ", " & _
                                    intSiteID.ToString() & ", "

            ' Handle Trigger 1
            ' Handle "0" Dates
            If Format(datTrigger1, "yyyy-MM-dd") = "0001-01-01" Then
                ' An unset trigger date becomes NULL. A set one becomes a quoted literal in the
                ' same culture-dependent format used for the action dates.
                strCommaSeperatedValues &= "NULL, "
            Else
                strCommaSeperatedValues &= "'" & Format(datTrigger1, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Build the First set of Comma Seperated Values
            strCommaSeperatedValues &= "'" & Replace(strRecipients1, "'", "''") & "', " & _
                        intTriggerStatus1.ToString() & ", "

            ' Handle Trigger 2
            ' Handle "0" Dates
            If Format(datTrigger2, "yyyy-MM-dd") = "0001-01-01" Then
                strCommaSeperatedValues &= "NULL, "
            Else
                strCommaSeperatedValues &= "'" & Format(datTrigger2, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Build Second set of Comma Seperated Values
            strCommaSeperatedValues &= "'" & Replace(strRecipients2, "'", "''") & "', " & _
                        intTriggerStatus2.ToString() & ", "

            ' Handle Trigger 3
            ' Handle "0" Dates
            If Format(datTrigger3, "yyyy-MM-dd") = "0001-01-01" Then
                strCommaSeperatedValues &= "NULL, "
            Else
                strCommaSeperatedValues &= "'" & Format(datTrigger3, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Build Third set of Comma Seperated Values
            strCommaSeperatedValues &= "'" & Replace(strRecipients3, "'", "''") & "', " & _
                        intTriggerStatus3.ToString() & ", "

            ' Handle Trigger 4
            ' Handle "0" Dates
            If Format(datTrigger4, "yyyy-MM-dd") = "0001-01-01" Then
                strCommaSeperatedValues &= "NULL, "
            Else
                strCommaSeperatedValues &= "'" & Format(datTrigger4, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Build Fourth set of Comma Seperated Values
            strCommaSeperatedValues &= "'" & Replace(strRecipients4, "'", "''") & "', " & _
                        intTriggerStatus4.ToString() & ", "

            ' Handle Trigger 5
            ' Handle "0" Dates
            If Format(datTrigger5, "yyyy-MM-dd") = "0001-01-01" Then
                strCommaSeperatedValues &= "NULL, "
            Else
                strCommaSeperatedValues &= "'" & Format(datTrigger5, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Build Fifth set of Comma Seperated Values
            strCommaSeperatedValues &= "'" & Replace(strRecipients5, "'", "''") & "', " & _
                        intTriggerStatus5.ToString() & ", "

            ' SysReplication closes the value list, matching the last column named in
            ' strInsertIntoSQL.
            strCommaSeperatedValues &= intSysReplication.ToString() & ")"

            ' The Values Statement
            strSQL = "INSERT INTO tbl_ActionEscalations " & strInsertIntoSQL & _
                " VALUES " & strCommaSeperatedValues

        Else
            ' Build the Update SQL
            strSQL = "UPDATE tbl_ActionEscalations " & _
                 "Set SysReplication = " & intSysReplication.ToString() & ", "

            ' Handle Trigger 1
            ' Handle "0" Dates
            If Format(datTrigger1, "yyyy-MM-dd") = "0001-01-01" Then
                ' The update follows the same slot order as the insert. Only the WHERE clause on
                ' RecordActionID at the end limits it to this action's row.
                strSQL &= "Trigger1 = NULL, "
            Else
                strSQL &= "Trigger1 = '" & Format(datTrigger1, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Finish the Update SQL
            strSQL &= "Recipients1 = '" & Replace(strRecipients1, "'", "''") & "', " & _
                        "TriggerStatus1 = " & intTriggerStatus1.ToString() & ", "

            ' Handle Trigger 2
            ' Handle "0" Dates
            If Format(datTrigger2, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL &= "Trigger2 = NULL, "
            Else
                strSQL &= "Trigger2 = '" & Format(datTrigger2, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            ' Finish the Update SQL
            strSQL &= "Recipients2 = '" & Replace(strRecipients2, "'", "''") & "', " & _
                        "TriggerStatus2 = " & intTriggerStatus2.ToString() & ", "


            ' Handle Trigger 3
            ' Handle "0" Dates
            If Format(datTrigger3, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL &= "Trigger3 = NULL, "
            Else
                strSQL &= "Trigger3 = '" & Format(datTrigger3, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            ' Finish the Update SQL
            strSQL &= "Recipients3 = '" & Replace(strRecipients3, "'", "''") & "', " & _
                        "TriggerStatus3 = " & intTriggerStatus3.ToString() & ", "


            ' Handle Trigger 4
            ' Handle "0" Dates
            If Format(datTrigger4, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL &= "Trigger4 = NULL, "
            Else
                strSQL &= "Trigger4 = '" & Format(datTrigger4, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            ' Finish the Update SQL
            strSQL &= "Recipients4 = '" & Replace(strRecipients4, "'", "''") & "', " & _
                        "TriggerStatus4 = " & intTriggerStatus4.ToString() & ", "


            ' Handle Trigger 5
            ' Handle "0" Dates
            If Format(datTrigger5, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL &= "Trigger5 = NULL, "
            Else
                strSQL &= "Trigger5 = '" & Format(datTrigger5, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            ' Finish the Update SQL
            strSQL &= "Recipients5 = '" & Replace(strRecipients5, "'", "''") & "', " & _
                        "TriggerStatus5 = " & intTriggerStatus5.ToString() & " " & _
                        "WHERE RecordActionID = " & intRecordActionID.ToString()

        End If

        ' Execute SQL Insert or Update
        intRowsAffected = 0
        ' Any nonzero affected count means the escalation row was written. An error from SQL
        ' Server propagates as an exception.
        intRowsAffected = SqlHelper.ExecuteNonQuery(strConnectionString, CommandType.Text, strSQL)

        If intRowsAffected <> 0 Then blnResult = True

        Return blnResult

    End Function

    ''' <summary>
    ''' Returns the ActionType text for the given ID, or Unassigned when no tbl_ActionTypes row
    ''' matches. A matching row with a NULL name returns an empty string. The function is declared
    ''' without a return type, so the string comes back as an Object.
    ''' </summary>
    Public Function GetActionType(intKeyID As Int32)

        Dim strSQL As String
        Dim drResult As SqlDataReader
        Dim strResult As String

        ' Set up the Default Value
        strResult = "Unassigned"

        ' Look up the action type name for the key
        strSQL = "SELECT ActionType FROM tbl_ActionTypes WHERE ActionTypeID = " & intKeyID.ToString
        ' Each call opens and closes its own reader and connection. GenerateAuditLogs calls this
        ' twice per changed type, once with the old ID and once with the new one.
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' If the record is read, get the column info and return the string value.
        If drResult.Read Then
            strResult = "" & drResult.Item("ActionType")
        End If

        ' Close the Data Reader
        drResult.Close()
        drResult = Nothing

        Return strResult

    End Function

    ''' <summary>
    ''' The same lookup pattern as GetActionType, run against tbl_ActionStatus. An ID with no row,
    ''' such as an unset 0 when no status has that key, returns Unassigned.
    ''' </summary>
    Public Function GetStatus(intKeyID As Int32)

        Dim strSQL As String
        Dim drResult As SqlDataReader
        Dim strResult As String

        ' Set up the Default Value
        strResult = "Unassigned"

        ' Look up the action status name for the key
        strSQL = "SELECT ActionStatus FROM tbl_ActionStatus WHERE ActionStatusID = " & intKeyID.ToString
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' If the record is read, get the column info and return the string value.
        If drResult.Read Then
            strResult = "" & drResult.Item("ActionStatus")
        End If

        ' Close the Data Reader
        drResult.Close()
        drResult = Nothing

        Return strResult

    End Function

    ''' <summary>
    ''' The same lookup pattern, run against tbl_ActionRisk and keyed on RiskID, returning
    ''' Unassigned when no row matches.
    ''' </summary>
    Public Function GetRisk(intKeyID As Int32)

        Dim strSQL As String
        Dim drResult As SqlDataReader
        Dim strResult As String

        ' Set up the Default Value
        strResult = "Unassigned"

        ' Look up the risk name for the key
        strSQL = "SELECT Risk FROM tbl_ActionRisk WHERE RiskID = " & intKeyID.ToString
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' If the record is read, get the column info and return the string value.
        If drResult.Read Then
            strResult = "" & drResult.Item("Risk")
        End If

        ' Close the Data Reader
        drResult.Close()
        drResult = Nothing

        Return strResult

    End Function

    ''' <summary>
    ''' Unlike the three lookups above, this one is declared As String. Otherwise it follows the
    ''' same pattern against tbl_ActionCustom1.
    ''' </summary>
    Public Function GetCustom1(intKeyID As Int32) As String

        Dim strSQL As String
        Dim drResult As SqlDataReader
        Dim strResult As String

        ' Set up the Default Value
        strResult = "Unassigned"

        ' Look up the custom 1 name for the key
        strSQL = "SELECT ActionCustom1 FROM tbl_ActionCustom1 WHERE ActionCustom1ID = " & intKeyID.ToString
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' If the record is read, get the column info and return the string value.
        If drResult.Read Then
            strResult = "" & drResult.Item("ActionCustom1")
        End If

        ' Close the Data Reader
        drResult.Close()
        drResult = Nothing

        Return strResult

    End Function

    ''' <summary>
    ''' The same pattern as GetCustom1, run against tbl_ActionCustom2.
    ''' </summary>
    Public Function GetCustom2(intKeyID As Int32) As String

        Dim strSQL As String
        Dim drResult As SqlDataReader
        Dim strResult As String

        ' Set up the Default Value
        strResult = "Unassigned"

        ' Look up the custom 2 name for the key
        strSQL = "SELECT ActionCustom2 FROM tbl_ActionCustom2 WHERE ActionCustom2ID = " & intKeyID.ToString
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' If the record is read, get the column info and return the string value.
        If drResult.Read Then
            strResult = "" & drResult.Item("ActionCustom2")
        End If

        ' Close the Data Reader
        drResult.Close()
        drResult = Nothing

        Return strResult

    End Function

    ''' <summary>
    ''' The same pattern as GetCustom1, run against tbl_ActionCustom3.
    ''' </summary>
    Public Function GetCustom3(intKeyID As Int32) As String

        Dim strSQL As String
        Dim drResult As SqlDataReader
        Dim strResult As String

        ' Set up the Default Value
        strResult = "Unassigned"

        ' Look up the custom 3 name for the key
        strSQL = "SELECT ActionCustom3 FROM tbl_ActionCustom3 WHERE ActionCustom3ID = " & intKeyID.ToString
        drResult = SqlHelper.ExecuteReader(strConnectionString, CommandType.Text, strSQL)

        ' If the record is read, get the column info and return the string value.
        If drResult.Read Then
            strResult = "" & drResult.Item("ActionCustom3")
        End If

        ' Close the Data Reader
        drResult.Close()
        drResult = Nothing

        Return strResult

    End Function

    ''' <summary>
    ''' Resets every record and escalation field: integers to 0, dates to the zero Date, strings to
    ''' an empty string and the flag to False. The connection string is kept, so a cleared instance
    ''' can load another action once RecordActionID is set again. The function is declared without a
    ''' return, so it returns Nothing.
    ''' </summary>
    Public Function Clear()

        ' Assigning Nothing to an Int32 gives 0, the same value a NULL column loads as.
        intRecordActionID = Nothing
        intParentID = Nothing
        intParentTypeID = Nothing
        intSiteID = Nothing
        intSysReplication = Nothing
        intLoggedByID = Nothing
        intActionTypeID = Nothing
        intActionStatusID = Nothing
        intPercentComplete = Nothing
        intActionCustom1ID = Nothing
        intActionCustom2ID = Nothing
        intActionCustom3ID = Nothing
        intRiskID = Nothing
        intTriggerStatus1 = Nothing
        intTriggerStatus2 = Nothing
        intTriggerStatus3 = Nothing
        intTriggerStatus4 = Nothing
        intTriggerStatus5 = Nothing

        ' Strings become an empty string rather than Nothing. VB string comparison treats the two
        ' as equal anyway, so GenerateAuditLogs sees no change between a cleared field and an
        ' empty loaded one.
        strOHSUserFirstName = ""
        strOHSUserLastName = ""
        strOHSUserFullName = ""
        strActionTitle = ""
        strActionDescription = ""
        strNotes = ""
        strResolution = ""
        strActionType = ""
        strActionStatus = ""
        strActionCustom1 = ""
        strActionCustom2 = ""
        strActionCustom3 = ""
        strRisk = ""
        strRecipients1 = ""
        strRecipients2 = ""
        strRecipients3 = ""
        strRecipients4 = ""
        strRecipients5 = ""

        ' Assigning Nothing to a Date gives the zero Date, which both Set methods save as NULL.
        datDateEntered = Nothing
        datLastUpdated = Nothing
        datDateStarted = Nothing
        datDueDate = Nothing
        datDateCompleted = Nothing
        datTrigger1 = Nothing
        datTrigger2 = Nothing
        datTrigger3 = Nothing
        datTrigger4 = Nothing
        datTrigger5 = Nothing

        intAssignedToCompanyID = Nothing
        intAssignedToContactID = Nothing
        strAssignedToCompanyName = ""
        strAssignedToFirstName = ""
        strAssignedToLastName = ""
        strAssignedToEmail = ""
        strAssignedToUsername = ""
        strAssignedToPhone = ""
        strAssignedToDivision = ""
        strAssignedToDepartment = ""
        strAssignedToLocation = ""
        strAssignedToComputer = ""

        blnActionCheck1 = False

    End Function

    ''' <summary>
    ''' Compares a before copy with an after copy field by field and, for each difference, writes
    ''' one audit entry through oAuditLog. Each entry carries a fixed event number for that field,
    ''' the ParentID, ParentTypeID and RecordActionID of the new copy, and the SiteID and LoggedByID
    ''' of the instance this method is called on. Custom and assigned-to headings come from
    ''' hshSystemLabels, where a missing key gives Nothing, which concatenates as empty text.
    ''' </summary>
    Public Function GenerateAuditLogs(oRecordActionDetailsOld As RecordActionDetails, oRecordActionDetailsNew As RecordActionDetails, _
                                oAuditLog As AuditLog, hshSystemLabels As Hashtable)

        ' Receives the result of each Update_AuditLog call in turn, with every call overwriting
        ' the previous value.
        Dim intSuccess As Int32

        Dim strComments As String

        ' ** CHECK IF DROP DOWNS HAVE CHANGED ** 

        ' /ACTION TITLE/
        If oRecordActionDetailsNew.ActionTitle <> oRecordActionDetailsOld.ActionTitle Then
            'ACTION TITLE Replication Triggered.
            strComments = "Action Title changed from<br><br>" & oRecordActionDetailsOld.ActionTitle _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.ActionTitle

            ' Text field entries carry the old and new values between <br> breaks. For example, a
            ' title changed from Fix rail to Replace rail yields Action Title changed
            ' from<br><br>Fix rail<br><br>to<br><br>Replace rail.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 50, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION DESCRIPTION/
        If oRecordActionDetailsNew.ActionDescription <> oRecordActionDetailsOld.ActionDescription Then
            'ACTION DESCRIPTION Replication Triggered.
            strComments = "Action Details changed from<br><br>" & oRecordActionDetailsOld.ActionDescription _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.ActionDescription

            ' String fields are compared with VB's <> operator, so Nothing and an empty string
            ' count as equal and do not log a change.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 51, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /NOTES/
        If oRecordActionDetailsNew.Notes <> oRecordActionDetailsOld.Notes Then
            'NOTES.
            strComments = "Action Notes changed from<br><br>" & oRecordActionDetailsOld.Notes _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.Notes

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 52, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /Resolution/
        If oRecordActionDetailsNew.Resolution <> oRecordActionDetailsOld.Resolution Then
            'RESOLUTION.
            strComments = "Action Resolution changed from<br><br>" & oRecordActionDetailsOld.Resolution _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.Resolution

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 53, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION TYPE/ - DROP DOWN
        If oRecordActionDetailsNew.ActionTypeID <> oRecordActionDetailsOld.ActionTypeID Then
            'ACTION TYPE Replication Triggered.
            strComments = "Action Type changed from<br><br>" & oRecordActionDetailsNew.GetActionType(oRecordActionDetailsOld.ActionTypeID) _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.GetActionType(oRecordActionDetailsNew.ActionTypeID)

            ' Lookup IDs are compared as numbers, and only the log text is turned into names. Both
            ' lookups run through the new copy's methods and therefore its connection string, so
            ' an old ID with no lookup row is logged as Unassigned.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 54, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION STATUS/ - DROP DOWN
        If oRecordActionDetailsNew.ActionStatusID <> oRecordActionDetailsOld.ActionStatusID Then
            'ACTION STATUS Replication Triggered.
            strComments = "Action Status changed from<br><br>" & oRecordActionDetailsNew.GetStatus(oRecordActionDetailsOld.ActionStatusID) _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.GetStatus(oRecordActionDetailsNew.ActionStatusID)

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 55, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)

            ' Status now completed
            If oRecordActionDetailsNew.ActionStatusID = 1 Then
                ' A status change to ID 1 stamps the new copy's private completion date with the
                ' current time; VB allows this because both objects are the same class. This runs
                ' before the Date Completed comparison further down, so the same call also logs a
                ' completion date change. The stamp reaches the database only if
                ' SetRecordActionDetails runs on the new copy afterwards. Any other new status
                ' leaves the date alone.
                oRecordActionDetailsNew.datDateCompleted = Now()
            End If
        End If

        ' /Action PERCENT COMPLETE/
        If oRecordActionDetailsNew.PercentComplete <> oRecordActionDetailsOld.PercentComplete Then
            'ACTION PERCENT COMPLETE Replication Triggered.
            strComments = "Action Percent Complete changed from<br><br>" & oRecordActionDetailsOld.PercentComplete.ToString _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.PercentComplete.ToString
            ' Percent values are logged as their integer text, for example 40 to 75.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 56, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION RISK/ - DROP DOWN
        If oRecordActionDetailsNew.RiskID <> oRecordActionDetailsOld.RiskID Then
            'ACTION Risk Status Replication Triggered.
            strComments = "Action Risk changed from<br><br>" & oRecordActionDetailsNew.GetRisk(oRecordActionDetailsOld.RiskID) _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.GetRisk(oRecordActionDetailsNew.RiskID)

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 57, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION Custom 1/ - DROP DOWN
        If oRecordActionDetailsNew.ActionCustom1ID <> oRecordActionDetailsOld.ActionCustom1ID Then
            'ACTION Custom1 Replication Triggered.
            strComments = "Action " & hshSystemLabels.Item("SysLabel24") & " changed from<br><br>" & oRecordActionDetailsNew.GetCustom1(oRecordActionDetailsOld.ActionCustom1ID) _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.GetCustom1(oRecordActionDetailsNew.ActionCustom1ID)

            ' The custom field headings are not fixed words: SysLabel24, 25 and 26 name custom
            ' fields 1, 2 and 3 in the comment text. Custom 3 uses event number 77, while custom 1
            ' and 2 use 60 and 61.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 60, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION Custom 2/ - DROP DOWN
        If oRecordActionDetailsNew.ActionCustom2ID <> oRecordActionDetailsOld.ActionCustom2ID Then
            'ACTION Custom2 Replication Triggered.
            strComments = "Action " & hshSystemLabels.Item("SysLabel25") & " changed from<br><br>" & oRecordActionDetailsNew.GetCustom2(oRecordActionDetailsOld.ActionCustom2ID) _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.GetCustom2(oRecordActionDetailsNew.ActionCustom2ID)

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 61, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION Custom 3/ - DROP DOWN
        If oRecordActionDetailsNew.ActionCustom3ID <> oRecordActionDetailsOld.ActionCustom3ID Then
            'ACTION Custom3 Replication Triggered.
            strComments = "Action " & hshSystemLabels.Item("SysLabel26") & " changed from<br><br>" & oRecordActionDetailsNew.GetCustom3(oRecordActionDetailsOld.ActionCustom3ID) _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.GetCustom3(oRecordActionDetailsNew.ActionCustom3ID)

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 77, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' /ACTION CHECK 1/ - CHECKBOX
        If oRecordActionDetailsNew.ActionCheck1 <> oRecordActionDetailsOld.ActionCheck1 Then
            'ACTION Check1 Replication Triggered.
            strComments = "Action " & hshSystemLabels.Item("SysLabel27") & " changed from<br><br>" & oRecordActionDetailsOld.ActionCheck1.ToString _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.ActionCheck1.ToString

            ' The flag is logged with Boolean.ToString, so the entry reads from False to True or
            ' the reverse, with its heading taken from SysLabel27.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 62, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' ** CHECK IF ACTION DETAILS HAVE CHANGED ** Date DueDate,

        ' DueDate
        If oRecordActionDetailsNew.DueDate <> oRecordActionDetailsOld.DueDate Then
            strComments = "Action Due Date updated from " & _
            oRecordActionDetailsOld.DueDate.ToString & " to " & oRecordActionDetailsNew.DueDate.ToString

            ' Date entries use a plain sentence with the culture's default Date text rather than
            ' <br> breaks. When a due date is first added, the old value prints as the zero Date.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 58, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Date Completed
        If oRecordActionDetailsNew.DateCompleted <> oRecordActionDetailsOld.DateCompleted Then
            strComments = "Action Date Completed updated from " & _
            oRecordActionDetailsOld.DateCompleted.ToString & " to " & oRecordActionDetailsNew.DateCompleted.ToString

            ' When the status block above stamped DateCompleted, this entry records that stamp
            ' against the old value in the same call.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 59, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' ************** <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<< ASSIGNED TO >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
        ' OK was there an Assigned To Change

        ' Compare the new (edited existing) to the original (pre-edited) record action record.
        ' Assigned To Company, UserName, First Name, Last Name, Email, Phone, Computer, Division, Department, Location
        If (oRecordActionDetailsNew.AssignedToCompanyName <> oRecordActionDetailsOld.AssignedToCompanyName) Or _
            (oRecordActionDetailsNew.AssignedToUsername <> oRecordActionDetailsOld.AssignedToUsername) Or _
            (oRecordActionDetailsNew.AssignedToFirstName <> oRecordActionDetailsOld.AssignedToFirstName) Or _
            (oRecordActionDetailsNew.AssignedToLastName <> oRecordActionDetailsOld.AssignedToLastName) Or _
            (oRecordActionDetailsNew.AssignedToEmail <> oRecordActionDetailsOld.AssignedToEmail) Or _
            (oRecordActionDetailsNew.AssignedToPhone <> oRecordActionDetailsOld.AssignedToPhone) Or _
            (oRecordActionDetailsNew.AssignedToDivision <> oRecordActionDetailsOld.AssignedToDivision) Or _
            (oRecordActionDetailsNew.AssignedToDepartment <> oRecordActionDetailsOld.AssignedToDepartment) Or _
            (oRecordActionDetailsNew.AssignedToLocation <> oRecordActionDetailsOld.AssignedToLocation) Or _
            (oRecordActionDetailsNew.AssignedToComputer <> oRecordActionDetailsOld.AssignedToComputer) Then

            ' One entry covers all ten assigned-to text fields. Any single difference logs the
            ' full old block followed by the full new block, with each line ending in CR LF rather
            ' than <br>. The company and contact IDs are not compared, so a change to them alone
            ' logs nothing. SysLabel15 to SysLabel19 supply the headings for division, department,
            ' location, computer and username.
            strComments = "The Assigned To has been updated from " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
            "Company: " & oRecordActionDetailsOld.AssignedToCompanyName & Chr(13) & Chr(10) & _
            "First Name: " & oRecordActionDetailsOld.AssignedToFirstName & Chr(13) & Chr(10) & _
            "LastName: " & oRecordActionDetailsOld.AssignedToLastName & Chr(13) & Chr(10) & _
            "Email: " & oRecordActionDetailsOld.AssignedToEmail & Chr(13) & Chr(10) & _
            "Phone: " & oRecordActionDetailsOld.AssignedToPhone & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel15") & ": " & oRecordActionDetailsOld.AssignedToDivision & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel16") & ": " & oRecordActionDetailsOld.AssignedToDepartment & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel17") & ": " & oRecordActionDetailsOld.AssignedToLocation & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel18") & ": " & oRecordActionDetailsOld.AssignedToComputer & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel19") & ": " & oRecordActionDetailsOld.AssignedToUsername & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
            "To " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
            "Company: " & oRecordActionDetailsNew.AssignedToCompanyName & Chr(13) & Chr(10) & _
            "First Name: " & oRecordActionDetailsNew.AssignedToFirstName & Chr(13) & Chr(10) & _
            "LastName: " & oRecordActionDetailsNew.AssignedToLastName & Chr(13) & Chr(10) & _
            "Email: " & oRecordActionDetailsNew.AssignedToEmail & Chr(13) & Chr(10) & _
            "Phone: " & oRecordActionDetailsNew.AssignedToPhone & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel15") & ": " & oRecordActionDetailsNew.AssignedToDivision & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel16") & ": " & oRecordActionDetailsNew.AssignedToDepartment & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel17") & ": " & oRecordActionDetailsNew.AssignedToLocation & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel18") & ": " & oRecordActionDetailsNew.AssignedToComputer & Chr(13) & Chr(10) & _
            hshSystemLabels.Item("SysLabel19") & ": " & oRecordActionDetailsNew.AssignedToUsername & Chr(13) & Chr(10)

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                               oRecordActionDetailsNew.RecordActionID, intSiteID, 63, intLoggedByID, strComments, _
                               "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' ** CHECK IF ACTION ESCALATION DETAILS HAVE CHANGED ** 

        ' Date Trigger 1
        If oRecordActionDetailsNew.Trigger1 <> oRecordActionDetailsOld.Trigger1 Then
            strComments = "Action Trigger 1 updated from " & _
            oRecordActionDetailsOld.Trigger1.ToString & " to " & oRecordActionDetailsNew.Trigger1.ToString

            ' Each escalation slot has its own event numbers, 64 to 68 for the trigger dates and
            ' 69 to 73 for the recipients. Trigger statuses are never compared, so a status change
            ' alone is not logged.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 64, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Date Trigger 2
        If oRecordActionDetailsNew.Trigger2 <> oRecordActionDetailsOld.Trigger2 Then
            strComments = "Action Trigger 2 updated from " & _
            oRecordActionDetailsOld.Trigger2.ToString & " to " & oRecordActionDetailsNew.Trigger2.ToString

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 65, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Date Trigger 3
        If oRecordActionDetailsNew.Trigger3 <> oRecordActionDetailsOld.Trigger3 Then
            strComments = "Action Trigger 3 updated from " & _
            oRecordActionDetailsOld.Trigger3.ToString & " to " & oRecordActionDetailsNew.Trigger3.ToString

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 66, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Date Trigger 4
        If oRecordActionDetailsNew.Trigger4 <> oRecordActionDetailsOld.Trigger4 Then
            strComments = "Action Trigger 4 updated from " & _
            oRecordActionDetailsOld.Trigger4.ToString & " to " & oRecordActionDetailsNew.Trigger4.ToString

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 67, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Date Trigger 5
        If oRecordActionDetailsNew.Trigger5 <> oRecordActionDetailsOld.Trigger5 Then
            strComments = "Action Trigger 5 updated from " & _
            oRecordActionDetailsOld.Trigger5.ToString & " to " & oRecordActionDetailsNew.Trigger5.ToString

            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 68, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If


        ' Recipients
        If oRecordActionDetailsNew.Recipients1 <> oRecordActionDetailsOld.Recipients1 Then
            'Action Recipients Replication Triggered.
            strComments = "Action Recipients 1 changed from<br><br>" & oRecordActionDetailsOld.Recipients1 _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.Recipients1
            ' Recipient strings are logged in full with the same <br> layout as the text fields
            ' above, so long lists appear unchanged in the audit comment.
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 69, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Recipients
        If oRecordActionDetailsNew.Recipients2 <> oRecordActionDetailsOld.Recipients2 Then
            'Action Recipients Replication Triggered.
            strComments = "Action Recipients 2 changed from<br><br>" & oRecordActionDetailsOld.Recipients2 _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.Recipients2
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 70, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Recipients
        If oRecordActionDetailsNew.Recipients3 <> oRecordActionDetailsOld.Recipients3 Then
            'Action Recipients Replication Triggered.
            strComments = "Action Recipients 3 changed from<br><br>" & oRecordActionDetailsOld.Recipients3 _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.Recipients3
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 71, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Recipients
        If oRecordActionDetailsNew.Recipients4 <> oRecordActionDetailsOld.Recipients4 Then
            'Action Recipients Replication Triggered.
            strComments = "Action Recipients 4 changed from<br><br>" & oRecordActionDetailsOld.Recipients4 _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.Recipients4
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 72, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Recipients
        If oRecordActionDetailsNew.Recipients5 <> oRecordActionDetailsOld.Recipients5 Then
            'Action Recipients Replication Triggered.
            strComments = "Action Recipients 5 changed from<br><br>" & oRecordActionDetailsOld.Recipients5 _
                            & "<br><br>to<br><br>" & oRecordActionDetailsNew.Recipients5
            intSuccess = oAuditLog.Update_AuditLog(oRecordActionDetailsNew.ParentID, oRecordActionDetailsNew.ParentTypeID, _
                                oRecordActionDetailsNew.RecordActionID, intSiteID, 73, intLoggedByID, strComments, _
                                "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

    End Function

End Class
