' Loads, saves and audits one incident record that is spread over several SQL Server tables: the
' main incident row, an investigation row, numbered contact slots, sign-off rows and an access
' list of contact numbers. GetIncidentDetails reads everything for the current IncidentID into the
' fields, the nested IncidentContactDetails objects and a list of IncidentACLDetails.
' SetIncidentDetails writes the data back, choosing insert or update by counting existing rows,
' then saves each contact and rebuilds the access list. Every statement goes through SqlHelper as
' built text, so the connection string, IncidentID and SiteID must be set first, and the nested
' contact class reads those same shared values instead of holding its own. GenerateAuditLogs
' compares two loaded instances and writes one audit entry per changed item, using small lookup
' methods to turn stored IDs into display text.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Math


''' <summary>
''' Instances are plain field holders between database calls: nothing is loaded on construction, so
''' a new object holds zeros, Date.MinValue dates, False flags and Nothing strings until properties
''' are set or GetIncidentDetails runs. Only IncidentID, SiteID and SysReplication live outside the
''' instance.
''' </summary>
Public Class IncidentDetails

#Region "Class Variables"

    ''' <summary>
    ''' Shared without ThreadStatic, so one assignment through any object's ConnectionString serves
    ''' every instance, the nested contact class and every thread. It has to be set before any
    ''' method here that touches the database, since each call passes it straight to SqlHelper.
    ''' </summary>
    Private Shared _strConnectionString As String


    ''' <summary>
    ''' These fields are Shared, the IDs per thread. Every IncidentDetails instance and the nested
    ''' IncidentContactDetails class therefore read and write the same IncidentID, SiteID and
    ''' SysReplication. Setting or loading one incident changes them for all other instances on the
    ''' same thread, but not for a request served side by side on another.
    ''' </summary>
    Private Shared _intRegionID As Integer
    ''' <summary>
    ''' ThreadStatic fields start at their default on every new thread, so a thread that has not set
    ''' them works with IncidentID 0 and SiteID 0, which makes the derived SysReplication 2 to the
    ''' power 0, that is 1, until SiteID is assigned or loaded.
    ''' </summary>
    <ThreadStatic()> Private Shared _intIncidentID, _intSiteID, _intSysReplication As Integer
    ''' <summary>
    ''' Per-instance keys into lookup and contact tables. 0 stands for unset: GetIncidentDetails
    ''' turns a NULL column into 0 for the ones it reads, and the save path writes these numbers
    ''' straight into the statement text.
    ''' </summary>
    Private _intLoggedByID, _intUpdatedByID, _intReportedByID, _intReceivedByID, _intLocationID As Integer
    Private _intStatusID, _intConsequenceID, _intLikelihoodID, _intRiskID, _intPriorityID, _intOwnerID As Integer
    ''' <summary>
    ''' _intSignOff changes only through a successful SetSignOff or through GetIncidentDetails,
    ''' which is why SignOff has no setter. The three Question7List values are list keys that
    ''' GenerateAuditLogs turns into text through GetInvestigation1, GetInvestigation2 and
    ''' GetInvestigation3.
    ''' </summary>
    Private _intSignOff, _intQuestion7List1, _intQuestion7List2, _intQuestion7List3 As Integer

    ''' <summary>
    ''' A date stays Date.MinValue until set or loaded. GetIncidentDetails only assigns a date when
    ''' its column is not NULL, so a NULL column leaves whatever value the instance already held
    ''' rather than resetting it.
    ''' </summary>
    Private _datDateEntered, _datLastUpdated, _datIncidentDate, _datDueDate, _datInvestigationDate, _datReportedDate As Date
    ''' <summary>
    ''' _strACLList is a comma-separated list of contact numbers that SetIncidentDetails turns into
    ''' one access row each, so "4,9" gives two rows. GetIncidentDetails does not fill it; it loads
    ''' IncidentACL instead.
    ''' </summary>
    Private _strStatus, _strReferenceNum, _strDescription, _strDetails, _strLocation, _strWitness, _strACLList As String
    ''' <summary>
    ''' _strOwner, _strReceivedBy and _strConsequence are filled on load from joined tables or
    ''' subqueries, while saving writes OwnerID, ReceivedByID and ConsequenceID instead.
    ''' _strReportedBy is free text and is saved as it stands next to ReportedByID.
    ''' </summary>
    Private _strOwner, _strReportedBy, _strReceivedBy, _strConsequence, _strLikelihood As String
    Private _strImmediateControls, _strLevelOfRisk, _strControlsRequired As String
    Private _strElimination, _strSubstitution, _strEngineering, _strAdministrative, _strPersonalProtectiveEquipment As String
    Private _strQuestion1Response, _strQuestion2Response, _strQuestion3Response, _strQuestion4Response As String
    ''' <summary>
    ''' _strLoggedBy is display text assembled on load from the logging contact's first name and
    ''' surname; it is not part of either save statement.
    ''' </summary>
    Private _strQuestion5Response, _strQuestion6Response, _strLoggedBy As String

    ''' <summary>
    ''' Flags are written as 1 or 0 through DBBoolean and read back with NULL mapped to False, so a
    ''' NULL column and an unchecked box look the same once loaded.
    ''' </summary>
    Private _blnOutcome1, _blnOutcome2, _blnOutcome3, _blnOutcome4, _blnOutcome5, _blnNotifiable As Boolean
    Private _blnQuestion1, _blnQuestion3, _blnQuestion4, _blnQuestion5 As Boolean
    Private _blnQuestion7Cbox1, _blnQuestion7Cbox2, _blnQuestion7Cbox3 As Boolean


    ''' <summary>
    ''' Investigator IDs and names are stored side by side in the investigation row;
    ''' GenerateAuditLogs compares only the names, so a change of ID that keeps the same name is not
    ''' audited.
    ''' </summary>
    Private _intPrimaryInvestigatorID, _intSecondaryInvestigatorID1, _intSecondaryInvestigatorID2 As Integer
    Private _intSecondaryInvestigatorID3, _intSecondaryInvestigatorID4, _intSecondaryInvestigatorID5 As Integer


    Private _strPrimaryInvestigator, _strSecondaryInvestigator1, _strSecondaryInvestigator2, _strSecondaryInvestigator3 As String
    Private _strSecondaryInvestigator4, _strSecondaryInvestigator5 As String

    ''' <summary>
    ''' Both collections stay Nothing until a caller assigns them or GetIncidentDetails builds them;
    ''' VB Collection indexes start at 1.
    ''' </summary>
    Private _colIncidentContacts, _colIncidentACL As Collection

#End Region

#Region "Properties"

    ''' <summary>
    ''' Reads and writes the per-thread shared field, so assigning it on one object also retargets
    ''' every other IncidentDetails and IncidentContactDetails on the same thread. Set it before
    ''' GetIncidentDetails, SetIncidentDetails or the sign-off methods, which all key their SQL on
    ''' it.
    ''' </summary>
    Public Property IncidentID() As Integer
        Get
            IncidentID = _intIncidentID
        End Get
        Set(ByVal Value As Integer)
            _intIncidentID = Value
        End Set
    End Property

    ''' <summary>
    ''' Also per-thread shared. SetIncidentDetails, SetSignOffDetails and contact saves derive
    ''' SysReplication as 2 to the power SiteID, so site 3 gives 8, and GetIncidentDetails
    ''' overwrites this value with the stored row's SiteID, or 0 when that column is NULL.
    ''' </summary>
    Public Property SiteID() As Integer
        Get
            SiteID = _intSiteID
        End Get
        Set(ByVal Value As Integer)
            _intSiteID = Value
        End Set
    End Property

    ''' <summary>
    ''' Written only when a new incident row is inserted; the update statement leaves the stored
    ''' value alone. GenerateAuditLogs records the value of the object it is called on as the author
    ''' of every entry.
    ''' </summary>
    Public Property LoggedByID() As Integer
        Get
            LoggedByID = _intLoggedByID
        End Get
        Set(ByVal Value As Integer)
            _intLoggedByID = Value
        End Set
    End Property

    ''' <summary>
    ''' Written on both insert and update, so the caller should set it to the current user before
    ''' each save.
    ''' </summary>
    Public Property UpdatedByID() As Integer
        Get
            UpdatedByID = _intUpdatedByID
        End Get
        Set(ByVal Value As Integer)
            _intUpdatedByID = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved on insert and update next to the free-text ReportedBy; the audit compares the text,
    ''' not this ID.
    ''' </summary>
    Public Property ReportedByID() As Integer
        Get
            ReportedByID = _intReportedByID
        End Get
        Set(ByVal Value As Integer)
            _intReportedByID = Value
        End Set
    End Property

    ''' <summary>
    ''' GenerateAuditLogs compares this ID, not the ReceivedBy text, and resolves both sides to
    ''' names with GetReceivedBy for the entry.
    ''' </summary>
    Public Property ReceivedByID() As Integer
        Get
            ReceivedByID = _intReceivedByID
        End Get
        Set(ByVal Value As Integer)
            _intReceivedByID = Value
        End Set
    End Property

    Public Property LocationID() As Integer
        Get
            LocationID = _intLocationID
        End Get
        Set(ByVal Value As Integer)
            _intLocationID = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved on insert and update; a change is audited with both IDs turned into text by GetStatus.
    ''' </summary>
    Public Property StatusID() As Integer
        Get
            StatusID = _intStatusID
        End Get
        Set(ByVal Value As Integer)
            _intStatusID = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the value loaded from the incident row. Every save recomputes the column from SiteID
    ''' and ignores what is set here.
    ''' </summary>
    Public Property SysReplication() As Integer
        Get
            SysReplication = _intSysReplication
        End Get
        Set(ByVal Value As Integer)
            _intSysReplication = Value
        End Set
    End Property

    Public Property ConsequenceID() As Integer
        Get
            ConsequenceID = _intConsequenceID
        End Get
        Set(ByVal Value As Integer)
            _intConsequenceID = Value
        End Set
    End Property

    Public Property LikelihoodID() As Integer
        Get
            LikelihoodID = _intLikelihoodID
        End Get
        Set(ByVal Value As Integer)
            _intLikelihoodID = Value
        End Set
    End Property

    Public Property RiskID() As Integer
        Get
            RiskID = _intRiskID
        End Get
        Set(ByVal Value As Integer)
            _intRiskID = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved on insert and update; a change is audited with both IDs resolved through GetPriority.
    ''' </summary>
    Public Property PriorityID() As Integer
        Get
            PriorityID = _intPriorityID
        End Get
        Set(ByVal Value As Integer)
            _intPriorityID = Value
        End Set
    End Property

    ''' <summary>
    ''' A change is audited with both contact numbers resolved through GetOwner, which joins first
    ''' name and surname.
    ''' </summary>
    Public Property OwnerID() As Integer
        Get
            OwnerID = _intOwnerID
        End Get
        Set(ByVal Value As Integer)
            _intOwnerID = Value
        End Set
    End Property

    Public Property Question7List1() As Integer
        Get
            Question7List1 = _intQuestion7List1
        End Get
        Set(ByVal Value As Integer)
            _intQuestion7List1 = Value
        End Set
    End Property

    Public Property Question7List2() As Integer
        Get
            Question7List2 = _intQuestion7List2
        End Get
        Set(ByVal Value As Integer)
            _intQuestion7List2 = Value
        End Set
    End Property

    Public Property Question7List3() As Integer
        Get
            Question7List3 = _intQuestion7List3
        End Get
        Set(ByVal Value As Integer)
            _intQuestion7List3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only because the column is changed through SetSignOff, which updates the database first
    ''' and this value only after a row was affected.
    ''' </summary>
    Public ReadOnly Property SignOff() As Integer
        Get

            SignOff = _intSignOff
        End Get
    End Property

    Public Property PrimaryInvestigatorID() As Integer
        Get
            PrimaryInvestigatorID = _intPrimaryInvestigatorID
        End Get
        Set(ByVal Value As Integer)
            _intPrimaryInvestigatorID = Value
        End Set
    End Property

    Public Property SecondaryInvestigatorID1() As Integer
        Get
            SecondaryInvestigatorID1 = _intSecondaryInvestigatorID1
        End Get
        Set(ByVal Value As Integer)
            _intSecondaryInvestigatorID1 = Value
        End Set
    End Property

    Public Property SecondaryInvestigatorID2() As Integer
        Get
            SecondaryInvestigatorID2 = _intSecondaryInvestigatorID2
        End Get
        Set(ByVal Value As Integer)
            _intSecondaryInvestigatorID2 = Value
        End Set
    End Property

    Public Property SecondaryInvestigatorID3() As Integer
        Get
            SecondaryInvestigatorID3 = _intSecondaryInvestigatorID3
        End Get
        Set(ByVal Value As Integer)
            _intSecondaryInvestigatorID3 = Value
        End Set
    End Property

    Public Property SecondaryInvestigatorID4() As Integer
        Get
            SecondaryInvestigatorID4 = _intSecondaryInvestigatorID4
        End Get
        Set(ByVal Value As Integer)
            _intSecondaryInvestigatorID4 = Value
        End Set
    End Property

    Public Property SecondaryInvestigatorID5() As Integer
        Get
            SecondaryInvestigatorID5 = _intSecondaryInvestigatorID5
        End Get
        Set(ByVal Value As Integer)
            _intSecondaryInvestigatorID5 = Value
        End Set
    End Property

    Public Property Outcome1() As Boolean
        Get
            Outcome1 = _blnOutcome1
        End Get
        Set(ByVal Value As Boolean)
            _blnOutcome1 = Value
        End Set
    End Property

    Public Property Outcome2() As Boolean
        Get
            Outcome2 = _blnOutcome2
        End Get
        Set(ByVal Value As Boolean)
            _blnOutcome2 = Value
        End Set
    End Property

    Public Property Outcome3() As Boolean
        Get
            Outcome3 = _blnOutcome3
        End Get
        Set(ByVal Value As Boolean)
            _blnOutcome3 = Value
        End Set
    End Property

    Public Property Outcome4() As Boolean
        Get
            Outcome4 = _blnOutcome4
        End Get
        Set(ByVal Value As Boolean)
            _blnOutcome4 = Value
        End Set
    End Property

    Public Property Outcome5() As Boolean
        Get
            Outcome5 = _blnOutcome5
        End Get
        Set(ByVal Value As Boolean)
            _blnOutcome5 = Value
        End Set
    End Property

    Public Property Notifiable() As Boolean
        Get
            Notifiable = _blnNotifiable
        End Get
        Set(ByVal Value As Boolean)
            _blnNotifiable = Value
        End Set
    End Property

    Public Property Question1() As Boolean
        Get
            Question1 = _blnQuestion1
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion1 = Value
        End Set
    End Property

    Public Property Question3() As Boolean
        Get
            Question3 = _blnQuestion3
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion3 = Value
        End Set
    End Property

    Public Property Question4() As Boolean
        Get
            Question4 = _blnQuestion4
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion4 = Value
        End Set
    End Property

    Public Property Question5() As Boolean
        Get
            Question5 = _blnQuestion5
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion5 = Value
        End Set
    End Property

    Public Property Question7Cbox1() As Boolean
        Get
            Question7Cbox1 = _blnQuestion7Cbox1
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion7Cbox1 = Value
        End Set
    End Property

    Public Property Question7Cbox2() As Boolean
        Get
            Question7Cbox2 = _blnQuestion7Cbox2
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion7Cbox2 = Value
        End Set
    End Property

    Public Property Question7Cbox3() As Boolean
        Get
            Question7Cbox3 = _blnQuestion7Cbox3
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion7Cbox3 = Value
        End Set
    End Property

    ''' <summary>
    ''' An instance property over a Shared field: setting it on one object changes it for every
    ''' IncidentDetails, every nested contact object and every thread.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            ConnectionString = _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled on load from a left join on the status table, so an unknown StatusID gives an empty
    ''' string; saving writes StatusID, not this text.
    ''' </summary>
    Public Property Status() As String
        Get
            Status = _strStatus
        End Get
        Set(ByVal Value As String)
            _strStatus = Value
        End Set
    End Property

    Public Property ReferenceNum() As String
        Get
            ReferenceNum = _strReferenceNum
        End Get
        Set(ByVal Value As String)
            _strReferenceNum = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = _strDescription
        End Get
        Set(ByVal Value As String)
            _strDescription = Value
        End Set
    End Property

    Public Property Details() As String
        Get
            Details = _strDetails
        End Get
        Set(ByVal Value As String)
            _strDetails = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Location = _strLocation
        End Get
        Set(ByVal Value As String)
            _strLocation = Value
        End Set
    End Property

    Public Property Witness() As String
        Get
            Witness = _strWitness
        End Get
        Set(ByVal Value As String)
            _strWitness = Value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated contact numbers; each entry must convert with CInt when SetIncidentDetails
    ''' runs, and a non-numeric entry throws InvalidCastException part way through rebuilding the
    ''' access rows.
    ''' </summary>
    Public Property ACLList() As String
        Get
            ACLList = _strACLList
        End Get
        Set(ByVal Value As String)
            _strACLList = Value
        End Set
    End Property

    Public Property ReportedBy() As String
        Get
            ReportedBy = _strReportedBy
        End Get
        Set(ByVal Value As String)
            _strReportedBy = Value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Owner = _strOwner
        End Get
        Set(ByVal Value As String)
            _strOwner = Value
        End Set
    End Property

    Public Property ReceivedBy() As String
        Get
            ReceivedBy = _strReceivedBy
        End Get
        Set(ByVal Value As String)
            _strReceivedBy = Value
        End Set
    End Property

    Public Property Consequence() As String
        Get
            Consequence = _strConsequence
        End Get
        Set(ByVal Value As String)
            _strConsequence = Value
        End Set
    End Property

    Public Property Likelihood() As String
        Get
            Likelihood = _strLikelihood
        End Get
        Set(ByVal Value As String)
            _strLikelihood = Value
        End Set
    End Property

    Public Property ImmediateControls() As String
        Get
            ImmediateControls = _strImmediateControls
        End Get
        Set(ByVal Value As String)
            _strImmediateControls = Value
        End Set
    End Property

    Public Property LevelOfRisk() As String
        Get
            LevelOfRisk = _strLevelOfRisk
        End Get
        Set(ByVal Value As String)
            _strLevelOfRisk = Value
        End Set
    End Property

    Public Property ControlsRequired() As String
        Get
            ControlsRequired = _strControlsRequired
        End Get
        Set(ByVal Value As String)
            _strControlsRequired = Value
        End Set
    End Property

    Public Property Elimination() As String
        Get
            Elimination = _strElimination
        End Get
        Set(ByVal Value As String)
            _strElimination = Value
        End Set
    End Property

    Public Property Substitution() As String
        Get
            Substitution = _strSubstitution
        End Get
        Set(ByVal Value As String)
            _strSubstitution = Value
        End Set
    End Property

    Public Property Engineering() As String
        Get
            Engineering = _strEngineering
        End Get
        Set(ByVal Value As String)
            _strEngineering = Value
        End Set
    End Property

    Public Property Administrative() As String
        Get
            Administrative = _strAdministrative
        End Get
        Set(ByVal Value As String)
            _strAdministrative = Value
        End Set
    End Property

    Public Property PersonalProtectiveEquipment() As String
        Get
            PersonalProtectiveEquipment = _strPersonalProtectiveEquipment
        End Get
        Set(ByVal Value As String)
            _strPersonalProtectiveEquipment = Value
        End Set
    End Property

    Public Property Question1Response() As String
        Get
            Question1Response = _strQuestion1Response
        End Get
        Set(ByVal Value As String)
            _strQuestion1Response = Value
        End Set
    End Property

    Public Property Question2Response() As String
        Get
            Question2Response = _strQuestion2Response
        End Get
        Set(ByVal Value As String)
            _strQuestion2Response = Value
        End Set
    End Property

    Public Property Question3Response() As String
        Get
            Question3Response = _strQuestion3Response
        End Get
        Set(ByVal Value As String)
            _strQuestion3Response = Value
        End Set
    End Property

    Public Property Question4Response() As String
        Get
            Question4Response = _strQuestion4Response
        End Get
        Set(ByVal Value As String)
            _strQuestion4Response = Value
        End Set
    End Property

    Public Property Question5Response() As String
        Get
            Question5Response = _strQuestion5Response
        End Get
        Set(ByVal Value As String)
            _strQuestion5Response = Value
        End Set
    End Property

    Public Property Question6Response() As String
        Get
            Question6Response = _strQuestion6Response
        End Get
        Set(ByVal Value As String)
            _strQuestion6Response = Value
        End Set
    End Property

    Public Property LoggedBy() As String
        Get
            LoggedBy = _strLoggedBy
        End Get
        Set(ByVal Value As String)
            _strLoggedBy = Value
        End Set
    End Property

    Public Property PrimaryInvestigator() As String
        Get
            PrimaryInvestigator = _strPrimaryInvestigator
        End Get
        Set(ByVal Value As String)
            _strPrimaryInvestigator = Value
        End Set
    End Property

    Public Property SecondaryInvestigator1() As String
        Get
            SecondaryInvestigator1 = _strSecondaryInvestigator1
        End Get
        Set(ByVal Value As String)
            _strSecondaryInvestigator1 = Value
        End Set
    End Property

    Public Property SecondaryInvestigator2() As String
        Get
            SecondaryInvestigator2 = _strSecondaryInvestigator2
        End Get
        Set(ByVal Value As String)
            _strSecondaryInvestigator2 = Value
        End Set
    End Property

    Public Property SecondaryInvestigator3() As String
        Get
            SecondaryInvestigator3 = _strSecondaryInvestigator3
        End Get
        Set(ByVal Value As String)
            _strSecondaryInvestigator3 = Value
        End Set
    End Property

    Public Property SecondaryInvestigator4() As String
        Get
            SecondaryInvestigator4 = _strSecondaryInvestigator4
        End Get
        Set(ByVal Value As String)
            _strSecondaryInvestigator4 = Value
        End Set
    End Property

    Public Property SecondaryInvestigator5() As String
        Get
            SecondaryInvestigator5 = _strSecondaryInvestigator5
        End Get
        Set(ByVal Value As String)
            _strSecondaryInvestigator5 = Value
        End Set
    End Property

    ''' <summary>
    ''' SetIncidentDetails stamps DateEntered and LastUpdated from the clock, so values assigned
    ''' through these two properties are not written.
    ''' </summary>
    Public Property DateEntered() As Date
        Get
            DateEntered = _datDateEntered
        End Get
        Set(ByVal Value As Date)
            _datDateEntered = Value
        End Set
    End Property

    Public Property LastUpdated() As Date
        Get
            LastUpdated = _datLastUpdated
        End Get
        Set(ByVal Value As Date)
            _datLastUpdated = Value
        End Set
    End Property

    ''' <summary>
    ''' GenerateAuditLogs compares the full value, so a change only to the time of day still
    ''' produces an audit entry.
    ''' </summary>
    Public Property IncidentDate() As Date
        Get
            IncidentDate = _datIncidentDate
        End Get
        Set(ByVal Value As Date)
            _datIncidentDate = Value
        End Set
    End Property

    ''' <summary>
    ''' When GenerateAuditLogs finds this changed it also resets DueDateNotification on the incident
    ''' row through ResetDueDateNotification.
    ''' </summary>
    Public Property DueDate() As Date
        Get
            DueDate = _datDueDate
        End Get
        Set(ByVal Value As Date)
            _datDueDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the investigation row, not the incident row; it follows the same Date.MinValue to
    ''' NULL rule on save.
    ''' </summary>
    Public Property InvestigationDate() As Date
        Get
            InvestigationDate = _datInvestigationDate
        End Get
        Set(ByVal Value As Date)
            _datInvestigationDate = Value
        End Set
    End Property

    Public Property ReportedDate() As Date
        Get
            ReportedDate = _datReportedDate
        End Get
        Set(ByVal Value As Date)
            _datReportedDate = Value
        End Set
    End Property


    ''' <summary>
    ''' Must hold IncidentContactDetails objects before SetIncidentDetails runs, which walks it from
    ''' 1 to Count and cannot iterate Nothing; an empty Collection simply saves no contacts.
    ''' GetIncidentDetails replaces it with a fresh collection of the slots it finds.
    ''' </summary>
    Public Property IncidentContacts() As Collection
        Get
            IncidentContacts = _colIncidentContacts
        End Get
        Set(ByVal Value As Collection)
            _colIncidentContacts = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by GetIncidentDetails with IncidentACLDetails sorted by surname. SetIncidentDetails
    ''' does not read it; access rows are rebuilt from ACLList.
    ''' </summary>
    Public Property IncidentACL() As Collection
        Get
            IncidentACL = _colIncidentACL
        End Get
        Set(ByVal Value As Collection)
            _colIncidentACL = Value
        End Set
    End Property

