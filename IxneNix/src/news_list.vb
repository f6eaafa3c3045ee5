' Lists hot news items in a DataGrid for an administrator, or for a member of the queue named by
' the recordtypeid query value, and can delete one item first. Page_Load checks access and sends
' everyone else to the denied page. On first load it deletes the item given by del=1 and newsid if
' allowed, then calls Set_NewsItems. Set_NewsItems builds a query filtered by title initial and,
' for non-administrators, by record type, then binds the rows to dgNews. CheckNews then runs for
' each bound row to attach a click script and format the dates by region.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Imports CustomItemHandler
Public Class news_list
	Inherits System.Web.UI.Page

	Protected WithEvents dgNews As System.Web.UI.WebControls.DataGrid

    Dim strSQL As String
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' The region setting picks the date format in CheckNews: 1 shows month first, and any other
    ''' value shows day first.
    ''' </summary>
    Dim intRegion As Int32 = ConfigurationSettings.AppSettings("Region")
    Dim hshSystemLabels As New Hashtable()
    Dim oHotNewsDetails As New HotNewsDetails
    Dim oSecurityCheck As New SecurityCheck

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
        ' For a request that reaches the list, exactly one flag is set. intRecordTypeID stays 0
        ' for administrators, whose list is not filtered by record type.
        Dim blnAdmin As Boolean = False
        Dim blnUser As Boolean = False
        Dim intNewsID As Int32
        Dim intRecordTypeID As Int32

        hshSystemLabels = CType(CType(Application("OHS_LABELS"), Hashtable), Hashtable)

        ' A failed check, and a user who is neither administrator nor a member of the queue, both
        ' go to the denied page. Redirect ends the response, so nothing below runs for them.
        If oSecurityCheck.RunCheck then
            If oSecurityCheck.IsAdministrator Then
                blnAdmin = True
            ElseIf IsNumeric(Request.QueryString("recordtypeid")) AndAlso oSecurityCheck.IsQueueMember(CInt(Request.QueryString("recordtypeid"))) Then
                intRecordTypeID = Request.QueryString("recordtypeid")
                blnUser = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If

        If Not blnAdmin And Not blnUser Then
            Response.Redirect("../../denied.aspx")
        End If

		' Deletion and binding run only on first load, so a postback never repeats a delete taken
		' from the query string.
		If Not Page.IsPostBack Then
            If IsNumeric(Request.QueryString("del")) Then
                If CType(Request.QueryString("del"), Int32) = 1 Then
                    If IsNumeric(Request.QueryString("newsid")) Then
                        intNewsID = Request.QueryString("newsid")
                        oHotNewsDetails.NewsID = intNewsID
                        ' The item is loaded first so its record type can be compared. A
                        ' non-administrator may delete only items of their own queue, and an id
                        ' that does not load is ignored.
                        If oHotNewsDetails.GetHotNewsItem Then
                            If oHotNewsDetails.RecordTypeID = intRecordTypeID Or blnAdmin Then
                                Delete_NewsItem(intNewsID)
                            End If
                        End If
                    End If
                End If
            End If

            ' Runs after any delete, so a removed item no longer appears in the grid.
            Set_NewsItems(blnAdmin, intRecordTypeID)
		End If
	End Sub

    ''' <summary>
    ''' Removes one row by id. It is called only from Page_Load after the record type check.
    ''' </summary>
    Function Delete_NewsItem(ByVal intNewsID As Int32)
        Dim intResult As Int32
        Dim strRemoveSQL As String
        strRemoveSQL = "DELETE FROM tbl_HotNews WHERE NewsID = " & intNewsID.ToString
        intResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strRemoveSQL)
    End Function

    Function Set_NewsItems(ByVal blnAdmin As Boolean, ByVal intRecordTypeID As Int32)
        Dim dspHotNewsItems As DataSet
        Dim intAlpha As Int32
        Dim strAlpha As String

        ' The alpha value picks the title initial. Values 1 to 26 map to A to Z through Chr(n +
        ' 64), so 3 gives Chr(67), "C". A value of 27 means no letter filter. Any other number, or
        ' a missing or non-numeric value, falls back to 1, which is "A".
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
            intAlpha = 1
            strAlpha = Chr(intAlpha + 64)
        End If
        
        strSQL = "SELECT tbl_HotNews.NewsID, tbl_HotNews.NewsTitle, tbl_HotNews.NewsStartDate, tbl_HotNews.NewsEndDate, (Select RecordType From tbl_RecordTypes Where RecordTypeID = tbl_HotNews.RecordTypeID) As RecordType FROM tbl_HotNews"

        If strAlpha <> "" Then
            strSQL = strSQL & " WHERE tbl_HotNews.NewsTitle Like '" & strAlpha & "%'"
        End If

        ' The record type clause joins with AND when the letter filter has already added WHERE,
        ' and starts the WHERE clause otherwise. For example, alpha=27 for a queue member leaves
        ' only the record type filter.
        If Not blnAdmin Then
            If strAlpha <> "" Then
                strSQL = strSQL & " AND tbl_HotNews.RecordTypeID = " & intRecordTypeID.ToString
            Else
                strSQL = strSQL & " WHERE tbl_HotNews.RecordTypeID = " & intRecordTypeID.ToString
            End If
        End If

        strSQL = strSQL & " ORDER BY tbl_HotNews.NewsTitle"

        dspHotNewsItems = New DataSet()
        dspHotNewsItems = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        ' The grid binds to the default view of the first table, so rows keep the title order set
        ' by ORDER BY.
        dgNews.DataSource = dspHotNewsItems.Tables(0).DefaultView()
        dgNews.DataBind()

        dspHotNewsItems.Dispose()
        dspHotNewsItems = Nothing
    End Function

    ''' <summary>
    ''' Handles each bound grid row. Header, footer and other row types are skipped because they
    ''' carry no data row.
    ''' </summary>
    Sub CheckNews(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drvResults As DataRowView
            Dim intNewsID As Integer
            Dim strNewsTitle As String
            Dim lblTemp As Label
            drvResults = objArgs.Item.DataItem
            intNewsID = 0
            Dim newsstartdate As Date
            Dim strnewsenddate As String
            Dim newsenddate As Date
            Dim strCurrentStartDate As String
            strNewsTitle = ""
            If Not IsDBNull(drvResults("NewsID")) Then
                intNewsID = CType(drvResults("NewsID"), Int32)
            End If
            If Not IsDBNull(drvResults("NewsTitle")) Then
                strNewsTitle = CType(drvResults("NewsTitle"), String)
                ' Escapes the title for a single-quoted JavaScript string. Backslashes go first so
                ' the ones added by later replacements are not doubled; for example, O'Brien
                ' becomes O\'Brien.
                strNewsTitle = Replace(strNewsTitle, "\", "\\")
                strNewsTitle = Replace(strNewsTitle, "'", "\'")
                strNewsTitle = Replace(strNewsTitle, vbCr, "\r")
                strNewsTitle = Replace(strNewsTitle, vbLf, "\n")
            End If
            objArgs.Item.Attributes("onclick") = "cmdSelect(this, '" & intNewsID.ToString() & "', '" & strNewsTitle & "');"
            ' Each date label is filled only when its column is not null, and is left unchanged
            ' otherwise.
            lblTemp = objArgs.Item.FindControl("startdate")
            If Not IsDBNull(drvResults("NewsStartDate")) Then
                newsstartdate = CType(drvResults("NewsStartDate"), Date)
                ' Region 1 shows month/day/year, while region 2 and any other value show
                ' day/month/year.
                Select Case intRegion
                    Case 1
                        strCurrentStartDate = Format(newsstartdate, "MM/dd/yyyy")
                    Case 2
                        strCurrentStartDate = Format(newsstartdate, "dd/MM/yyyy")
                    Case Else
                        strCurrentStartDate = Format(newsstartdate, "dd/MM/yyyy")
                End Select
                lblTemp.Text = strCurrentStartDate
            End If
            lblTemp = objArgs.Item.FindControl("enddate")
            If Not IsDBNull(drvResults("NewsEndDate")) Then
                newsenddate = CType(drvResults("NewsEndDate"), Date)
                Select Case intRegion
                    Case 1
                        strnewsenddate = Format(newsenddate, "MM/dd/yyyy")
                    Case 2
                        strnewsenddate = Format(newsenddate, "dd/MM/yyyy")
                    Case Else
                        strnewsenddate = Format(newsenddate, "dd/MM/yyyy")
                End Select
                lblTemp.Text = strnewsenddate
            End If
        End If
    End Sub

End Class
