' Loads, saves and audits one hazard record that is spread over several SQL Server tables: the
' main hazard row, its risk assessment, its investigation answers, up to ten contact slots and an
' access list. GetHazardDetails fills the object from the database by HazardID. SetHazardDetails
' writes it back, inserting or updating each table in turn. GenerateAuditLogs compares two loaded
' copies and writes one audit entry per changed field, using the Get lookup functions to turn IDs
' into text. The connection string is shared by every instance in the process, and HazardID and
' SiteID are shared by every instance on the same thread, so the nested contact class reads them
' directly and callers must set them before any load or save.
Imports System.Data
Imports System.Data.SqlClient
Imports CustomItemHandler.CustomItemEnums
Imports Microsoft.ApplicationBlocks.Data
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Holds one hazard's fields as instance state, except for the connection string and the
''' thread-static fields, which belong to the class. Those class-level values must be set before any
''' method here touches the database.
''' </summary>
Public Class HazardDetails

    ''' <summary>
    ''' One value for every instance and every thread in the process. Setting ConnectionString on
    ''' any object changes it for all of them, including the nested contact objects, which read this
    ''' field directly.
    ''' </summary>
    Private Shared _strConnectionString As String
    Private Shared _intRegionID As Integer
    ' Per thread, so that requests served side by side each keep their own hazard
    <ThreadStatic()> Private Shared _intHazardID As Integer
    ''' <summary>
    ''' Like HazardID, this holds one value per thread rather than per object. GetHazardDetails
    ''' overwrites it from the loaded row, and every save derives its replication value from it, so
    ''' loading another hazard on the same thread changes the site used by the next save.
    ''' </summary>
    <ThreadStatic()> Private Shared _intSiteID As Integer

    ''' <summary>
    ''' GetHazardDetails fills this from the database, but no save method writes it back. The saves
    ''' recompute the replication value from SiteID instead.
    ''' </summary>
    <ThreadStatic()> Private Shared _intSysReplication As Integer
    Private _intLoggedByID As Integer
    Private _intUpdatedByID As Integer
    Private _intReportedByID As Integer
    Private _intReceivedByID As Integer
    Private _intHazardTypeID As Integer
    Private _intLocationID As Integer
    Private _intStatusID As Integer
    Private _intConsequenceID As Integer
    Private _intLikelihoodID As Integer
    Private _intRiskID As Integer
    Private _intPriorityID As Integer
    Private _intOwnerID As Integer
    ''' <summary>
    ''' Changed only by GetHazardDetails and SetSignOff, since the SignOff property has no setter.
    ''' </summary>
    Private _intSignOff As Integer
    ''' <summary>
    ''' The three Question5List values are IDs into the three investigation list tables, which
    ''' GetInvestigation1 to 3 turn into text for audit entries.
    ''' </summary>
    Private _intQuestion5List1 As Integer
    Private _intQuestion5List2 As Integer
    Private _intQuestion5List3 As Integer

    Private _datDateEntered As Date
    Private _datLastUpdated As Date
    Private _datHazardDate As Date
    Private _datDueDate As Date
    Private _datReportedDate As Date

    Private _strStatus As String
    Private _strReferenceNum As String
    Private _strDescription As String
    Private _strDetails As String
    Private _strSuggestion As String
    Private _strNotes As String
    ''' <summary>
    ''' Holds contact record numbers separated by commas. SetHazardDetails splits it to rebuild the
    ''' access-list rows, while GetHazardDetails fills HazardACL instead and leaves this string as
    ''' it was.
    ''' </summary>
    Private _strACLList As String
    Private _strHazardType As String

    Private _strOwner As String
    Private _strReportedBy As String
    Private _strReceivedBy As String
    Private _strLocation As String
    Private _strConsequence As String
    Private _strLikelihood As String
    ''' <summary>
    ''' GetHazardDetails loads this from the level-of-risk lookup's Description column. No save
    ''' writes it back.
    ''' </summary>
    Private _strImmediateControls As String
    ''' <summary>
    ''' Loaded from the level-of-risk lookup's ShortDescription column; display only, never saved.
    ''' </summary>
    Private _strLevelOfRisk As String
    Private _strControlsRequired As String
    Private _strElimination As String
    Private _strSubstitution As String
    Private _strEngineering As String
    Private _strAdministrative As String
    Private _strPersonalProtectiveEquipment As String
    Private _strQuestion1Response As String
    Private _strQuestion2Response As String
    Private _strQuestion3Response As String
    Private _strQuestion4Response As String
    ''' <summary>
    ''' Built at load time from the logging contact's first name and surname. It is not saved; only
    ''' LoggedByID is written.
    ''' </summary>
    Private _strLoggedBy As String

    Private _blnQuestion1 As Boolean
    Private _blnQuestion2 As Boolean
    Private _blnQuestion3 As Boolean
    Private _blnQuestion5Cbox1 As Boolean
    Private _blnQuestion5Cbox2 As Boolean
    Private _blnQuestion5Cbox3 As Boolean

    ''' <summary>
    ''' Holds HazardContactDetails objects at positions starting from 1. SetHazardDetails loops over
    ''' it, so it must be assigned before a save; GetHazardDetails assigns it on a successful load.
    ''' </summary>
    Private _colHazardContacts As Collection
    ''' <summary>
    ''' Holds HazardACLDetails objects and is filled only by GetHazardDetails. Saving uses the
    ''' ACLList string, not this collection.
    ''' </summary>
    Private _colHazardACL As Collection

    ''' <summary>
    ''' Reads and writes the thread-static field, so assigning it on any instance changes it for
    ''' every HazardDetails and HazardContactDetails on the same thread. Two objects compared in
    ''' GenerateAuditLogs therefore report the same HazardID.
    ''' </summary>
    Public Property HazardID() As Integer
        Get
            Return _intHazardID
        End Get
        Set(ByVal Value As Integer)
            _intHazardID = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the thread-static field, so the value is shared by every instance on the thread
    ''' and is replaced whenever GetHazardDetails loads a row.
    ''' </summary>
    Public Property SiteID() As Integer
        Get
            Return _intSiteID
        End Get
        Set(ByVal Value As Integer)
            _intSiteID = Value
        End Set
    End Property

    Public Property LoggedByID() As Integer
        Get
            Return _intLoggedByID
        End Get
        Set(ByVal Value As Integer)
            _intLoggedByID = Value
        End Set
    End Property

    Public Property UpdatedByID() As Integer
        Get
            Return _intUpdatedByID
        End Get
        Set(ByVal Value As Integer)
            _intUpdatedByID = Value
        End Set
    End Property

    Public Property ReportedByID() As Integer
        Get
            Return _intReportedByID
        End Get
        Set(ByVal Value As Integer)
            _intReportedByID = Value
        End Set
    End Property

    Public Property ReceivedByID() As Integer
        Get
            Return _intReceivedByID
        End Get
        Set(ByVal Value As Integer)
            _intReceivedByID = Value
        End Set
    End Property

    Public Property HazardTypeID() As Integer
        Get
            Return _intHazardTypeID
        End Get
        Set(ByVal Value As Integer)
            _intHazardTypeID = Value
        End Set
    End Property

    Public Property LocationID() As Integer
        Get
            Return _intLocationID
        End Get
        Set(ByVal Value As Integer)
            _intLocationID = Value
        End Set
    End Property

    Public Property StatusID() As Integer
        Get
            Return _intStatusID
        End Get
        Set(ByVal Value As Integer)
            _intStatusID = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by a thread-static field, so it reflects the last hazard loaded on this thread rather
    ''' than this object alone.
    ''' </summary>
    Public Property SysReplication() As Integer
        Get
            Return _intSysReplication
        End Get
        Set(ByVal Value As Integer)
            _intSysReplication = Value
        End Set
    End Property

    Public Property ConsequenceID() As Integer
        Get
            Return _intConsequenceID
        End Get
        Set(ByVal Value As Integer)
            _intConsequenceID = Value
        End Set
    End Property

    Public Property LikelihoodID() As Integer
        Get
            Return _intLikelihoodID
        End Get
        Set(ByVal Value As Integer)
            _intLikelihoodID = Value
        End Set
    End Property

    Public Property RiskID() As Integer
        Get
            Return _intRiskID
        End Get
        Set(ByVal Value As Integer)
            _intRiskID = Value
        End Set
    End Property

    Public Property PriorityID() As Integer
        Get
            Return _intPriorityID
        End Get
        Set(ByVal Value As Integer)
            _intPriorityID = Value
        End Set
    End Property

    Public Property OwnerID() As Integer
        Get
            Return _intOwnerID
        End Get
        Set(ByVal Value As Integer)
            _intOwnerID = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores a list item ID for the investigation answers. It is written as a number, so an
    ''' unchosen item is saved as 0.
    ''' </summary>
    Public Property Question5List1() As Integer
        Get
            Return _intQuestion5List1
        End Get
        Set(ByVal Value As Integer)
            _intQuestion5List1 = Value
        End Set
    End Property


    Public Property Question5List2() As Integer
        Get
            Return _intQuestion5List2
        End Get
        Set(ByVal Value As Integer)
            _intQuestion5List2 = Value
        End Set
    End Property

    Public Property Question5List3() As Integer
        Get
            Return _intQuestion5List3
        End Get
        Set(ByVal Value As Integer)
            _intQuestion5List3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only from outside, so change it through SetSignOff, which also updates the database.
    ''' </summary>
    Public ReadOnly Property SignOff() As Integer
        Get
            Return _intSignOff
        End Get
    End Property

    ''' <summary>
    ''' Yes/no investigation answers. They are saved as the literals 1 and 0 through DBBoolean, and
    ''' a NULL in the database loads as False.
    ''' </summary>
    Public Property Question1() As Boolean
        Get
            Return _blnQuestion1
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion1 = Value
        End Set
    End Property
    Public Property Question2() As Boolean
        Get
            Return _blnQuestion2
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion2 = Value
        End Set
    End Property
    Public Property Question3() As Boolean
        Get
            Return _blnQuestion3
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion3 = Value
        End Set
    End Property
    Public Property Question5Cbox1() As Boolean
        Get
            Return _blnQuestion5Cbox1
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion5Cbox1 = Value
        End Set
    End Property
    Public Property Question5Cbox2() As Boolean
        Get
            Return _blnQuestion5Cbox2
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion5Cbox2 = Value
        End Set
    End Property
    Public Property Question5Cbox3() As Boolean
        Get
            Return _blnQuestion5Cbox3
        End Get
        Set(ByVal Value As Boolean)
            _blnQuestion5Cbox3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the process-wide shared field. Set it before the first load, save or lookup on any
    ''' instance.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _strConnectionString
        End Get
        Set(ByVal Value As String)
            _strConnectionString = Value
        End Set
    End Property

    Public Property HazardType() As String
        Get
            Return _strHazardType
        End Get
        Set(ByVal Value As String)
            _strHazardType = Value
        End Set
    End Property

    Public Property Status() As String
        Get
            Return _strStatus
        End Get
        Set(ByVal Value As String)
            _strStatus = Value
        End Set
    End Property

    Public Property ReferenceNum() As String
        Get
            Return _strReferenceNum
        End Get
        Set(ByVal Value As String)
            _strReferenceNum = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _strDescription
        End Get
        Set(ByVal Value As String)
            _strDescription = Value
        End Set
    End Property

    Public Property Details() As String
        Get
            Return _strDetails
        End Get
        Set(ByVal Value As String)
            _strDetails = Value
        End Set
    End Property

    Public Property Suggestion() As String
        Get
            Return _strSuggestion
        End Get
        Set(ByVal Value As String)
            _strSuggestion = Value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return _strNotes
        End Get
        Set(ByVal Value As String)
            _strNotes = Value
        End Set
    End Property

    Public Property ACLList() As String
        Get
            Return _strACLList
        End Get
        Set(ByVal Value As String)
            _strACLList = Value
        End Set
    End Property

    Public Property ReportedBy() As String
        Get
            Return _strReportedBy
        End Get
        Set(ByVal Value As String)
            _strReportedBy = Value
        End Set
    End Property

    Public Property Owner() As String
        Get
            Return _strOwner
        End Get
        Set(ByVal Value As String)
            _strOwner = Value
        End Set
    End Property

    Public Property ReceivedBy() As String
        Get
            Return _strReceivedBy
        End Get
        Set(ByVal Value As String)
            _strReceivedBy = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return _strLocation
        End Get
        Set(ByVal Value As String)
            _strLocation = Value
        End Set
    End Property

    Public Property Consequence() As String
        Get
            Return _strConsequence
        End Get
        Set(ByVal Value As String)
            _strConsequence = Value
        End Set
    End Property

    Public Property Likelihood() As String
        Get
            Return _strLikelihood
        End Get
        Set(ByVal Value As String)
            _strLikelihood = Value
        End Set
    End Property

    Public Property ImmediateControls() As String
        Get
            Return _strImmediateControls
        End Get
        Set(ByVal Value As String)
            _strImmediateControls = Value
        End Set
    End Property

    Public Property LevelOfRisk() As String
        Get
            Return _strLevelOfRisk
        End Get
        Set(ByVal Value As String)
            _strLevelOfRisk = Value
        End Set
    End Property

    Public Property ControlsRequired() As String
        Get
            Return _strControlsRequired
        End Get
        Set(ByVal Value As String)
            _strControlsRequired = Value
        End Set
    End Property

    Public Property Elimination() As String
        Get
            Return _strElimination
        End Get
        Set(ByVal Value As String)
            _strElimination = Value
        End Set
    End Property

    Public Property Substitution() As String
        Get
            Return _strSubstitution
        End Get
        Set(ByVal Value As String)
            _strSubstitution = Value
        End Set
    End Property

    Public Property Engineering() As String
        Get
            Return _strEngineering
        End Get
        Set(ByVal Value As String)
            _strEngineering = Value
        End Set
    End Property

    Public Property Administrative() As String
        Get
            Return _strAdministrative
        End Get
        Set(ByVal Value As String)
            _strAdministrative = Value
        End Set
    End Property

    Public Property PersonalProtectiveEquipment() As String
        Get
            Return _strPersonalProtectiveEquipment
        End Get
        Set(ByVal Value As String)
            _strPersonalProtectiveEquipment = Value
        End Set
    End Property

    Public Property Question1Response() As String
        Get
            Return _strQuestion1Response
        End Get
        Set(ByVal Value As String)
            _strQuestion1Response = Value
        End Set
    End Property

    Public Property Question2Response() As String
        Get
            Return _strQuestion2Response
        End Get
        Set(ByVal Value As String)
            _strQuestion2Response = Value
        End Set
    End Property

    Public Property Question3Response() As String
        Get
            Return _strQuestion3Response
        End Get
        Set(ByVal Value As String)
            _strQuestion3Response = Value
        End Set
    End Property

    Public Property Question4Response() As String
        Get
            Return _strQuestion4Response
        End Get
        Set(ByVal Value As String)
            _strQuestion4Response = Value
        End Set
    End Property

    Public Property LoggedBy() As String
        Get
            Return _strLoggedBy
        End Get
        Set(ByVal Value As String)
            _strLoggedBy = Value
        End Set
    End Property

    Public Property DateEntered() As Date
        Get
            Return _datDateEntered
        End Get
        Set(ByVal Value As Date)
            _datDateEntered = Value
        End Set
    End Property

    Public Property LastUpdated() As Date
        Get
            Return _datLastUpdated
        End Get
        Set(ByVal Value As Date)
            _datLastUpdated = Value
        End Set
    End Property

    Public Property HazardDate() As Date
        Get
            Return _datHazardDate
        End Get
        Set(ByVal Value As Date)
            _datHazardDate = Value
        End Set
    End Property

    Public Property DueDate() As Date
        Get
            Return _datDueDate
        End Get
        Set(ByVal Value As Date)
            _datDueDate = Value
        End Set
    End Property

    Public Property ReportedDate() As Date
        Get
            Return _datReportedDate
        End Get
        Set(ByVal Value As Date)
            _datReportedDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning a collection here replaces the whole set of contacts that SetHazardDetails will
    ''' save. Item positions start at 1, as VB Collection requires.
    ''' </summary>
    Public Property HazardContacts() As Collection
        Get
            Return _colHazardContacts
        End Get
        Set(ByVal Value As Collection)
            _colHazardContacts = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by GetHazardDetails for display. SetHazardDetails does not read it.
    ''' </summary>
    Public Property HazardACL() As Collection
        Get
            Return _colHazardACL
        End Get
        Set(ByVal Value As Collection)
            _colHazardACL = Value
        End Set
    End Property

    Public Function Clear()
    End Function

    ''' <summary>
    ''' Writes the given value into this hazard's SignOff column and caches it only when at least
    ''' one row was updated. When the HazardID matches no row, the function keeps its default
    ''' result, False. SetSignOffDetails passes the signing user's ID as the value.
    ''' </summary>
    Public Function SetSignOff(ByVal intSignOffValue As Integer) As Boolean
        Dim intReturnValue As Integer
        ' The value and the ID are Integers, so they are formatted straight into the SQL text with
        ' no quoting.
        Dim strSQL = "UPDATE tbl_Hazards SET SignOff = " & intSignOffValue & " WHERE HazardID = " & _intHazardID.ToString
        intReturnValue = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        ' ExecuteNonQuery returns the number of rows affected, so 0 means no hazard row had this
        ' ID.
        If intReturnValue <> 0 Then
            SetSignOff = True
            _intSignOff = intSignOffValue
        End If

    End Function

    ''' <summary>
    ''' Records a sign-off for one contact slot by replacing that slot's sign-off row and then
    ''' marking the hazard row itself. It returns True only when the insert affected exactly one row
    ''' and SetSignOff then succeeded, counted as 1 + 1 = 2. The delete's row count is not added, so
    ''' a first sign-off and a repeated one give the same result.
    ''' </summary>
    Public Function SetSignOffDetails(ByVal intContactSlotID As Integer, ByVal intSignOffUserID As Integer, ByVal strComments As String) As Boolean
        Dim intNumOfRecs As Integer
        Dim intSysReplication As Integer
        ' The replication value is one bit per site: SiteID 3 gives 2 ^ 3 = 8. The power is
        ' computed as a Double and converted to Integer on assignment, so SiteID must stay between
        ' 0 and 30; 31 gives 2147483648, which does not fit and raises an overflow.
        intSysReplication = 2 ^ _intSiteID
        Dim intReturnValue As Integer
        ' Removing any earlier row for this hazard and slot first keeps at most one sign-off row
        ' per slot.
        Dim strSQL = "DELETE FROM tbl_HazardSignOff WHERE HazardID = " & _intHazardID.ToString() & " AND ContactSlotID = " & intContactSlotID.ToString()
        intReturnValue = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        intNumOfRecs = 0
        ' The sign-off time is the web server's local clock formatted as yyyy/MM/dd HH:mm:ss, and
        ' the SignOff column is always written as 1. Single quotes in the comments are doubled so
        ' they stay inside the SQL string literal; for example, don't becomes don''t.
        strSQL = "INSERT INTO tbl_HazardSignOff" & _
        " (HazardID, SiteID, ContactSlotID, SignOffUserID, SignOffDate, SignOff, Comments, SysReplication) VALUES (" & _intHazardID.ToString & ", " & _intSiteID.ToString & ", " & intContactSlotID.ToString() & ", " & intSignOffUserID.ToString & ", '" & _
        Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', 1, '" & Replace(strComments, "'", "''") & "', " & intSysReplication.ToString() & ")"
        intNumOfRecs = intNumOfRecs + SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        ' SetSignOff is attempted only after the sign-off row was stored, so a failed insert
        ' leaves the hazard's SignOff column untouched.
        If intNumOfRecs = 1 Then
            If SetSignOff(intSignOffUserID) Then
                intNumOfRecs = intNumOfRecs + 1
            End If
        End If

        ' Otherwise the function keeps its default result, False.
        If intNumOfRecs = 2 Then
            SetSignOffDetails = True
        End If
    End Function

    ''' <summary>
    ''' Saves the hazard across tbl_Hazards, tbl_HazardRiskAssessment, tbl_HazardInvestigation, the
    ''' contact slots and tbl_HazardACL. It chooses insert or update by whether a tbl_Hazards row
    ''' with this HazardID already exists. No ID is generated here: HazardID must be set before the
    ''' call, and a new hazard is inserted with that value. Each child table is written only if the
    ''' earlier steps changed the expected number of rows, and the result is True once the running
    ''' row total reaches 3.
    ''' </summary>
    Public Function SetHazardDetails() As Boolean
        SetHazardDetails = False
        Dim blnNewHazard As Boolean
        blnNewHazard = True
        Dim strSQL As String
        Dim i As Integer
        Dim intSysReplication As Integer
        Dim intNumOfRecs As Integer
        Dim strItems As String
        Dim strValues As String
        Dim objRecips As Array
        Dim oHazardContactDetails As HazardContactDetails
        Dim drHazardDetails As SqlDataReader
        ' Computed once and reused for every table written below; see SetSignOffDetails for the 0
        ' to 30 range this power needs.
        intSysReplication = 2 ^ _intSiteID
        ' This one existence test also decides insert or update for the risk and investigation
        ' tables. If a hazard's main row exists but its risk row does not, the risk UPDATE changes
        ' nothing, the count stays at 1, and the investigation step is skipped.
        strSQL = "SELECT COUNT(HazardID) AS NumRec FROM tbl_Hazards WHERE HazardID = " & _intHazardID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        intNumOfRecs = 0
        ' COUNT returns one row even when nothing matches, giving 0, so a new hazard is detected
        ' by the value rather than by a missing row.
        If drHazardDetails.Read Then
            intNumOfRecs = CInt(drHazardDetails.Item("NumRec"))
        End If
        If intNumOfRecs <> 0 Then
            blnNewHazard = False
        End If
        ' The reader is closed before the next command runs, so only one reader from this method
        ' is open at a time.
        drHazardDetails.Close()
        drHazardDetails = Nothing
        If blnNewHazard Then
            ' The values string built below must follow this exact column order. HazardLocked is
            ' always inserted as 0.
            strItems = "(HazardID, SiteID, SysReplication, DateEntered, LastUpdated, LoggedByID, UpdatedByID, ReferenceNum, Description, Details, Suggestion, Notes, HazardDate, ReportedDate, HazardTypeID, ReportedBy, ReportedByID, ReceivedByID, LocationID, StatusID, PriorityID, DueDate, OwnerID, HazardLocked)"
            ' DateEntered and LastUpdated both take the current server time, so a new hazard
            ' starts with the two values equal.
            strValues = "(" & _intHazardID.ToString & ", " & _intSiteID.ToString & ", " & intSysReplication.ToString & ", '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', " & _intLoggedByID.ToString & ", " & _intUpdatedByID.ToString & ", '" & Replace(_strReferenceNum, "'", "''") & "', '" & Replace(_strDescription, "'", "''") & "', '" & Replace(_strDetails, "'", "''") & "', '" & Replace(_strSuggestion, "'", "''") & "', '" & Replace(_strNotes, "'", "''") & "', "
            ' A Date that was never assigned holds the default 0001-01-01 and is written as SQL
            ' NULL. Any other date is written with its time. GetHazardDetails leaves a fresh
            ' object's date at that default when the column is NULL, so NULL survives a load and
            ' save.
            If Format(_datHazardDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(_datHazardDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            If Format(_datReportedDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(_datReportedDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            ' ReportedBy is free text and is escaped like the other strings, while the ID fields
            ' are written unquoted. An ID left at 0 is stored as 0, not NULL.
            strValues = strValues & _intHazardTypeID.ToString & ", '" & Replace(_strReportedBy, "'", "''") & "', " & _intReportedByID.ToString & ", " & _intReceivedByID.ToString & ", " & _intLocationID.ToString & ", " & _intStatusID.ToString & ", " & _intPriorityID.ToString & ", "
            If Format(_datDueDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(_datDueDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            ' Closes the values list with OwnerID and the fixed HazardLocked value, matching the
            ' last two names in the column list.
            strValues = strValues & _intOwnerID.ToString & ", 0)"

            strSQL = "INSERT INTO tbl_Hazards " & strItems & " VALUES " & strValues
        Else
            ' The update leaves DateEntered, LoggedByID and SiteID as stored. It sets LastUpdated
            ' to now and recomputes SysReplication from the current thread's SiteID.
            strSQL = "UPDATE tbl_Hazards Set SysReplication = " & intSysReplication.ToString & ", LastUpdated = '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', UpdatedByID = " & _intUpdatedByID.ToString & ", ReferenceNum = '" & Replace(_strReferenceNum, "'", "''") & "', Description = '" & Replace(_strDescription, "'", "''") & "', Details = '" & Replace(_strDetails, "'", "''") & "', Suggestion = '" & Replace(_strSuggestion, "'", "''") & "', Notes = '" & Replace(_strNotes, "'", "''") & "', "
            ' Same NULL rule as the insert: an unset date clears the stored date rather than
            ' keeping the old one.
            If Format(_datHazardDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL = strSQL & "HazardDate = NULL, "
            Else
                strSQL = strSQL & "HazardDate = '" & Format(_datHazardDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            If Format(_datDueDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL = strSQL & "DueDate = NULL, "
            Else
                strSQL = strSQL & "DueDate = '" & Format(_datDueDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            If Format(_datReportedDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL = strSQL & "ReportedDate = NULL, "
            Else
                strSQL = strSQL & "ReportedDate = '" & Format(_datReportedDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If
            ' Every save also sets HazardLocked back to 0. The WHERE clause matches on HazardID
            ' alone.
            strSQL = strSQL & "HazardTypeID = " & _intHazardTypeID.ToString & ", ReportedBy = '" & Replace(_strReportedBy, "'", "''") & "', ReportedByID = " & _intReportedByID.ToString & ", ReceivedByID = " & _intReceivedByID.ToString & ", LocationID = " & _intLocationID.ToString & ", StatusID = " & _intStatusID.ToString & ", PriorityID = " & _intPriorityID.ToString & ", OwnerID = " & _intOwnerID.ToString & ", HazardLocked = 0 WHERE HazardID = " & _intHazardID.ToString
        End If

        intNumOfRecs = 0

        ' Exactly one row must change. A result of 0 means the update found no row or the insert
        ' added none, and the child-table writes below are then skipped.
        intNumOfRecs = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        If intNumOfRecs = 1 Then
            If blnNewHazard Then
                ' The risk row reuses the same HazardID, SiteID and replication value as the main
                ' row, so the three tables stay keyed alike.
                strItems = "(HazardID, SiteID, SysReplication, ConsequenceID, LikelihoodID, RiskID, ControlsRequired, Elimination, Substitution, Engineering, Administrative, PersonalProtectiveEquipment )"
                strValues = "(" & _intHazardID.ToString & ", " & _intSiteID.ToString & ", " & intSysReplication.ToString & ", " & _intConsequenceID.ToString & ", " & _intLikelihoodID.ToString & ", " & _intRiskID.ToString & ", '" & Replace(_strControlsRequired, "'", "''") & "', '" & Replace(_strElimination, "'", "''") & "', '" & Replace(_strSubstitution, "'", "''") & "', '" & Replace(_strEngineering, "'", "''") & "', '" & Replace(_strAdministrative, "'", "''") & "', '" & Replace(_strPersonalProtectiveEquipment, "'", "''") & "')"
                strSQL = "INSERT INTO tbl_HazardRiskAssessment " & strItems & " VALUES " & strValues
            Else
                ' Updates by HazardID only. If no risk row exists, this changes nothing and the
                ' total stays at 1.
                strSQL = "UPDATE tbl_HazardRiskAssessment Set SysReplication = " & intSysReplication.ToString & ", ConsequenceID = " & _intConsequenceID.ToString & ", LikelihoodID = " & _intLikelihoodID.ToString & ", RiskID = " & _intRiskID.ToString & ", ControlsRequired = '" & Replace(_strControlsRequired, "'", "''") & "', Elimination = '" & Replace(_strElimination, "'", "''") & "', Substitution = '" & Replace(_strSubstitution, "'", "''") & "', Engineering = '" & Replace(_strEngineering, "'", "''") & "', Administrative = '" & Replace(_strAdministrative, "'", "''") & "', PersonalProtectiveEquipment = '" & Replace(_strPersonalProtectiveEquipment, "'", "''") & "' WHERE HazardID = " & _intHazardID.ToString
            End If
            ' The result is added to the total, so 2 here means both the main row and the risk row
            ' were saved.
            intNumOfRecs = intNumOfRecs + SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        End If
        ' The investigation row is written only after the main and risk writes each changed
        ' exactly one row.
        If intNumOfRecs = 2 Then
            If blnNewHazard Then
                strItems = "(HazardID, SiteID, SysReplication, Question1, Question2, Question3, Question5Cbox1, Question5Cbox2, Question5Cbox3, Question5List1, Question5List2, Question5List3, Question1Response, Question2Response, Question3Response, Question4Response)"
                ' DBBoolean turns each checkbox into the literal 1 or 0. List IDs go in as plain
                ' numbers, and the four free-text responses are quote-escaped.
                strValues = "(" & _intHazardID.ToString & ", " & _intSiteID.ToString & ", " & intSysReplication.ToString & ", " & DBBoolean(_blnQuestion1) & ", " & DBBoolean(_blnQuestion2) & ", " & DBBoolean(_blnQuestion3) & ", " & DBBoolean(_blnQuestion5Cbox1) & ", " & DBBoolean(_blnQuestion5Cbox2) & ", " & DBBoolean(_blnQuestion5Cbox3) & ", " & _intQuestion5List1.ToString & ", " & _intQuestion5List2.ToString & ", " & _intQuestion5List3.ToString & ", '" & Replace(_strQuestion1Response, "'", "''") & "', '" & Replace(_strQuestion2Response, "'", "''") & "', '" & Replace(_strQuestion3Response, "'", "''") & "', '" & Replace(_strQuestion4Response, "'", "''") & "')"
                strSQL = "INSERT INTO tbl_HazardInvestigation " & strItems & " VALUES " & strValues
            Else
                strSQL = "UPDATE tbl_HazardInvestigation Set SysReplication = " & intSysReplication.ToString & ", Question1 = " & DBBoolean(_blnQuestion1) & ", Question2 = " & DBBoolean(_blnQuestion2) & ", Question3 = " & DBBoolean(_blnQuestion3) & ", Question5Cbox1 = " & DBBoolean(_blnQuestion5Cbox1) & ", Question5Cbox2 = " & DBBoolean(_blnQuestion5Cbox2) & ", Question5Cbox3 = " & DBBoolean(_blnQuestion5Cbox3) & ", Question5List1 = " & _intQuestion5List1.ToString & ", Question5List2 = " & _intQuestion5List2.ToString & ", Question5List3 = " & _intQuestion5List3.ToString & ", Question1Response = '" & Replace(_strQuestion1Response, "'", "''") & "', Question2Response = '" & Replace(_strQuestion2Response, "'", "''") & "', Question3Response = '" & Replace(_strQuestion3Response, "'", "''") & "', Question4Response = '" & Replace(_strQuestion4Response, "'", "''") & "' WHERE HazardID = " & _intHazardID.ToString
            End If
            ' A successful investigation write brings the total to 3.
            intNumOfRecs = intNumOfRecs + SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        End If

        ' This loop runs however the table writes went. HazardContacts must hold a Collection, or
        ' the Count call throws. Each contact saves itself by the thread's HazardID and its own
        ' ContactSlotID, and its success flag is ignored, so contact rows do not count toward the
        ' result.
        For i = 1 To Me.HazardContacts.Count
            oHazardContactDetails = CType(Me.HazardContacts.Item(i), HazardContactDetails)
            oHazardContactDetails = oHazardContactDetails
            oHazardContactDetails.SetHazardContactDetails()
        Next
        ' The access list is rebuilt rather than compared: every row for this hazard and site is
        ' deleted, then one row is inserted per entry. The deleted rows are added to the running
        ' total too.
        strSQL = "DELETE FROM tbl_HazardACL WHERE HazardID = " & _intHazardID.ToString & " AND SiteID = " & _intSiteID.ToString
        intNumOfRecs = intNumOfRecs + SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        ' An empty list leaves the hazard with no access rows after the delete above.
        If _strACLList <> "" Then
            strItems = "(HazardID, SiteID, RecNum, SysReplication)"
            ' Split uses commas and does not trim, so "12,15" gives "12" and "15", and "12,,15"
            ' gives an empty middle entry that is still inserted.
            objRecips = Split(_strACLList, ",")
            For i = 0 To objRecips.Length - 1
                strValues = "(" & _intHazardID.ToString & ", " & _intSiteID.ToString & ", "
                strValues = strValues & "@RecNum, " & intSysReplication.ToString & ")"
                strSQL = "INSERT INTO tbl_HazardACL " & strItems & " VALUES " & strValues
                ' Each piece is bound to @RecNum as a parameter instead of being pasted into the
                ' SQL text. Each inserted row adds 1 to the total.
                intNumOfRecs = intNumOfRecs + SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, New SqlParameter("@RecNum", objRecips.GetValue(i)))
            Next
        End If

        ' The total mixes every step. An existing hazard with two access entries saves as 1 + 1 +
        ' 1 + 2 deleted + 2 inserted = 7. Because access-list rows count, the threshold of 3 can
        ' also be reached when an earlier step changed fewer rows.
        If intNumOfRecs >= 3 Then
            SetHazardDetails = True
        End If
    End Function

    ''' <summary>
    ''' Writes one audit entry through oAuditLog for each field that differs between the old and new
    ''' copies. Each entry holds the before and after values, HTML-encoded and separated by
    ''' &lt;br&gt; tags. ID fields are turned into text through this object's lookup functions, so
    ''' an ID with no lookup row shows as Unassigned. Entries carry this object's thread SiteID and
    ''' its LoggedByID, plus the new copy's HazardID. Nothing is returned, and the audit IDs are
    ''' discarded.
    ''' </summary>
    Public Function GenerateAuditLogs(ByVal oHazardDetailsOld As HazardDetails, ByVal oHazardDetailsNew As HazardDetails, ByVal oAuditLog As AuditLog, ByVal hshSystemLabels As Hashtable)
        Dim intAuditID As Integer
        Dim strChanges As String
        ' VB's string <> treats Nothing and an empty string as equal, so a field going from unset
        ' to blank logs nothing.
        If oHazardDetailsNew.Description <> oHazardDetailsOld.Description Then
            ' Values are HTML-encoded because the change text is itself HTML. Without encoding, a
            ' description containing <b> would be rendered as markup instead of being shown as
            ' text.
            strChanges = "Hazard Description changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Description) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Description)
            ' Every call passes the same fixed arguments apart from the hazard ID, the site, a
            ' numeric field code and the change text. Each field has its own code, so a newly
            ' audited field needs a code of its own.
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 79, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Details <> oHazardDetailsOld.Details Then
            strChanges = "Hazard Details changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Details) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Details)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 80, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Suggestion <> oHazardDetailsOld.Suggestion Then
            strChanges = "Hazard Suggestion changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Suggestion) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Suggestion)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 81, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Notes <> oHazardDetailsOld.Notes Then
            strChanges = "Hazard Notes changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Notes) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Notes)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 82, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.ReferenceNum <> oHazardDetailsOld.ReferenceNum Then
            strChanges = "Hazard Reference Number changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.ReferenceNum) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.ReferenceNum)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 83, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Dates are not HTML-encoded. ToString uses the server's current culture, and an unset
        ' date shows as the default year 0001 value.
        If oHazardDetailsNew.HazardDate <> oHazardDetailsOld.HazardDate Then
            strChanges = "Hazard Date changed from<br><br>" & oHazardDetailsOld.HazardDate.ToString & "<br><br>to<br><br>" & oHazardDetailsNew.HazardDate.ToString
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 84, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' ReportedDate is checked here, ahead of ReportedBy, and uses its own field code.
        If oHazardDetailsNew.ReportedDate <> oHazardDetailsOld.ReportedDate Then
            strChanges = "Hazard Reported Date changed from<br><br>" & oHazardDetailsOld.ReportedDate.ToString & "<br><br>to<br><br>" & oHazardDetailsNew.ReportedDate.ToString
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 120, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.ReportedBy <> oHazardDetailsOld.ReportedBy Then
            strChanges = "Hazard Reported By changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.ReportedBy) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.ReportedBy)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 85, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' The five control-measure text fields from the risk assessment follow, each logged
        ' separately with the same before and after layout.
        If oHazardDetailsNew.ControlsRequired <> oHazardDetailsOld.ControlsRequired Then
            strChanges = "Hazard Controls Required changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.ControlsRequired) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.ControlsRequired)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 91, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Elimination <> oHazardDetailsOld.Elimination Then
            strChanges = "Hazard Elimination changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Elimination) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Elimination)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 92, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Substitution <> oHazardDetailsOld.Substitution Then
            strChanges = "Hazard Substitution changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Substitution) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Substitution)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 93, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Engineering <> oHazardDetailsOld.Engineering Then
            strChanges = "Hazard Engineering changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Engineering) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Engineering)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 94, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Administrative <> oHazardDetailsOld.Administrative Then
            strChanges = "Hazard Administrative changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Administrative) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Administrative)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 95, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.PersonalProtectiveEquipment <> oHazardDetailsOld.PersonalProtectiveEquipment Then
            strChanges = "Hazard Personal Protective Equipment changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.PersonalProtectiveEquipment) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.PersonalProtectiveEquipment)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 96, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' ID fields compare the numbers but log the looked-up text. CStr is needed because the
        ' lookup functions return Object.
        If oHazardDetailsNew.HazardTypeID <> oHazardDetailsOld.HazardTypeID Then
            strChanges = "Hazard Type changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetHazardType(oHazardDetailsOld.HazardTypeID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetHazardType(oHazardDetailsNew.HazardTypeID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 118, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' A received-by ID of 0, or one missing from tbl_ReceivedBy, shows as Unassigned on that
        ' side of the change.
        If oHazardDetailsNew.ReceivedByID <> oHazardDetailsOld.ReceivedByID Then
            strChanges = "Hazard Received By changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetReceivedBy(oHazardDetailsOld.ReceivedByID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetReceivedBy(oHazardDetailsNew.ReceivedByID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 86, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.LocationID <> oHazardDetailsOld.LocationID Then
            strChanges = "Hazard Location changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetLocation(oHazardDetailsOld.LocationID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetLocation(oHazardDetailsNew.LocationID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 87, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Status changes are logged as the lookup text from tbl_Status for the old and new IDs.
        If oHazardDetailsNew.StatusID <> oHazardDetailsOld.StatusID Then
            strChanges = "Hazard Status changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetStatus(oHazardDetailsOld.StatusID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetStatus(oHazardDetailsNew.StatusID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 88, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' Priority text comes from GetPriority, the one lookup that binds its ID as a parameter.
        If oHazardDetailsNew.PriorityID <> oHazardDetailsOld.PriorityID Then
            strChanges = "Hazard Priority changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetPriority(oHazardDetailsOld.PriorityID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetPriority(oHazardDetailsNew.PriorityID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 121, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

        ' A changed due date is logged and also sets the hazard's DueDateNotification column back
        ' to 0 through ResetDueDateNotification.
        If oHazardDetailsNew.DueDate <> oHazardDetailsOld.DueDate Then
            strChanges = "Hazard Due Date changed from<br><br>" & oHazardDetailsOld.DueDate.ToString & "<br><br>to<br><br>" & oHazardDetailsNew.DueDate.ToString
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 122, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)

            ResetDueDateNotification(oHazardDetailsNew.HazardID)
        End If
        ' Owner names come from GetOwner, so a contact with a NULL name part shows as empty text
        ' rather than Unassigned.
        If oHazardDetailsNew.OwnerID <> oHazardDetailsOld.OwnerID Then
            strChanges = "Hazard Owner changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetOwner(oHazardDetailsOld.OwnerID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetOwner(oHazardDetailsNew.OwnerID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 123, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Consequence and likelihood are the two risk-assessment IDs that are audited; RiskID is
        ' not compared here.
        If oHazardDetailsNew.ConsequenceID <> oHazardDetailsOld.ConsequenceID Then
            strChanges = "Hazard Consequence changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetConsequence(oHazardDetailsOld.ConsequenceID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetConsequence(oHazardDetailsNew.ConsequenceID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 89, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.LikelihoodID <> oHazardDetailsOld.LikelihoodID Then
            strChanges = "Hazard Likelihood changed from<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetLikelihood(oHazardDetailsOld.LikelihoodID))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetLikelihood(oHazardDetailsNew.LikelihoodID)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 90, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' The yes/no answer and its free-text response form one entry, so a change to either one
        ' logs both. A Boolean joined to a string appears as True or False.
        If oHazardDetailsNew.Question1 <> oHazardDetailsOld.Question1 Or oHazardDetailsNew.Question1Response <> oHazardDetailsOld.Question1Response Then
            strChanges = "Hazard Investigation Question 1 changed from<br><br>0 = No | 1 = Yes: " & oHazardDetailsOld.Question1 & "<br><br>to<br><br>" & oHazardDetailsNew.Question1 & "<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Question1Response) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Question1Response)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 97, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Question2 <> oHazardDetailsOld.Question2 Or oHazardDetailsNew.Question2Response <> oHazardDetailsOld.Question2Response Then
            strChanges = "Hazard Investigation Question 2 changed from<br><br>0 = No | 1 = Yes: " & oHazardDetailsOld.Question2 & "<br><br>to<br><br>" & oHazardDetailsNew.Question2 & "<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Question2Response) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Question2Response)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 98, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        If oHazardDetailsNew.Question3 <> oHazardDetailsOld.Question3 Or oHazardDetailsNew.Question3Response <> oHazardDetailsOld.Question3Response Then
            strChanges = "Hazard Investigation Question 3 changed from<br><br>0 = No | 1 = Yes: " & oHazardDetailsOld.Question3 & "<br><br>to<br><br>" & oHazardDetailsNew.Question3 & "<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Question3Response) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Question3Response)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 99, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Question 4 has only a text response, so only that is compared.
        If oHazardDetailsNew.Question4Response <> oHazardDetailsOld.Question4Response Then
            strChanges = "Hazard Investigation Question 4 changed from<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsOld.Question4Response) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(oHazardDetailsNew.Question4Response)
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 100, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If
        ' Any change among the three checkboxes or the three list choices logs all six values in
        ' one entry. Each list choice is resolved through its own investigation list lookup.
        If oHazardDetailsNew.Question5Cbox1 <> oHazardDetailsOld.Question5Cbox1 Or oHazardDetailsNew.Question5Cbox2 <> oHazardDetailsOld.Question5Cbox2 Or oHazardDetailsNew.Question5Cbox3 <> oHazardDetailsOld.Question5Cbox3 Or oHazardDetailsNew.Question5List1 <> oHazardDetailsOld.Question5List1 Or oHazardDetailsNew.Question5List2 <> oHazardDetailsOld.Question5List2 Or oHazardDetailsNew.Question5List3 <> oHazardDetailsOld.Question5List3 Then
            strChanges = "Hazard Investigation Question 5 changed from<br><br>0 = No | 1 = Yes: " & oHazardDetailsOld.Question5Cbox1 & "<br><br>to<br><br>" & oHazardDetailsNew.Question5Cbox1 & "<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetInvestigation1(oHazardDetailsOld.Question5List1))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetInvestigation1(oHazardDetailsNew.Question5List1))) & "<br><br>0 = No | 1 = Yes: " & oHazardDetailsOld.Question5Cbox2 & "<br><br>to<br><br>" & oHazardDetailsNew.Question5Cbox2 & "<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetInvestigation2(oHazardDetailsOld.Question5List2))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetInvestigation2(oHazardDetailsNew.Question5List2))) & "<br><br>0 = No | 1 = Yes: " & oHazardDetailsOld.Question5Cbox3 & "<br><br>to<br><br>" & oHazardDetailsNew.Question5Cbox3 & "<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetInvestigation3(oHazardDetailsOld.Question5List3))) & "<br><br>to<br><br>" & HttpUtility.HtmlEncode(CStr(Me.GetInvestigation3(oHazardDetailsNew.Question5List3)))
            intAuditID = oAuditLog.Update_AuditLog(oHazardDetailsNew.HazardID, 1, 0, _intSiteID, 101, _intLoggedByID, strChanges, "", "", "", "", "", "", "", 0, 0, 1, 1)
        End If

    End Function

    ''' <summary>
    ''' Loads the hazard named by the thread's HazardID using four queries plus one per contact
    ''' slot. It returns True only if the main tbl_Hazards row exists, and every later step is
    ''' skipped on False. Fields are overwritten, not cleared first: NULL date columns leave the
    ''' field's previous value, NULL IDs become 0, and NULL strings become empty. On success the
    ''' contact and access collections are replaced with new ones.
    ''' </summary>
    Public Function GetHazardDetails() As Boolean
        GetHazardDetails = False
        Dim i As Integer
        Dim strSQL As String
        Dim drHazardDetails As SqlDataReader
        Dim colHazardContacts As Collection
        Dim oHazardContactDetails As HazardContactDetails

        Dim colHazardACL As Collection
        Dim oHazardACLDetails As HazardACLDetails
        Dim drHazardACL As SqlDataReader


        ' LEFT OUTER joins keep the hazard row even when a type, status, location or received-by
        ' lookup row is missing; the names then load as empty. The logger's and owner's names come
        ' from separate subqueries on tbl_contacts.
        strSQL = "SELECT tbl_Hazards.SiteID, tbl_Hazards.DateEntered, tbl_Hazards.LastUpdated, tbl_Hazards.DueDate, tbl_Hazards.LoggedByID, tbl_Hazards.UpdatedByID, tbl_Hazards.ReferenceNum, tbl_Hazards.Description, tbl_Hazards.Details, tbl_Hazards.Suggestion, tbl_Hazards.Notes, tbl_Hazards.HazardDate, tbl_Hazards.HazardTypeID, tbl_Hazards.ReportedBy, tbl_Hazards.ReportedByID, tbl_Hazards.ReportedDate, tbl_Hazards.ReceivedByID, tbl_Hazards.LocationID, tbl_Hazards.StatusID, tbl_Hazards.PriorityID, tbl_Hazards.OwnerID, tbl_Hazards.SignOff, tbl_Hazards.SysReplication, tbl_HazardType.HazardType, tbl_ReceivedBy.ReceivedBy, tbl_Location.Location, tbl_Status.Status, (select FirstName from tbl_contacts where RecNum = tbl_Hazards.LoggedByID) AS LoggedByFirstName, (select Surname from tbl_contacts where RecNum = tbl_Hazards.LoggedByID) AS LoggedBySurname, (select FirstName from tbl_contacts where RecNum = tbl_Hazards.OwnerID) AS OwnerFirstName, (select Surname from tbl_contacts where RecNum = tbl_Hazards.OwnerID) AS OwnerSurname" & _
        " FROM tbl_Hazards LEFT OUTER JOIN" & _
        " tbl_HazardType ON tbl_Hazards.HazardTypeID = tbl_HazardType.HazardTypeID LEFT OUTER JOIN" & _
        " tbl_Status ON tbl_Hazards.StatusID = tbl_Status.StatusID LEFT OUTER JOIN" & _
        " tbl_Location ON tbl_Hazards.LocationID = tbl_Location.LocationID LEFT OUTER JOIN" & _
        " tbl_ReceivedBy ON tbl_Hazards.ReceivedByID = tbl_ReceivedBy.ReceivedByID" & _
        " WHERE tbl_Hazards.HazardID = " & _intHazardID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        ' A missing hazard leaves every field as it was and the result False.
        If drHazardDetails.Read Then
            GetHazardDetails = True
            ' Joining "" with a DBNull value gives an empty string, so NULL text columns load as
            ' "" without an explicit test.
            _strDescription = "" & drHazardDetails.Item("Description")
            _strDetails = "" & drHazardDetails.Item("Details")
            _strNotes = "" & drHazardDetails.Item("Notes")
            _strSuggestion = "" & drHazardDetails.Item("Suggestion")
            _strReferenceNum = "" & drHazardDetails.Item("ReferenceNum")

            ' Dates have no else branch, so a NULL column keeps whatever the field held before
            ' this load.
            If Not IsDBNull(drHazardDetails.Item("DateEntered")) Then _datDateEntered = CDate(drHazardDetails.Item("DateEntered"))
            If Not IsDBNull(drHazardDetails.Item("LastUpdated")) Then _datLastUpdated = CDate(drHazardDetails.Item("LastUpdated"))
            If Not IsDBNull(drHazardDetails.Item("HazardDate")) Then _datHazardDate = CDate(drHazardDetails.Item("HazardDate"))
            If Not IsDBNull(drHazardDetails.Item("DueDate")) Then _datDueDate = CDate(drHazardDetails.Item("DueDate"))

            ' This replaces the thread-wide SiteID, so saves that follow on this thread use the
            ' loaded hazard's site.
            If Not IsDBNull(drHazardDetails.Item("SiteID")) Then _intSiteID = CInt(drHazardDetails.Item("SiteID")) Else _intSiteID = 0
            ' When both name parts are NULL, the result is a single space rather than an empty
            ' string.
            _strLoggedBy = "" & drHazardDetails.Item("LoggedByFirstName") & " " & drHazardDetails.Item("LoggedBySurname")
            If Not IsDBNull(drHazardDetails.Item("LoggedByID")) Then _intLoggedByID = CInt(drHazardDetails.Item("LoggedByID")) Else _intLoggedByID = 0
            If Not IsDBNull(drHazardDetails.Item("UpdatedByID")) Then _intUpdatedByID = CInt(drHazardDetails.Item("UpdatedByID")) Else _intUpdatedByID = 0

            _strHazardType = "" & drHazardDetails.Item("HazardType")
            If Not IsDBNull(drHazardDetails.Item("HazardTypeID")) Then _intHazardTypeID = CInt(drHazardDetails.Item("HazardTypeID")) Else _intHazardTypeID = 0
            _strReceivedBy = "" & drHazardDetails.Item("ReceivedBy")
            If Not IsDBNull(drHazardDetails.Item("ReceivedByID")) Then _intReceivedByID = CInt(drHazardDetails.Item("ReceivedByID")) Else _intReceivedByID = 0
            _strReportedBy = "" & drHazardDetails.Item("ReportedBy")
            If Not IsDBNull(drHazardDetails.Item("ReportedByID")) Then _intReportedByID = CInt(drHazardDetails.Item("ReportedByID")) Else _intReportedByID = 0
            If Not IsDBNull(drHazardDetails.Item("ReportedDate")) Then _datReportedDate = CDate(drHazardDetails.Item("ReportedDate"))
            _strLocation = "" & drHazardDetails.Item("Location")
            If Not IsDBNull(drHazardDetails.Item("LocationID")) Then _intLocationID = CInt(drHazardDetails.Item("LocationID")) Else _intLocationID = 0
            _strStatus = "" & drHazardDetails.Item("Status")
            If Not IsDBNull(drHazardDetails.Item("StatusID")) Then _intStatusID = CInt(drHazardDetails.Item("StatusID")) Else _intStatusID = 0
            If Not IsDBNull(drHazardDetails.Item("PriorityID")) Then _intPriorityID = CInt(drHazardDetails.Item("PriorityID")) Else _intPriorityID = 0

            ' Built the same way as LoggedBy. OwnerID is kept separately and is the value that
            ' gets saved.
            _strOwner = "" & drHazardDetails.Item("OwnerFirstName") & " " & drHazardDetails.Item("OwnerSurname")
            If Not IsDBNull(drHazardDetails.Item("OwnerID")) Then _intOwnerID = CInt(drHazardDetails.Item("OwnerID")) Else _intOwnerID = 0

            ' Only read here; saves recompute the replication value from SiteID.
            If Not IsDBNull(drHazardDetails.Item("SysReplication")) Then _intSysReplication = CInt(drHazardDetails.Item("SysReplication")) Else _intSysReplication = 0
            If Not IsDBNull(drHazardDetails.Item("SignOff")) Then _intSignOff = CInt(drHazardDetails.Item("SignOff")) Else _intSignOff = 0
        End If

        ' The first reader is closed before the next query so each reader is finished before
        ' another is opened.
        drHazardDetails.Close()
        If GetHazardDetails = True Then
            ' A missing risk row leaves the risk fields unchanged and does not change the True
            ' result. The three joined lookups supply display text for the consequence, likelihood
            ' and risk level.
            strSQL = "SELECT tbl_HazardRiskAssessment.SiteID, tbl_HazardRiskAssessment.ConsequenceID, tbl_HazardRiskAssessment.LikelihoodID, tbl_HazardRiskAssessment.RiskID, tbl_HazardRiskAssessment.ControlsRequired, tbl_HazardRiskAssessment.Elimination, tbl_HazardRiskAssessment.Substitution, tbl_HazardRiskAssessment.Engineering, tbl_HazardRiskAssessment.Administrative, tbl_HazardRiskAssessment.PersonalProtectiveEquipment, tbl_HazardRiskAssessment.SysReplication, tbl_Consequence.ConsequenceDescriptor, tbl_Likelihood.LikelihoodDescriptor, tbl_LevelOfRisk.ShortDescription, tbl_LevelOfRisk.Description FROM tbl_HazardRiskAssessment LEFT OUTER JOIN tbl_LevelOfRisk ON tbl_HazardRiskAssessment.RiskID = tbl_LevelOfRisk.RiskID LEFT OUTER JOIN tbl_Consequence ON tbl_HazardRiskAssessment.ConsequenceID = tbl_Consequence.ConsequenceID LEFT OUTER JOIN tbl_Likelihood ON tbl_HazardRiskAssessment.LikelihoodID = tbl_Likelihood.LikelihoodID WHERE tbl_HazardRiskAssessment.HazardID = " & _intHazardID.ToString
            drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
            If drHazardDetails.Read Then
                If Not IsDBNull(drHazardDetails.Item("ConsequenceID")) Then _intConsequenceID = CInt(drHazardDetails.Item("ConsequenceID")) Else _intConsequenceID = 0
                If Not IsDBNull(drHazardDetails.Item("LikelihoodID")) Then _intLikelihoodID = CInt(drHazardDetails.Item("LikelihoodID")) Else _intLikelihoodID = 0
                If Not IsDBNull(drHazardDetails.Item("RiskID")) Then _intRiskID = CInt(drHazardDetails.Item("RiskID")) Else _intRiskID = 0
                _strControlsRequired = "" & drHazardDetails.Item("ControlsRequired")
                _strElimination = "" & drHazardDetails.Item("Elimination")
                _strSubstitution = "" & drHazardDetails.Item("Substitution")
                _strEngineering = "" & drHazardDetails.Item("Engineering")
                _strAdministrative = "" & drHazardDetails.Item("Administrative")
                _strPersonalProtectiveEquipment = "" & drHazardDetails.Item("PersonalProtectiveEquipment")

                _strConsequence = "" & drHazardDetails.Item("ConsequenceDescriptor")
                _strLikelihood = "" & drHazardDetails.Item("LikelihoodDescriptor")
                _strLevelOfRisk = "" & drHazardDetails.Item("ShortDescription")
                ' Description here is the level-of-risk lookup's column, since the hazard's own
                ' Description came from the first query. It fills ImmediateControls.
                _strImmediateControls = "" & drHazardDetails.Item("Description")


            End If
            drHazardDetails.Close()
        End If

        If GetHazardDetails = True Then
            ' The investigation row is read by HazardID alone; a missing row leaves the answers as
            ' they were.
            strSQL = "SELECT SiteID, Question1, Question1Response, Question2, Question2Response, Question3, Question3Response, Question4Response, Question5Cbox1, Question5List1, Question5Cbox2, Question5List2, Question5Cbox3, Question5List3 FROM tbl_HazardInvestigation WHERE tbl_HazardInvestigation.HazardID = " & _intHazardID.ToString
            drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
            If drHazardDetails.Read Then

                _strQuestion1Response = "" & drHazardDetails.Item("Question1Response")
                _strQuestion2Response = "" & drHazardDetails.Item("Question2Response")
                _strQuestion3Response = "" & drHazardDetails.Item("Question3Response")
                _strQuestion4Response = "" & drHazardDetails.Item("Question4Response")

                ' A NULL answer loads as False or 0, unlike dates, so these fields never keep
                ' stale values when a row is found.
                If Not IsDBNull(drHazardDetails.Item("Question1")) Then _blnQuestion1 = CBool(drHazardDetails.Item("Question1")) Else _blnQuestion1 = False
                If Not IsDBNull(drHazardDetails.Item("Question2")) Then _blnQuestion2 = CBool(drHazardDetails.Item("Question2")) Else _blnQuestion2 = False
                If Not IsDBNull(drHazardDetails.Item("Question3")) Then _blnQuestion3 = CBool(drHazardDetails.Item("Question3")) Else _blnQuestion3 = False
                If Not IsDBNull(drHazardDetails.Item("Question5List1")) Then _intQuestion5List1 = CInt(drHazardDetails.Item("Question5List1")) Else _intQuestion5List1 = 0
                If Not IsDBNull(drHazardDetails.Item("Question5List2")) Then _intQuestion5List2 = CInt(drHazardDetails.Item("Question5List2")) Else _intQuestion5List2 = 0
                If Not IsDBNull(drHazardDetails.Item("Question5List3")) Then _intQuestion5List3 = CInt(drHazardDetails.Item("Question5List3")) Else _intQuestion5List3 = 0
                If Not IsDBNull(drHazardDetails.Item("Question5Cbox1")) Then _blnQuestion5Cbox1 = CBool(drHazardDetails.Item("Question5Cbox1")) Else _blnQuestion5Cbox1 = False
                If Not IsDBNull(drHazardDetails.Item("Question5Cbox2")) Then _blnQuestion5Cbox2 = CBool(drHazardDetails.Item("Question5Cbox2")) Else _blnQuestion5Cbox2 = False
                If Not IsDBNull(drHazardDetails.Item("Question5Cbox3")) Then _blnQuestion5Cbox3 = CBool(drHazardDetails.Item("Question5Cbox3")) Else _blnQuestion5Cbox3 = False
            End If
            drHazardDetails.Close()
        End If


        If GetHazardDetails = True Then
            colHazardContacts = New Collection
            ' Slots 1 to 10 are each queried separately, and only slots with a stored row are
            ' added. The collection is therefore packed: rows in slots 2 and 7 give a two-item
            ' collection whose first item has ContactSlotID 2.
            For i = 1 To 10
                ' A new contact object needs only its slot number, because it reads the hazard ID
                ' and connection string from the shared fields.
                oHazardContactDetails = New HazardContactDetails
                oHazardContactDetails.ContactSlotID = i
                If oHazardContactDetails.GetHazardContact() Then
                    colHazardContacts.Add(oHazardContactDetails)
                End If
            Next
            ' The old collection is replaced even when no slot has a row, leaving an empty
            ' collection rather than Nothing.
            Me.HazardContacts() = colHazardContacts
            colHazardContacts = Nothing
        End If

        If GetHazardDetails = True Then
            colHazardACL = New Collection
            ' The WHERE filter on HazardID keeps only access-list rows, despite the FULL OUTER
            ' JOIN. An access entry with no matching contact comes back with a NULL RecNum and is
            ' skipped below. Results are ordered by surname.
            strSQL = "SELECT tbl_Contacts.RecNum, tbl_Contacts.FirstName, tbl_Contacts.Surname, tbl_Contacts.KnownAs FROM tbl_HazardACL FULL OUTER JOIN tbl_Contacts ON tbl_HazardACL.SiteID = tbl_Contacts.SiteID AND tbl_HazardACL.RecNum = tbl_Contacts.RecNum WHERE HazardID = " & _intHazardID.ToString & " ORDER BY tbl_Contacts.Surname"

            drHazardACL = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
            Do While drHazardACL.Read
                ' Rows are kept only when a contact matched, so the collection can hold fewer
                ' items than tbl_HazardACL has rows.
                If Not IsDBNull(drHazardACL.Item("RecNum")) Then
                    oHazardACLDetails = New HazardACLDetails
                    oHazardACLDetails.ContactID = CInt(drHazardACL.Item("RecNum"))
                    oHazardACLDetails.FirstName = "" & drHazardACL.Item("FirstName")
                    oHazardACLDetails.KnownAs = "" & drHazardACL.Item("KnownAs")
                    oHazardACLDetails.Surname = "" & drHazardACL.Item("Surname")
                    colHazardACL.Add(oHazardACLDetails)
                End If
            Loop
            drHazardACL.Close()
            ' Replaced on every successful load, so a hazard with no access rows ends with an
            ' empty collection.
            Me.HazardACL = colHazardACL
            colHazardACL = Nothing
        End If

        drHazardDetails = Nothing

    End Function

    ''' <summary>
    ''' Shared pattern of the Get lookups below: each returns the text for one ID, or Unassigned
    ''' when no row matches, with ID 0 the usual unmatched case. No return type is declared, so the
    ''' result comes back as Object holding a String, and callers wrap it in CStr.
    ''' </summary>
    Public Function GetReceivedBy(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        ' The fallback text is set before the query, so an empty result returns it unchanged.
        strReturnValue = "Unassigned"
        strSQL = "SELECT ReceivedBy FROM tbl_ReceivedBy WHERE ReceivedByID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        ' Only the first matching row is read. A row whose text column is NULL returns an empty
        ' string, not Unassigned.
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("ReceivedBy")
        End If
        ' The reader is closed before returning, so repeated audit lookups do not leave readers
        ' open.
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern against tbl_Location; GenerateAuditLogs calls it for the old and new
    ''' LocationID.
    ''' </summary>
    Public Function GetLocation(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT Location FROM tbl_Location WHERE LocationID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("Location")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern against tbl_HazardType, used for the Hazard Type audit entry.
    ''' </summary>
    Public Function GetHazardType(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT HazardType FROM tbl_HazardType WHERE HazardTypeID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("HazardType")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern against tbl_Status, used for the Hazard Status audit entry.
    ''' </summary>
    Public Function GetStatus(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT Status FROM tbl_Status WHERE StatusID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("Status")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' The only lookup that binds its ID as a SqlParameter. Otherwise it follows the same pattern,
    ''' with Unassigned as the fallback.
    ''' </summary>
    Public Function GetPriority(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String

        strReturnValue = "Unassigned"
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, "SELECT PriorityDesc FROM tbl_Priority WHERE PriorityID = @PriorityID", New SqlParameter("@PriorityID", intKeyID))
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("PriorityDesc")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' With SQL Server's default NULL concatenation, a NULL first name or surname makes the whole
    ''' Owner value NULL, which the "" &amp; join below turns into an empty string.
    ''' </summary>
    Public Function GetOwner(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        ' The key is the contact's RecNum, the same number stored in OwnerID.
        strSQL = "SELECT (FirstName + ' ' + Surname) AS Owner FROM tbl_Contacts WHERE RecNum = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("Owner")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern against tbl_Consequence, returning its descriptor text.
    ''' </summary>
    Public Function GetConsequence(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT ConsequenceDescriptor FROM tbl_Consequence WHERE ConsequenceID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("ConsequenceDescriptor")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern against tbl_Likelihood, returning its descriptor text.
    ''' </summary>
    Public Function GetLikelihood(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT LikelihoodDescriptor FROM tbl_Likelihood WHERE LikelihoodID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("LikelihoodDescriptor")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Resolves Question5List1 against the first investigation list table; GetInvestigation2 and 3
    ''' do the same for the other two lists.
    ''' </summary>
    Public Function GetInvestigation1(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT List1Value FROM tbl_HazardInvestigationList1 WHERE List1ID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("List1Value")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern for Question5List2 against the second investigation list table.
    ''' </summary>
    Public Function GetInvestigation2(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT List2Value FROM tbl_HazardInvestigationList2 WHERE List2ID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("List2Value")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern for Question5List3 against the third investigation list table.
    ''' </summary>
    Public Function GetInvestigation3(ByVal intKeyID As Integer)
        Dim drHazardDetails As SqlDataReader
        Dim strReturnValue As String
        Dim strSQL As String

        strReturnValue = "Unassigned"
        strSQL = "SELECT List3Value FROM tbl_HazardInvestigationList3 WHERE List3ID = " & intKeyID.ToString
        drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
        If drHazardDetails.Read Then
            strReturnValue = "" & drHazardDetails.Item("List3Value")
        End If
        drHazardDetails.Close()
        drHazardDetails = Nothing
        Return strReturnValue
    End Function

    ''' <summary>
    ''' Takes the hazard ID as an argument instead of reading the shared field. It returns True when
    ''' any row was updated.
    ''' </summary>
    Public Function ResetDueDateNotification(ByVal intHazardID As Integer) As Boolean
        ResetDueDateNotification = False
        Dim intReturnValue As Integer
        Dim strSQL As String

        ' Sets the DueDateNotification column to 0 for the given hazard; GenerateAuditLogs calls
        ' this after a due-date change.
        strSQL = "UPDATE tbl_Hazards SET DueDateNotification = 0 WHERE HazardID = " & intHazardID.ToString
        intReturnValue = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
        If intReturnValue > 0 Then
            ResetDueDateNotification = True
        End If
    End Function

    ''' <summary>
    ''' Shared so the nested contact class can call it through the class name. It produces the SQL
    ''' literals 1 and 0 for bit columns.
    ''' </summary>
    Public Shared Function DBBoolean(ByVal blnIn As Boolean) As String
        If blnIn Then
            DBBoolean = "1"
        Else
            DBBoolean = "0"
        End If
    End Function

    ''' <summary>
    ''' Represents one contact slot of the hazard. It has no hazard ID of its own: its SQL uses the
    ''' outer class's shared HazardID, SiteID and connection string, so it only works on the thread
    ''' where the owning HazardDetails set them. Per object, only ContactSlotID and the contact
    ''' fields are needed.
    ''' </summary>
    Public Class HazardContactDetails

        ''' <summary>
        ''' Saved to and loaded from the RecNum column of tbl_HazardContacts.
        ''' </summary>
        Private _intContactID As Integer
        Private _intCompanyID As Integer
        ''' <summary>
        ''' Together with the thread's HazardID, this forms the row key. GetHazardDetails only loads
        ''' slots 1 to 10.
        ''' </summary>
        Private _intContactSlotID As Integer
        Private _strTitle As String
        Private _strFirstName As String
        Private _strMiddleName As String
        Private _strSurname As String
        Private _strKnownAs As String
        Private _strCompany As String
        Private _strJobTitle As String
        Private _strEmployeeNumber As String
        Private _strOrg1 As String
        Private _strOrg2 As String
        Private _strOrg3 As String
        Private _strPhone As String
        Private _strFax As String
        Private _strMobile As String
        Private _strEmail As String
        ''' <summary>
        ''' Written only when a slot row is first inserted; the update in SetHazardContactDetails
        ''' leaves the stored value unchanged.
        ''' </summary>
        Private _blnNewNotification As Boolean
        Private _blnClosedNotification As Boolean

        ''' <summary>
        ''' The contact's record number; saved as RecNum and written unquoted, so an unset contact
        ''' is stored as 0.
        ''' </summary>
        Public Property ContactID() As Integer
            Get
                Return _intContactID
            End Get
            Set(ByVal Value As Integer)
                _intContactID = Value
            End Set
        End Property

        Public Property CompanyID() As Integer
            Get
                Return _intCompanyID
            End Get
            Set(ByVal Value As Integer)
                _intCompanyID = Value
            End Set
        End Property

        Public Property ContactSlotID() As Integer
            Get
                Return _intContactSlotID
            End Get
            Set(ByVal Value As Integer)
                _intContactSlotID = Value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return _strTitle
            End Get
            Set(ByVal Value As String)
                _strTitle = Value
            End Set
        End Property

        Public Property FirstName() As String
            Get
                Return _strFirstName
            End Get
            Set(ByVal Value As String)
                _strFirstName = Value
            End Set
        End Property

        Public Property MiddleName() As String
            Get
                Return _strMiddleName
            End Get
            Set(ByVal Value As String)
                _strMiddleName = Value
            End Set
        End Property

        Public Property Surname() As String
            Get
                Return _strSurname
            End Get
            Set(ByVal Value As String)
                _strSurname = Value
            End Set
        End Property

        Public Property KnownAs() As String
            Get
                Return _strKnownAs
            End Get
            Set(ByVal Value As String)
                _strKnownAs = Value
            End Set
        End Property

        Public Property Company() As String
            Get
                Return _strCompany
            End Get
            Set(ByVal Value As String)
                _strCompany = Value
            End Set
        End Property

        Public Property JobTitle() As String
            Get
                Return _strJobTitle
            End Get
            Set(ByVal Value As String)
                _strJobTitle = Value
            End Set
        End Property

        Public Property EmployeeNumber() As String
            Get
                Return _strEmployeeNumber
            End Get
            Set(ByVal Value As String)
                _strEmployeeNumber = Value
            End Set
        End Property

        Public Property Org1() As String
            Get
                Return _strOrg1
            End Get
            Set(ByVal Value As String)
                _strOrg1 = Value
            End Set
        End Property

        Public Property Org2() As String
            Get
                Return _strOrg2
            End Get
            Set(ByVal Value As String)
                _strOrg2 = Value
            End Set
        End Property

        Public Property Org3() As String
            Get
                Return _strOrg3
            End Get
            Set(ByVal Value As String)
                _strOrg3 = Value
            End Set
        End Property

        Public Property Phone() As String
            Get
                Return _strPhone
            End Get
            Set(ByVal Value As String)
                _strPhone = Value
            End Set
        End Property

        Public Property Fax() As String
            Get
                Return _strFax
            End Get
            Set(ByVal Value As String)
                _strFax = Value
            End Set
        End Property

        Public Property Mobile() As String
            Get
                Return _strMobile
            End Get
            Set(ByVal Value As String)
                _strMobile = Value
            End Set
        End Property

        Public Property Email() As String
            Get
                Return _strEmail
            End Get
            Set(ByVal Value As String)
                _strEmail = Value
            End Set
        End Property

        Public Property NewNotification() As Boolean
            Get
                Return _blnNewNotification
            End Get
            Set(ByVal Value As Boolean)
                _blnNewNotification = Value
            End Set
        End Property

        Public Property ClosedNotification() As Boolean
            Get
                Return _blnClosedNotification
            End Get
            Set(ByVal Value As Boolean)
                _blnClosedNotification = Value
            End Set
        End Property

        ''' <summary>
        ''' Saves this slot by checking whether a row exists for the thread's HazardID and this
        ''' ContactSlotID, then inserting or updating. It returns True when any row changed;
        ''' SetHazardDetails ignores the result.
        ''' </summary>
        Public Function SetHazardContactDetails() As Boolean
            SetHazardContactDetails = False
            Dim blnNewHazardContact As Boolean
            blnNewHazardContact = True
            Dim strSQL As String
            Dim intSysReplication As Integer
            Dim intNumOfRecs As Integer
            Dim strItems As String
            Dim strValues As String
            Dim drHazardDetails As SqlDataReader
            ' _intSiteID here resolves to the outer class's thread-static field, which a nested
            ' class can reach directly. The same 0 to 30 range applies.
            intSysReplication = 2 ^ _intSiteID
            ' COUNT always returns one row, so a value of 0 marks the slot as new.
            strSQL = "SELECT COUNT(HazardID) AS NumRec FROM tbl_HazardContacts WHERE HazardID = " & HazardDetails._intHazardID.ToString & " AND ContactSlotID = " & Me._intContactSlotID.ToString
            drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
            intNumOfRecs = 0
            If drHazardDetails.Read Then
                intNumOfRecs = CInt(drHazardDetails.Item("NumRec"))
            End If
            If intNumOfRecs <> 0 Then
                blnNewHazardContact = False
            End If
            ' The reader is closed before the insert or update below runs.
            drHazardDetails.Close()
            drHazardDetails = Nothing

            If blnNewHazardContact Then
                strItems = "(HazardID, ContactSlotID, SiteID, SysReplication, RecNum, Title, FirstName, MiddleName, Surname, KnownAs, Phone, Fax, Mobile, Company, JobTitle, Org1, Org2, Org3, EmployeeNumber, Email, NewNotification, ClosedNotification)"
                ' The column list and this values list must stay in the same order. The
                ' notification flags are turned into 1 or 0 by the outer DBBoolean.
                strValues = "(" & HazardDetails._intHazardID.ToString & ", " & Me._intContactSlotID.ToString & ", " & HazardDetails._intSiteID.ToString & ", " & intSysReplication.ToString & ", " & _intContactID.ToString & ", '" & Replace(_strTitle, "'", "''") & "', '" & Replace(_strFirstName, "'", "''") & "', '" & Replace(_strMiddleName, "'", "''") & "', '" & Replace(_strSurname, "'", "''") & "', '" & Replace(_strKnownAs, "'", "''") & "', '" & Replace(_strPhone, "'", "''") & "', '" & Replace(_strFax, "'", "''") & "', '" & Replace(_strMobile, "'", "''") & "', '" & Replace(_strCompany, "'", "''") & "', '" & Replace(_strJobTitle, "'", "''") & "', '" & Replace(_strOrg1, "'", "''") & "', '" & Replace(_strOrg2, "'", "''") & "', '" & Replace(_strOrg3, "'", "''") & "', '" & Replace(_strEmployeeNumber, "'", "''") & "', '" & Replace(_strEmail, "'", "''") & "', " & HazardDetails.DBBoolean(_blnNewNotification) & ", " & HazardDetails.DBBoolean(_blnClosedNotification) & ")"
                strSQL = "INSERT INTO tbl_HazardContacts " & strItems & " VALUES " & strValues
            Else
                ' The update rewrites every contact field and ClosedNotification but leaves SiteID
                ' and NewNotification as first stored.
                strSQL = "UPDATE tbl_HazardContacts " & _
                    "Set SysReplication = " & intSysReplication.ToString & _
                    ", RecNum = " & _intContactID.ToString & _
                    ", Title = '" & Replace(_strTitle, "'", "''") & _
                    "', FirstName = '" & Replace(_strFirstName, "'", "''") & _
                    "', MiddleName = '" & Replace(_strMiddleName, "'", "''") & _
                    "', Surname = '" & Replace(_strSurname, "'", "''") & _
                    "', KnownAs = '" & Replace(_strKnownAs, "'", "''") & _
                    "', Phone = '" & Replace(_strPhone, "'", "''") & _
                    "', Fax = '" & Replace(_strFax, "'", "''") & _
                    "', Mobile = '" & Replace(_strMobile, "'", "''") & _
                    "', Company = '" & Replace(_strCompany, "'", "''") & _
                    "', JobTitle = '" & Replace(_strJobTitle, "'", "''") & _
                    "', Org1 = '" & Replace(_strOrg1, "'", "''") & _
                    "', Org2 = '" & Replace(_strOrg2, "'", "''") & _
                    "', Org3 = '" & Replace(_strOrg3, "'", "''") & _
                    "', EmployeeNumber = '" & Replace(_strEmployeeNumber, "'", "''") & _
                    "', Email = '" & Replace(_strEmail, "'", "''") & _
                    "', ClosedNotification = " & HazardDetails.DBBoolean(_blnClosedNotification) & _
                    " WHERE HazardID = " & HazardDetails._intHazardID.ToString & _
                    " AND ContactSlotID = " & _intContactSlotID.ToString
            End If

            intNumOfRecs = 0

            ' A result of 0 leaves the function at its default, False.
            intNumOfRecs = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL)
            If intNumOfRecs <> 0 Then
                SetHazardContactDetails = True
            End If
        End Function

        ''' <summary>
        ''' Loads this slot's stored contact and returns True when a row exists. When none exists,
        ''' the fields keep their earlier values and the caller drops the object.
        ''' </summary>
        Public Function GetHazardContact() As Boolean
            Dim strSQL As String
            Dim drHazardDetails As SqlDataReader
            GetHazardContact = False

            ' The row is found by the shared HazardID and this object's slot number, so
            ' ContactSlotID must be set before the call.
            strSQL = "SELECT RecNum, Title, FirstName, MiddleName, Surname, KnownAs, Phone, Fax, Mobile, Company, JobTitle, Org1, Org2, Org3, EmployeeNumber, Email, NewNotification, ClosedNotification FROM tbl_HazardContacts WHERE HazardID = " & HazardDetails._intHazardID.ToString & " AND ContactSlotID = " & _intContactSlotID.ToString
            drHazardDetails = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
            If drHazardDetails.Read Then
                GetHazardContact = True
                ' NULL text columns become empty strings through the "" & join, and NULL flags
                ' load as False.
                If Not IsDBNull(drHazardDetails.Item("RecNum")) Then _intContactID = CInt(drHazardDetails.Item("RecNum")) Else _intContactID = 0
                _strTitle = "" & drHazardDetails.Item("Title")
                _strFirstName = "" & drHazardDetails.Item("FirstName")
                _strMiddleName = "" & drHazardDetails.Item("MiddleName")
                _strSurname = "" & drHazardDetails.Item("Surname")
                _strKnownAs = "" & drHazardDetails.Item("KnownAs")
                _strPhone = "" & drHazardDetails.Item("Phone")
                _strFax = "" & drHazardDetails.Item("Fax")
                _strMobile = "" & drHazardDetails.Item("Mobile")
                _strCompany = "" & drHazardDetails.Item("Company")
                _strJobTitle = "" & drHazardDetails.Item("JobTitle")
                _strOrg1 = "" & drHazardDetails.Item("Org1")
                _strOrg2 = "" & drHazardDetails.Item("Org2")
                _strOrg3 = "" & drHazardDetails.Item("Org3")
                _strEmployeeNumber = "" & drHazardDetails.Item("EmployeeNumber")
                _strEmail = "" & drHazardDetails.Item("Email")
                If Not IsDBNull(drHazardDetails.Item("NewNotification")) Then _blnNewNotification = CBool(drHazardDetails.Item("NewNotification")) Else _blnNewNotification = False
                If Not IsDBNull(drHazardDetails.Item("ClosedNotification")) Then _blnClosedNotification = CBool(drHazardDetails.Item("ClosedNotification")) Else _blnClosedNotification = False
            End If
            drHazardDetails.Close()
            drHazardDetails = Nothing
        End Function

    End Class

    ''' <summary>
    ''' One entry of the hazard's access list as loaded by GetHazardDetails. It holds the contact's
    ''' record number and name parts.
    ''' </summary>
    Public Class HazardACLDetails
        Private _intContactID As Integer
        Private _strFirstName As String
        Private _strSurname As String
        Private _strKnownAs As String
        Private _strFullName As String

        ''' <summary>
        ''' The contact's RecNum, as joined from tbl_Contacts when the access list is loaded.
        ''' </summary>
        Public Property ContactID() As Integer
            Get
                Return _intContactID
            End Get
            Set(ByVal Value As Integer)
                _intContactID = Value
            End Set
        End Property

        Public Property FirstName() As String
            Get
                Return _strFirstName
            End Get
            Set(ByVal Value As String)
                _strFirstName = Value
            End Set
        End Property

        Public Property Surname() As String
            Get
                Return _strSurname
            End Get
            Set(ByVal Value As String)
                _strSurname = Value
            End Set
        End Property

        Public Property KnownAs() As String
            Get
                Return _strKnownAs
            End Get
            Set(ByVal Value As String)
                _strKnownAs = Value
            End Set
        End Property

        ''' <summary>
        ''' Prefers the known-as name over the first name. KnownAs "X" with Surname "Y" gives "X Y";
        ''' an empty or Nothing KnownAs counts as "" under VB comparison, so FirstName is used
        ''' instead.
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
    End Class
End Class
