' Loads and saves one record type's settings: display names, addresses, notification subject and
' message text, alert thresholds and colours, and working hours. These are spread over
' tbl_RecordTypes and tbl_VisualAlerts, with per-priority due-date rows in tbl_RecordTypeDueDates
' handled by the nested DueDateSettings class. All SQL is built as text and run through SqlHelper
' with a connection string kept in a shared field, so setting ConnectionString on any instance
' changes it for every instance and for DueDateSettings. DueDateSettings has no record type of its
' own; it reads the shared _intDueDateRecordTypeID, which the RecordTypeID setter and both load
' and save assign before due dates are touched. A usual round trip sets ConnectionString and
' RecordTypeID, calls GetRecordTypeDetails, edits properties, then calls SetRecordTypeDetails,
' which inserts or updates depending on whether a row with that ID already exists.
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks.Data.SqlHelper

Public Class RecordTypeDetails

	#Region " Properties "
	
	''' <summary>
	''' Shared by all instances and by DueDateSettings, so whichever instance last set
	''' ConnectionString decides the database every query in this class goes to.
	''' </summary>
	Private Shared _strConnectionString As String
	''' <summary>
	''' Per instance. The nested DueDateSettings reads and writes rows under the shared
	''' _intDueDateRecordTypeID, which is set from this value before any due-date load or save.
	''' </summary>
	Private _intRecordTypeID As Integer
	''' <summary>
	''' Shared rather than per instance: with two RecordTypeDetails objects alive, whichever one
	''' last set RecordTypeID or ran a load or save decides which record type every DueDateSettings
	''' object reads and writes.
	''' </summary>
	Private Shared _intDueDateRecordTypeID As Integer
	Private _strRecordType As String
	Private _strRecordDescription As String
	Private _strPrimaryDisplayName As String
	Private _strPrimaryAddress As String
	Private _strSecondaryDisplayName As String
	Private _strSecondaryAddress As String
	''' <summary>
	''' Filled from a nullable column; a database NULL becomes 0, so 0 here cannot be told apart
	''' from a missing value.
	''' </summary>
	Private _intPriorityStart As Integer
	Private _blnStatus As Boolean
	Private _blnOpenConfirmationOnAutoLog As Boolean
	Private _blnOnlyWeekDays As Boolean
	Private _strSignature As String
	Private _strNewSubject As String
	Private _strNewMessage As String
	Private _strClosedSubject As String
	Private _strClosedMessage As String
	Private _strSignOffSubject As String
	Private _strSignOffMessage As String
	Private _strRWSubject As String
	Private _strRWMessage As String
	Private _strRIWSubject As String
	Private _strRIWMessage As String
	Private _strDDSubject As String
	Private _strDDMessage As String
	''' <summary>
	''' Written back as a bare number in both the insert and the update, and read as 0 when the
	''' column is NULL.
	''' </summary>
	Private _intDDAlert As Integer
	Private _strRIAASubject As String
	Private _strRIAAMessage As String
	Private _strESubject As String
	Private _strEMessage As String
	Private _strANSubject As String
	Private _strANMessage As String
	Private _strAENSubject As String
	Private _strAENMessage As String
	''' <summary>
	''' The five colours and the five Alert integers below come from tbl_VisualAlerts, not
	''' tbl_RecordTypes, and are saved there in a separate statement.
	''' </summary>
	Private _strAlert1Colour As String
	Private _strAlert2Colour As String
	Private _strAlert3Colour As String
	Private _strAlert4Colour As String
	Private _strAlert5Colour As String
	Private _intAlert1 As Integer
	Private _intAlert2 As Integer
	Private _intAlert3 As Integer
	Private _intAlert4 As Integer
	Private _intAlert5 As Integer
	''' <summary>
	''' Start and end times are held as separate hour and minute integers, each read as 0 when NULL,
	''' so a fully NULL row reads as 00:00 to 00:00.
	''' </summary>
	Private _intStartHour As Integer
	Private _intStartMin As Integer
	Private _intEndHour As Integer
	Private _intEndMin As Integer
	''' <summary>
	''' Holds DueDateSettings objects in a 1-based Collection; it stays Nothing until
	''' GetRecordTypeDetails finds a row or a caller assigns it.
	''' </summary>
	Private _colDueDates As Collection
	
	''' <summary>
	''' Setting this also moves the shared due-date record type ID, so any DueDateSettings object
	''' saved or loaded afterwards works on this ID.
	''' </summary>
	Public Property RecordTypeID() As Integer
		Get
			Return _intRecordTypeID
		End Get
		Set
			_intRecordTypeID = Value
			_intDueDateRecordTypeID = Value
		End Set
	End Property
	
	''' <summary>
	''' An instance property over a shared field: the getter can return a value set through a
	''' different instance.
	''' </summary>
	Public Property ConnectionString() As String
		Get
			Return _strConnectionString
		End Get
		Set
			_strConnectionString = Value
		End Set
	End Property
	
	Public Property RecordType() As String
		Get
			Return _strRecordType
		End Get
		Set
			_strRecordType = Value
		End Set
	End Property
	
	Public Property RecordDescription() As String
		Get
			Return _strRecordDescription
		End Get
		Set
			_strRecordDescription = Value
		End Set
	End Property
	
	Public Property PrimaryDisplayName() As String
		Get
			Return _strPrimaryDisplayName
		End Get
		Set
			_strPrimaryDisplayName = Value
		End Set
	End Property
	
	Public Property PrimaryAddress() As String
		Get
			Return _strPrimaryAddress
		End Get
		Set
			_strPrimaryAddress = Value
		End Set
	End Property
	
	Public Property SecondaryDisplayName() As String
		Get
			Return _strSecondaryDisplayName
		End Get
		Set
			_strSecondaryDisplayName = Value
		End Set
	End Property
	
	Public Property SecondaryAddress() As String
		Get
			Return _strSecondaryAddress
		End Get
		Set
			_strSecondaryAddress = Value
		End Set
	End Property
	
	Public Property Signature() As String
		Get
			Return _strSignature
		End Get
		Set
			_strSignature = Value
		End Set
	End Property
	
	Public Property Alert1Colour() As String
		Get
			Return _strAlert1Colour
		End Get
		Set
			_strAlert1Colour = Value
		End Set
	End Property
	
	Public Property Alert2Colour() As String
		Get
			Return _strAlert2Colour
		End Get
		Set
			_strAlert2Colour = Value
		End Set
	End Property
	
	Public Property Alert3Colour() As String
		Get
			Return _strAlert3Colour
		End Get
		Set
			_strAlert3Colour = Value
		End Set
	End Property
	
	Public Property Alert4Colour() As String
		Get
			Return _strAlert4Colour
		End Get
		Set
			_strAlert4Colour = Value
		End Set
	End Property
	
	Public Property Alert5Colour() As String
		Get
			Return _strAlert5Colour
		End Get
		Set
			_strAlert5Colour = Value
		End Set
	End Property
	
	Public Property PriorityStart() As Integer
		Get
			Return _intPriorityStart
		End Get
		Set
			_intPriorityStart = Value
		End Set
	End Property
	
	Public Property Alert1() As Integer
		Get
			Return _intAlert1
		End Get
		Set
			_intAlert1 = Value
		End Set
	End Property
	
	Public Property Alert2() As Integer
		Get
			Return _intAlert2
		End Get
		Set
			_intAlert2 = Value
		End Set
	End Property
	
	Public Property Alert3() As Integer
		Get
			Return _intAlert3
		End Get
		Set
			_intAlert3 = Value
		End Set
	End Property
	
	Public Property Alert4() As Integer
		Get
			Return _intAlert4
		End Get
		Set
			_intAlert4 = Value
		End Set
	End Property
	
	Public Property Alert5() As Integer
		Get
			Return _intAlert5
		End Get
		Set
			_intAlert5 = Value
		End Set
	End Property
	
	Public Property Status() As Boolean
		Get
			Return _blnStatus
		End Get
		Set
			_blnStatus = Value
		End Set
	End Property
	
	Public Property OpenConfirmationOnAutoLog() As Boolean
		Get
			Return _blnOpenConfirmationOnAutoLog
		End Get
		Set
			_blnOpenConfirmationOnAutoLog = Value
		End Set
	End Property
	
	Public Property NewSubject() As String
		Get
			Return _strNewSubject
		End Get
		Set
			_strNewSubject = Value
		End Set
	End Property
	
	Public Property NewMessage() As String
		Get
			Return _strNewMessage
		End Get
		Set
			_strNewMessage = Value
		End Set
	End Property
	
	Public Property ClosedSubject() As String
		Get
			Return _strClosedSubject
		End Get
		Set
			_strClosedSubject = Value
		End Set
	End Property
	
	Public Property ClosedMessage() As String
		Get
			Return _strClosedMessage
		End Get
		Set
			_strClosedMessage = Value
		End Set
	End Property
	
	Public Property SignOffSubject() As String
		Get
			Return _strSignOffSubject
		End Get
		Set
			_strSignOffSubject = Value
		End Set
	End Property
	
	Public Property SignOffMessage() As String
		Get
			Return _strSignOffMessage
		End Get
		Set
			_strSignOffMessage = Value
		End Set
	End Property
	
	Public Property RWSubject() As String
		Get
			Return _strRWSubject
		End Get
		Set
			_strRWSubject = Value
		End Set
	End Property
	
	Public Property RWMessage() As String
		Get
			Return _strRWMessage
		End Get
		Set
			_strRWMessage = Value
		End Set
	End Property
	
	Public Property RIWSubject() As String
		Get
			Return _strRIWSubject
		End Get
		Set
			_strRIWSubject = Value
		End Set
	End Property
	
	Public Property RIWMessage() As String
		Get
			Return _strRIWMessage
		End Get
		Set
			_strRIWMessage = Value
		End Set
	End Property
	
	Public Property DDSubject() As String
		Get
			Return _strDDSubject
		End Get
		Set
			_strDDSubject = Value
		End Set
	End Property
	
	Public Property DDMessage() As String
		Get
			Return _strDDMessage
		End Get
		Set
			_strDDMessage = Value
		End Set
	End Property
	
	Public Property DDAlert() As Integer
		Get
			Return _intDDAlert
		End Get
		Set
			_intDDAlert = Value
		End Set
	End Property
	
	Public Property RIAASubject() As String
		Get
			Return _strRIAASubject
		End Get
		Set
			_strRIAASubject = Value
		End Set
	End Property
	
	Public Property RIAAMessage() As String
		Get
			Return _strRIAAMessage
		End Get
		Set
			_strRIAAMessage = Value
		End Set
	End Property
	
	Public Property ESubject() As String
		Get
			Return _strESubject
		End Get
		Set
			_strESubject = Value
		End Set
	End Property
	
	Public Property EMessage() As String
		Get
			Return _strEMessage
		End Get
		Set
			_strEMessage = Value
		End Set
	End Property
	
	Public Property ANSubject() As String
		Get
			Return _strANSubject
		End Get
		Set
			_strANSubject = Value
		End Set
	End Property
	
	Public Property ANMessage() As String
		Get
			Return _strANMessage
		End Get
		Set
			_strANMessage = Value
		End Set
	End Property
	
	Public Property AENSubject() As String
		Get
			Return _strAENSubject
		End Get
		Set
			_strAENSubject = Value
		End Set
	End Property
	
	Public Property AENMessage() As String
		Get
			Return _strAENMessage
		End Get
		Set
			_strAENMessage = Value
		End Set
	End Property
	
	Public Property StartHour() As Integer
		Get
			Return _intStartHour
		End Get
		Set
			_intStartHour = Value
		End Set
	End Property
	
	Public Property StartMin() As Integer
		Get
			Return _intStartMin
		End Get
		Set
			_intStartMin = Value
		End Set
	End Property
	
	Public Property EndHour() As Integer
		Get
			Return _intEndHour
		End Get
		Set
			_intEndHour = Value
		End Set
	End Property
	
	Public Property EndMin() As Integer
		Get
			Return _intEndMin
		End Get
		Set
			_intEndMin = Value
		End Set
	End Property
	
	Public Property OnlyWeekdays() As Boolean
		Get
			Return _blnOnlyWeekDays
		End Get
		Set
			_blnOnlyWeekDays = Value
		End Set
	End Property
	
	''' <summary>
	''' Returns the stored Collection reference itself, so items a caller adds or removes are the
	''' ones SetRecordTypeDetails saves.
	''' </summary>
	Public Property DueDates() As Collection
		Get
			Return _colDueDates
		End Get
		Set
			_colDueDates = Value
		End Set
	End Property
	
	#End Region

	#Region " Methods "
	
	''' <summary>
	''' Loads the record type named by this instance's RecordTypeID. Returns True only if its row exists,
	''' and on False leaves all fields unchanged.
	''' </summary>
	Public Function GetRecordTypeDetails() As Boolean
		Dim blnRTID As Boolean = False
		Dim intCount As Integer
		Dim drView As SqlClient.SqlDataReader
		Dim strSQLQuery As String
		Dim intPriorityID As Integer

		' Each visual-alert value comes from its own scalar subquery, so when tbl_VisualAlerts has
		' no row for this ID the main row is still returned and those ten columns are NULL. The ID
		' is appended as a plain number.
		strSQLQuery = "SELECT RecordTypeID, RecordType, RecordDescription, PrimaryDisplayName, PrimaryAddress, SecondaryDisplayName, SecondaryAddress, PriorityStart, Status, OpenConfirmationOnAutoLog, Signature, RecordWSubject, RecordWMessage, RecordItemWSubject, RecordItemWMessage, DDSubject, DDMessage, DDAlert, RecordItemAASubject, RecordItemAAMessage, ANSubject, ANMessage, AENSubject, AENMessage, NewNotificationSubject, NewNotificationMessage, ClosedNotificationSubject, ClosedNotificationMessage, SignOffNotificationSubject, SignOffNotificationMessage, StartHour, StartMin, EndHour, EndMin, OnlyWeekdays, (select Alert1 from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert1, (select Alert2 from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert2, (select Alert3 from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert3, (select Alert4 from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert4, (select Alert5 from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert5, (select Alert1Colour from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert1Colour, (select Alert2Colour from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert2Colour, (select Alert3Colour from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert3Colour, (select Alert4Colour from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert4Colour, (select Alert5Colour from tbl_VisualAlerts where RecordTypeID = tbl_RecordTypes.RecordTypeID) AS Alert5Colour FROM tbl_RecordTypes WHERE RecordTypeID = " & _intRecordTypeID.ToString

		' This reader stays open until after the due-date loop below, so the ten due-date queries
		' each run while it is still open.
		drView = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLQuery)
		intCount = 0
		' Only the first row is read; the method makes no check for a second row.
		If drView.Read Then
			blnRTID = True
			intCount += 1

			' Concatenating with "" turns a DBNull into an empty string in VB, so string fields
			' never end up holding DBNull after a load.
			_strRecordType = "" & drView("RecordType")
			_strRecordDescription = "" & drView("RecordDescription")
			_strPrimaryDisplayName = "" & drView("PrimaryDisplayName")
			_strPrimaryAddress = "" & drView("PrimaryAddress")
			_strSecondaryDisplayName = "" & drView("SecondaryDisplayName")
			_strSecondaryAddress = "" & drView("SecondaryAddress")

			' Numeric and Boolean columns need an IsDBNull test because CType on DBNull throws;
			' NULL maps to 0 or False.
			If Not IsDBNull(drView("PriorityStart")) Then
				_intPriorityStart = CType(drView("PriorityStart"), Integer)
			Else
				_intPriorityStart = 0
			End If

			If Not IsDBNull(drView("Status")) Then
				_blnStatus = CType(drView("Status"), Boolean)
			Else
				_blnStatus = False
			End If

			If Not IsDBNull(drView("OpenConfirmationOnAutoLog")) Then
				_blnOpenConfirmationOnAutoLog = CType(drView("OpenConfirmationOnAutoLog"), Boolean)
			Else
				_blnOpenConfirmationOnAutoLog = False
			End If

			_strSignature = "" & drView("Signature")
			_strRWSubject = "" & drView("RecordWSubject")
			_strRWMessage = "" & drView("RecordWMessage")
			_strRIWSubject = "" & drView("RecordItemWSubject")
			_strRIWMessage = "" & drView("RecordItemWMessage")
			_strDDSubject = "" & drView("DDSubject")
			_strDDMessage = "" & drView("DDMessage")

			If Not IsDBNull(drView("DDAlert")) Then
				_intDDAlert = CType(drView("DDAlert"), Integer)
			Else
				_intDDAlert = 0
			End If

			_strRIAASubject = "" & drView("RecordItemAASubject")
			_strRIAAMessage = "" & drView("RecordItemAAMessage")
			_strANSubject = "" & drView("ANSubject")
			_strANMessage = "" & drView("ANMessage")
			_strAENSubject = "" & drView("AENSubject")
			_strAENMessage = "" & drView("AENMessage")
			_strNewSubject = "" & drView("NewNotificationSubject")
			_strNewMessage = "" & drView("NewNotificationMessage")
			_strClosedSubject = "" & drView("ClosedNotificationSubject")
			_strClosedMessage = "" & drView("ClosedNotificationMessage")
			_strSignOffSubject = "" & drView("SignOffNotificationSubject")
			_strSignOffMessage = "" & drView("SignOffNotificationMessage")

			If Not IsDBNull(drView("StartHour")) Then
				_intStartHour = CType(drView("StartHour"), Integer)
			Else
				_intStartHour = 0
			End If

			If Not IsDBNull(drView("StartMin")) Then
				_intStartMin = CType(drView("StartMin"), Integer)
			Else
				_intStartMin = 0
			End If

			If Not IsDBNull(drView("EndHour")) Then
				_intEndHour = CType(drView("EndHour"), Integer)
			Else
				_intEndHour = 0
			End If

			If Not IsDBNull(drView("EndMin")) Then
				_intEndMin = CType(drView("EndMin"), Integer)
			Else
				_intEndMin = 0
			End If

			' This column has no Else branch, so a NULL OnlyWeekdays leaves the field at whatever
			' value it held before the call.
			If Not IsDBNull(drView("OnlyWeekdays")) Then
				_blnOnlyWeekDays = CType(drView("OnlyWeekdays"), Boolean)
			End If

			' These columns come from the subqueries above, so they are NULL, and become 0,
			' whenever no tbl_VisualAlerts row exists for the ID.
			If Not IsDBNull(drView("Alert1")) Then
				_intAlert1 = CType(drView("Alert1"), Integer)
			Else
				_intAlert1 = 0
			End If

			If Not IsDBNull(drView("Alert2")) Then
				_intAlert2 = CType(drView("Alert2"), Integer)
			Else
				_intAlert2 = 0
			End If

			If Not IsDBNull(drView("Alert3")) Then
				_intAlert3 = CType(drView("Alert3"), Integer)
			Else
				_intAlert3 = 0
			End If

			If Not IsDBNull(drView("Alert4")) Then
				_intAlert4 = CType(drView("Alert4"), Integer)
			Else
				_intAlert4 = 0
			End If

			If Not IsDBNull(drView("Alert5")) Then
				_intAlert5 = CType(drView("Alert5"), Integer)
			Else
				_intAlert5 = 0
			End If

			' A missing visual-alerts row makes every colour an empty string.
			_strAlert1Colour = "" & drView("Alert1Colour")
			_strAlert2Colour = "" & drView("Alert2Colour")
			_strAlert3Colour = "" & drView("Alert3Colour")
			_strAlert4Colour = "" & drView("Alert4Colour")
			_strAlert5Colour = "" & drView("Alert5Colour")
		End If

		' Due dates are loaded only when the record type row was found, so after a miss DueDates
		' keeps its previous contents.
		If blnRTID Then
			' Must come before the loop, because GetDueDateSetting filters on this shared value
			' rather than on anything held by the DueDateSettings object.
			_intDueDateRecordTypeID = _intRecordTypeID
			Dim colDueDates As New Collection
			' Priorities 1 to 10 are queried one by one and missing ones are skipped, so
			' collection positions need not match PriorityID. For example, rows for priorities 1,
			' 2 and 5 give Count 3, with priority 5 at index 3.
			For intPriorityID = 1 To 10
				Dim objDueDates As New DueDateSettings
				objDueDates.PriorityID = intPriorityID
				If objDueDates.GetDueDateSetting Then
					colDueDates.Add(objDueDates)
				End If
			Next
			' Replaces the whole collection rather than merging, so due dates from an earlier load
			' or caller edits are dropped.
			DueDates = colDueDates
			colDueDates = Nothing
		End If

		' Closing here releases the reader opened above for both the found and not-found cases.
		drView.Close()
		drView = Nothing

		Return blnRTID
	End Function

	''' <summary>
	''' Saves this instance's settings and returns the record type ID: the new identity after an
	''' insert, the existing ID after an update, or -1 when the counted statements affected no rows.
	''' </summary>
	Public Function SetRecordTypeDetails() As Integer
		Dim blnAdd As Boolean = False

		Dim intRows As Integer
		Dim intCount As Integer
		Dim drView As SqlClient.SqlDataReader

		' Defaults to insert; the count query below switches to update when a row with this ID
		' exists.
		blnAdd = True

		Dim strSQLQuery As String

		' Any ID with no matching row leads to an insert. That includes the default 0 of a fresh
		' instance when no row has ID 0.
		strSQLQuery = "SELECT COUNT(RecordTypeID) AS NumRec FROM tbl_RecordTypes WHERE RecordTypeID = " & _intRecordTypeID.ToString

		drView = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLQuery)
		intCount = 0
		If drView.Read Then
			' COUNT always returns one row, so this read succeeds whenever the query runs.
			intCount = CType(drView("NumRec"), Integer)
		End If

		If intCount <> 0 Then
			blnAdd = False
		End If

		drView.Close()
		drView = Nothing

		If blnAdd Then
			Dim strSQLQueryValues As String
			Dim strSQLQueryFields As String

			' RecordTypeID is not in the column list, so the database assigns it; SiteExclusion is
			' always written as 0.
			strSQLQueryFields = "(RecordType, RecordDescription, PrimaryDisplayName, PrimaryAddress, SecondaryDisplayName, SecondaryAddress, Signature, PriorityStart, Status, OpenConfirmationOnAutoLog, NewNotificationSubject, NewNotificationMessage, ClosedNotificationSubject, ClosedNotificationMessage, SignOffNotificationSubject, SignOffNotificationMessage, RecordWSubject, RecordWMessage, RecordItemWSubject, RecordItemWMessage, DDSubject, DDMessage, DDAlert, RecordItemAASubject, RecordItemAAMessage, ANSubject, ANMessage, AENSubject, AENMessage, StartHour, StartMin, EndHour, EndMin, OnlyWeekdays, SiteExclusion)"

			' Text values are wrapped in single quotes with embedded quotes doubled, integers are
			' appended with ToString, and Booleans become 1 or 0 through DBBoolean. The order must
			' match the column list above item by item.
			strSQLQueryValues = "('" & Replace(_strRecordType, "'", "''") & "', '" & Replace(_strRecordDescription, "'", "''") & "', '" & Replace(_strPrimaryDisplayName, "'", "''") & "', '" & Replace(_strPrimaryAddress, "'", "''") & "', '" & Replace(_strSecondaryDisplayName, "'", "''") & "', '" & Replace(_strSecondaryAddress, "'", "''") & "', '" & Replace(_strSignature, "'", "''") & "', " & _intPriorityStart.ToString & ", " & DBBoolean(_blnStatus) & ", " & DBBoolean(_blnOpenConfirmationOnAutoLog) & ", '" & Replace(_strNewSubject, "'", "''") & "', '" & Replace(_strNewMessage, "'", "''") & "', '" & Replace(_strClosedSubject, "'", "''") & "', '" & Replace(_strClosedMessage, "'", "''") & "', '" & Replace(_strSignOffSubject, "'", "''") & "', '" & Replace(_strSignOffMessage, "'", "''") & "', '" & Replace(_strRWSubject, "'", "''") & "', '" & Replace(_strRWMessage, "'", "''") & "', '" & Replace(_strRIWSubject, "'", "''") & "', '" & Replace(_strRIWMessage, "'", "''") & "', '" & Replace(_strDDSubject, "'", "''") & "', '" & Replace(_strDDMessage, "'", "''") & "', " & _intDDAlert.ToString & ", '" & Replace(_strRIAASubject, "'", "''") & "', '" & Replace(_strRIAAMessage, "'", "''") & "', '" & Replace(_strANSubject, "'", "''") & "', '" & Replace(_strANMessage, "'", "''") & "', '" & Replace(_strAENSubject, "'", "''") & "', '" & Replace(_strAENMessage, "'", "''") & "', " & _intStartHour.ToString & ", " & _intStartMin.ToString & ", " & _intEndHour.ToString & ", " & _intEndMin.ToString & ", " & DBBoolean(_blnOnlyWeekDays) & ", " & "0" & ")"
			strSQLQuery = "INSERT INTO tbl_RecordTypes " & strSQLQueryFields & " VALUES " & strSQLQueryValues

			' A second statement in the same batch returns the new row's ID through @@IDENTITY, so
			' one round trip both inserts and reports the assigned key.
			strSQLQuery &= "; SELECT RecordTypeID From tbl_RecordTypes WHERE (RecordTypeID = @@IDENTITY)"

			drView = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLQuery)
			If drView.Read Then
				' The new identity replaces the old ID here, and the visual-alerts insert and the
				' due-date saves below depend on it. If no row comes back, the old ID stays.
				_intRecordTypeID = CType(drView("RecordTypeID"), Integer)
			End If

			drView.Close()
			drView = Nothing
		Else
			' Writes every column back, including empty strings and zeros, so any field left unset
			' on this instance overwrites what the row held.
			strSQLQuery = "UPDATE tbl_RecordTypes Set RecordType = '" & Replace(_strRecordType, "'", "''") & "', RecordDescription = '" & Replace(_strRecordDescription, "'", "''") & "', PrimaryDisplayName = '" & Replace(_strPrimaryDisplayName, "'", "''") & "', PrimaryAddress = '" & Replace(_strPrimaryAddress, "'", "''") & "', SecondaryDisplayName = '" & Replace(_strSecondaryDisplayName, "'", "''") & "', SecondaryAddress = '" & Replace(_strSecondaryAddress, "'", "''") & "', Signature = '" & Replace(_strSignature, "'", "''") & "', PriorityStart = " & _intPriorityStart.ToString & ", Status = " & DBBoolean(_blnStatus) & ", OpenConfirmationOnAutoLog = " & DBBoolean(_blnOpenConfirmationOnAutoLog) & ", NewNotificationSubject = '" & Replace(_strNewSubject, "'", "''") & "', NewNotificationMessage = '" & Replace(_strNewMessage, "'", "''") & "', ClosedNotificationSubject = '" & Replace(_strClosedSubject, "'", "''") & "', ClosedNotificationMessage = '" & Replace(_strClosedMessage, "'", "''") & "', SignOffNotificationSubject = '" & Replace(_strSignOffSubject, "'", "''") & "', SignOffNotificationMessage = '" & Replace(_strSignOffMessage, "'", "''") & "', RecordWSubject = '" & Replace(_strRWSubject, "'", "''") & "', RecordWMessage = '" & Replace(_strRWMessage, "'", "''") & "', RecordItemWSubject = '" & Replace(_strRIWSubject, "'", "''") & "', RecordItemWMessage = '" & Replace(_strRIWMessage, "'", "''") & "', DDSubject = '" & Replace(_strDDSubject, "'", "''") & "', DDMessage = '" & Replace(_strDDMessage, "'", "''") & "', DDAlert = " & _intDDAlert.ToString & ", RecordItemAASubject = '" & Replace(_strRIAASubject, "'", "''") & "', RecordItemAAMessage = '" & Replace(_strRIAAMessage, "'", "''") & "', ANSubject = '" & Replace(_strANSubject, "'", "''") & "', ANMessage = '" & Replace(_strANMessage, "'", "''") & "', AENSubject = '" & Replace(_strAENSubject, "'", "''") & "', AENMessage = '" & Replace(_strAENMessage, "'", "''") & "', StartHour = " & _intStartHour.ToString & ", StartMin = " & _intStartMin.ToString & ", EndHour = " & _intEndHour.ToString & ", EndMin = " & _intEndMin.ToString & ", OnlyWeekdays = " & DBBoolean(_blnOnlyWeekDays) & ", " & "SiteExclusion = 0 WHERE RecordTypeID = " & _intRecordTypeID.ToString
			intRows = 0
			' Only the update path stores a count here; on the insert path intRows is still 0, so
			' only the visual-alerts statement below counts.
			intRows = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLQuery)
		End If

		' Insert or update for tbl_VisualAlerts follows the tbl_RecordTypes check, not a check of
		' tbl_VisualAlerts itself. An existing record type with no visual-alerts row therefore
		' gets an update that affects 0 rows.
		If blnAdd Then
			Dim strSQLQueryFields As String

			Dim strSQLQueryValues As String
			strSQLQueryFields = "(RecordTypeID, Alert1, Alert1Colour, Alert2, Alert2Colour, Alert3, Alert3Colour, Alert4, Alert4Colour, Alert5, Alert5Colour)"
			' Uses _intRecordTypeID as read back from @@IDENTITY above, linking the alerts row to
			' the new record type.
			strSQLQueryValues = "(" & _intRecordTypeID.ToString & ", " & _intAlert1.ToString & ", '" & Replace(_strAlert1Colour, "'", "''") & "', " & _intAlert2.ToString & ", '" & Replace(_strAlert2Colour, "'", "''") & "', " & _intAlert3.ToString & ", '" & Replace(_strAlert3Colour, "'", "''") & "', " & _intAlert4.ToString & ", '" & Replace(_strAlert4Colour, "'", "''") & "', " & _intAlert5.ToString & ", '" & Replace(_strAlert5Colour, "'", "''") & "')"
			strSQLQuery = "INSERT INTO tbl_VisualAlerts " & strSQLQueryFields & " VALUES " & strSQLQueryValues
		Else
			strSQLQuery = "UPDATE tbl_VisualAlerts Set Alert1 = " & _intAlert1.ToString & ", Alert1Colour = '" & Replace(_strAlert1Colour, "'", "''") & "', Alert2 = " & _intAlert2.ToString & ", Alert2Colour = '" & Replace(_strAlert2Colour, "'", "''") & "', Alert3 = " & _intAlert3.ToString & ", Alert3Colour = '" & Replace(_strAlert3Colour, "'", "''") & "', Alert4 = " & _intAlert4.ToString & ", Alert4Colour = '" & Replace(_strAlert4Colour, "'", "''") & "', Alert5 = " & _intAlert5.ToString & ", Alert5Colour = '" & Replace(_strAlert5Colour, "'", "''") & "' WHERE RecordTypeID = " & _intRecordTypeID.ToString
		End If

		' Adds to the running count. For example, an update that changes 1 record type row and 0
		' visual-alerts rows leaves intRows at 1, so the ID is still returned.
		intRows += SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLQuery)

		' DueDates must be set before this call, or .Count throws. Each item is saved under this
		' instance's RecordTypeID. On an insert that is the new identity read back above, so this loop
		' must stay after that read.
		_intDueDateRecordTypeID = _intRecordTypeID
		' Collection indexes start at 1, so the loop runs 1 to Count inclusive; an empty
		' collection skips the loop.
		For intCount = 1 To DueDates.Count
			Dim objDueDates As New DueDateSettings
			' The item is converted implicitly to DueDateSettings, so an item of any other type
			' throws here.
			objDueDates = DueDates.Item(intCount)
			' The Boolean result is not checked, and due-date rows never add to intRows or affect
			' the returned ID.
			objDueDates.SetDueDateSetting()
		Next

		' Due dates have already been saved by this point. Setting -1 here changes this instance's
		' RecordTypeID.
		If intRows = 0 Then
			_intRecordTypeID = -1
		End If

		' Callers can tell a new record from an existing one only by comparing this value with the
		' ID they set before the call.
		Return _intRecordTypeID

	End Function
	
	''' <summary>
	''' Turns a Boolean into the SQL literal text "1" or "0" for bit columns; shared, so
	''' DueDateSettings calls it through the class name.
	''' </summary>
	Public Shared Function DBBoolean(ByVal blnIn As Boolean) As String

		If blnIn Then
			Return "1"
		Else
			Return "0"
		End If

	End Function
	#End Region

	''' <summary>
	''' One priority's due-date setting for a record type. It is keyed by its own PriorityID plus
	''' the outer class's shared _intDueDateRecordTypeID, and it reaches the database through the
	''' outer class's shared connection string.
	''' </summary>
	Public Class DueDateSettings
		Private _intPriorityID As Integer
		''' <summary>
		''' Read as 0 when the column is NULL and written back as a bare number.
		''' </summary>
		Private _intNumMins As Integer
		Private _strDisplayLabel As String
		''' <summary>
		''' Read as False when the column is NULL and written as 1 or 0 through DBBoolean.
		''' </summary>
		Private _blnAbsoluteMins As Boolean
		
		Public Property PriorityID() As Integer
			Get
				Return _intPriorityID
			End Get
			Set
				_intPriorityID = Value
			End Set
		End Property
		
		Public Property NumMins() As Integer
			Get
				Return _intNumMins
			End Get
			Set
				_intNumMins = Value
			End Set
		End Property
		
		Public Property DisplayLabel() As String
			Get
				Return _strDisplayLabel
			End Get
			Set
				_strDisplayLabel = Value
			End Set
		End Property
		
		Public Property AbsoluteMins() As Boolean
			Get
				Return _blnAbsoluteMins
			End Get
			Set
				_blnAbsoluteMins = Value
			End Set
		End Property
		
		''' <summary>
		''' Returns True only when a row exists for the shared record type ID and this PriorityID;
		''' on False the three data fields keep their earlier values.
		''' </summary>
		Public Function GetDueDateSetting() As Boolean
			Dim blnDD As Boolean = False
			Dim drView As SqlClient.SqlDataReader
			Dim strSQLQuery As String

			' Filters on the outer class's shared due-date record type ID and only the first matching row is
			' read.
			strSQLQuery = "SELECT DisplayLabel, NumMins, AbsoluteMins FROM tbl_RecordTypeDueDates WHERE RecordTypeID = " & _intDueDateRecordTypeID.ToString & " AND PriorityID = " & _intPriorityID.ToString

			' The reader is closed before returning on both the found and not-found paths.
			drView = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQLQuery)

			If drView.Read Then
				blnDD = True

				If Not IsDBNull(drView("NumMins")) Then
					_intNumMins = CType(drView("NumMins"), Integer)
				Else
					_intNumMins = 0
				End If

				' The empty-string prefix turns a NULL label into "" rather than DBNull.
				_strDisplayLabel = "" & drView("DisplayLabel")

				If Not IsDBNull(drView("AbsoluteMins")) Then
					_blnAbsoluteMins = CType(drView("AbsoluteMins"), Boolean)
				Else
					_blnAbsoluteMins = False
				End If
			End If
			drView.Close()
			drView = Nothing

			Return blnDD
		End Function

		''' <summary>
		''' Saves by deleting any row for this record type and priority and then inserting a fresh
		''' one, so a save always replaces rather than edits. Returns True when the insert reports
		''' at least one row.
		''' </summary>
		Public Function SetDueDateSetting() As Boolean
			Dim blnDD As Boolean = False

			Dim strSQLQuery As String
			Dim strSQLQueryFields As String

			Dim intRows As Integer

			' Removes every row for this pair, so duplicates left earlier collapse to the single
			' row inserted below.
			strSQLQuery = "DELETE FROM tbl_RecordTypeDueDates WHERE RecordTypeID = " & _intDueDateRecordTypeID.ToString & " AND PriorityID = " & _intPriorityID.ToString
			intRows = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLQuery)

			strSQLQueryFields = "(RecordTypeID, PriorityID, DisplayLabel, NumMins, AbsoluteMins)"

			Dim strSQLQueryValues As String
			' The label is quoted with embedded single quotes doubled, and the Boolean goes
			' through the outer DBBoolean as 1 or 0.
			strSQLQueryValues = "(" & _intDueDateRecordTypeID.ToString & ", " & _intPriorityID.ToString & ", '" & Replace(_strDisplayLabel, "'", "''") & "', " & _intNumMins.ToString & ", " & RecordTypeDetails.DBBoolean(_blnAbsoluteMins) & ")"

			strSQLQuery = "INSERT INTO tbl_RecordTypeDueDates " & strSQLQueryFields & " VALUES " & strSQLQueryValues

			intRows = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQLQuery)


			' intRows now holds the insert's count, so the delete's result plays no part in the
			' return value.
			If intRows > 0 Then
				blnDD = True
			End If

			Return blnDD
		End Function
	End Class
	
End Class

''' <summary>
''' Values are given explicitly, so stored numbers 1 and 2 keep their meaning even if members are
''' reordered or new ones are added.
''' </summary>
Public Enum RecordTypeEnum
    hazard = 1
    incident = 2
End Enum
