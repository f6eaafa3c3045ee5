' Lists knowledge-base articles in a grid, filtered by the first letter of the title and, for
' non-administrators, by the record type given in the recordtypeid query value. Page_Load admits
' administrators or members of that queue. On a first request it may delete one article, then
' calls Set_Articles to build the query and bind the grid. CheckArticle runs once per bound grid
' item. It gives each row a client click call carrying the article id and title, and formats the
' update date using the Region setting read when the page is built.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Imports CustomItemHandler
Public Class article_list
	Inherits System.Web.UI.Page

	Protected WithEvents dgArticles As System.Web.UI.WebControls.DataGrid

    Dim strSQL As String
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' The AppSettings string is converted to Int32 when the page object is created, so a
    ''' non-numeric Region value fails before Page_Load runs.
    ''' </summary>
    Dim intRegion As Int32 = ConfigurationSettings.AppSettings("Region")
    Dim oSecurityCheck As New SecurityCheck
    Dim oKnowledgeBase As New KnowledgeBase
    Dim hshSystemLabels As New Hashtable()

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim blnAdmin As Boolean = False
        Dim blnUser As Boolean = False
        Dim intArticleID As Int32
        Dim intQueueID As Int32

        ' Replaces the empty table created with the field by the application-wide label table,
        ' which is Nothing if that application key is unset.
        hshSystemLabels = CType(CType(Application("OHS_LABELS"), Hashtable), Hashtable)

        If oSecurityCheck.RunCheck then
            If oSecurityCheck.IsAdministrator Then
                blnAdmin = True
            ElseIf IsNumeric(Request.QueryString("recordtypeid")) AndAlso oSecurityCheck.IsQueueMember(CInt(Request.QueryString("recordtypeid"))) Then
                intQueueID = Request.QueryString("recordtypeid")
                blnUser = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If

        If Not blnAdmin And Not blnUser Then
            Response.Redirect("../../denied.aspx")
        End If

        If Not Page.IsPostBack Then
            ' Deletion needs del=1 and a numeric articleid, and happens only when the article
            ' lookup reports success.
            If IsNumeric(Request.QueryString("del")) Then
                If CType(Request.QueryString("del"), Int32) = 1 Then
                    If IsNumeric(Request.QueryString("articleid")) Then
                        intArticleID = Request.QueryString("articleid")
                        oKnowledgeBase.ArticleID = intArticleID
                        If oKnowledgeBase.GetKnowledgeBaseArticle Then
                            ' For a queue member intQueueID holds recordtypeid, so they may delete
                            ' only articles of their own record type. An administrator's
                            ' intQueueID stays 0, but the admin flag allows any article.
                            If oKnowledgeBase.RecordTypeID = intQueueID Or blnAdmin Then
                                Delete_Article(intArticleID)
                            End If
                        End If
                    End If
                End If
            End If

            ' For administrators the queue id passed here is ignored, because Set_Articles adds
            ' the record-type filter only for non-administrators.
            Set_Articles(blnAdmin, intQueueID)
        End If
    End Sub

    Function Delete_Article(ByVal intArticleID As Int32)
        Dim intResult As Int32
        Dim strRemoveSQL As String
        strRemoveSQL = "DELETE FROM tbl_kbarticles WHERE ArticleID = " & intArticleID.ToString
        intResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strRemoveSQL)
    End Function

    Function Set_Articles(ByVal blnAdmin As Boolean, ByVal intQueueID As Int32)
        Dim dspArticles As DataSet
        Dim intAlpha As Int32
        Dim strAlpha As String

        ' The alpha value picks the title's first letter. 1 to 26 map to A to Z through Chr(n +
        ' 64), so 3 gives Chr(67) = "C". 27 means no letter filter. Other numbers fall back to 1
        ' ("A").
        If IsNumeric(Request.QueryString("alpha")) Then
            intAlpha = CType(Request.QueryString("alpha"), Int32)
            If intAlpha = 27 Then
                strAlpha = ""
            Else
                If intAlpha < 1 Or intAlpha > 26 Then
                    intAlpha = 1
                End If
                strAlpha = Chr(intAlpha + 64)
            End If
        Else
            ' A missing or non-numeric alpha also defaults to titles starting with "A".
            intAlpha = 1
            strAlpha = Chr(intAlpha + 64)
        End If

		    ' The correlated subquery looks up each article's record type name by its
		    ' RecordTypeID.
		    strSQL = "SELECT tbl_kbarticles.ArticleNum, tbl_kbarticles.ArticleID, tbl_kbarticles.ArticleTitle, tbl_kbarticles.ArticleUpdate, (Select RecordType From tbl_RecordTypes Where RecordTypeID = tbl_kbarticles.RecordTypeID) As RecordType FROM tbl_kbarticles"

		    If strAlpha <> "" Then
			    strSQL = strSQL & " WHERE tbl_kbarticles.ArticleTitle Like '" & strAlpha & "%'"
		    End If

            ' The record-type condition starts the WHERE clause only when no letter filter has
            ' opened it. With alpha=3 and queue 5 this gives "WHERE ArticleTitle Like 'C%' AND
            ' RecordTypeID = 5 ORDER BY ArticleTitle".
            If Not blnAdmin Then
                If strAlpha <> "" Then
			        strSQL = strSQL & " AND tbl_kbarticles.RecordTypeID = " & intQueueID.ToString
                Else
			        strSQL = strSQL & " WHERE tbl_kbarticles.RecordTypeID = " & intQueueID.ToString
                End If
		    End If

		    strSQL = strSQL & " ORDER BY tbl_kbarticles.ArticleTitle"

		    dspArticles = New DataSet()
		    dspArticles = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

		    ' The grid copies its rows during DataBind, so disposing the DataSet afterwards leaves
		    ' the rendered items intact.
		    dgArticles.DataSource = dspArticles.Tables(0).DefaultView()
		    dgArticles.DataBind()

		    dspArticles.Dispose()
		    dspArticles = Nothing
    End Function

    Sub CheckArticle(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        ' Header, footer and pager items carry no data row, so only item and alternating item rows
        ' are handled.
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drvResults As DataRowView
            Dim intArticleID As Integer
            Dim strArticleTitle As String
            Dim lblTemp As Label
            Dim datDate As DateTime
            drvResults = objArgs.Item.DataItem
            ' A null ArticleID is passed to the client as 0, and a null title as an empty string.
            intArticleID = 0
            strArticleTitle = ""
            If Not IsDBNull(drvResults("ArticleID")) Then
                intArticleID = CType(drvResults("ArticleID"), Int32)
            End If
            If Not IsDBNull(drvResults("ArticleTitle")) Then
                strArticleTitle = CType(drvResults("ArticleTitle"), String)
                ' Backslashes are doubled before quotes are escaped, so the title fits inside a
                ' single-quoted JavaScript string; "O'Brien" becomes "O\'Brien". Escaping quotes
                ' first would double the added backslash and end the string early.
                strArticleTitle = Replace(strArticleTitle, "\", "\\")
                strArticleTitle = Replace(strArticleTitle, "'", "\'")
            End If
            objArgs.Item.Attributes("onclick") = "cmdSelect(this, '" & intArticleID.ToString() & "', '" & strArticleTitle & "');"

            ' The "lastdate" label is found inside the row; when ArticleUpdate is null its text is
            ' left unchanged.
            lblTemp = objArgs.Item.FindControl("lastdate")

            If Not IsDBNull(drvResults("ArticleUpdate")) Then
                datDate = CType(drvResults("ArticleUpdate"), DateTime)
                Dim strDesc As String
                ' Region 1 puts the month first; 2 and any other value put the day first. Day 5 of
                ' month 3 prints as "03/05/..." or "05/03/...", followed by a 12-hour time with AM
                ' or PM.
                Select Case intRegion
                    Case 1
                        strDesc = Format(datDate, "MM/dd/yyyy h:mm:ss tt")
                    Case 2
                        strDesc = Format(datDate, "dd/MM/yyyy h:mm:ss tt")
                    Case Else
                        strDesc = Format(datDate, "dd/MM/yyyy h:mm:ss tt")
                End Select
                lblTemp.Text = strDesc
            End If
        End If
    End Sub

End Class
