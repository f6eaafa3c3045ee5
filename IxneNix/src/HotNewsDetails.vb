' Loads one hot news record from tbl_HotNews into the object's fields and saves those fields back
' to the table. To load, a caller sets NewsID and calls GetHotNewsItem, which fills every field
' from the matching row, including the category title and record type name looked up from their
' own tables. To save, a caller sets the fields and calls SetHotNewsItem, which counts rows with
' that NewsID to choose between INSERT and UPDATE and returns the row's ID. A Date left at its
' default value means "no date" in both directions, stored as NULL.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.VisualBasic
Imports System.Globalization

Public Class HotNewsDetails
#Region " Class Properties "
    ''' <summary>
    ''' Used only to set the Region of the DateFormat object in GetHotNewsItem; it is not read from
    ''' or written to tbl_HotNews.
    ''' </summary>
    Private intRegionID As Integer
    Private intNewsID As Integer
    Private intRecordTypeID As Integer
    Private intCategoryID As Integer
    Private datDateEntered As Date
    Private datLastEdit As Date
    ''' <summary>
    ''' A start or end date whose day is 0001-01-01, the value of an unset Date, is saved as NULL. A
    ''' NULL column loads back as that same value, so an empty date survives a load and save.
    ''' </summary>
    Private datNewsStartDate As Date
    Private datNewsEndDate As Date
    Private strRecordType As String
    Private strCategory As String
    Private strNewsTitle As String
    Private strNewsItem As String
    Private blnNewsPublish As Boolean

    Public Property NewsID() As Integer
        Get
            Return intNewsID
        End Get
        Set(ByVal Value As Integer)
            intNewsID = Value
        End Set
    End Property

    Public Property RecordTypeID() As Integer
        Get
            Return intRecordTypeID
        End Get
        Set(ByVal Value As Integer)
            intRecordTypeID = Value
        End Set
    End Property

    Public Property CategoryID() As Integer
        Get
            Return intCategoryID
        End Get
        Set(ByVal Value As Integer)
            intCategoryID = Value
        End Set
    End Property


    Public Property Region() As Integer
        Get
            Return intRegionID
        End Get
        Set(ByVal Value As Integer)
            intRegionID = Value
        End Set
    End Property


    Public Property DateEntered() As Date
        Get
            Return datDateEntered
        End Get
        Set(ByVal Value As Date)
            datDateEntered = Value
        End Set
    End Property

    Public Property LastEdit() As Date
        Get
            Return datLastEdit
        End Get
        Set(ByVal Value As Date)
            datLastEdit = Value
        End Set
    End Property

    Public Property NewsStartDate() As Date
        Get
            Return datNewsStartDate
        End Get
        Set(ByVal Value As Date)
            datNewsStartDate = Value
        End Set
    End Property

    Public Property NewsEndDate() As Date
        Get
            Return datNewsEndDate
        End Get
        Set(ByVal Value As Date)
            datNewsEndDate = Value
        End Set
    End Property

    Public Property NewsTitle() As String
        Get
            Return strNewsTitle
        End Get
        Set(ByVal Value As String)
            strNewsTitle = Value
        End Set
    End Property

    Public Property NewsItem() As String
        Get
            Return strNewsItem
        End Get
        Set(ByVal Value As String)
            strNewsItem = Value
        End Set
    End Property

    Public Property Category() As String
        Get
            Return strCategory
        End Get
        Set(ByVal Value As String)
            strCategory = Value
        End Set
    End Property

    Public Property RecordType() As String
        Get
            Return strRecordType
        End Get
        Set(ByVal Value As String)
            strRecordType = Value
        End Set
    End Property

    Public Property NewsPublish() As Boolean
        Get
            Return blnNewsPublish
        End Get
        Set(ByVal Value As Boolean)
            blnNewsPublish = Value
        End Set
    End Property
