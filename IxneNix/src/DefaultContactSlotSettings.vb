Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Holds one default contact slot row (slot ID, site, label, contact and the sign-off and two
''' notification flags for positions A to E), and also loads and saves the whole set of slots
''' through ContactSlots. Both record types share this layout: record type 1 uses
''' tbl_HazardContactSettings and record type 2 uses tbl_IncidentContactSettings.
''' </summary>
Public Class DefaultContactSlotSettings

    '/// <summary>
    '/// This class file contains properties and methods for creating and editing system default contact slots
    '/// </summary>

#Region " Variables and Properties "

    '/// <summary>
    '/// Variable:	_strConnectionString
    '/// Type:		String
    '/// Purpose:	To store database connection string
    '/// </summary>
    Private Shared _strConnectionString As String
    '/// <summary>
    '/// Property:	ConnectionString
    '/// Type:		String
    '/// Purpose:	To set the database connection string
    '/// </summary>
    Public Property ConnectionString() As String
        Set(ByVal Value As String)
            ' The backing field is Shared, so setting ConnectionString on any instance sets it for
            ' every instance in the application domain. The slot objects built in GetContactSlots
            ' are never given their own connection string; they rely on this shared value.
            _strConnectionString = Value
        End Set
        Get
            Return _strConnectionString
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_strSystemLabel
    '/// Type:		String
    '/// Purpose:	To store default contact slot's system label
    '/// </summary>
    Private _strSystemLabel As String
    '/// <summary>
    '/// Property:	SystemLabel
    '/// Type:		String
    '/// Purpose:	To set/get default contact slot's system label
    '/// </summary>
    Public Property SystemLabel() As String
        Set(ByVal Value As String)
            _strSystemLabel = Value
        End Set
        Get
            Return _strSystemLabel
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_strDefaultContact
    '/// Type:		String
    '/// Purpose:	To store system default contact name
    '/// </summary>
    Private _strDefaultContact As String
    '/// <summary>
    '/// Property:	DefaultContact
    '/// Type:		String
    '/// Purpose:	To set/get default contact name
    '/// </summary>
    Public Property DefaultContact() As String
        Set(ByVal Value As String)
            _strDefaultContact = Value
        End Set
        Get
            Return _strDefaultContact
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_intSiteID
    '/// Type:		Integer
    '/// Purpose:	To store organisation site ID
    '/// </summary>
    Private _intSiteID As Integer
    '/// <summary>
    '/// Property:	SiteID
    '/// Type:		Integer
    '/// Purpose:	To set/get organisation site ID
    '/// </summary>
    Public Property SiteID() As Integer
        Set(ByVal Value As Integer)
            ' SetContactSlots reads two different SiteIDs. Each slot's SiteID fills the SiteID
            ' column of that slot's row. The calling object's SiteID is used to work out
            ' SysReplication for every row.
            _intSiteID = Value
        End Set
        Get
            Return _intSiteID
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_intContactSlotID
    '/// Type:		Integer
    '/// Purpose:	To store default contact slot ID
    '/// </summary>
    Private _intContactSlotID As Integer
    '/// <summary>
    '/// Property:	ContactSlotID
    '/// Type:		Integer
    '/// Purpose:	To set/get default contact slot ID
    '/// </summary>
    Public Property ContactSlotID() As Integer
        Set(ByVal Value As Integer)
            _intContactSlotID = Value
        End Set
        Get
            Return _intContactSlotID
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_intRecNum
    '/// Type:		Integer
    '/// Purpose:	To store default contact ID
    '/// </summary>
    Private _intRecNum As Integer
    '/// <summary>
    '/// Property:	RecNum
    '/// Type:		Integer
    '/// Purpose:	To set/get default contact ID
    '/// </summary>
    Public Property RecNum() As Integer
        Set(ByVal Value As Integer)
            _intRecNum = Value
        End Set
        Get
            Return _intRecNum
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_intSysReplication
    '/// Type:		Integer
    '/// Purpose:	To store organisation sites
    '/// </summary>
    Private _intSysReplication As Integer
    '/// <summary>
    '/// Property:	SysReplication
    '/// Type:		Integer
    '/// Purpose:	To set/get organisation sites
    '/// </summary>
    Public Property SysReplication() As Integer
        Set(ByVal Value As Integer)
            ' SetContactSlots never writes this stored value back. It writes 2 raised to the
            ' calling object's SiteID instead.
            _intSysReplication = Value
        End Set
        Get
            Return _intSysReplication
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnASignOff
    '/// Type:		Boolean
    '/// Purpose:	To store 'A' contact slot's sign-off checkbox status
    '/// </summary>
    Private _blnASignOff As Boolean
    '/// <summary>
    '/// Property:	ASignOff
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'A' contact slot's sign-off checkbox status
    '/// </summary>
    Public Property ASignOff() As Boolean
        Set(ByVal Value As Boolean)
            _blnASignOff = Value
        End Set
        Get
            Return _blnASignOff
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnANotification1
    '/// Type:		Boolean
    '/// Purpose:	To store 'A' contact slot's notification1 checkbox status
    '/// </summary>
    Private _blnANotification1 As Boolean
    '/// <summary>
    '/// Property:	ANotification1
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'A' contact slot's notification1 checkbox status
    '/// </summary>
    Public Property ANotification1() As Boolean
        Set(ByVal Value As Boolean)
            _blnANotification1 = Value
        End Set
        Get
            Return _blnANotification1
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnANotification2
    '/// Type:		Boolean
    '/// Purpose:	To store 'A' contact slot's notification2 checkbox status
    '/// </summary>
    Private _blnANotification2 As Boolean
    '/// <summary>
    '/// Property:	ANotification2
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'A' contact slot's notification2 checkbox status
    '/// </summary>
    Public Property ANotification2() As Boolean
        Set(ByVal Value As Boolean)
            _blnANotification2 = Value
        End Set
        Get
            Return _blnANotification2
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnBSignOff
    '/// Type:		Boolean
    '/// Purpose:	To store 'B' contact slot's sign-off checkbox status
    '/// </summary>
    Private _blnBSignOff As Boolean
    '/// <summary>
    '/// Property:	BSignOff
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'B' contact slot's sign-off checkbox status
    '/// </summary>
    Public Property BSignOff() As Boolean
        Set(ByVal Value As Boolean)
            _blnBSignOff = Value
        End Set
        Get
            Return _blnBSignOff
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnBNotification1
    '/// Type:		Boolean
    '/// Purpose:	To store 'B' contact slot's notification1 checkbox status
    '/// </summary>
    Private _blnBNotification1 As Boolean
    '/// <summary>
    '/// Property:	BNotification1
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'B' contact slot's notification1 checkbox status
    '/// </summary>
    Public Property BNotification1() As Boolean
        Set(ByVal Value As Boolean)
            _blnBNotification1 = Value
        End Set
        Get
            Return _blnBNotification1
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnBNotification2
    '/// Type:		Boolean
    '/// Purpose:	To store 'B' contact slot's notification2 checkbox status
    '/// </summary>
    Private _blnBNotification2 As Boolean
    '/// <summary>
    '/// Property:	BNotification2
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'B' contact slot's notification2 checkbox status
    '/// </summary>
    Public Property BNotification2() As Boolean
        Set(ByVal Value As Boolean)
            _blnBNotification2 = Value
        End Set
        Get
            Return _blnBNotification2
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnCSignOff
    '/// Type:		Boolean
    '/// Purpose:	To store 'C' contact slot's sign-off checkbox status
    '/// </summary>
    Private _blnCSignOff As Boolean
    '/// <summary>
    '/// Property:	CSignOff
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'C' contact slot's sign-off checkbox status
    '/// </summary>
    Public Property CSignOff() As Boolean
        Set(ByVal Value As Boolean)
            _blnCSignOff = Value
        End Set
        Get
            Return _blnCSignOff
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnCNotification1
    '/// Type:		Boolean
    '/// Purpose:	To store 'C' contact slot's notification1 checkbox status
    '/// </summary>
    Private _blnCNotification1 As Boolean
    '/// <summary>
    '/// Property:	CNotification1
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'C' contact slot's notification1 checkbox status
    '/// </summary>
    Public Property CNotification1() As Boolean
        Set(ByVal Value As Boolean)
            _blnCNotification1 = Value
        End Set
        Get
            Return _blnCNotification1
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnCNotification2
    '/// Type:		Boolean
    '/// Purpose:	To store 'C' contact slot's notification2 checkbox status
    '/// </summary>
    Private _blnCNotification2 As Boolean
    '/// <summary>
    '/// Property:	CNotification2
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'C' contact slot's notification2 checkbox status
    '/// </summary>
    Public Property CNotification2() As Boolean
        Set(ByVal Value As Boolean)
            _blnCNotification2 = Value
        End Set
        Get
            Return _blnCNotification2
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnDSignOff
    '/// Type:		Boolean
    '/// Purpose:	To store 'D' contact slot's sign-off checkbox status
    '/// </summary>
    Private _blnDSignOff As Boolean
    '/// <summary>
    '/// Property:	DSignOff
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'D' contact slot's sign-off checkbox status
    '/// </summary>
    Public Property DSignOff() As Boolean
        Set(ByVal Value As Boolean)
            _blnDSignOff = Value
        End Set
        Get
            Return _blnDSignOff
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnDNotification1
    '/// Type:		Boolean
    '/// Purpose:	To store 'D' contact slot's notification1 checkbox status
    '/// </summary>
    Private _blnDNotification1 As Boolean
    '/// <summary>
    '/// Property:	DNotification1
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'D' contact slot's notification1 checkbox status
    '/// </summary>
    Public Property DNotification1() As Boolean
        Set(ByVal Value As Boolean)
            _blnDNotification1 = Value
        End Set
        Get
            Return _blnDNotification1
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnDNotification2
    '/// Type:		Boolean
    '/// Purpose:	To store 'D' contact slot's notification2 checkbox status
    '/// </summary>
    Private _blnDNotification2 As Boolean
    '/// <summary>
    '/// Property:	DNotification2
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'D' contact slot's notification2 checkbox status
    '/// </summary>
    Public Property DNotification2() As Boolean
        Set(ByVal Value As Boolean)
            _blnDNotification2 = Value
        End Set
        Get
            Return _blnDNotification2
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnESignOff
    '/// Type:		Boolean
    '/// Purpose:	To store 'E' contact slot's sign-off checkbox status
    '/// </summary>
    Private _blnESignOff As Boolean
    '/// <summary>
    '/// Property:	ESignOff
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'E' contact slot's sign-off checkbox status
    '/// </summary>
    Public Property ESignOff() As Boolean
        Set(ByVal Value As Boolean)
            _blnESignOff = Value
        End Set
        Get
            Return _blnESignOff
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnENotification1
    '/// Type:		Boolean
    '/// Purpose:	To store 'E' contact slot's notification1 checkbox status
    '/// </summary>
    Private _blnENotification1 As Boolean
    '/// <summary>
    '/// Property:	ENotification1
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'E' contact slot's notification1 checkbox status
    '/// </summary>
    Public Property ENotification1() As Boolean
        Set(ByVal Value As Boolean)
            _blnENotification1 = Value
        End Set
        Get
            Return _blnENotification1
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_blnENotification2
    '/// Type:		Boolean
    '/// Purpose:	To store 'E' contact slot's notification2 checkbox status
    '/// </summary>
    Private _blnENotification2 As Boolean
    '/// <summary>
    '/// Property:	ENotification2
    '/// Type:		Boolean
    '/// Purpose:	To set/get 'E' contact slot's notification2 checkbox status
    '/// </summary>
    Public Property ENotification2() As Boolean
        Set(ByVal Value As Boolean)
            _blnENotification2 = Value
        End Set
        Get
            Return _blnENotification2
        End Get
    End Property

    '/// <summary>
    '/// Variable:	_colContactSlots
    '/// Type:		Collection
    '/// Purpose:	To store default contact slot's settings
    '/// </summary>
    Private _colContactSlots As Collection
    '/// <summary>
    '/// Property:	ContactSlots
    '/// Type:		Collection
    '/// Purpose:	To set/get default contact slot's settings
    '/// </summary>
    Public Property ContactSlots() As Collection
        Set(ByVal Value As Collection)
            ' A one-based Visual Basic Collection of DefaultContactSlotSettings. SetContactSlots
            ' casts every item to that type, so an item of any other type throws
            ' InvalidCastException.
            _colContactSlots = Value
        End Set
        Get
            Return _colContactSlots
        End Get
    End Property

#End Region

    '/// <summary>
    '/// Function:	SetContactSlots	
    '/// Purpose:	Saves system default contact slots
    '/// </summary>
    Public Function SetContactSlots(ByVal intRecordTypeID As Integer) As Boolean
        ' Writes each slot in ContactSlots back to the hazard or incident settings table, matching
        ' rows by ContactSlotID. ContactSlots must be set first; if it is Nothing, reading Count
        ' throws.
        Dim blnSuccess As Boolean = False
        Dim intCounter As Integer
        ' SysReplication is 2 raised to this object's SiteID. It is computed once and written to
        ' every row alike: SiteID 3 gives 8, and SiteID 0 gives 1. SiteID 31 or above gives a
        ' value beyond Integer range, and CInt throws OverflowException.
        Dim intSys As Integer
        Dim strSQL As String

        'Get sites
        intSys = CInt(2 ^ _intSiteID)

        Dim objContactSlot As DefaultContactSlotSettings
        ' Starts at 0 by default and adds up the rows affected across all the updates.
        Dim intChange As Integer

        ' Items are read by 1-based index, matching Visual Basic Collection indexing. An empty
        ' collection runs no updates, leaves the total at 0 and returns False.
        For intCounter = 1 To ContactSlots.Count
            objContactSlot = New DefaultContactSlotSettings()
            objContactSlot = CType(ContactSlots.Item(intCounter), DefaultContactSlotSettings)

            ' Only record type 1 (hazard) and 2 (incident) choose a table. Any other value leaves
            ' strSQL without an UPDATE prefix, so the text sent to SQL Server is not a valid
            ' statement and execution throws.
            Select Case intRecordTypeID
                Case 1
                    strSQL = "UPDATE tbl_HazardContactSettings SET "
                Case 2
                    strSQL = "UPDATE tbl_IncidentContactSettings SET "
            End Select

            ' The integer and flag values are placed straight into the statement text, with
            ' DBBoolean turning each flag into the literal 1 or 0. Only SystemLabel travels as a
            ' parameter.
            strSQL = strSQL & "SiteID = " & objContactSlot.SiteID.ToString() & ", " & _
                                "SystemLabel = @SystemLabel, " & _
                                "RecNum = " & objContactSlot.RecNum.ToString() & ", " & _
                                "ASignOff = " & DBBoolean(objContactSlot.ASignOff) & ", " & _
                                "ANotification1 = " & DBBoolean(objContactSlot.ANotification1) & ", " & _
                                "ANotification2 = " & DBBoolean(objContactSlot.ANotification2) & ", " & _
                                "BSignOff = " & DBBoolean(objContactSlot.BSignOff) & ", " & _
                                "BNotification1 = " & DBBoolean(objContactSlot.BNotification1) & ", " & _
                                "BNotification2 = " & DBBoolean(objContactSlot.BNotification2) & ", " & _
                                "CSignOff = " & DBBoolean(objContactSlot.CSignOff) & ", " & _
                                "CNotification1 = " & DBBoolean(objContactSlot.CNotification1) & ", " & _
                                "CNotification2 = " & DBBoolean(objContactSlot.CNotification2) & ", " & _
                                "DSignOff = " & DBBoolean(objContactSlot.DSignOff) & ", " & _
                                "DNotification1 = " & DBBoolean(objContactSlot.DNotification1) & ", " & _
                                "DNotification2 = " & DBBoolean(objContactSlot.DNotification2) & ", " & _
                                "ESignOff = " & DBBoolean(objContactSlot.ESignOff) & ", " & _
                                "ENotification1 = " & DBBoolean(objContactSlot.ENotification1) & ", " & _
                                "ENotification2 = " & DBBoolean(objContactSlot.ENotification2) & ", " & _
                                "SysReplication = " & intSys.ToString()

            strSQL = strSQL & " WHERE ContactSlotID = " & objContactSlot.ContactSlotID.ToString()
            ' Appending an empty string turns a Nothing label into an empty string, so the
            ' parameter always carries a string value.
            intChange = intChange + SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, _
                New SqlClient.SqlParameter("@SystemLabel", objContactSlot.SystemLabel & ""))
            objContactSlot = Nothing
        Next

        ' Success means the updates together affected exactly ten rows, for example ten slots that
        ' each match one row. Nine or eleven rows, or a slot whose ContactSlotID matches nothing,
        ' returns False. The updates already made stay in place either way.
        If intChange = 10 Then
            blnSuccess = True
        End If

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Reads every slot row for the given record type into a new ContactSlots collection, ordered
    ''' by ContactSlotID. Returns True when at least one row was read.
    ''' </summary>
    Public Function GetContactSlots(ByVal intRecordTypeID As Integer) As Boolean
        Dim blnSuccess As Boolean
        Dim colSlots As New Collection()
        Dim rdrInfo As SqlClient.SqlDataReader
        Dim strSQL As String

        blnSuccess = False

        ' Record types other than 1 and 2 leave strSQL as Nothing, which Visual Basic treats as
        ' equal to "". In that case no query runs, False is returned and ContactSlots keeps its
        ' earlier value.
        Select Case intRecordTypeID
            Case 1
                ' DefaultContact joins first name and surname from tbl_Contacts. When no contact
                ' matches RecNum, or either name part is NULL under SQL Server's default null
                ' concatenation, the value is NULL and is read as an empty string.
                strSQL = "SELECT tbl_HazardContactSettings.ContactSlotID, " & _
                    "tbl_HazardContactSettings.SiteID, " & _
                    "tbl_HazardContactSettings.SystemLabel, " & _
                    "tbl_HazardContactSettings.RecNum, " & _
                    "tbl_HazardContactSettings.ASignOff, " & _
                    "tbl_HazardContactSettings.ANotification1, " & _
                    "tbl_HazardContactSettings.ANotification2, " & _
                    "tbl_HazardContactSettings.BSignOff, " & _
                    "tbl_HazardContactSettings.BNotification1, " & _
                    "tbl_HazardContactSettings.BNotification2, " & _
                    "tbl_HazardContactSettings.CSignOff, " & _
                    "tbl_HazardContactSettings.CNotification1, " & _
                    "tbl_HazardContactSettings.CNotification2, " & _
                    "tbl_HazardContactSettings.DSignOff, " & _
                    "tbl_HazardContactSettings.DNotification1, " & _
                    "tbl_HazardContactSettings.DNotification2, " & _
                    "tbl_HazardContactSettings.ESignOff, " & _
                    "tbl_HazardContactSettings.ENotification1, " & _
                    "tbl_HazardContactSettings.ENotification2, " & _
                    "tbl_HazardContactSettings.SysReplication, " & _
                    "(select FirstName + ' ' + Surname from tbl_Contacts where RecNum = tbl_HazardContactSettings.RecNum) AS DefaultContact " & _
                    "FROM tbl_HazardContactSettings ORDER BY ContactSlotID"
            Case 2
                strSQL = "SELECT tbl_IncidentContactSettings.ContactSlotID, " & _
                    "tbl_IncidentContactSettings.SiteID, " & _
                    "tbl_IncidentContactSettings.SystemLabel, " & _
                    "tbl_IncidentContactSettings.RecNum, " & _
                    "tbl_IncidentContactSettings.ASignOff, " & _
                    "tbl_IncidentContactSettings.ANotification1, " & _
                    "tbl_IncidentContactSettings.ANotification2, " & _
                    "tbl_IncidentContactSettings.BSignOff, " & _
                    "tbl_IncidentContactSettings.BNotification1, " & _
                    "tbl_IncidentContactSettings.BNotification2, " & _
                    "tbl_IncidentContactSettings.CSignOff, " & _
                    "tbl_IncidentContactSettings.CNotification1, " & _
                    "tbl_IncidentContactSettings.CNotification2, " & _
                    "tbl_IncidentContactSettings.DSignOff, " & _
                    "tbl_IncidentContactSettings.DNotification1, " & _
                    "tbl_IncidentContactSettings.DNotification2, " & _
                    "tbl_IncidentContactSettings.ESignOff, " & _
                    "tbl_IncidentContactSettings.ENotification1, " & _
                    "tbl_IncidentContactSettings.ENotification2, " & _
                    "tbl_IncidentContactSettings.SysReplication, " & _
                    "(select FirstName + ' ' + Surname from tbl_Contacts where RecNum = tbl_IncidentContactSettings.RecNum) AS DefaultContact " & _
                    "FROM tbl_IncidentContactSettings ORDER BY ContactSlotID"
        End Select

        If strSQL <> "" Then
            rdrInfo = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            ' This object's own fields serve as scratch space for each row. After the loop they
            ' hold the last row's values, not the first row's.
            While rdrInfo.Read
                blnSuccess = True

                ' Every NULL column maps to 0, an empty string or False, so each slot object is
                ' fully populated whatever the row holds.
                If Not IsDBNull(rdrInfo("ContactSlotID")) Then
                    _intContactSlotID = CInt(rdrInfo("ContactSlotID"))
                Else
                    _intContactSlotID = 0
                End If
                If Not IsDBNull(rdrInfo("SiteID")) Then
                    _intSiteID = CInt(rdrInfo("SiteID"))
                Else
                    _intSiteID = 0
                End If
                If Not IsDBNull(rdrInfo("SystemLabel")) Then
                    _strSystemLabel = CStr(rdrInfo("SystemLabel"))
                Else
                    _strSystemLabel = ""
                End If
                If Not IsDBNull(rdrInfo("DefaultContact")) Then
                    _strDefaultContact = CStr(rdrInfo("DefaultContact"))
                Else
                    _strDefaultContact = ""
                End If
                If Not IsDBNull(rdrInfo("RecNum")) Then
                    _intRecNum = CInt(rdrInfo("RecNum"))
                Else
                    _intRecNum = 0
                End If
                If Not IsDBNull(rdrInfo("ASignOff")) Then
                    _blnASignOff = CBool(rdrInfo("ASignOff"))
                Else
                    _blnASignOff = False
                End If
                If Not IsDBNull(rdrInfo("ANotification1")) Then
                    _blnANotification1 = CBool(rdrInfo("ANotification1"))
                Else
                    _blnANotification1 = False
                End If
                If Not IsDBNull(rdrInfo("ANotification2")) Then
                    _blnANotification2 = CBool(rdrInfo("ANotification2"))
                Else
                    _blnANotification2 = False
                End If
                If Not IsDBNull(rdrInfo("BSignOff")) Then
                    _blnBSignOff = CBool(rdrInfo("BSignOff"))
                Else
                    _blnBSignOff = False
                End If
                If Not IsDBNull(rdrInfo("BNotification1")) Then
                    _blnBNotification1 = CBool(rdrInfo("BNotification1"))
                Else
                    _blnBNotification1 = False
                End If
                If Not IsDBNull(rdrInfo("BNotification2")) Then
                    _blnBNotification2 = CBool(rdrInfo("BNotification2"))
                Else
                    _blnBNotification2 = False
                End If
                If Not IsDBNull(rdrInfo("CSignOff")) Then
                    _blnCSignOff = CBool(rdrInfo("CSignOff"))
                Else
                    _blnCSignOff = False
                End If
                If Not IsDBNull(rdrInfo("CNotification1")) Then
                    _blnCNotification1 = CBool(rdrInfo("CNotification1"))
                Else
                    _blnCNotification1 = False
                End If
                If Not IsDBNull(rdrInfo("CNotification2")) Then
                    _blnCNotification2 = CBool(rdrInfo("CNotification2"))
                Else
                    _blnCNotification2 = False
                End If
                If Not IsDBNull(rdrInfo("DSignOff")) Then
                    _blnDSignOff = CBool(rdrInfo("DSignOff"))
                Else
                    _blnDSignOff = False
                End If
                If Not IsDBNull(rdrInfo("DNotification1")) Then
                    _blnDNotification1 = CBool(rdrInfo("DNotification1"))
                Else
                    _blnDNotification1 = False
                End If
                If Not IsDBNull(rdrInfo("DNotification2")) Then
                    _blnDNotification2 = CBool(rdrInfo("DNotification2"))
                Else
                    _blnDNotification2 = False
                End If
                If Not IsDBNull(rdrInfo("ESignOff")) Then
                    _blnESignOff = CBool(rdrInfo("ESignOff"))
                Else
                    _blnESignOff = False
                End If
                If Not IsDBNull(rdrInfo("ENotification1")) Then
                    _blnENotification1 = CBool(rdrInfo("ENotification1"))
                Else
                    _blnENotification1 = False
                End If
                If Not IsDBNull(rdrInfo("ENotification2")) Then
                    _blnENotification2 = CBool(rdrInfo("ENotification2"))
                Else
                    _blnENotification2 = False
                End If
                If Not IsDBNull(rdrInfo("SysReplication")) Then
                    _intSysReplication = CInt(rdrInfo("SysReplication"))
                Else
                    _intSysReplication = 0
                End If

                ' A new object is needed per row. Adding this instance instead would put the same
                ' reference in the collection repeatedly, and every entry would show the last row.
                Dim objSlot As New DefaultContactSlotSettings()
                objSlot.ContactSlotID = _intContactSlotID
                objSlot.SiteID = _intSiteID
                objSlot.RecNum = _intRecNum
                objSlot.SysReplication = _intSysReplication
                objSlot.SystemLabel = _strSystemLabel
                objSlot.DefaultContact = _strDefaultContact
                objSlot.ASignOff = _blnASignOff
                objSlot.ANotification1 = _blnANotification1
                objSlot.ANotification2 = _blnANotification2
                objSlot.BSignOff = _blnBSignOff
                objSlot.BNotification1 = _blnBNotification1
                objSlot.BNotification2 = _blnBNotification2
                objSlot.CSignOff = _blnCSignOff
                objSlot.CNotification1 = _blnCNotification1
                objSlot.CNotification2 = _blnCNotification2
                objSlot.DSignOff = _blnDSignOff
                objSlot.DNotification1 = _blnDNotification1
                objSlot.DNotification2 = _blnDNotification2
                objSlot.ESignOff = _blnESignOff
                objSlot.ENotification1 = _blnENotification1
                objSlot.ENotification2 = _blnENotification2
                colSlots.Add(objSlot)
            End While

            ' An empty table still replaces ContactSlots with an empty collection, while the
            ' method returns False.
            ContactSlots = colSlots
            rdrInfo.Close()
            rdrInfo = Nothing
        End If

        Return blnSuccess
    End Function

    '/// <summary>
    '/// Function:	DBBoolean
    '/// Type:		String
    '/// Purpose:	Converts Visual Basic boolean value to SQL database boolean value.
    '/// </summary>
    Public Shared Function DBBoolean(ByVal blnIn As Boolean) As String
        ' Produces the text "1" or "0" for embedding directly in SQL statement text, not a
        ' parameter value.
        Dim blnResult As String

        If blnIn = True Then
            blnResult = "1"
        Else
            blnResult = "0"
        End If

        Return blnResult
    End Function

End Class
