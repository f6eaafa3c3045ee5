' Loads and saves one row of tbl_Events, keyed by EventID, using the connection string from the
' "DSN" app setting. To read, a caller sets EventID and calls GetEvent, which fills the
' properties. To save, a caller sets the properties and calls SetEvent, which inserts when no row
' has that ID and updates otherwise, then returns the ID. A Date left at its default (0001-01-01)
' is written as SQL NULL, and a NULL date is read back as that default, so empty event dates stay
' empty across a read-edit-save round trip. Title and item text travel as SQL parameters, while
' numbers, dates and the publish flag are written into the SQL text.
Imports Microsoft.ApplicationBlocks.Data

Public Class EventDetails

    Private intRegionID As Integer
    Private intEventID As Integer
    Private intRecordTypeID As Integer
    Private intCategoryID As Integer
    ''' <summary>
    ''' These four dates use the Date default, 0001-01-01, to mean "no value". SetEvent checks only
    ''' the date part of the start and end dates against that value to decide whether to write NULL.
    ''' </summary>
    Private datDateEntered As Date
    Private datLastUpdated As Date
    Private datEventStartDate As Date
    Private datEventEndDate As Date
    Private strRecordType As String
    Private strCategory As String
    Private strEventTitle As String
    Private strEventItem As String
    Private blnEventPublish As Boolean

    ''' <summary>
    ''' EventID selects the row for both GetEvent and SetEvent. After SetEvent inserts a row, it
    ''' holds the new identity value.
    ''' </summary>
    Public Property EventID() As Integer
        Set(ByVal Value As Integer)
            intEventID = Value
        End Set
        Get
            Return intEventID
        End Get
    End Property

    Public Property RecordTypeID() As Integer
        Set(ByVal Value As Integer)
            intRecordTypeID = Value
        End Set
        Get
            Return intRecordTypeID
        End Get
    End Property

    Public Property CategoryID() As Integer
        Set(ByVal Value As Integer)
            intCategoryID = Value
        End Set
        Get
            Return intCategoryID
        End Get
    End Property

    ''' <summary>
    ''' Region reads and writes intRegionID. GetEvent passes that value to its DateFormat instance
    ''' before querying.
    ''' </summary>
    Public Property Region() As Integer
        Set(ByVal Value As Integer)
            intRegionID = Value
        End Set
        Get
            Return intRegionID
        End Get
    End Property

    Public Property DateEntered() As Date
        Set(ByVal Value As Date)
            datDateEntered = Value
        End Set
        Get
            Return datDateEntered
        End Get
    End Property

    Public Property LastUpdated() As Date
        Set(ByVal Value As Date)
            datLastUpdated = Value
        End Set
        Get
            Return datLastUpdated
        End Get
    End Property

    Public Property EventStartDate() As Date
        Set(ByVal Value As Date)
            datEventStartDate = Value
        End Set
        Get
            Return datEventStartDate
        End Get
    End Property

    Public Property EventEndDate() As Date
        Set(ByVal Value As Date)
            datEventEndDate = Value
        End Set
        Get
            Return datEventEndDate
        End Get
    End Property

    Public Property Category() As String
        Set(ByVal Value As String)
            strCategory = Value
        End Set
        Get
            Return strCategory
        End Get
    End Property

    Public Property RecordType() As String
        Set(ByVal Value As String)
            strRecordType = Value
        End Set
        Get
            Return strRecordType
        End Get
    End Property

    Public Property EventTitle() As String
        Set(ByVal Value As String)
            strEventTitle = Value
        End Set
        Get
            Return strEventTitle
        End Get
    End Property

    Public Property EventItem() As String
        Set(ByVal Value As String)
            strEventItem = Value
        End Set
        Get
            Return strEventItem
        End Get
    End Property

    Public Property EventPublish() As Boolean
        Set(ByVal Value As Boolean)
            blnEventPublish = Value
        End Set
        Get
            Return blnEventPublish
        End Get
    End Property

    ''' <summary>
    ''' Returns True when a row with the current EventID exists and copies its columns into the
    ''' fields. When no row exists, it returns False and leaves every field as it was.
    ''' </summary>
    Public Function GetEvent() As Boolean
        Dim dtf As New DateFormat()
        Dim strDSN As String = Configuration.ConfigurationSettings.AppSettings("DSN")
        Dim strSQL As String
        Dim rdrInfo As SqlClient.SqlDataReader
        Dim blnFound As Boolean

        dtf.Region = intRegionID
        blnFound = False

        ' The two subqueries return NULL when the category or record type ID has no matching row,
        ' so Category or RecordType then becomes an empty string rather than causing an error.
        strSQL = "SELECT " & _
            "tbl_Events.DateEntered, " & _
            "tbl_Events.LastUpdated, " & _
            "tbl_Events.EventStartDate, " & _
            "tbl_Events.EventEndDate, " & _
            "tbl_Events.EventTitle, " & _
            "tbl_Events.RecordTypeID, " & _
            "tbl_Events.CategoryID, " & _
            "tbl_Events.EventItem, " & _
            "tbl_Events.EventPublish, " & _
            "(Select CategoryTitle From tbl_EventCategories Where CategoryID = tbl_Events.CategoryID) AS CategoryTitle, " & _
            "(Select RecordType From tbl_RecordTypes Where RecordTypeID = tbl_Events.RecordTypeID) AS RecordType " & _
            "FROM tbl_Events " & _
            "WHERE tbl_Events.EventID = " & intEventID.ToString()
        rdrInfo = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strSQL)
        ' Only the first row read is used. Each NULL column is replaced with "", 0, False or the
        ' Date default, so callers never see DBNull.
        If rdrInfo.Read() Then
            blnFound = True
            If Not IsDBNull(rdrInfo("EventTitle")) Then
                strEventTitle = CStr(rdrInfo("EventTitle"))
            Else
                strEventTitle = ""
            End If

            If Not IsDBNull(rdrInfo("EventItem")) Then
                strEventItem = CStr(rdrInfo("EventItem"))
            Else
                strEventItem = ""
            End If

            If Not IsDBNull(rdrInfo("RecordType")) Then
                strRecordType = CStr(rdrInfo("RecordType"))
            Else
                strRecordType = ""
            End If

            If Not IsDBNull(rdrInfo("RecordTypeID")) Then
                intRecordTypeID = CInt(rdrInfo("RecordTypeID"))
            Else
                intRecordTypeID = 0
            End If

            If Not IsDBNull(rdrInfo("CategoryTitle")) Then
                strCategory = CStr(rdrInfo("CategoryTitle"))
            Else
                strCategory = ""
            End If

            If Not IsDBNull(rdrInfo("CategoryID")) Then
                intCategoryID = CInt(rdrInfo("CategoryID"))
            Else
                intCategoryID = 0
            End If

            If Not IsDBNull(rdrInfo("DateEntered")) Then
                datDateEntered = CDate(rdrInfo("DateEntered"))
            Else
                ' CDate(Nothing) gives Date.MinValue (0001-01-01 00:00:00), the same value
                ' SetEvent turns back into NULL.
                datDateEntered = CDate(Nothing)
            End If

            If Not IsDBNull(rdrInfo("LastUpdated")) Then
                datLastUpdated = CDate(rdrInfo("LastUpdated"))
            Else
                datLastUpdated = CDate(Nothing)
            End If

            If Not IsDBNull(rdrInfo("EventStartDate")) Then
                datEventStartDate = CDate(rdrInfo("EventStartDate"))
            Else
                datEventStartDate = CDate(Nothing)
            End If

            If Not IsDBNull(rdrInfo("EventEndDate")) Then
                datEventEndDate = CDate(rdrInfo("EventEndDate"))
            Else
                datEventEndDate = CDate(Nothing)
            End If

            If Not IsDBNull(rdrInfo("EventPublish")) Then
                blnEventPublish = CBool(rdrInfo("EventPublish"))
            Else
                blnEventPublish = False
            End If
        End If
        ' Closing the reader also closes the connection that SqlHelper opened for it.
        rdrInfo.Close()
        rdrInfo = Nothing

        Return blnFound
    End Function

    ''' <summary>
    ''' Saves the current field values and returns intEventID. After an insert, that is the newly
    ''' generated ID; after an update, it is the ID that was passed in.
    ''' </summary>
    Public Function SetEvent() As Integer
        Dim blnNewCategory As Boolean = True
        Dim intResult As Integer
        Dim intNumRec As Integer
        Dim strDSN As String = Configuration.ConfigurationSettings.AppSettings("DSN")
        Dim rdrEvent As SqlClient.SqlDataReader
        Dim strSQL As String
        Dim strFieldsNoID As String

        'Check if we are inserting a new Event or updating one
        strSQL = "SELECT COUNT(EventID) AS NumRec FROM tbl_Events WHERE EventID = " & intEventID.ToString()
        ' A zero count means no row has this ID, so the insert branch runs. This includes an
        ' EventID of 0 when no such row exists.
        rdrEvent = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strSQL)
        intNumRec = 0
        If rdrEvent.Read() Then
            intNumRec = CInt(rdrEvent("NumRec"))
        End If
        If intNumRec <> 0 Then
            blnNewCategory = False
        End If
        rdrEvent.Close()

        If blnNewCategory Then
            ' The columns listed here must stay in the same order as the values appended to
            ' strValues below.
            strFieldsNoID = "(DateEntered, LastUpdated, EventStartDate, EventEndDate, EventTitle, RecordTypeID, CategoryID, EventItem, EventPublish)"

            Dim strValues As String

            ' DateEntered and LastUpdated both get the current local time, formatted with a
            ' 24-hour clock: 14:05:09 renders as 14:05:09.
            strValues = "('" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', "

            ' A start date of 0001-01-01 formats as "0001-01-01" whatever its time part, so it is
            ' stored as NULL. Any other date is written as a quoted "yyyy/MM/dd HH:mm:ss" literal.
            If Format(datEventStartDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(datEventStartDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            If Format(datEventEndDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues = strValues & "NULL, "
            Else
                strValues = strValues & "'" & Format(datEventEndDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            ' Appending "" turns a Nothing title or item into an empty string, so each parameter
            ' always carries a string value.
            strValues = strValues & "@EventTitle, " & intRecordTypeID.ToString() & ", " & intCategoryID.ToString() & ", " & _
                "@EventItem, "
            If blnEventPublish Then
                strValues = strValues & "1"
            Else
                strValues = strValues & "0"
            End If
            strValues = strValues & ")"

            ' The INSERT and SELECT run as one batch. The INSERT returns no result set, so the
            ' reader's first row comes from the SELECT, which fetches the identity that @@IDENTITY
            ' reports for this session.
            strSQL = "INSERT INTO tbl_Events " & strFieldsNoID & " VALUES " & strValues & "; SELECT EventID FROM tbl_Events WHERE (EventID = @@IDENTITY)"
            rdrEvent = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strSQL, _
                New SqlClient.SqlParameter("@EventTitle", strEventTitle & ""), _
                New SqlClient.SqlParameter("@EventItem", strEventItem & ""))

            ' If no row comes back, intEventID keeps its earlier value, and that value is what
            ' SetEvent returns.
            If rdrEvent.Read() Then
                intEventID = CInt(rdrEvent("EventID"))
            End If

            rdrEvent.Close()
        Else
            ' The update leaves DateEntered as it was and sets LastUpdated to the current time, in
            ' the same 24-hour format as the insert.
            strSQL = "UPDATE tbl_Events Set EventTitle = @EventTitle, RecordTypeID = " & intRecordTypeID.ToString() & ", CategoryID = " & intCategoryID.ToString() & ", EventItem = " & _
                "@EventItem, LastUpdated = '" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "', "

            ' The same 0001-01-01 rule as the insert applies here, so clearing a date on the
            ' object clears the stored column.
            If Format(datEventStartDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL = strSQL & "EventStartDate = NULL, "
            Else
                strSQL = strSQL & "EventStartDate = '" & Format(datEventStartDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            If Format(datEventEndDate, "yyyy-MM-dd") = "0001-01-01" Then
                strSQL = strSQL & "EventEndDate = NULL, "
            Else
                strSQL = strSQL & "EventEndDate = '" & Format(datEventEndDate, "yyyy/MM/dd HH:mm:ss") & "', "
            End If

            If blnEventPublish Then
                strSQL = strSQL & "EventPublish = 1 "
            Else
                strSQL = strSQL & "EventPublish = 0 "
            End If

            ' The WHERE clause uses the same intEventID that the count query found, so only that
            ' row is changed.
            strSQL = strSQL & "WHERE EventID = " & intEventID.ToString()

            intResult = 0
            ' ExecuteNonQuery returns the number of rows changed; SetEvent returns intEventID, not
            ' this count.
            intResult = SqlHelper.ExecuteNonQuery(strDSN, CommandType.Text, strSQL, _
                New SqlClient.SqlParameter("@EventTitle", strEventTitle & ""), _
                New SqlClient.SqlParameter("@EventItem", strEventItem & ""))
        End If

        rdrEvent = Nothing

        Return intEventID
    End Function
End Class
