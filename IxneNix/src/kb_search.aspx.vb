' Runs a keyword search over knowledge-base articles and renders the matches as HTML. Page_Load
' reads the posted form fields, applies defaults and passes them to KB_Search. KB_Search builds a
' parameterized SQL WHERE clause from the keywords and optional category IDs, then runs it through
' SqlHelper. It turns each returned row into a block of links and summary text in the ltResults
' literal. The SQL text is kept in the class-level strSQL field, and the DSN and base URL come
' from AppSettings.
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Public Class kb_search
    Inherits System.Web.UI.Page
    Dim strSQL As String
    ''' <summary>
    ''' Connection string taken from the "DSN" app setting, used for every search.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Prefix for article links; each result's URL is this value followed directly by the numeric
    ''' ArticleID.
    ''' </summary>
    Dim strKBBaseURL As String = System.Configuration.ConfigurationSettings.AppSettings("KBBaseURL")

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Searches only when the request carries a body, so a plain GET just data-binds an empty
    ''' results area.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intKBMode As Integer
        If Request.TotalBytes Then
            ' A non-numeric or missing mode falls back to 0, which renders results without the
            ' insert links.
            If IsNumeric(Request.Form("txtFRM2KBMode")) Then
                intKBMode = Request.Form("txtFRM2KBMode")
            Else
                intKBMode = 0
            End If
            Dim strKeyWords As String = Request.Form("txtFRM2KeyWords")
            Dim strCategories As String = Request.Form("txtFRM2SearchCats")

            Dim intSearchUsing As Integer
            ' A non-numeric or missing value falls back to 1, which splits the keywords into
            ' separate words.
            If IsNumeric(Request.Form("txtFRM2SearchUsing")) Then
                intSearchUsing = Request.Form("txtFRM2SearchUsing")
            Else
                intSearchUsing = 1
            End If

            KB_Search(intKBMode, strKeyWords, strCategories, intSearchUsing)
        End If
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' Builds one LIKE test per column per keyword, ORs them together, and ANDs an optional
    ''' category filter. It fills ltResults with at most 50 rows, and with an empty string when
    ''' nothing matches.
    ''' </summary>
    Function KB_Search(ByVal intKBMode As Integer, ByVal strKeyWords As String, ByVal strCategories As String, ByVal intSearchUsing As String)
        Dim sbFirstResult As New System.Text.StringBuilder

        Dim intArticleID As Integer
        Dim strArticleNum As String
        Dim strSection1 As String
        Dim strArticleTitle As String
        Dim strCategoryTitle As String

        Dim j As Integer
        Dim l As Integer
        Dim strTempSQL As String = ""
        ' Despite its name, this is the number of column names searched (strArray indexes 1 to
        ' 15), not a row limit.
        Dim intNumResults As Integer = 15
        Dim intUseKeywordArray As Boolean
        Dim colParams As New List(Of SqlParameter)

        Dim strArray(20) As String

        strArray(1) = "ArticleTitle"
        strArray(2) = "ArticleGroup1"
        strArray(3) = "ArticleGroup2"
        strArray(4) = "ArticleGroup3"
        strArray(5) = "ArticleGroup4"
        strArray(6) = "ArticleGroup5"
        strArray(7) = "Section1"
        strArray(8) = "Section2"
        strArray(9) = "Section3"
        strArray(10) = "Section4"
        strArray(11) = "Section5"
        strArray(12) = "Section6"
        strArray(13) = "Section7"
        strArray(14) = "ArticleID"
        strArray(15) = "ArticleNum"

        If strKeyWords Is Nothing Then
            strKeyWords = ""
        End If

        ' Mode 2 matches the whole phrase; 1 and any other value match each word separately.
        Select Case intSearchUsing
            Case 1
                intUseKeywordArray = True
            Case 2
                intUseKeywordArray = False
            Case Else
                intUseKeywordArray = True
        End Select

        Dim strKeywordSearchArray() As String
        Dim intKeywordArrayCount As Integer

        If intUseKeywordArray = True Then
            ' For example, "disk  full" becomes {"disk","full"}, giving intKeywordArrayCount = 1
            ' and 15 × 2 = 30 LIKE terms.
            strKeywordSearchArray = strKeyWords.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Blank input still gets one empty keyword, so @Keyword0 is "" and LIKE '%%' matches
            ' any non-null value instead of leaving the WHERE clause empty.
            If strKeywordSearchArray.Length = 0 Then
                strKeywordSearchArray = New String() {""}
            End If
            intKeywordArrayCount = UBound(strKeywordSearchArray)
        Else
            intKeywordArrayCount = 0
            ReDim strKeywordSearchArray(0)
            strKeywordSearchArray(0) = strKeyWords
        End If

        Dim strCategoryArray() As String
        Dim intCategoryArrayCount As Integer = -1

        ' Categories arrive comma-separated; "3,7" yields two parameters, @Category0 and
        ' @Category1.
        If strCategories <> "" Then
            strCategoryArray = Split(strCategories, ",")
            intCategoryArrayCount = UBound(strCategoryArray)
        End If


        ' TOP 50 caps the rows returned. The searched Section5 to Section7 columns are filtered on
        ' but not selected.
        strSQL = "SELECT TOP 50 tbl_kbarticles.ArticleNum, tbl_kbarticles.ArticleID, tbl_kbarticles.ArticleTitle, tbl_kbarticles.ArticleDate, tbl_kbarticles.ArticleUpdate, tbl_kbarticles.ArticleGroup1, tbl_kbarticles.ArticleGroup2, tbl_kbarticles.ArticleGroup3, tbl_kbarticles.ArticleGroup4, tbl_kbarticles.ArticleGroup5, tbl_kbarticles.Section1, tbl_kbarticles.Section2, tbl_kbarticles.Section3, tbl_kbarticles.Section4, tbl_kbarticles.CategoryID, tbl_kbcategory.CategoryTitle FROM tbl_kbarticles INNER JOIN tbl_kbcategory ON tbl_kbarticles.CategoryID = tbl_kbcategory.CategoryID WHERE "
        If intUseKeywordArray = True Then
            ' Keywords travel only as parameters; the SQL text holds just the generated parameter
            ' names and fixed column names.
            For l = 0 To intKeywordArrayCount
                colParams.Add(New SqlParameter("@Keyword" & l.ToString, strKeywordSearchArray(l)))
            Next
            strTempSQL &= "("
            For j = 1 To intNumResults
                For l = 0 To intKeywordArrayCount
                    strTempSQL &= "tbl_kbarticles." & strArray(j) & " Like '%' + @Keyword" & l.ToString & " + '%'"
                    ' Joins keyword terms within one column; the j test below joins columns, so
                    ' every term ends up ORed with no trailing Or.
                    If l <> intKeywordArrayCount And intKeywordArrayCount <> 0 Then
                        strTempSQL &= " Or "
                    End If
                Next
                If j <> intNumResults Then
                    strTempSQL &= " Or "
                End If
            Next
            ' The parentheses keep the category AND applied to the whole OR group rather than only
            ' to its last term.
            strTempSQL &= ")"
            strSQL &= strTempSQL
        End If
        If intUseKeywordArray = False Then
            colParams.Add(New SqlParameter("@KeywordAll", strKeyWords))
            strSQL &= "("
            For j = 1 To intNumResults
                strSQL &= "tbl_kbarticles." & strArray(j) & " Like '%' + @KeywordAll + '%'"
                If j <> intNumResults Then
                    strSQL &= " Or "
                End If
            Next
            strSQL &= ")"
        End If

        ' The parenthesized OR list lets any listed category match, producing " And
        ' (tbl_kbarticles.CategoryID = @Category0 Or tbl_kbarticles.CategoryID = @Category1)" for
        ' two IDs.
        If intCategoryArrayCount <> -1 Then
            For l = 0 To intCategoryArrayCount
                If l = 0 Then
                    strSQL &= " And (tbl_kbarticles.CategoryID = @Category" & l.ToString
                Else
                    strSQL &= " Or tbl_kbarticles.CategoryID = @Category" & l.ToString
                End If
                colParams.Add(New SqlParameter("@Category" & l.ToString, strCategoryArray(l)))
            Next
            strSQL &= ")"
        End If


        Dim dr As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, colParams.ToArray())
        While dr.Read()
            ' NULL columns become 0 or "" so the string building below never sees DBNull.
            If Not IsDBNull(dr("ArticleID")) Then
                intArticleID = dr("ArticleID")
            Else
                intArticleID = 0
            End If
            If Not IsDBNull(dr("ArticleNum")) Then
                strArticleNum = dr("ArticleNum")
            Else
                strArticleNum = ""
            End If
            If Not IsDBNull(dr("Section1")) Then
                strSection1 = dr("Section1")
            Else
                strSection1 = ""
            End If
            If Not IsDBNull(dr("ArticleTitle")) Then
                strArticleTitle = dr("ArticleTitle")
            Else
                strArticleTitle = ""
            End If
            If Not IsDBNull(dr("CategoryTitle")) Then
                strCategoryTitle = dr("CategoryTitle")
            Else
                strCategoryTitle = ""
            End If

            Dim strKBURL As String = strKBBaseURL & intArticleID.ToString

            ' Backticks stand in for double quotes in these literals and are swapped for Chr(34)
            ' before appending.
            sbFirstResult.Append(Replace("<span class=`style1`>", "`", Chr(34)))
            sbFirstResult.Append(Replace("<a href=`" & strKBURL & "` target=`_blank`><span class=`kblink`>" & strArticleTitle & "</span></a>", "`", Chr(34)))

            ' Mode 1 adds two links that call the page script cmdUpdate with the article ID and 1
            ' (insert solution) or 2 (insert hyperlink).
            If intKBMode = 1 Then
                sbFirstResult.Append(Replace("<A HREF=`JavaScript:cmdUpdate(" & intArticleID.ToString & ", 1);`><img src=`../../images/insert1.gif` hspace=`2` border=`0` alt=`Click to insert solution`></A> ", "`", Chr(34)))
                sbFirstResult.Append(Replace("<A HREF=`JavaScript:cmdUpdate(" & intArticleID.ToString & ", 2);`><img src=`../../images/wlink.gif` hspace=`2` border=`0` alt=`Click to insert hyperlink`></A> ", "`", Chr(34)))
            End If

            sbFirstResult.Append("<br>")
            sbFirstResult.Append(strKBURL & "<br>")
            sbFirstResult.Append(Replace("<span class=`bold1`>Summary: </span>", "`", Chr(34)) & strSection1 & "<br>")
            sbFirstResult.Append(Replace("<span class=`bold1`>Category: </span>", "`", Chr(34)) & strCategoryTitle & "<br>")
            sbFirstResult.Append("<br>")
            sbFirstResult.Append("</span>")
        End While
        ' The reader is closed once all rows are consumed; an exception inside the loop would
        ' leave it open.
        dr.Close()
        dr = Nothing
        ltResults.Text = sbFirstResult.ToString

    End Function
End Class
