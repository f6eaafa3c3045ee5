' Reads and writes a single property-damage row in tbl_IncidentType_PropertyDamage, identified by
' IncidentTypeID together with IncidentID. ConnectionString and both key properties must be set
' before calling Get_Details or Set_Details, since both methods put those fields directly into
' their SQL. Get_Details fills the private fields behind the properties from the row. Set_Details
' first counts matching rows to choose between INSERT and UPDATE, then reports success from the
' affected-row count. Option Strict Off allows the implicit Object-to-Integer, Object-to-Date and
' Double-to-Integer conversions used throughout.
Option Strict Off
Option Explicit On

Imports Microsoft.ApplicationBlocks.Data

	Public Class IncidentTypePropertyDamage
		
		''' <summary>
		''' Handed directly to each SqlHelper call.
		''' </summary>
		Private _strConnectionString As String
		
		Private _intIncidentTypeID As Integer
		Private _intIncidentID As Integer
		Private _intSiteID As Integer
		Private _intLoggedByID As Integer
		Private _intUpdatedByID As Integer
		''' <summary>
		''' Loaded by Get_Details only; saving writes 2 ^ SiteID to the column and ignores this
		''' field.
		''' </summary>
		Private _intSysReplication As Integer
		
		Private _strNotes As String
		
		Private _datDateEntered As Date
		Private _datLastUpdated As Date
		
		
		Public Property ConnectionString() As String
			Get
				ConnectionString = _strConnectionString
			End Get
			Set(ByVal value As String)
				_strConnectionString = value
			End Set
		End Property
		
		Public Property IncidentTypeID() As Integer
			Get
				IncidentTypeID = _intIncidentTypeID
			End Get
			Set(ByVal value As Integer)
				_intIncidentTypeID = value
			End Set
		End Property
		
		Public Property IncidentID() As Integer
			Get
				IncidentID = _intIncidentID
			End Get
			Set(ByVal value As Integer)
				_intIncidentID = value
			End Set
		End Property
		
		Public Property SiteID() As Integer
			Get
				SiteID = _intSiteID
			End Get
			Set(ByVal value As Integer)
				_intSiteID = value
			End Set
		End Property
		
		Public Property LoggedByID() As Integer
			Get
				LoggedByID = _intLoggedByID
			End Get
			Set(ByVal value As Integer)
				_intLoggedByID = value
			End Set
		End Property
		
		Public Property UpdatedByID() As Integer
			Get
				UpdatedByID = _intUpdatedByID
			End Get
			Set(ByVal value As Integer)
				_intUpdatedByID = value
			End Set
		End Property
		
		Public Property SysReplication() As Integer
			Get
				SysReplication = _intSysReplication
			End Get
			Set(ByVal value As Integer)
				_intSysReplication = value
			End Set
		End Property
		
		Public Property Notes() As String
			Get
				Notes = _strNotes
			End Get
			Set(ByVal value As String)
				_strNotes = value
			End Set
		End Property
		
		Public Property DateEntered() As Date
			Get
				DateEntered = _datDateEntered
			End Get
			Set(ByVal value As Date)
				_datDateEntered = value
			End Set
		End Property
		
		Public Property LastUpdated() As Date
			Get
				LastUpdated = _datLastUpdated
			End Get
			Set(ByVal value As Date)
				_datLastUpdated = value
			End Set
		End Property
		
		
		''' <summary>
		''' Returns True after copying the first matching row into the fields. When nothing matches
		''' it returns False and every field keeps its earlier value, so stale data from a previous
		''' key can remain.
		''' </summary>
		Public Function Get_Details() As Boolean
			
			' pull in the property damage details

            Dim myReader As SqlClient.SqlDataReader
			Dim strSQL As String
			
			Dim blnFound As Boolean = False
			
			strSQL = "SELECT SiteID, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes, SysReplication " & _
			         "FROM tbl_IncidentType_PropertyDamage " & _
			         "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
			
			myReader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
			
			If myReader.Read Then
				
				blnFound = true
				
				' Null integer columns are loaded as 0, which is indistinguishable from a stored
				' 0.
				If IsDBNull(myReader.Item("SiteID")) = False Then
					_intSiteID = myReader.Item("SiteID")
				Else
					_intSiteID = 0
				End If
				
				If IsDBNull(myReader.Item("LoggedByID")) = False Then
					_intLoggedByID = myReader.Item("LoggedByID")
				Else
					_intLoggedByID = 0
				End If
				
				If IsDBNull(myReader.Item("UpdatedByID")) = False Then
					_intUpdatedByID = myReader.Item("UpdatedByID")
				Else
					_intUpdatedByID = 0
				End If
				
				If IsDBNull(myReader.Item("SysReplication")) = False Then
					_intSysReplication = myReader.Item("SysReplication")
				Else
					_intSysReplication = 0
				End If

                ' A null DateEntered leaves the field at Nothing, the minimum Date value.
                If IsDBNull(myReader.Item("DateEntered")) = False Then
                    _datDateEntered = myReader.Item("DateEntered")
                Else
                    _datDateEntered = Nothing
                End If

                If IsDBNull(myReader.Item("LastUpdated")) = False Then
                    _datLastUpdated = myReader.Item("LastUpdated")
                Else
                    _datLastUpdated = Nothing
                End If

                ' DBNull concatenated with "" gives "", so Notes is always a string after a
                ' successful load.
                _strNotes = "" & myReader.Item("Notes")
				
			End If
			
			' The reader is closed only once every column has been read; Item calls after Close
			' would throw.
			myReader.Close()
			myReader = Nothing
			
			Get_Details = blnFound
			
		End Function
		
		
		''' <summary>
		''' Writes the current fields back. The COUNT query decides whether a new row is inserted or
		''' the existing one is updated, and the function returns True only when ExecuteNonQuery
		''' affects at least one row.
		''' </summary>
		Public Function Set_Details() As Boolean
			
			Dim intNumRecs As Integer
            Dim myReader As SqlClient.SqlDataReader
			Dim strSQL As String
			Dim intReturnValue As Integer

            Set_Details = False

            ' SiteID picks a single bit, so SiteID 2 gives 4 and SiteID 5 gives 32. The Double
            ' result is converted to Integer, so a SiteID of 31 or higher overflows and raises an
            ' exception before anything is saved.
            Dim intSiteValue As Integer = 2 ^ _intSiteID

            Dim bolCreateRecord As Boolean = True

            ' check if there is already a record for this incident type/incident.
            ' If so we're going to update that record. Otherwise we need to create a new one.

            strSQL = "SELECT COUNT(IncidentID) AS NumRec FROM tbl_IncidentType_PropertyDamage " & _
                    "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString

            ' An aggregate COUNT returns one row even when no record matches, giving NumRec 0.
            myReader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)

            intNumRecs = 0
            If myReader.Read Then
                intNumRecs = myReader.Item("NumRec")
            End If

            If intNumRecs <> 0 Then
                bolCreateRecord = False
            End If

            myReader.Close()
            myReader = Nothing


            Dim strFields As String
            Dim strValues As String

            If bolCreateRecord = True Then

                ' create the record.
                strFields = "(IncidentTypeID, IncidentID, SiteID, SysReplication, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes)"
                ' Both dates come from Now() on the web server, not from the DateEntered or
                ' LastUpdated properties. The pattern is a 24-hour clock, so 09:30 in
                ' the evening becomes 21:30:00.
                strValues = "(" & _intIncidentTypeID.ToString & ", " & _intIncidentID.ToString & ", " & _intSiteID.ToString & ", " & intSiteValue.ToString & ", '" & _
                        Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _intLoggedByID.ToString & ", " & _intUpdatedByID.ToString & ", " & _
                        "@Notes )"

                ' This pattern has no date separators, so the year, month and day digits run
                ' together before the time, and InvariantCulture keeps the colons fixed on any
                ' server culture.
                strSQL = "INSERT INTO tbl_IncidentType_PropertyDamage " & strFields & " VALUES " & strValues
            Else

                ' Only SysReplication, LastUpdated, UpdatedByID and Notes are rewritten, so
                ' SiteID, LoggedByID and DateEntered stay as first inserted. Every row matching
                ' the key pair is changed.
                strSQL = "UPDATE tbl_IncidentType_PropertyDamage Set SysReplication = " & intSiteValue.ToString & ", " & _
                        "LastUpdated = '" & Now().ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                        "UpdatedByID = " & _intUpdatedByID.ToString & ", " & _
                        "Notes = @Notes " & _
                        "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
            End If

            intReturnValue = 0
            ' Notes is passed as a parameter in both branches, and "" & _strNotes stores Nothing
            ' as an empty string.
            intReturnValue = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, New SqlClient.SqlParameter("@Notes", "" & _strNotes))

            ' Zero affected rows, for instance if the row was removed between the COUNT and the
            ' update, keeps the result False.
            If intReturnValue > 0 Then Set_Details = True
			
		End Function

	End Class
