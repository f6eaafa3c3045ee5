' Loads and saves knowledge-base articles and records reader feedback, all through SQL text sent
' to the connection string stored under the "DSN" app setting. Callers fill the public properties,
' then call one of the methods. GetKnowledgeBaseArticle reads the row for ArticleID into the
' fields and builds display dates and a URL. SetKnowledgeBaseArticle writes the fields back,
' either as a new row with a freshly reserved ID or as an update of the existing row. SetFeedback
' works only from its arguments and keeps per-article hit and answer tallies in tbl_kblog.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.ApplicationBlocks.Data.SQLHelper
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports IxneNix.AttachmentObj
Imports IxneNix.Common
Imports CustomItemHandler.CustomItem
Imports System.Web.HttpServerUtility
Imports System.Web.UI.Page
Public Class KnowledgeBase

    ''' <summary>
    ''' Used only to set the region on the DateFormat object, so the display date strings follow
    ''' that region's short format.
    ''' </summary>
    Private intRegionID As Integer
    Private intArticleID As Integer
    ''' <summary>
    ''' Filled from the KBID column when an article is loaded; a new article is always inserted with
    ''' KBID 1 regardless of this value, and an update never changes KBID.
    ''' </summary>
    Private intKnowledgeBaseID As Integer
    Private intCategoryID As Integer
    Private intRecordTypeID As Integer
    Private datArticleDate As Date
    Private datArticleUpdate As Date
    ''' <summary>
    ''' Display strings built from the two dates by GetKnowledgeBaseArticle; SetKnowledgeBaseArticle
    ''' never writes them.
    ''' </summary>
    Private strDateCreated As String
    Private strDateLastReviewed As String
    Private strCategory As String
    Private strRecordType As String
    ''' <summary>
    ''' Built on load as the KBBaseURL setting followed by the article ID.
    ''' </summary>
    Private strArticleURL As String
    ''' <summary>
    ''' Read only when a new article is inserted, where it is joined with the new ID to form
    ''' ArticleNum.
    ''' </summary>
    Private strArticlePrefix As String
    Private strArticleNum As String
    Private strArticleTitle As String
    Private strArticleGroup1 As String
    Private strArticleGroup2 As String
    Private strArticleGroup3 As String
    Private strArticleGroup4 As String
    Private strArticleGroup5 As String
    ''' <summary>
    ''' Section titles that come from tbl_kbsections, not from the article row; they are loaded but
    ''' never saved by this class.
    ''' </summary>
    Private strHeading1 As String
    Private strHeading2 As String
    Private strHeading3 As String
    Private strHeading4 As String
    Private strHeading5 As String
    Private strHeading6 As String
    Private strHeading7 As String

    ''' <summary>
    ''' Article body text for the seven sections, paired by number with the headings above; loaded
    ''' and saved through tbl_kbarticles.
    ''' </summary>
    Private strSection1 As String
    Private strSection2 As String
    Private strSection3 As String
    Private strSection4 As String
    Private strSection5 As String
    Private strSection6 As String
    Private strSection7 As String


    ''' <summary>
    ''' No initial values are set, so strings stay Nothing, numbers 0 and dates at the Date default
    ''' until a setter or GetKnowledgeBaseArticle fills them.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Key for every read and write; on insert SetKnowledgeBaseArticle replaces it with the ID
    ''' reserved from the counter table.
    ''' </summary>
    Public Property ArticleID() As Integer
        Get
            Return intArticleID
        End Get
        Set(ByVal Value As Integer)
            intArticleID = Value
        End Set
    End Property

    Public Property KnowledgeBaseID() As Integer
        Get
            Return intKnowledgeBaseID
        End Get
        Set(ByVal Value As Integer)
            intKnowledgeBaseID = Value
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

    Public Property RecordTypeID() As Integer
        Get
            Return intRecordTypeID
        End Get
        Set(ByVal Value As Integer)
            intRecordTypeID = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes intRegionID, the region given to DateFormat when dates are formatted.
    ''' </summary>
    Public Property Region() As Integer
        Get
            Return intRegionID
        End Get
        Set(ByVal Value As Integer)
            intRegionID = Value
        End Set
    End Property

    Public Property ArticleDate() As Date
        Get
            Return datArticleDate
        End Get
        Set(ByVal Value As Date)
            datArticleDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the ArticleUpdate column; SetKnowledgeBaseArticle writes the current server time to
    ''' that column instead of this value.
    ''' </summary>
    Public Property ArticleUpDate() As Date
        Get
            Return datArticleUpdate
        End Get
        Set(ByVal Value As Date)
            datArticleUpdate = Value
        End Set
    End Property

    Public Property ArticleURL() As String
        Get
            Return strArticleURL
        End Get
        Set(ByVal Value As String)
            strArticleURL = Value
        End Set
    End Property

    Public Property ArticlePrefix() As String
        Get
            Return strArticlePrefix
        End Get
        Set(ByVal Value As String)
            strArticlePrefix = Value
        End Set
    End Property

    Public Property ArticleNum() As String
        Get
            Return strArticleNum
        End Get
        Set(ByVal Value As String)
            strArticleNum = Value
        End Set
    End Property

    Public Property ArticleTitle() As String
        Get
            Return strArticleTitle
        End Get
        Set(ByVal Value As String)
            strArticleTitle = Value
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

    Public Property Category() As String
        Get
            Return strCategory
        End Get
        Set(ByVal Value As String)
            strCategory = Value
        End Set
    End Property

    Public Property ArticleGroup1() As String
        Get
            Return strArticleGroup1
        End Get
        Set(ByVal Value As String)
            strArticleGroup1 = Value
        End Set
    End Property

    Public Property ArticleGroup2() As String
        Get
            Return strArticleGroup2
        End Get
        Set(ByVal Value As String)
            strArticleGroup2 = Value
        End Set
    End Property

    Public Property ArticleGroup3() As String
        Get
            Return strArticleGroup3
        End Get
        Set(ByVal Value As String)
            strArticleGroup3 = Value
        End Set
    End Property

    Public Property ArticleGroup4() As String
        Get
            Return strArticleGroup4
        End Get
        Set(ByVal Value As String)
            strArticleGroup4 = Value
        End Set
    End Property

    Public Property ArticleGroup5() As String
        Get
            Return strArticleGroup5
        End Get
        Set(ByVal Value As String)
            strArticleGroup5 = Value
        End Set
    End Property

    Public Property Heading1() As String
        Get
            Return strHeading1
        End Get
        Set(ByVal Value As String)
            strHeading1 = Value
        End Set
    End Property

    Public Property Heading2() As String
        Get
            Return strHeading2
        End Get
        Set(ByVal Value As String)
            strHeading2 = Value
        End Set
    End Property

    Public Property Heading3() As String
        Get
            Return strHeading3
        End Get
        Set(ByVal Value As String)
            strHeading3 = Value
        End Set
    End Property

    Public Property Heading4() As String
        Get
            Return strHeading4
        End Get
        Set(ByVal Value As String)
            strHeading4 = Value
        End Set
    End Property

    Public Property Heading5() As String
        Get
            Return strHeading5
        End Get
        Set(ByVal Value As String)
            strHeading5 = Value
        End Set
    End Property

    Public Property Heading6() As String
        Get
            Return strHeading6
        End Get
        Set(ByVal Value As String)
            strHeading6 = Value
        End Set
    End Property

    Public Property Heading7() As String
        Get
            Return strHeading7
        End Get
        Set(ByVal Value As String)
            strHeading7 = Value
        End Set
    End Property

    Public Property Section1() As String
        Get
            Return strSection1
        End Get
        Set(ByVal Value As String)
            strSection1 = Value
        End Set
    End Property

    Public Property Section2() As String
        Get
            Return strSection2
        End Get
        Set(ByVal Value As String)
            strSection2 = Value
        End Set
    End Property

    Public Property Section3() As String
        Get
            Return strSection3
        End Get
        Set(ByVal Value As String)
            strSection3 = Value
        End Set
    End Property

    Public Property Section4() As String
        Get
            Return strSection4
        End Get
        Set(ByVal Value As String)
            strSection4 = Value
        End Set
    End Property

    Public Property Section5() As String
        Get
            Return strSection5
        End Get
        Set(ByVal Value As String)
            strSection5 = Value
        End Set
    End Property

    Public Property Section6() As String
        Get
            Return strSection6
        End Get
        Set(ByVal Value As String)
            strSection6 = Value
        End Set
    End Property

    Public Property Section7() As String
        Get
            Return strSection7
        End Get
        Set(ByVal Value As String)
            strSection7 = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled only when ArticleDate is not NULL, so after loading an article with no date it keeps
    ''' whatever it held before.
    ''' </summary>
    Public Property DateCreated() As String
        Get
            Return strDateCreated
        End Get
        Set(ByVal Value As String)
            strDateCreated = Value
        End Set
    End Property

    ''' <summary>
    ''' Like DateCreated, filled from ArticleUpdate only when that column is not NULL.
    ''' </summary>
    Public Property DateLastReviewed() As String
        Get
            Return strDateLastReviewed
        End Get
        Set(ByVal Value As String)
            strDateLastReviewed = Value
        End Set
    End Property


    ''' <summary>
    ''' Fills every article field for ArticleID and returns True when the row exists, False
    ''' otherwise. Headings and category are read twice: first through subqueries fixed to KBID 1,
    ''' then, when the row has a non-zero KBID, from queries using that KBID, which overwrite the
    ''' first values only when they return a row.
    ''' </summary>
    Public Function GetKnowledgeBaseArticle() As Boolean
        Dim objReader As SqlDataReader
        Dim strConnString As String
        Dim strArticleBaseURL As String
        Dim strSQL As String
        Dim bolRecExist As Boolean
        ' Set up with the region before any date is formatted, because DisplayShortFormat is
        ' called while the row is read.
        Dim objFormat As New DateFormat

        ' Both settings are read on each call; the base URL is needed only if the article is
        ' found.
        strConnString = ConfigurationSettings.AppSettings("DSN")
        strArticleBaseURL = ConfigurationSettings.AppSettings("KBBaseURL")
        objFormat.Region = intRegionID


        bolRecExist = False
        ' The subqueries give defaults for the category title and the seven headings taken from
        ' KBID 1 and SectionID 1; the later queries may replace them.
        strSQL = _
            "SELECT tbl_kbarticles.ArticleNum, tbl_kbarticles.ArticleTitle, tbl_kbarticles.KBID, tbl_kbarticles.RecordTypeID," & _
            " tbl_kbarticles.CategoryID, tbl_kbarticles.ArticleDate, tbl_kbarticles.ArticleUpdate, tbl_kbarticles.ArticleGroup1, tbl_kbarticles.ArticleGroup2," & _
            " tbl_kbarticles.ArticleGroup3, tbl_kbarticles.ArticleGroup4, tbl_kbarticles.ArticleGroup5, tbl_kbarticles.Section1, tbl_kbarticles.Section2," & _
            " tbl_kbarticles.Section3, tbl_kbarticles.Section4, tbl_kbarticles.Section5, tbl_kbarticles.Section6, tbl_kbarticles.Section7," & _
            " (Select RecordType From tbl_RecordTypes Where RecordTypeID = tbl_kbarticles.RecordTypeID) AS RecordType," & _
            " (Select CategoryTitle From tbl_kbcategory Where KBID = 1 AND CategoryID = tbl_kbarticles.CategoryID) AS CategoryTitle," & _
            " (Select Section1 From tbl_kbsections Where KBID = 1 AND SectionID = 1) AS Heading1," & _
            " (Select Section2 From tbl_kbsections Where KBID = 1 AND SectionID = 1) AS Heading2," & _
            " (Select Section3 From tbl_kbsections Where KBID = 1 AND SectionID = 1) AS Heading3," & _
            " (Select Section4 From tbl_kbsections Where KBID = 1 AND SectionID = 1) AS Heading4," & _
            " (Select Section5 From tbl_kbsections Where KBID = 1 AND SectionID = 1) AS Heading5," & _
            " (Select Section6 From tbl_kbsections Where KBID = 1 AND SectionID = 1) AS Heading6," & _
            " (Select Section7 From tbl_kbsections Where KBID = 1 AND SectionID = 1) AS Heading7" & _
            " FROM tbl_kbarticles WHERE tbl_kbarticles.ArticleID = " & intArticleID.ToString()

        ' At most one row is expected, since the query filters on ArticleID.
        objReader = SQLHelper.ExecuteReader(strConnString, CommandType.Text, strSQL)

        ' When no row matches, no field is touched and the method returns False, so the object
        ' keeps its earlier values.
        If objReader.Read() Then
            bolRecExist = True
            ' Each NULL column becomes an empty string or 0, so callers never see DBNull.
            If Not IsDBNull(objReader("ArticleNum")) Then
                strArticleNum = CStr(objReader("ArticleNum"))
            Else
                strArticleNum = ""
            End If
            If Not IsDBNull(objReader("ArticleTitle")) Then
                strArticleTitle = CStr(objReader("ArticleTitle"))
            Else
                strArticleTitle = ""
            End If
            If Not IsDBNull(objReader("KBID")) Then
                intKnowledgeBaseID = CInt(objReader("KBID"))
            Else
                intKnowledgeBaseID = 0
            End If
            If Not IsDBNull(objReader("RecordTypeID")) Then
                intRecordTypeID = CInt(objReader("RecordTypeID"))
            Else
                intRecordTypeID = 0
            End If
            If Not IsDBNull(objReader("RecordType")) Then
                strRecordType = CStr(objReader("RecordType"))
            Else
                strRecordType = ""
            End If
            If Not IsDBNull(objReader("CategoryID")) Then
                intCategoryID = CInt(objReader("CategoryID"))
            Else
                intCategoryID = 0
            End If
            If Not IsDBNull(objReader("CategoryTitle")) Then
                strCategory = CStr(objReader("CategoryTitle"))
            Else
                strCategory = ""
            End If
            ' A non-NULL date is kept both as a Date and as a display string from DateFormat for
            ' the current region.
            If Not IsDBNull(objReader("ArticleDate")) Then
                datArticleDate = CDate(objReader("ArticleDate"))
                strDateCreated = objFormat.DisplayShortFormat(datArticleDate)
            Else
                ' CDate(Nothing) gives the Date default (midnight, January 1 of year 1); the
                ' display string is left unchanged.
                datArticleDate = CDate(Nothing)
            End If
            If Not IsDBNull(objReader("ArticleUpdate")) Then
                datArticleUpdate = CDate(objReader("ArticleUpdate"))
                strDateLastReviewed = objFormat.DisplayShortFormat(datArticleUpdate)
            Else
                datArticleUpdate = CDate(Nothing)
            End If
            If Not IsDBNull(objReader("ArticleGroup1")) Then
                strArticleGroup1 = CStr(objReader("ArticleGroup1"))
            Else
                strArticleGroup1 = ""
            End If
            If Not IsDBNull(objReader("ArticleGroup2")) Then
                strArticleGroup2 = CStr(objReader("ArticleGroup2"))
            Else
                strArticleGroup2 = ""
            End If
            If Not IsDBNull(objReader("ArticleGroup3")) Then
                strArticleGroup3 = CStr(objReader("ArticleGroup3"))
            Else
                strArticleGroup3 = ""
            End If
            If Not IsDBNull(objReader("ArticleGroup4")) Then
                strArticleGroup4 = CStr(objReader("ArticleGroup4"))
            Else
                strArticleGroup4 = ""
            End If
            If Not IsDBNull(objReader("ArticleGroup5")) Then
                strArticleGroup5 = CStr(objReader("ArticleGroup5"))
            Else
                strArticleGroup5 = ""
            End If
            If Not IsDBNull(objReader("Section1")) Then
                strSection1 = CStr(objReader("Section1"))
            Else
                strSection1 = ""
            End If
            If Not IsDBNull(objReader("Section2")) Then
                strSection2 = CStr(objReader("Section2"))
            Else
                strSection2 = ""
            End If
            If Not IsDBNull(objReader("Section3")) Then
                strSection3 = CStr(objReader("Section3"))
            Else
                strSection3 = ""
            End If
            If Not IsDBNull(objReader("Section4")) Then
                strSection4 = CStr(objReader("Section4"))
            Else
                strSection4 = ""
            End If
            If Not IsDBNull(objReader("Section5")) Then
                strSection5 = CStr(objReader("Section5"))
            Else
                strSection5 = ""
            End If
            If Not IsDBNull(objReader("Section6")) Then
                strSection6 = CStr(objReader("Section6"))
            Else
                strSection6 = ""
            End If
            If Not IsDBNull(objReader("Section7")) Then
                strSection7 = CStr(objReader("Section7"))
            Else
                strSection7 = ""
            End If

            ' These come from the KBID 1 subqueries and act as fallbacks for the
            ' per-knowledge-base headings read below.
            If Not IsDBNull(objReader("Heading1")) Then
                strHeading1 = CStr(objReader("Heading1"))
            Else
                strHeading1 = ""
            End If
            If Not IsDBNull(objReader("Heading2")) Then
                strHeading2 = CStr(objReader("Heading2"))
            Else
                strHeading2 = ""
            End If
            If Not IsDBNull(objReader("Heading3")) Then
                strHeading3 = CStr(objReader("Heading3"))
            Else
                strHeading3 = ""
            End If
            If Not IsDBNull(objReader("Heading4")) Then
                strHeading4 = CStr(objReader("Heading4"))
            Else
                strHeading4 = ""
            End If
            If Not IsDBNull(objReader("Heading5")) Then
                strHeading5 = CStr(objReader("Heading5"))
            Else
                strHeading5 = ""
            End If
            If Not IsDBNull(objReader("Heading6")) Then
                strHeading6 = CStr(objReader("Heading6"))
            Else
                strHeading6 = ""
            End If
            If Not IsDBNull(objReader("Heading7")) Then
                strHeading7 = CStr(objReader("Heading7"))
            Else
                strHeading7 = ""
            End If

            ' Example: with ArticleID 42 the URL is the KBBaseURL value with "42" appended.
            strArticleURL = strArticleBaseURL & intArticleID.ToString()

        End If
        ' Closed before the next queries so each later reader is opened and closed on its own.
        objReader.Close()

        If bolRecExist Then
            ' A KBID of 0, including a NULL KBID mapped to 0 above, skips both follow-up queries
            ' and keeps the KBID 1 defaults.
            If intKnowledgeBaseID <> 0 Then
                ' Reads the category title for the article's own knowledge base, since the first
                ' query always looked in KBID 1.
                strSQL = "SELECT CategoryTitle FROM tbl_kbcategory WHERE KBID = " & intKnowledgeBaseID.ToString() & _
                         " AND CategoryID = " & intCategoryID.ToString()
                objReader = SQLHelper.ExecuteReader(strConnString, CommandType.Text, strSQL)

                ' If no category row exists for this KBID, the title from the first query stays.
                If objReader.Read() Then

                    If Not IsDBNull(objReader("CategoryTitle")) Then
                        strCategory = CStr(objReader("CategoryTitle"))
                    Else
                        strCategory = ""
                    End If


                End If
                objReader.Close()

                ' Filters on KBID only, not SectionID, and has no ORDER BY, so when several rows
                ' match, the first one the server returns supplies the headings.
                strSQL = "SELECT Section1, Section2, Section3, Section4, Section5, Section6, Section7 FROM tbl_kbsections WHERE KBID = " & intKnowledgeBaseID.ToString()

                objReader = SQLHelper.ExecuteReader(strConnString, CommandType.Text, strSQL)

                If objReader.Read() Then

                    ' The Section1 to Section7 columns of tbl_kbsections are heading titles and go
                    ' into the heading fields, not the article section fields.
                    If Not IsDBNull(objReader("Section1")) Then
                        strHeading1 = CStr(objReader("Section1"))
                    Else
                        strHeading1 = ""
                    End If
                    If Not IsDBNull(objReader("Section2")) Then
                        strHeading2 = CStr(objReader("Section2"))
                    Else
                        strHeading2 = ""
                    End If
                    If Not IsDBNull(objReader("Section3")) Then
                        strHeading3 = CStr(objReader("Section3"))
                    Else
                        strHeading3 = ""
                    End If
                    If Not IsDBNull(objReader("Section4")) Then
                        strHeading4 = CStr(objReader("Section4"))
                    Else
                        strHeading4 = ""
                    End If
                    If Not IsDBNull(objReader("Section5")) Then
                        strHeading5 = CStr(objReader("Section5"))
                    Else
                        strHeading5 = ""
                    End If
                    If Not IsDBNull(objReader("Section6")) Then
                        strHeading6 = CStr(objReader("Section6"))
                    Else
                        strHeading6 = ""
                    End If
                    If Not IsDBNull(objReader("Section7")) Then
                        strHeading7 = CStr(objReader("Section7"))
                    Else
                        strHeading7 = ""
                    End If

                End If
                ' With no matching row, the KBID 1 headings from the first query remain.
                objReader.Close()

            End If

        End If


        objReader = Nothing

        ' True only when the first query found the article; the follow-up queries do not affect
        ' the result.
        Return bolRecExist
    End Function

    ''' <summary>
    ''' Saves the current fields and returns True when the INSERT or UPDATE affects at least one
    ''' row. A new article gets its ID from the counter table and its ArticleNum from ArticlePrefix;
    ''' an existing one keeps its ArticleNum, KBID and ArticleDate.
    ''' </summary>
    Public Function SetKnowledgeBaseArticle() As Boolean
        Dim objReader As SqlDataReader

        Dim strSQL As String
        Dim strConnString As String
        Dim intNumRec As Integer
        Dim bolComplete As Boolean
        Dim bolInsert As Boolean
        Dim intResult As Integer
        Dim strFields As String
        Dim strValues As String

        strConnString = ConfigurationSettings.AppSettings("DSN")
        bolComplete = False 'Set the default return
        bolInsert = True 'Assume it is a new record, unless told otherwise

        'Test if the Knowledge Base record already exists
        strSQL = "SELECT COUNT(*) AS NumRec FROM tbl_kbarticles WHERE ArticleID = " & intArticleID.ToString()

        ' COUNT(*) counts every matching row, including one whose ArticleNum is NULL, so such
        ' a row takes the update path.
        objReader = SQLHelper.ExecuteReader(strConnString, CommandType.Text, strSQL)

        ' COUNT(*) always returns one row, so the zero default matters only if the read itself
        ' fails to return one.
        intNumRec = 0
        If objReader.Read() Then
            intNumRec = CInt(objReader("NumRec"))
        End If

        ' Any non-zero count, even more than one duplicate row, selects the update path.
        If intNumRec <> 0 Then
            bolInsert = False
        End If
        objReader.Close()

        If bolInsert = True Then
            'Reserve the next article counter value in one transaction and retrieve the value before it
            strSQL = "BEGIN TRAN; UPDATE tbl_kbcounters SET ArticleCount = ArticleCount + 1 WHERE RecID=1; SELECT ArticleCount - 1 AS ArticleCount FROM tbl_kbcounters WHERE RecID=1; COMMIT TRAN"

            objReader = SQLHelper.ExecuteReader(strConnString, CommandType.Text, strSQL)

            ' If the counter row is missing, intArticleID keeps the caller's value, and that
            ' value is used for the insert. Example:
            ' ArticleCount 41 with prefix "KB" gives ArticleID 42 and ArticleNum "KB42".
            If objReader.Read() Then
                ' The SELECT returns the counter value from before the increment, so adding 1
                ' gives the value now stored in the counter.
                intArticleID = CInt(objReader("ArticleCount"))
                'Increment to the next Article ID
                intArticleID = intArticleID + 1

            End If

            'Update the Article number record for the new value
            strArticleNum = strArticlePrefix & intArticleID.ToString()
            ' The reader is closed before the insert runs on its own connection.
            objReader.Close()

            'Build the SQL Statement to save the data from scratch
            strFields = _
            "(ArticleID, ArticleNum, ArticleTitle, KBID, RecordTypeID, CategoryID, ArticleDate, ArticleUpdate," & _
            " ArticleGroup1, ArticleGroup2, ArticleGroup3, ArticleGroup4, ArticleGroup5, Section1," & _
            " Section2, Section3, Section4, Section5, Section6, Section7)"

            ' Single quotes are doubled so the text stays inside its SQL literal, e.g. it's
            ' becomes it''s. ArticleDate and ArticleUpdate both get the current server time,
            ' and KBID is always 1. The pattern uses a 24-hour clock, so 14:05:09 is written
            ' as 14:05:09.
            strValues = "(" & intArticleID.ToString() & ", '" & _
            Replace(strArticleNum, "'", "''") & "', '" & Replace(strArticleTitle, "'", "''") & _
            "', 1, " & intRecordTypeID.ToString() & ", " & intCategoryID.ToString() & ", '" & _
            Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & _
            "', '" & Replace(strArticleGroup1, "'", "''") & "', '" & Replace(strArticleGroup2, "'", "''") & _
            "', '" & Replace(strArticleGroup3, "'", "''") & "', '" & Replace(strArticleGroup4, "'", "''") & _
            "', '" & Replace(strArticleGroup5, "'", "''") & "', '" & Replace(strSection1, "'", "''") & _
            "', '" & Replace(strSection2, "'", "''") & _
            "', '" & Replace(strSection3, "'", "''") & "', '" & Replace(strSection4, "'", "''") & _
            "', '" & Replace(strSection5, "'", "''") & "', '" & Replace(strSection6, "'", "''") & _
            "', '" & Replace(strSection7, "'", "''") & "')"

            ' ArticleNum comes from the prefix plus the new ID, so any ArticleNum the caller set
            ' is replaced.
            strSQL = "INSERT INTO tbl_kbarticles " & strFields & " VALUES " & strValues
        Else
            ' Only title, type, category, update time and the group and section texts change;
            ' ArticleNum, KBID and ArticleDate keep their stored values.
            strSQL = "UPDATE tbl_kbarticles Set ArticleTitle = '" & Replace(strArticleTitle, "'", "''") & _
            "', RecordTypeID = " & intRecordTypeID.ToString() & ", CategoryID = " & intCategoryID.ToString() & _
            ", ArticleUpdate = '" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "', ArticleGroup1 = '" & _
            Replace(strArticleGroup1, "'", "''") & "', ArticleGroup2 = '" & Replace(strArticleGroup2, "'", "''") & _
            "', ArticleGroup3 = '" & Replace(strArticleGroup3, "'", "''") & "', ArticleGroup4 = '" & _
            Replace(strArticleGroup4, "'", "''") & "', ArticleGroup5 = '" & Replace(strArticleGroup5, "'", "''") & _
            "', Section1 = '" & Replace(strSection1, "'", "''") & _
            "', Section2 = '" & Replace(strSection2, "'", "''") & _
            "', Section3 = '" & Replace(strSection3, "'", "''") & "', Section4 = '" & _
            Replace(strSection4, "'", "''") & "', Section5 = '" & Replace(strSection5, "'", "''") & _
            "', Section6 = '" & Replace(strSection6, "'", "''") & "', Section7 = '" & _
            Replace(strSection7, "'", "''") & _
            "' WHERE ArticleID = " & _
            intArticleID.ToString()
        End If
        'Save the data
        intResult = 0

        ' ExecuteNonQuery returns the number of affected rows; an update whose WHERE matches
        ' nothing returns 0.
        intResult = SQLHelper.ExecuteNonQuery(strConnString, CommandType.Text, strSQL)

        ' Zero affected rows leaves the default False.
        If intResult <> 0 Then
            bolComplete = True
        End If

        'Clean up
        objReader = Nothing

        'Return the result
        Return bolComplete

    End Function

    ''' <summary>
    ''' Counts one view for intArticleID and one answer for intResponse (1, 2 or 3) in tbl_kblog,
    ''' inserting the row on first use. The parameter intArticleID hides the field of the same name,
    ''' so the object's own ArticleID is not used. No value is assigned to the result, so callers
    ''' get Nothing.
    ''' </summary>
    Public Function SetFeedback(ByVal intArticleID As Integer, ByVal intResponse As Integer)
        Dim objReader As SqlDataReader

        Dim strSQL As String
        Dim strConnString As String
        Dim iResult As Integer
        Dim bolComplete As Boolean
        Dim iHitCount As Integer
        Dim iDNACount As Integer
        Dim iYesCount As Integer
        Dim iNoCount As Integer
        ' Chooses later between updating the existing log row and inserting a new one.
        Dim bRecord As Boolean = False
        strConnString = ConfigurationSettings.AppSettings("DSN")

        ' Any exception from the queries is caught and discarded, so a failed read or write gives
        ' no sign to the caller.
        Try
            ' Only the first matching log row is read.
            strSQL = "SELECT ArticleHits, ArticleNo, ArticleYes, ArticleDNA FROM tbl_kblog WHERE ArticleID = " & _
            intArticleID.ToString()
            objReader = SQLHelper.ExecuteReader(strConnString, CommandType.Text, strSQL)
            ' When no row exists, all four counters stay at their initial 0.
            If objReader.Read Then
                bRecord = True
                If Not IsDBNull(objReader("ArticleHits")) Then
                    iHitCount = CInt(objReader("ArticleHits"))
                Else
                    iHitCount = 0
                End If

                If Not IsDBNull(objReader("ArticleNo")) Then
                    iNoCount = CInt(objReader("ArticleNo"))
                Else
                    iNoCount = 0
                End If

                If Not IsDBNull(objReader("ArticleYes")) Then
                    iYesCount = CInt(objReader("ArticleYes"))
                Else
                    iYesCount = 0
                End If

                If Not IsDBNull(objReader("ArticleDNA")) Then
                    iDNACount = CInt(objReader("ArticleDNA"))
                Else
                    iDNACount = 0
                End If
            End If
            objReader.Close()
            objReader = Nothing

            ' These local totals are used only for the insert; the update path adds to the stored
            ' values in SQL.
            iHitCount = iHitCount + 1

            ' Any other response value counts as a view only, with no answer column changed.
            Select Case intResponse
                Case 1
                    iYesCount = iYesCount + 1
                Case 2
                    iNoCount = iNoCount + 1
                Case 3
                    iDNACount = iDNACount + 1
            End Select

            ' An existing row is incremented in SQL; a new row gets the totals computed
            ' above.
            If bRecord = True Then
                ' Incrementing in SQL avoids writing back counts read earlier, and ISNULL turns a
                ' NULL counter into 0 before adding. Example: response 3 adds 1 to ArticleHits and
                ' ArticleDNA and 0 to the other two.
                strSQL = "UPDATE tbl_kblog Set ArticleHits = ISNULL(ArticleHits, 0) + 1" & _
                         ", ArticleYes = ISNULL(ArticleYes, 0) + CASE WHEN " & intResponse.ToString() & " = 1 THEN 1 ELSE 0 END" & _
                         ", ArticleNo = ISNULL(ArticleNo, 0) + CASE WHEN " & intResponse.ToString() & " = 2 THEN 1 ELSE 0 END" & _
                         ", ArticleDNA = ISNULL(ArticleDNA, 0) + CASE WHEN " & intResponse.ToString() & " = 3 THEN 1 ELSE 0 END" & _
                         " WHERE ArticleID = " & intArticleID.ToString()

            Else
                Dim strFields As String = "(ArticleID, ArticleHits, ArticleYes, ArticleNo, ArticleDNA)"

                ' For a first visit with response 2 this inserts hits 1, yes 0, no 1,
                ' not-applicable 0.
                Dim strValues As String = "(" & intArticleID.ToString() & ", " & iHitCount.ToString() & _
                                         ", " & iYesCount.ToString() & ", " & iNoCount.ToString() & _
                                         ", " & iDNACount.ToString() & ")"

                strSQL = "INSERT INTO tbl_kblog " & strFields & " VALUES " & strValues
            End If
            ' The affected-row count is stored but never checked or returned.
            iResult = SQLHelper.ExecuteNonQuery(strConnString, CommandType.Text, strSQL)
        Catch
        End Try
    End Function


End Class