#End Region

#Region "Set Methods"

    Public Function Clear()

        Exit Function

    End Function

#End Region

#Region "Get Methods"

    ''' <summary>
    ''' Writes the given value into the incident's SignOff column and copies it into _intSignOff
    ''' only when a row was updated. Returns False when no incident row has the current IncidentID,
    ''' leaving the in-memory value unchanged.
    ''' </summary>
    Public Function SetSignOff(ByVal intSignOffValue As Integer) As Boolean

        'Sets SignOff

        Dim strSQLString As String
        Dim intRowsAffected As Integer

        SetSignOff = False

        strSQLString = "UPDATE tbl_Incidents " & _
                       "SET SignOff = " & intSignOffValue & " " & _
                       "WHERE IncidentID = " & _intIncidentID.ToString

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

        ' In a single-line If, statements joined by a colon all belong to the Then branch, so
        ' _intSignOff is only set when the update touched a row.
        If intRowsAffected <> 0 Then SetSignOff = True : _intSignOff = intSignOffValue

    End Function

    ''' <summary>
    ''' Replaces the sign-off row for one contact slot of the current incident: any existing row for
    ''' that slot is deleted, a fresh one is inserted with the current time and a SignOff of 1, and
    ''' then SetSignOff writes the signing user's ID into the incident row. Returns True only when
    ''' both steps succeed.
    ''' </summary>
    Public Function SetSignOffDetails(ByVal intContactSlotID As Integer, ByVal intSignOffUserID As Integer, ByVal strComments As String) As Boolean

        'First deletes sign off then inserts data

        Dim strSQLString As String

        Dim intRowsAffected As Integer
        Dim intSysReplication As Integer

        SetSignOffDetails = False
        ' Same SysReplication rule as the other saves; site 2 gives 4. Pow returns a Double, which
        ' is converted to Integer implicitly on assignment.
        intSysReplication = Pow(2, _intSiteID)

        'First deletes sign off

        strSQLString = "DELETE FROM tbl_IncidentSignOff " & _
                       "WHERE IncidentID = " & _intIncidentID.ToString & " " & _
                       "AND ContactSlotID = " & intContactSlotID.ToString

        ' The rows removed here are not counted: the counter is reset before the insert, so a slot
        ' with no earlier sign-off and one being signed again are scored the same way.
        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

        'Then inserts data.

        intRowsAffected = 0

        ' Comments have single quotes doubled so they stay inside the SQL literal, turning it's
        ' into 'it''s'. The SignOff column of the new row is written as 1 and SignOffDate takes
        ' the server clock.
        strSQLString = "INSERT INTO tbl_IncidentSignOff (IncidentID, SiteID, ContactSlotID, SignOffUserID, SignOffDate, SignOff, Comments, SysReplication) " & _
                       "VALUES (" & _
                        _intIncidentID.ToString & ", " & _
                        _intSiteID.ToString & ", " & _
                        intContactSlotID.ToString & ", " & _
                        intSignOffUserID.ToString & ", " & _
                        "'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', " & _
                        "1, " & _
                        "'" & Replace(strComments, "'", "''") & "', " & _
                        intSysReplication.ToString & _
                        ")"

        intRowsAffected += SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

        ' SetSignOff is only tried after a one-row insert and adds 1 on success, so the total
        ' reaches 2. If the insert affected no row, the incident's SignOff column is left
        ' untouched.
        If intRowsAffected = 1 Then

            If SetSignOff(intSignOffUserID) Then intRowsAffected += 1

        End If

        ' Anything other than 2, for example 1 when the insert worked but SetSignOff found no
        ' incident row, leaves the result at False.
        If intRowsAffected = 2 Then SetSignOffDetails = True

    End Function

    ''' <summary>
    ''' Saves the whole incident in four stages that share one counter: the incident row, then the
    ''' investigation row only if the incident statement touched exactly one row, then each contact
    ''' object, then the access list by delete and reinsert. Insert versus update is decided once
    ''' from tbl_Incidents and reused for the investigation table, which assumes both rows are
    ''' created together.
    ''' </summary>
    Public Function SetIncidentDetails() As Boolean


        'Determine whether to insert or update

        Dim blnInsert As Boolean

        Dim strFields As String
        Dim strSQLString As String
        Dim strSQLValues As String

        Dim intSysReplication As Integer

        Dim reader As SqlDataReader
        Dim intRecordCount As Integer
        Dim intRowsAffected As Integer

        blnInsert = True

        ' Site IDs from 0 to 30 fit, so site 5 gives 32; 2 to the power 31 is larger than
        ' Integer.MaxValue and the implicit conversion throws an OverflowException before any
        ' statement runs.
        intSysReplication = Pow(2, _intSiteID)

        ' COUNT without GROUP BY returns exactly one row, so the Read below succeeds whenever the
        ' query runs, and any count above 0 switches the save to an update.
        strSQLString = "SELECT COUNT(IncidentID) AS NumRec FROM tbl_Incidents WHERE IncidentID = " & _intIncidentID.ToString

        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        intRecordCount = 0

        If reader.Read Then intRecordCount = reader("NumRec")

        If intRecordCount <> 0 Then blnInsert = False

        ' The reader is closed before the write so the connection SqlHelper opened for it is
        ' released rather than held during the later statements.
        reader.Close()

        reader = Nothing


        If blnInsert = True Then

            ' IncidentLocked is written as 0 here and in the update, so any save through this
            ' method leaves the incident row unlocked.
            strFields = "(IncidentID, SiteID, SysReplication, DateEntered, LastUpdated, LoggedByID, UpdatedByID, ReferenceNum, Description, Details, Location, Witness, IncidentDate, ReportedDate, ReportedBy, ReportedByID, ReceivedByID, Outcome1, Outcome2, Outcome3, Outcome4, Outcome5, Notifiable, ConsequenceID, StatusID, PriorityID, DueDate, OwnerID, IncidentLocked)"

            ' Date.MinValue, which is what a Date holds when never set or never loaded, is stored
            ' as NULL. Other dates are written with a 24-hour clock, so afternoon times keep
            ' their hour.
            strSQLValues = "(" & _
                           _intIncidentID.ToString & ", " & _
                           _intSiteID.ToString & ", " & _
                           intSysReplication.ToString & ", " & _
                            "'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', " & _
                            "'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', " & _
                           _intLoggedByID.ToString & ", " & _
                           _intUpdatedByID.ToString & ", " & _
                           "'" & Replace(_strReferenceNum, "'", "''") & "', " & _
                           "'" & Replace(_strDescription, "'", "''") & "', " & _
                           "'" & Replace(_strDetails, "'", "''") & "', " & _
                           "'" & Replace(_strLocation, "'", "''") & "', " & _
                           "'" & Replace(_strWitness, "'", "''") & "', " & _
                           IIf(Format(_datIncidentDate, "yyyy-MM-dd") = "0001-01-01", "NULL, ", "'" & Format(_datIncidentDate, "yyyy/MM/dd HH:mm:ss") & "', ") & _
                           IIf(Format(_datReportedDate, "yyyy-MM-dd") = "0001-01-01", "NULL, ", "'" & Format(_datReportedDate, "yyyy/MM/dd HH:mm:ss") & "', ") & _
                           "'" & Replace(_strReportedBy, "'", "''") & "', " & _
                           _intReportedByID.ToString & ", " & _
                           _intReceivedByID.ToString & ", " & _
                           DBBoolean(_blnOutcome1) & ", " & _
                           DBBoolean(_blnOutcome2) & ", " & _
                           DBBoolean(_blnOutcome3) & ", " & _
                           DBBoolean(_blnOutcome4) & ", " & _
                           DBBoolean(_blnOutcome5) & ", " & _
                           DBBoolean(_blnNotifiable) & ", " & _
                           _intConsequenceID.ToString & ", " & _
                           _intStatusID.ToString & ", " & _
                           _intPriorityID.ToString & ", " & _
                           IIf(Format(_datDueDate, "yyyy-MM-dd") = "0001-01-01", "NULL, ", "'" & Format(_datDueDate, "yyyy/MM/dd HH:mm:ss") & "', ") & _
                           _intOwnerID.ToString & ", " & _
                           "0)"

            ' Values are positional and must stay in the same order as the column list in
            ' strFields.
            strSQLString = "INSERT INTO tbl_Incidents " & strFields & " VALUES " & strSQLValues

        Else

            ' The update leaves DateEntered, LoggedByID and SiteID as first inserted and stamps
            ' LastUpdated with the current server time.
            strSQLString = "UPDATE tbl_Incidents Set " & _
                           "SysReplication = " & intSysReplication.ToString & ", " & _
                           "LastUpdated = '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', " & _
                           "UpdatedByID = " & _intUpdatedByID.ToString & ", " & _
                           "ReferenceNum = '" & Replace(_strReferenceNum, "'", "''") & "', " & _
                           "Description = '" & Replace(_strDescription, "'", "''") & "', " & _
                           "Details = '" & Replace(_strDetails, "'", "''") & "', " & _
                           "Location = '" & Replace(_strLocation, "'", "''") & "', " & _
                           "Witness = '" & Replace(_strWitness, "'", "''") & "', "

            ' A date cleared to Date.MinValue in memory clears the stored column too, because the
            ' update writes NULL rather than leaving the column out of the statement.
            If Format(_datIncidentDate, "yyyy-MM-dd") = "0001-01-01" Then

                strSQLString = strSQLString & "IncidentDate = NULL, "

            Else

                strSQLString = strSQLString & "IncidentDate = '" & Format(_datIncidentDate, "yyyy/MM/dd HH:mm:ss") & "', "

            End If
            If Format(_datDueDate, "yyyy-MM-dd") = "0001-01-01" Then

                strSQLString = strSQLString & "DueDate = NULL, "

            Else

                strSQLString = strSQLString & "DueDate = '" & Format(_datDueDate, "yyyy/MM/dd HH:mm:ss") & "', "

            End If
            If Format(_datReportedDate, "yyyy-MM-dd") = "0001-01-01" Then

                strSQLString = strSQLString & "ReportedDate = NULL, "

            Else

                strSQLString = strSQLString & "ReportedDate = '" & Format(_datReportedDate, "yyyy/MM/dd HH:mm:ss") & "', "

            End If

            ' IncidentLocked = 0 carries no trailing comma because the WHERE clause follows;
            ' adding a column after it means moving that comma.
            strSQLString = strSQLString & _
                           "ReportedBy = '" & Replace(_strReportedBy, "'", "''") & "', " & _
                           "ReportedByID = " & _intReportedByID.ToString & ", " & _
                           "ReceivedByID = " & _intReceivedByID.ToString & ", " & _
                           "Outcome1 = " & DBBoolean(_blnOutcome1) & ", " & _
                           "Outcome2 = " & DBBoolean(_blnOutcome2) & ", " & _
                           "Outcome3 = " & DBBoolean(_blnOutcome3) & ", " & _
                           "Outcome4 = " & DBBoolean(_blnOutcome4) & ", " & _
                           "Outcome5 = " & DBBoolean(_blnOutcome5) & ", " & _
                           "Notifiable = " & DBBoolean(_blnNotifiable) & ", " & _
                           "ConsequenceID = " & _intConsequenceID.ToString & ", " & _
                           "StatusID = " & _intStatusID.ToString & ", " & _
                           "PriorityID = " & _intPriorityID.ToString & ", " & _
                           "OwnerID = " & _intOwnerID.ToString & ", " & _
                           "IncidentLocked = 0 " & _
                           "WHERE IncidentID = " & _intIncidentID.ToString

        End If

        intRowsAffected = 0

        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

        ' The investigation row is only written when the incident statement affected exactly one
        ' row; otherwise the counter stays 0 at this point and later stages alone decide the
        ' result.
        If intRowsAffected = 1 Then
            If blnInsert = True Then

                strFields = "(IncidentID, SiteID, SysReplication, InvestigationDate, PrimaryInvestigatorID, PrimaryInvestigator, " & _
                                          "SecondaryInvestigatorID1, SecondaryInvestigator1, SecondaryInvestigatorID2, SecondaryInvestigator2, " & _
                                          "SecondaryInvestigatorID3, SecondaryInvestigator3, SecondaryInvestigatorID4, SecondaryInvestigator4, " & _
                                          "SecondaryInvestigatorID5, SecondaryInvestigator5, Question1, Question3, Question4, Question5, " & _
                                          "Question7Cbox1, Question7Cbox2, Question7Cbox3, Question7List1, Question7List2, Question7List3, " & _
                                          "Question1Response, Question2Response, Question3Response, Question4Response, Question5Response, " & _
                                          "Question6Response)"

                ' Values are positional and match the 32 columns in strFields above; adding a
                ' column means adding it at the same position in both strings. Text columns get
                ' single quotes doubled, and flags go through DBBoolean as 1 or 0.
                strSQLValues = "(" & _
                               _intIncidentID.ToString & ", " & _
                               _intSiteID.ToString & ", " & _
                               intSysReplication.ToString & ", " & _
                               IIf(Format(_datInvestigationDate, "yyyy-MM-dd") = "0001-01-01", "NULL, ", "'" & Format(_datInvestigationDate, "yyyy/MM/dd HH:mm:ss") & "', ") & _
                               _intPrimaryInvestigatorID.ToString & ", '" & _
                                    Replace(_strPrimaryInvestigator, "'", "''") & "', " & _
                                    _intSecondaryInvestigatorID1.ToString & ", '" & _
                                    Replace(_strSecondaryInvestigator1, "'", "''") & "', " & _
                                    _intSecondaryInvestigatorID2.ToString & ", '" & _
                                    Replace(_strSecondaryInvestigator2, "'", "''") & "', " & _
                                    _intSecondaryInvestigatorID3.ToString & ", '" & _
                                    Replace(_strSecondaryInvestigator3, "'", "''") & "', " & _
                                    _intSecondaryInvestigatorID4.ToString & ", '" & _
                                    Replace(_strSecondaryInvestigator4, "'", "''") & "', " & _
                                    _intSecondaryInvestigatorID5.ToString & ", '" & _
                                    Replace(_strSecondaryInvestigator5, "'", "''") & "', " & _
                                    DBBoolean(_blnQuestion1) & ", " & _
                                    DBBoolean(_blnQuestion3) & ", " & _
                                    DBBoolean(_blnQuestion4) & ", " & _
                                    DBBoolean(_blnQuestion5) & ", " & _
                                    DBBoolean(_blnQuestion7Cbox1) & ", " & _
                                    DBBoolean(_blnQuestion7Cbox2) & ", " & _
                                    DBBoolean(_blnQuestion7Cbox3) & ", " & _
                                    _intQuestion7List1.ToString & ", " & _
                                    _intQuestion7List2.ToString & ", " & _
                                    _intQuestion7List3.ToString & ", '" & _
                                    Replace(_strQuestion1Response, "'", "''") & "', '" & _
                                    Replace(_strQuestion2Response, "'", "''") & "', '" & _
                                    Replace(_strQuestion3Response, "'", "''") & "', '" & _
                                    Replace(_strQuestion4Response, "'", "''") & "', '" & _
                                    Replace(_strQuestion5Response, "'", "''") & "', '" & _
                                    Replace(_strQuestion6Response, "'", "''") & "')"

                strSQLString = "INSERT INTO tbl_IncidentInvestigation " & strFields & " VALUES " & strSQLValues

            Else

                ' Same field set as the insert except IncidentID and SiteID, which are only used
                ' in the WHERE clause or left as first stored.
                strSQLString = "UPDATE tbl_IncidentInvestigation Set SysReplication = " & intSysReplication.ToString & ", "

                If Format(_datInvestigationDate, "yyyy-MM-dd") = "0001-01-01" Then

                    strSQLString = strSQLString & "InvestigationDate = NULL, "

                Else

                    strSQLString = strSQLString & "InvestigationDate = '" & Format(_datInvestigationDate, "yyyy/MM/dd HH:mm:ss") & "', "

                End If

                strSQLString = strSQLString & "PrimaryInvestigatorID = " & _intPrimaryInvestigatorID.ToString & ", " & _
                               "PrimaryInvestigator = '" & Replace(_strPrimaryInvestigator, "'", "''") & "', " & _
                               "SecondaryInvestigatorID1 = " & _intSecondaryInvestigatorID1.ToString & ", " & _
                               "SecondaryInvestigator1 = '" & Replace(_strSecondaryInvestigator1, "'", "''") & "', " & _
                               "SecondaryInvestigatorID2 = " & _intSecondaryInvestigatorID2.ToString & ", " & _
                               "SecondaryInvestigator2 = '" & Replace(_strSecondaryInvestigator2, "'", "''") & "', " & _
                               "SecondaryInvestigatorID3 = " & _intSecondaryInvestigatorID3.ToString & ", " & _
                               "SecondaryInvestigator3 = '" & Replace(_strSecondaryInvestigator3, "'", "''") & "', " & _
                               "SecondaryInvestigatorID4 = " & _intSecondaryInvestigatorID4.ToString & ", " & _
                               "SecondaryInvestigator4 = '" & Replace(_strSecondaryInvestigator4, "'", "''") & "', " & _
                               "SecondaryInvestigatorID5 = " & _intSecondaryInvestigatorID5.ToString & ", " & _
                               "SecondaryInvestigator5 = '" & Replace(_strSecondaryInvestigator5, "'", "''") & "', " & _
                               "Question1 = " & DBBoolean(_blnQuestion1) & ", " & _
                               "Question3 = " & DBBoolean(_blnQuestion3) & ", " & _
                               "Question4 = " & DBBoolean(_blnQuestion4) & ", " & _
                               "Question5 = " & DBBoolean(_blnQuestion5) & ", " & _
                               "Question7Cbox1 = " & DBBoolean(_blnQuestion7Cbox1) & ", " & _
                               "Question7Cbox2 = " & DBBoolean(_blnQuestion7Cbox2) & ", " & _
                               "Question7Cbox3 = " & DBBoolean(_blnQuestion7Cbox3) & ", " & _
                               "Question7List1 = " & _intQuestion7List1.ToString & ", " & _
                               "Question7List2 = " & _intQuestion7List2.ToString & ", " & _
                               "Question7List3 = " & _intQuestion7List3.ToString & ", " & _
                               "Question1Response = '" & Replace(_strQuestion1Response, "'", "''") & "', " & _
                               "Question2Response = '" & Replace(_strQuestion2Response, "'", "''") & "', " & _
                               "Question3Response = '" & Replace(_strQuestion3Response, "'", "''") & "', " & _
                               "Question4Response = '" & Replace(_strQuestion4Response, "'", "''") & "', " & _
                               "Question5Response = '" & Replace(_strQuestion5Response, "'", "''") & "', " & _
                               "Question6Response = '" & Replace(_strQuestion6Response, "'", "''") & "' " & _
                               "WHERE IncidentID = " & _intIncidentID.ToString


            End If

            ' Adding to the counter means a saved incident plus investigation contributes 2 before
            ' contacts and access rows are handled.
            intRowsAffected += SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

        End If

        'Update contacts

        Dim i As Integer
        Dim oIncidentContacts As IncidentContactDetails

        ' Contact saves run whether or not the incident statements succeeded, and their results do
        ' not enter the tally. Each contact object keys its SQL on the same per-thread IncidentID
        ' and SiteID as this object, not on a value of its own.
        For i = 1 To IncidentContacts.Count
            oIncidentContacts = CType(IncidentContacts.Item(i), IncidentContactDetails)
            oIncidentContacts = IncidentContacts.Item(i)
            oIncidentContacts.SetIncidentContactDetails()
        Next

        'Update ACL

        strSQLString = "DELETE FROM tbl_IncidentACL " & _
                       "WHERE IncidentID = " & _intIncidentID.ToString & " " & _
                       "AND SiteID = " & _intSiteID.ToString

        ' Deleting first makes the saved list replace the stored one exactly, so an empty ACLList
        ' clears all access rows for this incident and site. The number of deleted rows is added
        ' to the tally.
        intRowsAffected = intRowsAffected + SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

        ' VB string comparison treats Nothing as equal to an empty string, so an unset ACLList
        ' skips the inserts as well.
        If _strACLList <> "" Then

            Dim strArray() As String
            Dim ii As Integer

            strFields = "(IncidentID, SiteID, RecNum, SysReplication)"

            ' Split keeps every entry, so "3,,7" yields an empty middle item that CInt cannot
            ' convert; a repeated number is inserted twice unless the table prevents it.
            strArray = Split(_strACLList, ",")

            For ii = 0 To strArray.Length - 1

                ' Each row takes the incident, the current site, the converted contact number and
                ' the same SysReplication as the incident row.
                strSQLValues = "(" & _intIncidentID.ToString & ", " & _intSiteID.ToString & ", " & CInt(strArray(ii)).ToString & ", " & intSysReplication.ToString & ")"
                strSQLString = "INSERT INTO tbl_IncidentACL " & strFields & " VALUES " & strSQLValues

                intRowsAffected += SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

            Next

        End If

        ' The tally is the incident row (1), the investigation row (1), the access rows deleted
        ' and the access rows inserted. A new incident with one ACL entry gives 1 + 1 + 0 + 1 = 3.
        ' Re-saving an incident whose two entries are kept gives 1 + 1 + 2 + 2 = 6.
        If intRowsAffected >= 2 Then  'There are at least 2 operations per incident

            SetIncidentDetails = True

        Else

            SetIncidentDetails = False

        End If


    End Function

    ''' <summary>
    ''' Writes one audit entry for each field or group of fields that differs between the old and
    ''' new snapshots, in a fixed order, all filed under the new object's IncidentID with this
    ''' instance's SiteID and LoggedByID. Text is HTML-encoded and laid out with &lt;br&gt; markup;
    ''' ID fields are turned into names through the lookup methods. VB string comparison means
    ''' Nothing and an empty string count as equal, so such a change is not logged.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal oIncidentDetailsOld As IncidentDetails, ByVal oIncidentDetailsNew As IncidentDetails, ByVal oAuditLog As AuditLog, ByVal hshSystemLabels As System.Collections.Hashtable)

        Dim strDetails As String
        Dim intResult As Integer

        ' Each block differs only in its label, the values shown and the numeric code passed as
        ' the fifth argument; intResult is overwritten by each call.
        If oIncidentDetailsNew.Description <> oIncidentDetailsOld.Description Then

            ' EncodeText HTML-encodes both versions, so text containing tags appears literally in
            ' the log rather than as markup.
            strDetails = "Incident Description changed from<br><br>" & EncodeText(oIncidentDetailsOld.Description) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Description)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 201, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.Details <> oIncidentDetailsOld.Details Then

            strDetails = "Incident Details changed from<br><br>" & EncodeText(oIncidentDetailsOld.Details) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Details)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 202, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.Location <> oIncidentDetailsOld.Location Then

            strDetails = "Incident Location changed from<br><br>" & EncodeText(oIncidentDetailsOld.Location) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Location)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 203, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.Witness <> oIncidentDetailsOld.Witness Then

            strDetails = "Incident Witness changed from<br><br>" & EncodeText(oIncidentDetailsOld.Witness) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Witness)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 204, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.ReferenceNum <> oIncidentDetailsOld.ReferenceNum Then

            strDetails = "Incident Reference Number changed from<br><br>" & EncodeText(oIncidentDetailsOld.ReferenceNum) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.ReferenceNum)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 205, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Dates are compared to the tick and printed with ToString, which follows the current
        ' culture and shows Date.MinValue for a date that was never set.
        If oIncidentDetailsNew.IncidentDate <> oIncidentDetailsOld.IncidentDate Then

            strDetails = "Incident Date changed from<br><br>" & oIncidentDetailsOld.IncidentDate.ToString & "<br><br>to<br><br>" & oIncidentDetailsNew.IncidentDate.ToString
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 206, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.ReportedDate <> oIncidentDetailsOld.ReportedDate Then

            strDetails = "Incident Reported Date changed from<br><br>" & oIncidentDetailsOld.ReportedDate.ToString & "<br><br>to<br><br>" & oIncidentDetailsNew.ReportedDate.ToString
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 248, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.ReportedBy <> oIncidentDetailsOld.ReportedBy Then

            strDetails = "Incident Reported By changed from<br><br>" & EncodeText(oIncidentDetailsOld.ReportedBy) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.ReportedBy)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 207, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Compares IDs, then resolves both sides with GetReceivedBy, so each changed field costs
        ' two extra queries and an ID without a row shows as Unassigned.
        If oIncidentDetailsNew.ReceivedByID <> oIncidentDetailsOld.ReceivedByID Then

            strDetails = "Incident Received By changed from<br><br>" & EncodeText(GetReceivedBy(oIncidentDetailsOld.ReceivedByID)) & "<br><br>to<br><br>" & EncodeText(GetReceivedBy(oIncidentDetailsNew.ReceivedByID))
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 208, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Status, priority, owner and consequence follow the same pattern: compare IDs, then look
        ' up display text for the old and new values.
        If oIncidentDetailsNew.StatusID <> oIncidentDetailsOld.StatusID Then

            strDetails = "Incident Status changed from<br><br>" & EncodeText(GetStatus(oIncidentDetailsOld.StatusID)) & "<br><br>to<br><br>" & EncodeText(GetStatus(oIncidentDetailsNew.StatusID))
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 216, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.PriorityID <> oIncidentDetailsOld.PriorityID Then

            strDetails = "Incident Priority changed from<br><br>" & EncodeText(GetPriority(oIncidentDetailsOld.PriorityID)) & "<br><br>to<br><br>" & EncodeText(GetPriority(oIncidentDetailsNew.PriorityID))
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 217, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Besides the entry, a due date change resets the incident's DueDateNotification flag, so
        ' a notification tied to the new date can be raised again.
        If oIncidentDetailsNew.DueDate <> oIncidentDetailsOld.DueDate Then

            strDetails = "Incident Due Date changed from<br><br>" & oIncidentDetailsOld.DueDate.ToString & "<br><br>to<br><br>" & oIncidentDetailsNew.DueDate.ToString
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 218, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

            ResetDueDateNotification(oIncidentDetailsNew.IncidentID)

        End If

        If oIncidentDetailsNew.OwnerID <> oIncidentDetailsOld.OwnerID Then

            strDetails = "Incident Owner changed from<br><br>" & EncodeText(GetOwner(oIncidentDetailsOld.OwnerID)) & "<br><br>to<br><br>" & EncodeText(GetOwner(oIncidentDetailsNew.OwnerID))
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 219, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Booleans concatenate as the words True and False.
        If oIncidentDetailsNew.Notifiable <> oIncidentDetailsOld.Notifiable Then

            strDetails = "Incident Notifiable changed from<br><br>" & oIncidentDetailsOld.Notifiable.ToString & "<br><br>to<br><br>" & oIncidentDetailsNew.Notifiable.ToString
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 214, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.ConsequenceID <> oIncidentDetailsOld.ConsequenceID Then

            strDetails = "Incident Consequence changed from<br><br>" & EncodeText(GetConsequence(oIncidentDetailsOld.ConsequenceID)) & "<br><br>to<br><br>" & EncodeText(GetConsequence(oIncidentDetailsNew.ConsequenceID))
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 215, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' The flag and its response text share one entry: a change in either writes both old and
        ' new values of both.
        If oIncidentDetailsNew.Question1 <> oIncidentDetailsOld.Question1 _
            Or oIncidentDetailsNew.Question1Response <> oIncidentDetailsOld.Question1Response Then

            strDetails = "Incident Investigation Question 1 changed from<br><br>0 = No | 1 = Yes: " & oIncidentDetailsOld.Question1 & "<br><br>to<br><br>" & oIncidentDetailsNew.Question1 & "<br><br>" & EncodeText(oIncidentDetailsOld.Question1Response) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Question1Response)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 220, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Questions 2 and 6 have no flag of their own, so only the response text is compared.
        If oIncidentDetailsNew.Question2Response <> oIncidentDetailsOld.Question2Response Then

            strDetails = "Incident Investigation Question 2 changed from<br><br>" & EncodeText(oIncidentDetailsOld.Question2Response) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Question2Response)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 221, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.Question3 <> oIncidentDetailsOld.Question3 _
            Or oIncidentDetailsNew.Question3Response <> oIncidentDetailsOld.Question3Response Then

            strDetails = "Incident Investigation Question 3 changed from<br><br>0 = No | 1 = Yes: " & oIncidentDetailsOld.Question3 & "<br><br>to<br><br>" & oIncidentDetailsNew.Question3 & "<br><br>" & EncodeText(oIncidentDetailsOld.Question3Response) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Question3Response)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 222, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.Question4 <> oIncidentDetailsOld.Question4 _
            Or oIncidentDetailsNew.Question4Response <> oIncidentDetailsOld.Question4Response Then

            strDetails = "Incident Investigation Question 4 changed from<br><br>0 = No | 1 = Yes: " & oIncidentDetailsOld.Question4 & "<br><br>to<br><br>" & oIncidentDetailsNew.Question4 & "<br><br>" & EncodeText(oIncidentDetailsOld.Question4Response) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Question4Response)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 223, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.Question5 <> oIncidentDetailsOld.Question5 _
            Or oIncidentDetailsNew.Question5Response <> oIncidentDetailsOld.Question5Response Then

            strDetails = "Incident Investigation Question 5 changed from<br><br>0 = No | 1 = Yes: " & oIncidentDetailsOld.Question5 & "<br><br>to<br><br>" & oIncidentDetailsNew.Question5 & "<br><br>" & EncodeText(oIncidentDetailsOld.Question5Response) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Question5Response)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 224, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        If oIncidentDetailsNew.Question6Response <> oIncidentDetailsOld.Question6Response Then

            strDetails = "Incident Investigation Question 6 changed from<br><br>" & EncodeText(oIncidentDetailsOld.Question6Response) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.Question6Response)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 225, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Any change among the three checkboxes and three list choices writes a single entry
        ' showing all six, with list keys turned into text by the three GetInvestigation lookups.
        If oIncidentDetailsNew.Question7Cbox1 <> oIncidentDetailsOld.Question7Cbox1 _
            Or oIncidentDetailsNew.Question7Cbox2 <> oIncidentDetailsOld.Question7Cbox2 _
            Or oIncidentDetailsNew.Question7Cbox3 <> oIncidentDetailsOld.Question7Cbox3 _
            Or oIncidentDetailsNew.Question7List1 <> oIncidentDetailsOld.Question7List1 _
            Or oIncidentDetailsNew.Question7List2 <> oIncidentDetailsOld.Question7List2 _
            Or oIncidentDetailsNew.Question7List3 <> oIncidentDetailsOld.Question7List3 Then

            strDetails = "Incident Investigation Question 7 changed from<br><br>0 = No | 1 = Yes: " & oIncidentDetailsOld.Question7Cbox1 & "<br><br>to<br><br>" & oIncidentDetailsNew.Question7Cbox1 & "<br><br>" & EncodeText(GetInvestigation1(oIncidentDetailsOld.Question7List1)) & "<br><br>to<br><br>" & EncodeText(GetInvestigation1(oIncidentDetailsNew.Question7List1)) & "<br><br>0 = No | 1 = Yes: " & oIncidentDetailsOld.Question7Cbox2 & "<br><br>to<br><br>" & oIncidentDetailsNew.Question7Cbox2 & "<br><br>" & EncodeText(GetInvestigation2(oIncidentDetailsOld.Question7List2)) & "<br><br>to<br><br>" & EncodeText(GetInvestigation2(oIncidentDetailsNew.Question7List2)) & "<br><br>0 = No | 1 = Yes: " & oIncidentDetailsOld.Question7Cbox3 & "<br><br>to<br><br>" & oIncidentDetailsNew.Question7Cbox3 & "<br><br>" & EncodeText(GetInvestigation3(oIncidentDetailsOld.Question7List3)) & "<br><br>to<br><br>" & EncodeText(GetInvestigation3(oIncidentDetailsNew.Question7List3)) & "<br><br>" & intResult
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 226, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' InvestigationDate belongs to the investigation row but is audited under the same
        ' incident as the other fields.
        If oIncidentDetailsNew.InvestigationDate <> oIncidentDetailsOld.InvestigationDate Then

            strDetails = "Incident Date of Investigation changed from<br><br>" & oIncidentDetailsOld.InvestigationDate.ToString & "<br><br>to<br><br>" & oIncidentDetailsNew.InvestigationDate.ToString
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 243, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        ' Only the primary investigator's name is compared; its ID is not.
        If oIncidentDetailsNew.PrimaryInvestigator <> oIncidentDetailsOld.PrimaryInvestigator Then

            strDetails = "Incident Primary Investigator changed from<br><br>" & EncodeText(oIncidentDetailsOld.PrimaryInvestigator) & "<br><br>to<br><br>" & EncodeText(oIncidentDetailsNew.PrimaryInvestigator)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 244, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

        Dim strOld, strNew As String

        ' The five secondary names are joined with "; " so one entry covers them all; for example
        ' changing only the second name turns "A; ; ; ; " into "A; B; ; ; ", and swapping two
        ' names also counts as a change.
        strNew = oIncidentDetailsNew.SecondaryInvestigator1 _
            & "; " & oIncidentDetailsNew.SecondaryInvestigator2 _
            & "; " & oIncidentDetailsNew.SecondaryInvestigator3 _
            & "; " & oIncidentDetailsNew.SecondaryInvestigator4 _
            & "; " & oIncidentDetailsNew.SecondaryInvestigator5

        strOld = oIncidentDetailsOld.SecondaryInvestigator1 _
            & "; " & oIncidentDetailsOld.SecondaryInvestigator2 _
            & "; " & oIncidentDetailsOld.SecondaryInvestigator3 _
            & "; " & oIncidentDetailsOld.SecondaryInvestigator4 _
            & "; " & oIncidentDetailsOld.SecondaryInvestigator5

        If strNew <> strOld Then

            strDetails = "Incident Secondary Investigators changed from<br><br>" & EncodeText(strOld) & "<br><br>to<br><br>" & EncodeText(strNew)
            intResult = oAuditLog.Update_AuditLog(oIncidentDetailsNew.IncidentID, 2, 0, _intSiteID, 245, _intLoggedByID, strDetails, "", "", "", "", "", "", "", 0, 0, 1, 1)

        End If

    End Function

    ''' <summary>
    ''' Loads everything for the current IncidentID in four steps: the incident row with joined
    ''' display text, the investigation row, ten contact slots and the access list. Returns False
    ''' and changes no field when no incident row matches; the investigation row is optional, and
    ''' the contact and access collections are rebuilt even when they come back empty.
    ''' </summary>
    Public Function GetIncidentDetails() As Boolean

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetIncidentDetails = False

        'First get all incident fields

        strSQLString = "SELECT tbl_Incidents.SiteID, tbl_Incidents.DateEntered, " & _
                        "tbl_Incidents.LastUpdated, tbl_Incidents.DueDate, " & _
                        "tbl_Incidents.LoggedByID, tbl_Incidents.UpdatedByID, " & _
                        "tbl_Incidents.ReferenceNum, tbl_Incidents.Description, " & _
                        "tbl_Incidents.Details, tbl_Incidents.Location, " & _
                        "tbl_Incidents.Witness, tbl_Incidents.IncidentDate, " & _
                        "tbl_Incidents.ReportedBy, tbl_Incidents.ReportedByID, " & _
                        "tbl_Incidents.ReportedDate, tbl_Incidents.ReceivedByID, " & _
                        "tbl_Incidents.Outcome1, tbl_Incidents.Outcome2, tbl_Incidents.Outcome3, " & _
                        "tbl_Incidents.Outcome4, tbl_Incidents.Outcome5, " & _
                        "tbl_Incidents.Notifiable, tbl_Incidents.ConsequenceID, " & _
                        "tbl_Incidents.StatusID, tbl_Incidents.PriorityID, " & _
                        "tbl_Incidents.OwnerID, tbl_Incidents.SignOff, " & _
                        "tbl_Incidents.SysReplication, " & _
                        "tbl_ReceivedBy.ReceivedBy, tbl_Status.Status, " & _
                        "(select FirstName from tbl_contacts where RecNum = tbl_Incidents.LoggedByID) AS LoggedByFirstName, " & _
                        "(select Surname from tbl_contacts where RecNum = tbl_Incidents.LoggedByID) AS LoggedBySurname, " & _
                        "(select FirstName from tbl_contacts where RecNum = tbl_Incidents.OwnerID) AS OwnerFirstName, " & _
                        "(select Surname from tbl_contacts where RecNum = tbl_Incidents.OwnerID) AS OwnerSurname, " & _
                        "(select ConsequenceDescriptor from tbl_Consequence where ConsequenceID = tbl_Incidents.ConsequenceID) AS ConsequenceDescriptor " & _
                       "FROM tbl_Incidents LEFT OUTER JOIN " & _
                        "tbl_Status ON tbl_Incidents.StatusID = " & _
                        "tbl_Status.StatusID LEFT OUTER JOIN " & _
                        "tbl_ReceivedBy ON " & _
                        "tbl_Incidents.ReceivedByID = " & _
                        "tbl_ReceivedBy.ReceivedByID WHERE tbl_Incidents.IncidentID = " & _intIncidentID.ToString

        ' Needs ConnectionString and IncidentID set beforehand; the ID is concatenated into the
        ' WHERE clause as a number.
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)


        ' Only the first row is read; IncidentID is expected to match at most one incident.
        If reader.Read Then GetIncidentDetails = True

        If GetIncidentDetails Then

            ' Concatenating with "" turns a DBNull column into an empty string instead of
            ' throwing, which is why text columns need no IsDBNull check.
            _strDescription = "" & reader("Description")
            _strDetails = "" & reader("Details")
            _strWitness = "" & reader("Witness")
            _strLocation = "" & reader("Location")
            _strReferenceNum = "" & reader("ReferenceNum")

            ' A NULL date is skipped rather than reset, so reusing an object for a second incident
            ' can carry a date over from the first.
            If Not IsDBNull(reader("DateEntered")) Then _datDateEntered = reader("DateEntered")
            If Not IsDBNull(reader("LastUpdated")) Then _datLastUpdated = reader("LastUpdated")
            If Not IsDBNull(reader("IncidentDate")) Then _datIncidentDate = reader("IncidentDate")
            If Not IsDBNull(reader("DueDate")) Then _datDueDate = reader("DueDate")

            ' This overwrites the per-thread SiteID, so any later save on this thread, including
            ' contact saves, uses the loaded site and its SysReplication.
            If Not IsDBNull(reader("SiteID")) Then _intSiteID = reader("SiteID") Else _intSiteID = 0

            ' A missing contact gives a single space, since both name columns come back NULL and
            ' only the literal space remains.
            _strLoggedBy = "" & reader("LoggedByFirstName") & " " & reader("LoggedBySurname")

            If Not IsDBNull(reader("LoggedByID")) Then _intLoggedByID = reader("LoggedByID") Else _intLoggedByID = 0
            If Not IsDBNull(reader("UpdatedByID")) Then _intUpdatedByID = reader("UpdatedByID") Else _intUpdatedByID = 0

            ' The left join means an unknown ReceivedByID still returns the incident row, with
            ' this column NULL and the text empty.
            _strReceivedBy = "" & reader("ReceivedBy")

            If Not IsDBNull(reader("ReceivedByID")) Then _intReceivedByID = reader("ReceivedByID") Else _intReceivedByID = 0

            _strReportedBy = "" & reader("ReportedBy")

            If Not IsDBNull(reader("ReportedByID")) Then _intReportedByID = reader("ReportedByID") Else _intReportedByID = 0

            If Not IsDBNull(reader("ReportedDate")) Then _datReportedDate = reader("ReportedDate")

            _strStatus = "" & reader("Status")

            If Not IsDBNull(reader("StatusID")) Then _intStatusID = reader("StatusID") Else _intStatusID = 0
            If Not IsDBNull(reader("PriorityID")) Then _intPriorityID = reader("PriorityID") Else _intPriorityID = 0

            ' Built the same way as the logged-by name, from two subqueries on the contact number
            ' in OwnerID.
            _strOwner = "" & reader("OwnerFirstName") & " " & reader("OwnerSurname")

            If Not IsDBNull(reader("OwnerID")) Then _intOwnerID = reader("OwnerID") Else _intOwnerID = 0
            If Not IsDBNull(reader("Outcome1")) Then _blnOutcome1 = reader("Outcome1") Else _blnOutcome1 = False
            If Not IsDBNull(reader("Outcome2")) Then _blnOutcome2 = reader("Outcome2") Else _blnOutcome2 = False
            If Not IsDBNull(reader("Outcome3")) Then _blnOutcome3 = reader("Outcome3") Else _blnOutcome3 = False
            If Not IsDBNull(reader("Outcome4")) Then _blnOutcome4 = reader("Outcome4") Else _blnOutcome4 = False
            If Not IsDBNull(reader("Outcome5")) Then _blnOutcome5 = reader("Outcome5") Else _blnOutcome5 = False
            If Not IsDBNull(reader("Notifiable")) Then _blnNotifiable = reader("Notifiable") Else _blnNotifiable = False

            ' Display text for the consequence comes from a subquery; ConsequenceID below is the
            ' value that saving writes back.
            _strConsequence = "" & reader("ConsequenceDescriptor")

            If Not IsDBNull(reader("ConsequenceID")) Then _intConsequenceID = reader("ConsequenceID") Else _intConsequenceID = 0
            ' Stored in the per-thread shared field; the next save recomputes it from SiteID
            ' regardless.
            If Not IsDBNull(reader("SysReplication")) Then _intSysReplication = reader("SysReplication") Else _intSysReplication = 0
            If Not IsDBNull(reader("SignOff")) Then _intSignOff = reader("SignOff") Else _intSignOff = 0

        End If

        ' Closed before the next query so the connection opened for this reader is not kept while
        ' the investigation row is read.
        reader.Close()

        If GetIncidentDetails Then

            strSQLString = "SELECT SiteID, InvestigationDate, PrimaryInvestigatorID, PrimaryInvestigator, " & _
                            "SecondaryInvestigatorID1, SecondaryInvestigator1, SecondaryInvestigatorID2, " & _
                            "SecondaryInvestigator2, SecondaryInvestigatorID3, SecondaryInvestigator3, " & _
                            "SecondaryInvestigatorID4, SecondaryInvestigator4, SecondaryInvestigatorID5, " & _
                            "SecondaryInvestigator5, Question1, Question1Response, Question2Response, " & _
                            "Question3, Question3Response, Question4, Question4Response, Question5, " & _
                            "Question5Response, Question6Response, Question7Cbox1, Question7List1, " & _
                            "Question7Cbox2, Question7List2, Question7Cbox3, Question7List3 " & _
                           "FROM tbl_IncidentInvestigation " & _
                           "WHERE tbl_IncidentInvestigation.IncidentID = " & _intIncidentID.ToString

            reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

            ' With no investigation row, the investigation fields keep whatever the object held
            ' before, and the method still returns True.
            If reader.Read() Then

                If Not IsDBNull(reader("InvestigationDate")) Then _datInvestigationDate = reader("InvestigationDate")

                _strPrimaryInvestigator = "" & reader("PrimaryInvestigator")
                _strSecondaryInvestigator1 = "" & reader("SecondaryInvestigator1")
                _strSecondaryInvestigator2 = "" & reader("SecondaryInvestigator2")
                _strSecondaryInvestigator3 = "" & reader("SecondaryInvestigator3")
                _strSecondaryInvestigator4 = "" & reader("SecondaryInvestigator4")
                _strSecondaryInvestigator5 = "" & reader("SecondaryInvestigator5")

                If Not IsDBNull(reader("PrimaryInvestigatorID")) Then _intPrimaryInvestigatorID = reader("PrimaryInvestigatorID") Else _intPrimaryInvestigatorID = 0
                If Not IsDBNull(reader("SecondaryInvestigatorID1")) Then _intSecondaryInvestigatorID1 = reader("SecondaryInvestigatorID1") Else _intSecondaryInvestigatorID1 = 0
                If Not IsDBNull(reader("SecondaryInvestigatorID2")) Then _intSecondaryInvestigatorID2 = reader("SecondaryInvestigatorID2") Else _intSecondaryInvestigatorID2 = 0
                If Not IsDBNull(reader("SecondaryInvestigatorID3")) Then _intSecondaryInvestigatorID3 = reader("SecondaryInvestigatorID3") Else _intSecondaryInvestigatorID3 = 0
                If Not IsDBNull(reader("SecondaryInvestigatorID4")) Then _intSecondaryInvestigatorID4 = reader("SecondaryInvestigatorID4") Else _intSecondaryInvestigatorID4 = 0
                If Not IsDBNull(reader("SecondaryInvestigatorID5")) Then _intSecondaryInvestigatorID5 = reader("SecondaryInvestigatorID5") Else _intSecondaryInvestigatorID5 = 0

                _strQuestion1Response = "" & reader("Question1Response")
                _strQuestion2Response = "" & reader("Question2Response")
                _strQuestion3Response = "" & reader("Question3Response")
                _strQuestion4Response = "" & reader("Question4Response")
                _strQuestion5Response = "" & reader("Question5Response")
                _strQuestion6Response = "" & reader("Question6Response")

                If Not IsDBNull(reader("Question1")) Then _blnQuestion1 = reader("Question1") Else _blnQuestion1 = False
                If Not IsDBNull(reader("Question3")) Then _blnQuestion3 = reader("Question3") Else _blnQuestion3 = False
                If Not IsDBNull(reader("Question4")) Then _blnQuestion4 = reader("Question4") Else _blnQuestion4 = False
                If Not IsDBNull(reader("Question5")) Then _blnQuestion5 = reader("Question5") Else _blnQuestion5 = False

                If Not IsDBNull(reader("Question7List1")) Then _intQuestion7List1 = reader("Question7List1") Else _intQuestion7List1 = 0
                If Not IsDBNull(reader("Question7List2")) Then _intQuestion7List2 = reader("Question7List2") Else _intQuestion7List2 = 0
                If Not IsDBNull(reader("Question7List3")) Then _intQuestion7List3 = reader("Question7List3") Else _intQuestion7List3 = 0

                If Not IsDBNull(reader("Question7Cbox1")) Then _blnQuestion7Cbox1 = reader("Question7Cbox1") Else _blnQuestion7Cbox1 = False
                If Not IsDBNull(reader("Question7Cbox2")) Then _blnQuestion7Cbox2 = reader("Question7Cbox2") Else _blnQuestion7Cbox2 = False
                If Not IsDBNull(reader("Question7Cbox3")) Then _blnQuestion7Cbox3 = reader("Question7Cbox3") Else _blnQuestion7Cbox3 = False


            End If

            reader.Close()

        End If

        If GetIncidentDetails Then

            Dim i As Integer
            Dim oIncidentContact As IncidentContactDetails
            Dim colIncidentContacts As Collection

            colIncidentContacts = New Collection

            ' Slots 1 to 10 are each queried separately; only slots found in the table are added,
            ' so the collection can be shorter than ten and its positions need not match slot
            ' numbers, for example slots 2 and 5 end up at positions 1 and 2.
            For i = 1 To 10

                ' A new contact object has no incident of its own; it picks up the per-thread
                ' IncidentID that this method is loading.
                oIncidentContact = New IncidentContactDetails
                oIncidentContact.ContactSlotID = i

                If oIncidentContact.GetIncidentContact Then

                    colIncidentContacts.Add(oIncidentContact)

                End If

            Next

            ' Replaces any collection a caller assigned earlier, so edits made to the old contact
            ' objects are dropped.
            IncidentContacts = colIncidentContacts

            colIncidentContacts = Nothing

        End If

        If GetIncidentDetails Then

            Dim colIncidentACL As Collection
            Dim oIncidentACL As IncidentACLDetails

            colIncidentACL = New Collection

            ' The join matches access rows to contacts on both site and contact number; an access
            ' row whose contact is not found on the same site comes back with a NULL RecNum and is
            ' dropped below.
            strSQLString = "SELECT tbl_Contacts.RecNum, tbl_Contacts.FirstName, tbl_Contacts.Surname, " & _
                            "tbl_Contacts.KnownAs " & _
                            "FROM tbl_IncidentACL FULL OUTER JOIN tbl_Contacts ON " & _
                            "tbl_IncidentACL.SiteID = tbl_Contacts.SiteID " & _
                            "AND tbl_IncidentACL.RecNum = tbl_Contacts.RecNum " & _
                            "WHERE IncidentID = " & _intIncidentID.ToString & " " & _
                            "ORDER BY tbl_Contacts.Surname"

            reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

            While reader.Read

                ' Rows without a contact number are skipped, so the collection lists only contacts
                ' that exist.
                If Not IsDBNull(reader("RecNum")) Then

                    oIncidentACL = New IncidentACLDetails

                    oIncidentACL.ContactID = reader("RecNum")
                    oIncidentACL.FirstName = "" & reader("FirstName")
                    oIncidentACL.KnownAs = "" & reader("KnownAs")
                    oIncidentACL.Surname = "" & reader("Surname")

                    colIncidentACL.Add(oIncidentACL)

                End If

            End While

            reader.Close()

            ' Assigned even when empty, so after a load IncidentACL is never Nothing.
            IncidentACL = colIncidentACL
            colIncidentACL = Nothing

        End If

        reader = Nothing

    End Function

    ''' <summary>
    ''' Returns the ReceivedBy text for a key, or Unassigned when no row matches; a matching row
    ''' with NULL text gives an empty string. Declared without a return type, so the result is an
    ''' Object holding a String.
    ''' </summary>
    Public Function GetReceivedBy(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetReceivedBy = conUNASSIGNED

        strSQLString = "SELECT ReceivedBy FROM tbl_ReceivedBy WHERE ReceivedByID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetReceivedBy = "" & reader("ReceivedBy")

        End If

        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Same pattern as GetReceivedBy over the location table: Unassigned when no row, empty text
    ''' for a NULL column.
    ''' </summary>
    Public Function GetLocation(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetLocation = conUNASSIGNED

        strSQLString = "SELECT Location FROM tbl_Location WHERE LocationID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetLocation = "" & reader("Location")

        End If

        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Turns a StatusID into its text for audit entries; 0 or an unknown key gives Unassigned.
    ''' </summary>
    Public Function GetStatus(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetStatus = conUNASSIGNED

        strSQLString = "SELECT Status FROM tbl_Status WHERE StatusID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetStatus = "" & reader("Status")

        End If

        reader.Close()
        reader = Nothing

    End Function

    Public Function GetPriority(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader

        GetPriority = conUNASSIGNED

        ' The key goes to the server as a SqlParameter instead of being concatenated into the
        ' statement; the Unassigned and empty-text rules are the same as in the other lookups.
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, "SELECT PriorityDesc FROM tbl_Priority WHERE PriorityID = @PriorityID", New SqlParameter("@PriorityID", intKeyID))

        If reader.Read Then

            GetPriority = "" & reader("PriorityDesc")

        End If

        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Consequence text for an ID, with the same Unassigned default when no row matches.
    ''' </summary>
    Public Function GetConsequence(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetConsequence = conUNASSIGNED

        strSQLString = "SELECT ConsequenceDescriptor FROM tbl_Consequence WHERE ConsequenceID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetConsequence = "" & reader("ConsequenceDescriptor")

        End If

        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Likelihood text for an ID, following the same lookup pattern.
    ''' </summary>
    Public Function GetLikelihood(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetLikelihood = conUNASSIGNED

        strSQLString = "SELECT LikelihoodDescriptor FROM tbl_Likelihood WHERE LikelihoodID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetLikelihood = "" & reader("LikelihoodDescriptor")

        End If

        reader.Close()
        reader = Nothing

    End Function


    ''' <summary>
    ''' Joins first name and surname in SQL; with SQL Server's default null-concatenation setting, a
    ''' NULL in either part makes the whole value NULL, which comes back as an empty string rather
    ''' than Unassigned.
    ''' </summary>
    Public Function GetOwner(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetOwner = conUNASSIGNED

        strSQLString = "SELECT (FirstName + ' ' + Surname) AS Owner FROM tbl_Contacts WHERE RecNum = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetOwner = "" & reader("Owner")

        End If

        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' The three GetInvestigation lookups each read their own list table and are used by
    ''' GenerateAuditLogs to show question 7 choices as text.
    ''' </summary>
    Public Function GetInvestigation1(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetInvestigation1 = conUNASSIGNED

        strSQLString = "SELECT List1Value FROM tbl_IncidentInvestigationList1 WHERE List1ID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetInvestigation1 = "" & reader("List1Value")

        End If

        reader.Close()
        reader = Nothing

    End Function

    Public Function GetInvestigation2(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetInvestigation2 = conUNASSIGNED

        strSQLString = "SELECT List2Value FROM tbl_IncidentInvestigationList2 WHERE List2ID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetInvestigation2 = "" & reader("List2Value")

        End If

        reader.Close()
        reader = Nothing

    End Function

    Public Function GetInvestigation3(ByVal intKeyID As Integer)

        Const conUNASSIGNED As String = "Unassigned"

        Dim reader As SqlDataReader
        Dim strSQLString As String

        GetInvestigation3 = conUNASSIGNED

        strSQLString = "SELECT List3Value FROM tbl_IncidentInvestigationList3 WHERE List3ID = " & intKeyID.ToString
        reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

        If reader.Read Then

            GetInvestigation3 = "" & reader("List3Value")

        End If

        reader.Close()
        reader = Nothing

    End Function

    ''' <summary>
    ''' Sets DueDateNotification back to 0 for the incident passed in, not the shared IncidentID,
    ''' and returns True when at least one row changed.
    ''' </summary>
    Public Function ResetDueDateNotification(ByVal intIncidentID As Integer) As Boolean

        Dim strSQLString As String
        Dim intRowsAffected As Integer

        ResetDueDateNotification = False

        strSQLString = "UPDATE tbl_Incidents SET DueDateNotification = 0 WHERE IncidentID = " & intIncidentID.ToString
        intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

        If intRowsAffected > 0 Then ResetDueDateNotification = True

    End Function

    ''' <summary>
    ''' Concatenating with "" first turns Nothing or DBNull into an empty string, then HtmlEncode
    ''' escapes markup, so "&lt;b&gt;" becomes "&amp;lt;b&amp;gt;".
    ''' </summary>
    Private Shared Function EncodeText(ByVal objValue As Object) As String
        Return System.Web.HttpUtility.HtmlEncode("" & objValue)
    End Function

    ''' <summary>
    ''' Produces the literal 1 or 0 that the SQL statements embed for bit columns.
    ''' </summary>
    Public Shared Function DBBoolean(ByVal blnIn As Boolean) As String
        If blnIn Then
            DBBoolean = "1"
        Else
            DBBoolean = "0"
        End If
    End Function

#End Region

#Region "Contact Class"

    ''' <summary>
    ''' Snapshot of one contact slot of an incident. It has no incident, site or connection field of
    ''' its own: its SQL reads the outer class's per-thread IncidentID and SiteID and the shared
    ''' connection string, so contacts must be loaded and saved on a thread where those point at the
    ''' right incident.
    ''' </summary>
    Public Class IncidentContactDetails

#Region "Class Variables"

        ''' <summary>
        ''' _intContactID is stored in the RecNum column; _intContactSlotID selects the slot, and
        ''' GetIncidentDetails loads slots 1 to 10.
        ''' </summary>
        Private _intContactID, _intCompanyID, _intContactSlotID As Integer
        Private _strTitle, _strFirstName, _strMiddleName, _strSurname, _strKnownAs As String
        Private _strCompany, _strJobTitle, _strEmployeeNumber As String
        Private _strOrg1, _strOrg2, _strOrg3 As String
        Private _strPhone, _strFax, _strMobile, _strEmail As String
        ''' <summary>
        ''' Flags saved as 1 or 0; NewNotification is written only when the slot row is first
        ''' inserted.
        ''' </summary>
        Private _blnNewNotification As Boolean, _blnClosedNotification As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        ''' Saved to and loaded from the RecNum column of the contact slot row.
        ''' </summary>
        Public Property ContactID() As Integer
            Get
                ContactID = _intContactID
            End Get
            Set(ByVal Value As Integer)
                _intContactID = Value
            End Set
        End Property

        Public Property CompanyID() As Integer
            Get
                CompanyID = _intCompanyID
            End Get
            Set(ByVal Value As Integer)
                _intCompanyID = Value
            End Set
        End Property

        ''' <summary>
        ''' Must be set before GetIncidentContact or SetIncidentContactDetails, since both key their
        ''' row on IncidentID plus this slot number.
        ''' </summary>
        Public Property ContactSlotID() As Integer
            Get
                ContactSlotID = _intContactSlotID
            End Get
            Set(ByVal Value As Integer)
                _intContactSlotID = Value
            End Set
        End Property

        Public Property Title() As String
            Get
                Title = _strTitle
            End Get
            Set(ByVal Value As String)
                _strTitle = Value
            End Set
        End Property

        Public Property FirstName() As String
            Get
                FirstName = _strFirstName
            End Get
            Set(ByVal Value As String)
                _strFirstName = Value
            End Set
        End Property

        Public Property MiddleName() As String
            Get
                MiddleName = _strMiddleName
            End Get
            Set(ByVal Value As String)
                _strMiddleName = Value
            End Set
        End Property

        Public Property Surname() As String
            Get
                Surname = _strSurname
            End Get
            Set(ByVal Value As String)
                _strSurname = Value
            End Set
        End Property

        Public Property KnownAs() As String
            Get
                KnownAs = _strKnownAs
            End Get
            Set(ByVal Value As String)
                _strKnownAs = Value
            End Set
        End Property

        Public Property Company() As String
            Get
                Company = _strCompany
            End Get
            Set(ByVal Value As String)
                _strCompany = Value
            End Set
        End Property

        Public Property JobTitle() As String
            Get
                JobTitle = _strJobTitle
            End Get
            Set(ByVal Value As String)
                _strJobTitle = Value
            End Set
        End Property

        Public Property EmployeeNumber() As String
            Get
                EmployeeNumber = _strEmployeeNumber
            End Get
            Set(ByVal Value As String)
                _strEmployeeNumber = Value
            End Set
        End Property

        Public Property Org1() As String
            Get
                Org1 = _strOrg1
            End Get
            Set(ByVal Value As String)
                _strOrg1 = Value
            End Set
        End Property

        Public Property Org2() As String
            Get
                Org2 = _strOrg2
            End Get
            Set(ByVal Value As String)
                _strOrg2 = Value
            End Set
        End Property

        Public Property Org3() As String
            Get
                Org3 = _strOrg3
            End Get
            Set(ByVal Value As String)
                _strOrg3 = Value
            End Set
        End Property

        Public Property Phone() As String
            Get
                Phone = _strPhone
            End Get
            Set(ByVal Value As String)
                _strPhone = Value
            End Set
        End Property

        Public Property Fax() As String
            Get
                Fax = _strFax
            End Get
            Set(ByVal Value As String)
                _strFax = Value
            End Set
        End Property

        Public Property Mobile() As String
            Get
                Mobile = _strMobile
            End Get
            Set(ByVal Value As String)
                _strMobile = Value
            End Set
        End Property

        Public Property Email() As String
            Get
                Email = _strEmail
            End Get
            Set(ByVal Value As String)
                _strEmail = Value
            End Set
        End Property

        ''' <summary>
        ''' The update statement does not include this column, so changing it on an existing slot
        ''' has no effect in the table.
        ''' </summary>
        Public Property NewNotification() As Boolean
            Get
                NewNotification = _blnNewNotification
            End Get
            Set(ByVal Value As Boolean)
                _blnNewNotification = Value
            End Set
        End Property

        Public Property ClosedNotification() As Boolean
            Get
                ClosedNotification = _blnClosedNotification
            End Get
            Set(ByVal Value As Boolean)
                _blnClosedNotification = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Writes this slot for the shared IncidentID: counts rows for the incident and slot,
        ''' inserts when there are none and updates otherwise. Returns True when the statement
        ''' affected any row and the default False otherwise; SetIncidentDetails calls it for each
        ''' object in IncidentContacts.
        ''' </summary>
        Public Function SetIncidentContactDetails() As Boolean

            'Determine whether to insert or update

            Dim blnInsert As Boolean

            Dim strFields As String
            Dim strSQLString As String
            Dim strSQLValues As String

            Dim intSysReplication As Integer

            Dim reader As SqlDataReader
            Dim intRecordCount As Integer
            Dim intRowsAffected As Integer

            blnInsert = True

            ' Uses the outer per-thread SiteID, so contact rows carry the same SysReplication bit
            ' as the incident row saved on the same thread.
            intSysReplication = Pow(2, _intSiteID)

            ' COUNT returns one row, and any non-zero count switches to an update of that incident
            ' and slot.
            strSQLString = "SELECT COUNT(IncidentID) AS NumRec FROM tbl_IncidentContacts WHERE IncidentID = " & _intIncidentID.ToString & " AND ContactSlotID = " & _intContactSlotID.ToString

            reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

            intRecordCount = 0

            If reader.Read Then intRecordCount = reader("NumRec")

            If intRecordCount <> 0 Then blnInsert = False

            reader.Close()

            reader = Nothing


            If blnInsert = True Then

                ' Values follow this column order exactly, with RecNum taking the contact number
                ' and the notification flags last.
                strFields = "(IncidentID, ContactSlotID, SiteID, SysReplication, RecNum, " & _
                                "Title, FirstName, MiddleName, Surname, KnownAs, Phone, " & _
                                "Fax, Mobile, Company, JobTitle, Org1, Org2, " & _
                                "Org3, EmployeeNumber, Email, NewNotification, ClosedNotification)"

                strSQLValues = "(" & _intIncidentID.ToString & ", " & _
                                    _intContactSlotID.ToString & ", " & _
                                    _intSiteID.ToString & ", " & _
                                    intSysReplication.ToString & ", " & _
                                    _intContactID.ToString & ", '" & _
                                    Replace(_strTitle, "'", "''") & "', '" & _
                                    Replace(_strFirstName, "'", "''") & "', '" & _
                                    Replace(_strMiddleName, "'", "''") & "', '" & _
                                    Replace(_strSurname, "'", "''") & "', '" & _
                                    Replace(_strKnownAs, "'", "''") & "', '" & _
                                    Replace(_strPhone, "'", "''") & "', '" & _
                                    Replace(_strFax, "'", "''") & "', '" & _
                                    Replace(_strMobile, "'", "''") & "', '" & _
                                    Replace(_strCompany, "'", "''") & "', '" & _
                                    Replace(_strJobTitle, "'", "''") & "', '" & _
                                    Replace(_strOrg1, "'", "''") & "', '" & _
                                    Replace(_strOrg2, "'", "''") & "', '" & _
                                    Replace(_strOrg3, "'", "''") & "', '" & _
                                    Replace(_strEmployeeNumber, "'", "''") & "', '" & _
                                    Replace(_strEmail, "'", "''") & "', " & _
                                    DBBoolean(_blnNewNotification) & ", " & _
                                    DBBoolean(_blnClosedNotification) & ")"

                strSQLString = "INSERT INTO tbl_IncidentContacts " & strFields & " VALUES " & strSQLValues

            Else

                ' Writes every column except NewNotification, which keeps the value from when the
                ' slot was first inserted.
                strSQLString = "UPDATE tbl_IncidentContacts Set " & _
                                "SysReplication = " & intSysReplication.ToString & ", " & _
                                "RecNum = " & _intContactID.ToString & ", " & _
                                "Title = '" & Replace(_strTitle, "'", "''") & "', " & _
                                "FirstName = '" & Replace(_strFirstName, "'", "''") & "', " & _
                                "MiddleName = '" & Replace(_strMiddleName, "'", "''") & "', " & _
                                "Surname = '" & Replace(_strSurname, "'", "''") & "', " & _
                                "KnownAs = '" & Replace(_strKnownAs, "'", "''") & "', " & _
                                "Phone = '" & Replace(_strPhone, "'", "''") & "', " & _
                                "Fax = '" & Replace(_strFax, "'", "''") & "', " & _
                                "Mobile = '" & Replace(_strMobile, "'", "''") & "', " & _
                                "Company = '" & Replace(_strCompany, "'", "''") & "', " & _
                                "JobTitle = '" & Replace(_strJobTitle, "'", "''") & "', " & _
                                "Org1 = '" & Replace(_strOrg1, "'", "''") & "', " & _
                                "Org2 = '" & Replace(_strOrg2, "'", "''") & "', " & _
                                "Org3 = '" & Replace(_strOrg3, "'", "''") & "', " & _
                                "EmployeeNumber = '" & Replace(_strEmployeeNumber, "'", "''") & "', " & _
                                "Email = '" & Replace(_strEmail, "'", "''") & "', " & _
                                "ClosedNotification = " & DBBoolean(_blnClosedNotification) & _
                                " WHERE IncidentID = " & _intIncidentID.ToString & _
                                " AND ContactSlotID = " & _intContactSlotID.ToString

            End If

            intRowsAffected = 0

            intRowsAffected = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLString)

            ' Without this assignment the function returns the Boolean default False, so 0 rows
            ' affected reports failure.
            If intRowsAffected <> 0 Then SetIncidentContactDetails = True

        End Function

        ''' <summary>
        ''' Fills this object from the slot row for the shared IncidentID and this ContactSlotID;
        ''' returns False and leaves the fields as they were when no row exists.
        ''' </summary>
        Public Function GetIncidentContact() As Boolean

            Dim reader As SqlDataReader
            Dim strSQLString As String

            GetIncidentContact = False

            strSQLString = "SELECT RecNum, Title, FirstName, MiddleName, Surname, KnownAs, Phone, " & _
                            "Fax, Mobile, Company, JobTitle, Org1, Org2, Org3, EmployeeNumber, Email, " & _
                            "NewNotification, ClosedNotification " & _
                           "FROM tbl_IncidentContacts " & _
                           "WHERE IncidentID = " & _intIncidentID.ToString & " " & _
                           "AND ContactSlotID = " & _intContactSlotID

            reader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLString)

            If reader.Read Then

                GetIncidentContact = True

                ' RecNum becomes the ContactID, with NULL mapped to 0; the text columns below turn
                ' NULL into empty strings.
                If Not IsDBNull(reader("RecNum")) Then _intContactID = reader("RecNum") Else _intContactID = 0

                _strTitle = "" & reader("Title")
                _strFirstName = "" & reader("FirstName")
                _strMiddleName = "" & reader("MiddleName")
                _strSurname = "" & reader("Surname")
                _strKnownAs = "" & reader("KnownAs")
                _strPhone = "" & reader("Phone")
                _strFax = "" & reader("Fax")
                _strMobile = "" & reader("Mobile")
                _strCompany = "" & reader("Company")
                _strJobTitle = "" & reader("JobTitle")
                _strOrg1 = "" & reader("Org1")
                _strOrg2 = "" & reader("Org2")
                _strOrg3 = "" & reader("Org3")
                _strEmployeeNumber = "" & reader("EmployeeNumber")
                _strEmail = "" & reader("Email")

                ' NULL flags load as False.
                If Not IsDBNull(reader("NewNotification")) Then _blnNewNotification = reader("NewNotification") Else _blnNewNotification = False
                If Not IsDBNull(reader("ClosedNotification")) Then _blnClosedNotification = reader("ClosedNotification") Else _blnClosedNotification = False

            End If

            reader.Close()
            reader = Nothing

        End Function

    End Class

