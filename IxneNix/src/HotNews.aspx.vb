Imports System.Data.SqlClient       'Reference to the MS SQLServer .NET Data Provider
Imports Microsoft.ApplicationBlocks.Data    'Reference to Data Access Application Block
Imports IxneNix.CustFunc
Imports System.Web.UI.WebControls

Public Class HotNews
    Inherits System.Web.UI.Page

    Protected WithEvents dgHotNews As System.Web.UI.WebControls.DataGrid

    Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Public oUtils1 As New utils1()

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

        If Not Page.IsPostBack Then

            Dim intRecordTypeID As Integer

            If IsNumeric(Request.QueryString("recordtypeid")) Then
                intRecordTypeID = Request.QueryString("recordtypeid")
            End If

            Call Show_HotNews(intRecordTypeID)
            Page.DataBind()
        End If
    End Sub

    Public Function Show_HotNews(ByVal intRecordTypeID As Integer)

        Dim dsHotNews As DataSet
        Dim sEDate As String
        Dim strSDate As String

        Dim intYear As String
        Dim intMonth As String

        intYear = Year(Now()).ToString
        intMonth = Month(Now()).ToString

        strSDate = intYear & "-" & intMonth & "-" & "01"
        sEDate = Year(Now()) & "-" & Month(Now()) & "-" & Day(Now)

        strSQL = "SELECT tbl_HotNews.NewsID, tbl_HotNews.NewsTitle, tbl_HotNews.CategoryID, tbl_HotNews.NewsStartDate, tbl_HotNews.NewsEndDate, tbl_HotNews.NewsItem, tbl_HotNews.NewsPublish, tbl_HotNewsCategories.CategoryTitle FROM tbl_HotNews LEFT OUTER JOIN tbl_HotNewsCategories ON tbl_HotNews.CategoryID = tbl_HotNewsCategories.CategoryID WHERE (DateDiff(d,NewsStartDate,'" & sEDate & "') >= 0 And DateDiff(d,NewsEndDate,'" & sEDate & "') <= 0) AND (select RecordTypeID from tbl_HotNewsPublishing where NewsID = tbl_HotNews.NewsID and RecordTypeID = " & intRecordTypeID.ToString & ") = " & intRecordTypeID.ToString & " AND (NewsPublish = 1) Order By NewsStartDate, NewsID DESC"

        dsHotNews = New DataSet

        dsHotNews = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        dgHotNews.DataSource = dsHotNews.Tables(0).DefaultView
        dgHotNews.DataBind()

        dsHotNews.Dispose()
        dsHotNews = Nothing

    End Function

    Public Sub CheckNews(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        'Checks the dgHotNews datagrid for bound items (records) and formats the
        'news date range based on regional settings for display.
        Dim objDateRangeLabel As Label

        Dim strEndDate, strStartDate As String
        Dim datEndDate, datStartDate As Date

        'If item is a record (not a header or footer) then proceed
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then

            'objDataRowView, holds the entire DataRow object that is being processed in the Data Bound data grid
            'This can be used to reference any particular value in the incoming datarow and format the display
            Dim objDataRowView As DataRowView
            objDataRowView = objArgs.Item.DataItem()

            'Assign the onclick attribute for the row
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this);"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this);"

            'Format the news dates based on the regional settings of the client.
            objDateRangeLabel = objArgs.Item.FindControl("daterange")

            If Not IsDBNull(objDataRowView("NewsStartDate")) Then
                datStartDate = objDataRowView("NewsStartDate")

                Select Case intRegion
                    Case 1
                        strStartDate = Format(datStartDate, "MM/dd/yyyy")
                    Case 2
                        strStartDate = Format(datStartDate, "dd/MM/yyyy")
                    Case Else
                        strStartDate = Format(datStartDate, "dd/MM/yyyy")
                End Select
            End If

            If Not IsDBNull(objDataRowView("NewsEndDate")) Then
                datEndDate = objDataRowView("NewsEndDate")

                Select Case intRegion
                    Case 1
                        strEndDate = Format(datEndDate, "MM/dd/yyyy")
                    Case 2
                        strEndDate = Format(datEndDate, "dd/MM/yyyy")
                    Case Else
                        strEndDate = Format(datEndDate, "dd/MM/yyyy")
                End Select
            End If

            If strStartDate <> strEndDate Then
                objDateRangeLabel.Text = strStartDate & " - " & strEndDate
            Else
                objDateRangeLabel.Text = strStartDate
            End If

        End If

    End Sub

End Class
