' Loads and saves one near-miss row in tbl_IncidentType_NearMiss, keyed by the pair IncidentTypeID
' and IncidentID. A caller sets ConnectionString and both key properties first, because
' Get_Details and Set_Details build their WHERE clauses from those fields and pass the connection
' string straight to SqlHelper. Get_Details copies the row into the private fields that the
' properties expose. Set_Details counts matching rows, then inserts or updates, and reports
' whether any row changed. Option Strict Off lets reader values, and the Double from 2 ^ SiteID,
' convert to Integer and Date implicitly.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports Microsoft.ApplicationBlocks.Data

	Public Class IncidentTypeNearMiss
		
		''' <summary>
		''' Passed unchanged to every SqlHelper call, so it must be set before either method runs.
		''' </summary>
		Private _strConnectionString As String
		
		Private _intIncidentTypeID As Integer
		Private _intIncidentID As Integer
		Private _intSiteID As Integer
		Private _intLoggedByID As Integer
		Private _intUpdatedByID As Integer
		''' <summary>
		''' Filled by Get_Details but never written by Set_Details, which stores 2 ^ SiteID in the
		''' SysReplication column instead.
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
		''' Reads the row for the current key pair into the fields and returns True. If no row
		''' matches, it returns False and leaves every field as it was, so values from an earlier
		''' load remain. Only the first row returned is read.
		''' </summary>
		Public Function Get_Details() As Boolean
			
			' pull in the near miss details

            Dim myReader As SqlClient.SqlDataReader
			Dim strSQL As String
			
			Dim blnFound As Boolean = False
			
			strSQL = "SELECT SiteID, DateEntered, LastUpdated, LoggedByID, UpdatedByID, Notes, SysReplication " & _
			         "FROM tbl_IncidentType_NearMiss " & _
			         "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
			
			myReader = SqlHelper.ExecuteReader(_strConnectionString, CommandType.Text, strSQL)
			
			If myReader.Read Then
				
				blnFound = true
				
				' A null integer column becomes 0, so a caller cannot tell a null from a stored
				' zero.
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

                ' A null date is stored as Nothing, which for a Date means its minimum value
                ' rather than an empty marker.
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

                ' Concatenating with an empty string turns a DBNull Notes into "", so Notes is
                ' never DBNull after a load.
                _strNotes = "" & myReader.Item("Notes")
				
			End If
			
			' Closed only after all columns are copied, because reading Item from a closed reader
			' throws.
			myReader.Close()
			myReader = Nothing
			
			Get_Details = blnFound
			
		End Function
		
		
		''' <summary>
		''' Saves the current fields. It inserts a row when none exists for the key pair and
		''' otherwise updates it, returning True only when ExecuteNonQuery reports at least one
		''' affected row.
		''' </summary>
		Public Function Set_Details() As Boolean
			
			Dim intNumRecs As Integer
            Dim myReader As SqlClient.SqlDataReader
			Dim strSQL As String
			Dim intReturnValue As Integer

            Set_Details = False

            ' The replication value is a power of two taken from SiteID: SiteID 3 gives 8, and
            ' SiteID 0 gives 1. The ^ operator yields a Double that is converted to Integer, so a
            ' SiteID of 31 or more overflows and throws before any SQL runs.
            Dim intSiteValue As Integer = 2 ^ _intSiteID

            Dim bolCreateRecord As Boolean = True

            ' check if there is already a record for this incident type/incident.
            ' If so we're going to update that record. Otherwise we need to create a new one.

            strSQL = "SELECT COUNT(IncidentID) AS NumRec FROM tbl_IncidentType_NearMiss " & _
                    "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString

            ' COUNT always returns exactly one row, so Read succeeds and NumRec is 0 when no
            ' record exists.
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
                ' DateEntered and LastUpdated are both stamped with Now() on the web server, so
                ' the matching properties are not saved. The format uses a 24-hour clock, so
                ' 14:05 is written as 14:05:00.
                strValues = "(" & _intIncidentTypeID.ToString & ", " & _intIncidentID.ToString & ", " & _intSiteID.ToString & ", " & intSiteValue.ToString & ", '" & _
                        Now().ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture) & "', '" & Now().ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture) & "', " & _intLoggedByID.ToString & ", " & _intUpdatedByID.ToString & ", " & _
                        "@Notes )"

                ' InvariantCulture keeps the slash and colon separators fixed whatever the
                ' server's culture is.
                strSQL = "INSERT INTO tbl_IncidentType_NearMiss " & strFields & " VALUES " & strValues
            Else

                ' Only SysReplication, LastUpdated, UpdatedByID and Notes change here. SiteID,
                ' LoggedByID and DateEntered keep the values written at insert. If several rows
                ' share the key pair, all of them are updated.
                strSQL = "UPDATE tbl_IncidentType_NearMiss Set SysReplication = " & intSiteValue.ToString & ", " & _
                        "LastUpdated = '" & Now().ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture) & "', " & _
                        "UpdatedByID = " & _intUpdatedByID.ToString & ", " & _
                        "Notes = @Notes " & _
                        "WHERE IncidentTypeID = " & _intIncidentTypeID.ToString & " AND IncidentID = " & _intIncidentID.ToString
            End If

            intReturnValue = 0
            ' Notes is sent as the @Notes parameter in both branches, and "" & _strNotes turns a
            ' Nothing value into an empty string rather than a null.
            intReturnValue = SqlHelper.ExecuteNonQuery(_strConnectionString, CommandType.Text, strSQL, New SqlClient.SqlParameter("@Notes", "" & _strNotes))

            ' An affected-row count of 0 leaves the result False, for example when the counted row
            ' is gone before the update runs.
            If intReturnValue > 0 Then Set_Details = True
			
		End Function

		
	End Class