#End Region

    Public Function GetHotNewsItem() As Boolean
        Dim dfDateFormat As New DateFormat
        Dim strDSN As String = ConfigurationSettings.AppSettings("DSN") 'Get connection string from web.config file
        Dim strCommand As String
        Dim rstSQL As SqlDataReader
        dfDateFormat.Region = intRegionID
        ' The function returns False when no row has this NewsID, and in that case every field
        ' keeps the value it had before the call.
        GetHotNewsItem = False

        ' Only the Integer NewsID is joined into the SQL text. Each subquery yields NULL when its
        ' lookup row is missing, so Category and RecordType then load as empty strings.
        strCommand = "SELECT tbl_HotNews.DateEntered, tbl_HotNews.LastEdit, tbl_HotNews.NewsStartDate, " & _
        "tbl_HotNews.NewsEndDate, tbl_HotNews.NewsTitle, tbl_HotNews.RecordTypeID, " & _
        "tbl_HotNews.CategoryID, tbl_HotNews.NewsItem, tbl_HotNews.NewsPublish, (Select " & _
        "CategoryTitle From tbl_HotNewsCategories Where CategoryID = tbl_HotNews.CategoryID) AS " & _
        "CategoryTitle, (Select RecordType From tbl_RecordTypes Where RecordTypeID = " & _
        "tbl_HotNews.RecordTypeID) AS RecordType FROM tbl_HotNews WHERE tbl_HotNews.NewsID = " & intNewsID.ToString

        ' The reader opens on the DSN connection string and is closed below whether or not a row
        ' was read.
        rstSQL = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strCommand)
        If rstSQL.Read Then
            GetHotNewsItem = True

            ' Every column is checked with IsDBNull first, because a DBNull cannot be assigned to
            ' a String, Integer, Date or Boolean field. NULLs become "", 0, Nothing or False.
            If IsDBNull(rstSQL("NewsTitle")) = False Then strNewsTitle = rstSQL("NewsTitle") Else strNewsTitle = ""
            If IsDBNull(rstSQL("NewsItem")) = False Then strNewsItem = rstSQL("NewsItem") Else strNewsItem = ""
            If IsDBNull(rstSQL("RecordType")) = False Then strRecordType = rstSQL("RecordType") Else strRecordType = ""
            If IsDBNull(rstSQL("RecordTypeID")) = False Then intRecordTypeID = rstSQL("RecordTypeID") Else intRecordTypeID = 0
            If IsDBNull(rstSQL("CategoryTitle")) = False Then strCategory = rstSQL("CategoryTitle") Else strCategory = ""
            If IsDBNull(rstSQL("CategoryID")) = False Then intCategoryID = rstSQL("CategoryID") Else intCategoryID = 0
            ' Nothing for a Date is 0001-01-01 00:00:00, the same value SetHotNewsItem treats as
            ' "no date" and writes back as NULL.
            If IsDBNull(rstSQL("DateEntered")) = False Then datDateEntered = rstSQL("DateEntered") Else datDateEntered = Nothing
            If IsDBNull(rstSQL("LastEdit")) = False Then datLastEdit = rstSQL("LastEdit") Else datLastEdit = Nothing
            If IsDBNull(rstSQL("NewsStartDate")) = False Then datNewsStartDate = rstSQL("NewsStartDate") Else datNewsStartDate = Nothing
            If IsDBNull(rstSQL("NewsEndDate")) = False Then datNewsEndDate = rstSQL("NewsEndDate") Else datNewsEndDate = Nothing
            If IsDBNull(rstSQL("NewsPublish")) = False Then blnNewsPublish = rstSQL("NewsPublish") Else blnNewsPublish = False

        End If
        rstSQL.Close()
        rstSQL = Nothing

    End Function

    ''' <summary>
    ''' Returns the NewsID of the saved row. An update leaves the ID unchanged. An insert returns
    ''' the new identity value, for example a NewsID of 0 counts no rows, inserts, and comes back as
    ''' the generated ID.
    ''' </summary>
    Public Function SetHotNewsItem() As Integer
        Dim strDSN As String = ConfigurationSettings.AppSettings("DSN") 'Get connection string from web.config file
        Dim blnNewHotNewsItem As Boolean = True 'True if a new item must be created
        Dim intNumRec As Integer
        Dim strCommand, strFields, strValues As String
        Dim intRows As Integer
        Dim rstSQL As SqlDataReader

        'Determine if a new hot news item must be created
        strCommand = "SELECT COUNT(NewsID) AS NumRec FROM tbl_HotNews WHERE NewsID = " & intNewsID.ToString

        rstSQL = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strCommand)
        intNumRec = 0
        If rstSQL.Read Then
            ' COUNT over the NewsID filter is 0 or more, so any nonzero count marks an existing
            ' row that must be updated instead of inserted.
            intNumRec = rstSQL("NumRec")
        End If
        If intNumRec <> 0 Then blnNewHotNewsItem = False
        ' The reader is closed here because the rstSQL variable is reused for the INSERT batch
        ' below.
        rstSQL.Close()

        If blnNewHotNewsItem Then 'Insert Hot News item detail if record not found.

            strFields = "(DateEntered, LastEdit, NewsStartDate, NewsEndDate, NewsTitle, " & _
            "RecordTypeID, CategoryID, NewsItem, NewsPublish)"

            ' DateEntered and LastEdit both get the current server time on insert, written with a
            ' 24-hour clock in a culture-independent format.
            strValues = "('" & _
            Now().ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', '" & _
            Now().ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', "

            ' The check compares only the formatted day. A date of Nothing formats to "0001-01-01"
            ' and is written as NULL, and any time on that day is treated as empty as well.
            If Format(datNewsStartDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues &= "NULL, "
            Else
                ' The invariant-culture "yyyy-MM-ddTHH:mm:ss" text gives the same string on every
                ' server culture, so SQL Server reads it as the same date and time.
                strValues &= "'" & datNewsStartDate.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', "
            End If

            If Format(datNewsEndDate, "yyyy-MM-dd") = "0001-01-01" Then
                strValues &= "NULL, "
            Else
                strValues &= "'" & datNewsEndDate.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', "
            End If

            ' The values must stay in the same order as the column list in strFields. Title and
            ' item text go in as parameters, while the Integer IDs are joined as digits.
            strValues &= "@NewsTitle, " & _
            intRecordTypeID.ToString & ", " & intCategoryID.ToString & ", " & _
            "@NewsItem, "

            'Publish item
            If blnNewsPublish = True Then
                ' The Boolean is written as the literal 1 or 0.
                strValues &= "1"
            Else
                strValues &= "0"
            End If

            strValues &= ")"

            ' Both statements run in one batch, so the trailing SELECT returns the NewsID of the
            ' row just inserted, which the reader then picks up.
            strCommand = "INSERT INTO tbl_HotNews " & strFields & " VALUES " & strValues & "; " & _
                         "SELECT NewsID FROM tbl_HotNews WHERE (NewsID = @@IDENTITY)"
            ' If() replaces a Nothing title or item with "", so an unset string is stored as empty
            ' text.
            rstSQL = SqlHelper.ExecuteReader(strDSN, CommandType.Text, strCommand, _
                New SqlParameter("@NewsTitle", If(strNewsTitle, "")), _
                New SqlParameter("@NewsItem", If(strNewsItem, "")))
            ' If the SELECT returns no row, intNewsID keeps the value it had, and that value is
            ' returned.
            If rstSQL.Read Then
                intNewsID = rstSQL("NewsID")
            End If
            rstSQL.Close()

        Else
            'Update the details.
            strCommand = "UPDATE tbl_HotNews Set NewsTitle = @NewsTitle, RecordTypeID = " & _
            intRecordTypeID.ToString & _
            ", CategoryID = " & intCategoryID.ToString & _
            ", NewsItem = @NewsItem" & _
            ", LastEdit = '" & Now().ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', "


            ' The update rewrites both dates and the publish flag from the fields and sets
            ' LastEdit to now. DateEntered is left as it was.
            If Format(datNewsStartDate, "yyyy-MM-dd") = "0001-01-01" Then
                strCommand &= "NewsStartDate = NULL, "
            Else
                strCommand &= "NewsStartDate = '" & datNewsStartDate.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', "
            End If

            If Format(datNewsEndDate, "yyyy-MM-dd") = "0001-01-01" Then
                strCommand &= "NewsEndDate = NULL, "
            Else
                strCommand &= "NewsEndDate = '" & datNewsEndDate.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) & "', "
            End If

            'Check if Hot News item must be published
            If blnNewsPublish Then
                strCommand &= "NewsPublish = 1 "
            Else
                strCommand &= "NewsPublish = 0 "
            End If
            ' The WHERE clause targets the NewsID that the count above found to exist.
            strCommand &= "WHERE NewsID = " & intNewsID.ToString

            intRows = 0
            ' The same two parameters are supplied as in the insert, with Nothing strings again
            ' stored as "".
            intRows = SqlHelper.ExecuteNonQuery(strDSN, CommandType.Text, strCommand, _
                New SqlParameter("@NewsTitle", If(strNewsTitle, "")), _
                New SqlParameter("@NewsItem", If(strNewsItem, "")))
        End If

        rstSQL = Nothing
        ' For an update this is the caller's own NewsID; for an insert it is the ID read back from
        ' the batch.
        Return intNewsID
    End Function

End Class