#End Region

#Region "ACL Class"

    ''' <summary>
    ''' Read-only view of one contact on the incident's access list, built by GetIncidentDetails;
    ''' saving works from ACLList and does not read these objects.
    ''' </summary>
    Public Class IncidentACLDetails

#Region "Class Variables"

        Private _intContactID As Integer
        Private _strFirstName, _strSurname, _strKnownAs, _strFullName As String

#End Region

#Region "Properties"

        ''' <summary>
        ''' The contact's RecNum from the contacts table.
        ''' </summary>
        Public Property ContactID() As Integer
            Get
                ContactID = _intContactID
            End Get
            Set(ByVal Value As Integer)
                _intContactID = Value
            End Set
        End Property

        Public Property FirstName() As String
            Get
                FirstName = _strFirstName
            End Get
            Set(ByVal Value As String)
                _strFirstName = Value
            End Set
        End Property

        Public Property Surname() As String
            Get
                Surname = _strSurname
            End Get
            Set(ByVal Value As String)
                _strSurname = Value
            End Set
        End Property

        Public Property KnownAs() As String
            Get
                KnownAs = _strKnownAs
            End Get
            Set(ByVal Value As String)
                _strKnownAs = Value
            End Set
        End Property

        ''' <summary>
        ''' Prefers the KnownAs name over the first name, so KnownAs "K" with surname "S" gives "K
        ''' S", while an empty KnownAs with first name "F" gives "F S".
        ''' </summary>
        Public ReadOnly Property FullName() As String
            Get
                If _strKnownAs <> "" Then

                    FullName = _strKnownAs & " " & _strSurname

                Else

                    FullName = _strFirstName & " " & _strSurname

                End If
            End Get


        End Property


#End Region

    End Class


#End Region


End Class
