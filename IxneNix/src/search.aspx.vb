' Page for searching hazard or incident records by keyword, status, date field and date range,
' showing sortable results one page at a time in one of two DataGrids. Page_Load first checks
' access. On the first request it fills the dropdowns and the start and end date pickers. On a
' postback it reads its state back from hidden fields: the record-type change flag, sort order,
' page number, page offset and page count. It then either rebuilds the lists that depend on record
' type or runs a search. Each search method turns the keywords and the strSearchAreas table into a
' LIKE filter and passes it with the paging and sort values to a stored procedure through
' SqlHelper. It binds the result and rewrites the column headers as sort links. CheckHazard and
' CheckIncident format each bound row, and the Region setting chooses the date layout they use.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports Microsoft.ApplicationBlocks.Data

Public Class search
    Inherits System.Web.UI.Page

    ' controls from form
    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents ltSysMsg As System.Web.UI.WebControls.Literal
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnChangeRecordType As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtOrderByID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKeywords As System.Web.UI.WebControls.TextBox
    Protected WithEvents dgHazards As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgIncidents As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lstRecordType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstSearchUsing As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstSearchWithin As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstDateField As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTemp As System.Web.UI.WebControls.Label
    Protected WithEvents field2 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field3 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field4 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field5 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field6 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field7 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents startDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents endDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDir As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents ltSearchTab As System.Web.UI.WebControls.Literal

    ' Misc
    Dim strSQL As String
    ''' <summary>
    ''' Connection string from the DSN app setting; every SqlHelper call on this page uses it.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Region setting: 1 makes the row handlers print month-first dates; any other value gives
    ''' day-first dates.
    ''' </summary>
    Dim intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    Dim intReqUserID As Integer
    ''' <summary>
    ''' Page count from the previous response, read back from txtMaxPages on a postback and used to
    ''' clamp the requested page.
    ''' </summary>
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    ''' <summary>
    ''' Page offset from txtDir, added to the current page number; stays 0 when txtDir is not
    ''' numeric.
    ''' </summary>
    Dim intDirection As Integer
    ''' <summary>
    ''' 1 selects hazards and 2 selects incidents, matching the values Set_RecordType gives its list
    ''' items.
    ''' </summary>
    Dim intRecordTypeID As Integer
    Public oUtils1 As New utils1
    ''' <summary>
    ''' Indexed as (record type, search area, kind): kind 1 is the label shown in the Search Within
    ''' list and kind 2 is the column name put into the filter. Index 0 of each dimension is unused,
    ''' and only areas 1 to 6 are filled.
    ''' </summary>
    Dim strSearchAreas(2, 10, 2) As String
    Dim oSecurityCheck As New SecurityCheck
    ''' <summary>
    ''' Replaced in Page_Load by the hashtable held in application state under OHS_LABELS.
    ''' </summary>
    Dim hshSystemLabels As New Hashtable()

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Control Display
        Dim intOrderByID As Integer
        ' intStatusID and intSearchWithin come from the lists on a search postback; intPreMonth
        ' and intPostMonth set how far the default date range reaches.
        Dim intStatusID, intSearchWithin, intPostMonth, intPreMonth As Integer
        intRecordTypeID = 1
        ' Default page size, kept when the PageSize setting is missing or not numeric.
        intPageSize = 10

        ' A numeric PageSize is clamped to 1..200: for example, 0 becomes 10 and 500 becomes 200.
        If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("PageSize")) Then
            intPageSize = CInt(System.Configuration.ConfigurationSettings.AppSettings("PageSize"))
            If intPageSize < 1 Then
                intPageSize = 10
            End If
            If intPageSize > 200 Then
                intPageSize = 200
            End If
        End If

        ' Months before today for the default start date; a negative setting is made positive, so
        ' -3 means 3 months back, and a missing value means 1.
        If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("SearchPreMonth")) Then
            intPreMonth = CInt(System.Configuration.ConfigurationSettings.AppSettings("SearchPreMonth"))
            If intPreMonth < 0 Then
                intPreMonth = intPreMonth * -1
            End If
        Else
            intPreMonth = 1
        End If

        ' Months after today for the default end date, with the same sign handling and default of
        ' 1 as the start setting.
        If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("SearchPostMonth")) Then
            intPostMonth = CInt(System.Configuration.ConfigurationSettings.AppSettings("SearchPostMonth"))
            If intPostMonth < 0 Then
                intPostMonth = intPostMonth * -1
            End If
        Else
            intPostMonth = 1
        End If

        hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

        ' Hazard labels for the Search Within list; position n here must match column n in the
        ' kind-2 rows below, because the list value is the position.
        strSearchAreas(1, 1, 1) = "Description"
        strSearchAreas(1, 2, 1) = "Details"
        strSearchAreas(1, 3, 1) = "Sugestion"
        strSearchAreas(1, 4, 1) = "Notes"
        strSearchAreas(1, 5, 1) = "Reference No."
        strSearchAreas(1, 6, 1) = "Reported By"

        strSearchAreas(2, 1, 1) = "Description"
        strSearchAreas(2, 2, 1) = "Details"
        strSearchAreas(2, 3, 1) = "Location"
        strSearchAreas(2, 4, 1) = "Witness"
        strSearchAreas(2, 5, 1) = "Reference No."
        strSearchAreas(2, 6, 1) = "Reported By"

        ' Column names that the search filters use; a selected list value of 5 filters on
        ' ReferenceNum for either record type.
        strSearchAreas(1, 1, 2) = "Description"
        strSearchAreas(1, 2, 2) = "Details"
        strSearchAreas(1, 3, 2) = "Suggestion"
        strSearchAreas(1, 4, 2) = "Notes"
        strSearchAreas(1, 5, 2) = "ReferenceNum"
        strSearchAreas(1, 6, 2) = "ReportedBy"

        strSearchAreas(2, 1, 2) = "Description"
        strSearchAreas(2, 2, 2) = "Details"
        strSearchAreas(2, 3, 2) = "Location"
        strSearchAreas(2, 4, 2) = "Witness"
        strSearchAreas(2, 5, 2) = "ReferenceNum"
        strSearchAreas(2, 6, 2) = "ReportedBy"


        ' Runs on every request before any list is built or any search runs;
        ' Response.Redirect(string) ends the response, so a denied user gets no further
        ' processing.
        If oSecurityCheck.RunCheck() Then
            intReqUserID = oSecurityCheck.UserID
        Else
            intReqUserID = -1
            Response.Redirect("denied.aspx")
        End If

        ' Set_Status, Set_RecordType, Set_SearchUsing and Set_Date add items without clearing, so
        ' they run only here; on postbacks the lists keep their items through view state.
        If Not Page.IsPostBack Then
            ' Backticks stand in for double quotes inside the tab markup and are swapped to real
            ' quotes before output.
            ltSearchTab.Text = Replace("<TD class=tabselected id=`tab1_1` title=`Record Search` onclick=`ontabChange1('1');` noWrap>Record Search</TD>", "`", Chr(34))
            Page.DataBind()
            Call Set_Status(0)
            Call Set_RecordType(0)
            Call Set_SearchWithin(intRecordTypeID, 1)
            Call Set_SearchUsing(0)
            Call Set_DateFields(intRecordTypeID, 0)
            ' set up the two date ranges
            Dim intDay, intMonth, intYear As Integer
            ' Start date = today minus intPreMonth months; DateAdd moves to the last valid day, so
            ' 31 March minus 1 month gives the end of February.
            intYear = Year(DateAdd(DateInterval.Month, (-1 * intPreMonth), Now()))
            intMonth = Month(DateAdd(DateInterval.Month, (-1 * intPreMonth), Now()))
            intDay = Day(DateAdd(DateInterval.Month, (-1 * intPreMonth), Now()))
            ' Mode 1 fills the start-date selects field2 to field4; mode 2 below fills the
            ' end-date selects field5 to field7.
            Call Set_Date(1, intDay, intMonth, intYear)
            intYear = Year(DateAdd(DateInterval.Month, intPostMonth, Now()))
            intMonth = Month(DateAdd(DateInterval.Month, intPostMonth, Now()))
            intDay = Day(DateAdd(DateInterval.Month, intPostMonth, Now()))
            Call Set_Date(2, intDay, intMonth, intYear)
            ' Order-by 0 sends @SortBy 0 with ascending @SortOrder 0, and no header link starts
            ' negated.
            intOrderByID = 0
            txtOrderByID.Value = intOrderByID.ToString()
            txtPageNum.Value = "1"
            txtMaxPages.Value = "1"
            ' Pager and both grids stay hidden until a search returns rows.
            tblPager.Visible = False
            dgHazards.Visible = False
            dgIncidents.Visible = False
            ' 0 marks an ordinary postback; the client sets 1 or 2 when the record type changes.
            hdnChangeRecordType.Value = "0"
        Else
            ' A flag of 1 or 2 rebuilds the lists that depend on record type and jumps to SkipList
            ' without searching; any other numeric value falls through to a search, and a
            ' non-numeric flag skips both.
            If IsNumeric(hdnChangeRecordType.Value) Then
                Select Case CInt(hdnChangeRecordType.Value)
                    Case 1
                        intRecordTypeID = 1
                        Call Set_SearchWithin(intRecordTypeID, 1)
                        Call Set_DateFields(intRecordTypeID, 0)
                        GoTo SkipList
                    Case 2
                        intRecordTypeID = 2
                        Call Set_SearchWithin(intRecordTypeID, 1)
                        Call Set_DateFields(intRecordTypeID, 0)
                        GoTo SkipList
                End Select

                ' These CInt calls need numeric values; a non-numeric txtOrderByID or txtMaxPages
                ' raises an exception here.
                intOrderByID = CInt(txtOrderByID.Value)
                intStatusID = CInt(lstStatus.SelectedItem.Value)
                intRecordTypeID = CInt(lstRecordType.SelectedItem.Value)
                intSearchWithin = CInt(lstSearchWithin.SelectedItem.Value)
                intMaxPages = CInt(txtMaxPages.Value)
                If IsNumeric(txtPageNum.Value) Then
                    intPageNum = CInt(txtPageNum.Value)
                Else
                    intPageNum = 1
                End If

                If IsNumeric(txtDir.Value) Then
                    intDirection = CInt(txtDir.Value)
                End If

                ' Applies the offset and then clamps: page 3 with offset +1 gives 4, and page 5 of
                ' 5 with offset +1 gives 6, clamped back to 5. The upper clamp runs last, so it
                ' wins.
                intPageNum = intPageNum + intDirection

                If intPageNum < 1 Then
                    intPageNum = 1
                End If
                If intPageNum > intMaxPages Then
                    intPageNum = intMaxPages
                End If

                Dim strKeywords As String
                strKeywords = txtKeywords.Text
                txtKeywords.Text = strKeywords
                ' The search uses these hidden date fields, not the field2 to field7 selects that
                ' Set_Date fills.
                Dim strStartDate As String = startDate.Value
                Dim strEndDate As String = endDate.Value
                ' Only types 1 and 2 search; any other value leaves intTotalRecords at 0 and shows
                ' the empty message.
                Select Case intRecordTypeID
                    Case 1
                        Call Hazard_Search_By_Page(strKeywords, intSearchWithin, intRecordTypeID, intStatusID, strStartDate, strEndDate, intOrderByID, intPageNum, intPageSize, intTotalRecords)
                    Case 2
                        Call Incident_Search_By_Page(strKeywords, intSearchWithin, intRecordTypeID, intStatusID, strStartDate, strEndDate, intOrderByID, intPageNum, intPageSize, intTotalRecords)
                End Select


                lblPageNum.Text = intPageNum.ToString()
                ' VB's / divides as floating point, so 25 records at 10 per page gives 2.5,
                ' rounded up to 3 pages, and 20 records gives exactly 2.
                intMaxPages = CInt(Math.Ceiling(CDbl(intTotalRecords / intPageSize)))
                lblNumPages.Text = intMaxPages.ToString()
                lblNumRecords.Text = intTotalRecords.ToString()
                ' Written back so the next postback starts from this page; txtDir goes to 0 so a
                ' plain repost does not move the page again.
                txtPageNum.Value = intPageNum.ToString()
                txtMaxPages.Value = intMaxPages.ToString()
                txtDir.Value = "0"

                ' With no rows, txtMaxPages is forced to 1 so the next clamp keeps the page at 1
                ' rather than 0.
                If intTotalRecords = 0 Then
                    ltSysMsg.Text = "<br>&nbsp;<b>No Records To Display</b>"
                    txtMaxPages.Value = "1"
                    tblPager.Visible = False
                    dgHazards.Visible = False
                    dgIncidents.Visible = False
                Else
                    ltSysMsg.Text = ""
                    tblPager.Visible = True
                    Select Case intRecordTypeID
                        Case 1
                            dgHazards.Visible = True
                            dgIncidents.Visible = False
                        Case 2
                            dgHazards.Visible = False
                            dgIncidents.Visible = True
                    End Select
                End If
            End If

' Reached both after a record-type change and after a normal search; clears the flag so the next
' postback searches unless the client sets it again.
SkipList:
            hdnChangeRecordType.Value = "0"
            Page.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Mode 1 fills and selects the start-date day, month and year selects, mode 2 does the same
    ''' for the end date, and any other mode does nothing. Item values are unpadded numbers, so
    ''' FindByValue("5") matches the item shown as 05.
    ''' </summary>
    Function Set_Date(ByVal intMode As Integer, ByVal intTheDay As Integer, ByVal intTheMonth As Integer, ByVal intTheYear As Integer)
        ' set up 0-31 DD 0-12 MM
        Dim intLoop, intMaxDays As Integer
        ' Index 0 is unused and indexes 1 to 12 hold month lengths; entry 2 is never read because
        ' February takes the branch below.
        Dim arDays(12) As Integer
        ' sets up days for leap year too
        ' year 2000 is divisible by 400, so it is still a leap year
        arDays(1) = 31
        arDays(2) = 28
        arDays(3) = 31
        arDays(4) = 30
        arDays(5) = 31
        arDays(6) = 30
        arDays(7) = 31
        arDays(8) = 31
        arDays(9) = 30
        arDays(10) = 31
        arDays(11) = 30
        arDays(12) = 31
        Dim strText As String

        Select Case intMode
            Case 1
                ' set up main search days
                If intTheMonth <> 2 Then
                    intMaxDays = arDays(intTheMonth)
                Else
                    ' A year divisible by 4 gives 29 days: 2024 / 4 = 506 = Int(506), while 2023 /
                    ' 4 = 505.75 differs from 505 and gives 28.
                    If intTheYear / 4 = Int(intTheYear / 4) Then
                        intMaxDays = 29
                    Else
                        intMaxDays = 28
                    End If
                End If
                ' 1 to 31 for the day control
                For intLoop = 1 To intMaxDays
                    strText = intLoop.ToString("00")
                    field2.Items.Add(New ListItem(strText, intLoop))
                Next
                field2.DataBind()
                intLoop = field2.Items.IndexOf(field2.Items.FindByValue(intTheDay.ToString()))
                ' If the day is not in the list, the select keeps its first item.
                If intLoop <> -1 Then field2.SelectedIndex = intLoop

                ' 1 to 12 for the month control
                For intLoop = 1 To 12
                    strText = intLoop.ToString("00")
                    field3.Items.Add(New ListItem(strText, intLoop))
                Next
                field3.DataBind()
                intLoop = field3.Items.IndexOf(field3.Items.FindByValue(intTheMonth.ToString()))
                If intLoop <> -1 Then field3.SelectedIndex = intLoop

                ' 2000 to five years past the current one for the year control
                For intLoop = 2000 To Year(Now()) + 5
                    strText = intLoop.ToString()
                    field4.Items.Add(New ListItem(strText, strText))
                Next
                field4.DataBind()
                intLoop = field4.Items.IndexOf(field4.Items.FindByValue(CStr(intTheYear)))
                If intLoop <> -1 Then field4.SelectedIndex = intLoop

            ' Same steps as mode 1, writing to the end-date selects.
            Case 2
                If intTheMonth <> 2 Then
                    intMaxDays = arDays(intTheMonth)
                Else
                    If intTheYear / 4 = Int(intTheYear / 4) Then
                        intMaxDays = 29
                    Else
                        intMaxDays = 28
                    End If
                End If
                ' 1 to 31 for the day control
                For intLoop = 1 To intMaxDays
                    strText = intLoop.ToString("00")
                    field5.Items.Add(New ListItem(strText, intLoop))
                Next
                field5.DataBind()
                intLoop = field5.Items.IndexOf(field5.Items.FindByValue(intTheDay.ToString()))
                If intLoop <> -1 Then field5.SelectedIndex = intLoop

                ' 1 to 12 for the month control
                For intLoop = 1 To 12
                    strText = intLoop.ToString("00")
                    field6.Items.Add(New ListItem(strText, intLoop))
                Next
                field6.DataBind()
                intLoop = field6.Items.IndexOf(field6.Items.FindByValue(intTheMonth.ToString()))
                If intLoop <> -1 Then field6.SelectedIndex = intLoop

                ' 2000 to five years past the current one for the year control
                For intLoop = 2000 To Year(Now()) + 5
                    strText = intLoop.ToString()
                    field7.Items.Add(New ListItem(strText, strText))
                Next
                field7.DataBind()
                intLoop = field7.Items.IndexOf(field7.Items.FindByValue(CStr(intTheYear)))
                If intLoop <> -1 Then field7.SelectedIndex = intLoop
        End Select
    End Function

    ''' <summary>
    ''' Adds the two record types; a list value of 0 keeps the first item, Hazards, selected.
    ''' </summary>
    Function Set_RecordType(ByVal intListValue As Integer)
        lstRecordType.Items.Add(New ListItem("Hazards", "1"))
        lstRecordType.Items.Add(New ListItem("Incidents", "2"))
        lstRecordType.DataBind()
        If intListValue <> 0 Then
            Dim nIndex As Integer = lstRecordType.Items.IndexOf(lstRecordType.Items.FindByValue(intListValue.ToString))
            If nIndex <> -1 Then lstRecordType.SelectedIndex = nIndex
        End If
        ' The client-side change handler posts back with hdnChangeRecordType set, and Page_Load
        ' then rebuilds the lists that depend on record type.
        lstRecordType.Attributes.Add("onchange", "cmdChangeRecordType();")
    End Function

    Function Set_Status(ByVal intListValue As Integer)
        ' Status rows, ordered by StatusID, become list items with StatusID as the value and
        ' Status as the text.
        strSQL = "Select StatusID, Status From tbl_Status Order By StatusID"
        Dim oDs As New DataSet(), nIndex As Integer
        oDs = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        lstStatus.DataSource = oDs.Tables(0).DefaultView
        lstStatus.DataValueField = "StatusID"
        lstStatus.DataTextField = "Status"
        lstStatus.DataBind()
        ' Inserted after binding so the fixed entries sit above the table rows; Doesn't Matter
        ' (101) is first and so selected by default.
        lstStatus.Items.Insert(0, New ListItem("Doesn't Matter", "101"))
        lstStatus.Items.Insert(1, New ListItem("Current", "100"))
        ' 0 leaves the default selection in place; any other value selects the matching StatusID
        ' if present.
        If intListValue <> 0 Then
            nIndex = lstStatus.Items.IndexOf(lstStatus.Items.FindByValue(intListValue.ToString))
            If nIndex <> -1 Then lstStatus.SelectedIndex = nIndex
        End If
        oDs.Dispose()
        oDs = Nothing
    End Function

    ''' <summary>
    ''' Cleared first so it can be rerun when the record type changes. Each non-empty label for the
    ''' type becomes an item whose value is its area index, and that value is later used as the
    ''' second index into strSearchAreas.
    ''' </summary>
    Function Set_SearchWithin(ByVal intRecordTypeID As Integer, ByVal intListValue As Integer)
        lstSearchWithin.Items.Clear()
        Dim intLoop, nIndex As Integer
        For intLoop = 1 To UBound(strSearchAreas, 2)
            If strSearchAreas(intRecordTypeID, intLoop, 1) <> "" Then
                lstSearchWithin.Items.Add(New ListItem(strSearchAreas(intRecordTypeID, intLoop, 1), intLoop.ToString))
            End If
        Next
        lstSearchWithin.DataBind()
        If intListValue <> 0 Then
            nIndex = lstSearchWithin.Items.IndexOf(lstSearchWithin.Items.FindByValue(intListValue.ToString))
            If nIndex <> -1 Then lstSearchWithin.SelectedIndex = nIndex
        End If
    End Function

    Function Set_DateFields(ByVal intRecordTypeID As Integer, ByVal intListValue As Integer)
        lstDateField.Items.Clear()
        lstDateField.Items.Add(New ListItem("Logged Date", "1"))
        Select Case intRecordTypeID
            Case 1
                lstDateField.Items.Add(New ListItem("Due Date", "2"))
                lstDateField.Items.Add(New ListItem("Date of Hazard", "3"))
            Case 2
                lstDateField.Items.Add(New ListItem("Due Date", "2"))
                lstDateField.Items.Add(New ListItem("Date of Incident", "3"))
        End Select
        lstDateField.DataBind()
        If intListValue <> 0 Then
            Dim nIndex As Integer = lstDateField.Items.IndexOf(lstDateField.Items.FindByValue(intListValue.ToString))
            If nIndex <> -1 Then lstDateField.SelectedIndex = nIndex
        End If
    End Function

    ''' <summary>
    ''' Value 1 is Any Words and 2 is Exact Phrase, read back by both search methods.
    ''' </summary>
    Function Set_SearchUsing(ByVal intListValue As Integer)
        lstSearchUsing.Items.Add(New ListItem("Any Words", "1"))
        lstSearchUsing.Items.Add(New ListItem("Exact Phrase", "2"))
        lstSearchUsing.DataBind()
        If intListValue <> 0 Then
            Dim nIndex As Integer = lstSearchUsing.Items.IndexOf(lstSearchUsing.Items.FindByValue(intListValue.ToString))
            If nIndex <> -1 Then lstSearchUsing.SelectedIndex = nIndex
        End If
    End Function

    ''' <summary>
    ''' Builds the keyword filter from the hazard column names, runs sp_Hazard_Search_By_Page for
    ''' one page and binds the rows to dgHazards. It returns the total match count through
    ''' intTotalRecords and rewrites the headers as sort links.
    ''' </summary>
    Function Hazard_Search_By_Page(ByVal strKeywords As String, ByVal intSearchWithin As Integer, _
        ByVal intRecordTypeID As Integer, ByVal intStatusID As Integer, ByVal strStartDate As String, _
        ByVal strEndDate As String, ByVal intOrderByID As Integer, ByVal intPageNum As Integer, _
        ByVal intPageSize As Integer, ByRef intTotalRecords As Integer)

        Dim intSortOrder As Integer ' 0 ascending 1 desending

        Dim boolAny As Boolean
        ' Holds the Search Using value, not a sort mode; any value other than 1 or 2 is treated as
        ' Any Words.
        Dim strSortMode As String = lstSearchUsing.SelectedItem.Value
        ' SearchMode [1 = Any words] or [2 = exact phrase]

        If strSortMode = CStr(1) Then   ' Any words
            boolAny = True
        ElseIf strSortMode = CStr(2) Then
            boolAny = False             ' Exact Phrase
        Else
            boolAny = True              ' default to Any Words
        End If

        ' set up the filter
        Dim strWord() As String, intSaLoop, intWordMax As Integer

        ' Doubles each single quote so the keyword text stays inside the quoted LIKE literal built
        ' below.
        strKeywords = Replace(strKeywords, "'", "''")
        If boolAny = True Then
            ' for any words loop through the words and "OR" them together
            strWord = Split(System.Text.RegularExpressions.Regex.Replace(Trim(strKeywords), " +", " "), " ")
            intWordMax = UBound(strWord) ' number of words - 1

        Else
            ' otherwise set intWordMax = 0 which is the max index of the array
            ' when a search for the exact phrase is requested
            intWordMax = 0
            ' Exact phrase keeps the whole string, with quotes doubled but no trimming, as a
            ' single search term.
            ReDim strWord(0)
            strWord(0) = strKeywords

        End If

        ' the search field drop down list box returns the number of the field
        ' to search in.  If it is 0 then they want to search in all fields available.

        Dim strFilter1 As String = ""
        Dim intSearchFieldMax As Integer
        ' 0 means search every area from 1 to the array's upper bound; otherwise only the selected
        ' area is searched.
        If intSearchWithin = 0 Then ' search in all field
            intSearchFieldMax = UBound(strSearchAreas, 2)
        Else
            intSearchFieldMax = 1
        End If

        For intSaLoop = 1 To intSearchFieldMax
            Dim intSearchArea As Integer
            ' With one area the loop runs once and uses the selected area index instead of the
            ' loop counter.
            If intSearchFieldMax = 1 Then ' searching only one field
                intSearchArea = intSearchWithin
            Else
                intSearchArea = intSaLoop
            End If

            For intWordLoop As Integer = 0 To intWordMax
                ' For area 1 and the words fire and exit this gives "Description Like '%fire%' Or
                ' Description Like '%exit%'"; no Or follows the last word.
                strFilter1 = strFilter1 & strSearchAreas(1, intSearchArea, 2) & " Like '%" & strWord(intWordLoop) & "%'"
                If intWordLoop <> intWordMax And intWordMax <> 0 Then strFilter1 = strFilter1 & " Or "
            Next
            ' When searching all areas, each area's terms are joined to the next with Or, so any
            ' match in any area qualifies.
            If intSaLoop <> intSearchFieldMax And intSearchFieldMax <> 1 Then strFilter1 = strFilter1 & " Or "
        Next

        Dim intDateMode As Integer
        ' Params for SP
        intDateMode = CInt(lstDateField.SelectedItem.Value)
        Dim myParam(9) As SqlParameter
        myParam(0) = New SqlParameter("@Filter", strFilter1)
        ' A status of 0 is sent as 100, the value of the Current item; other list values pass
        ' through unchanged.
        If intStatusID = 0 Then
            myParam(1) = New SqlParameter("@ReqStatusID", 100)
        Else
            myParam(1) = New SqlParameter("@ReqStatusID", intStatusID)
        End If
        ' The sign of intOrderByID carries the direction and its size names the column: 4 sends
        ' @SortBy 4 with @SortOrder 1, while -4 and 0 send @SortOrder 0.
        myParam(2) = New SqlParameter("@SortBy", Math.Abs(intOrderByID))
        If intOrderByID > 0 Then
            intSortOrder = 1
            myParam(3) = New SqlParameter("@SortOrder", intSortOrder)
        Else
            intSortOrder = 0
            myParam(3) = New SqlParameter("@SortOrder", intSortOrder)

        End If
        myParam(4) = New SqlParameter("@CurrentPage", intPageNum)
        myParam(5) = New SqlParameter("@PageSize", intPageSize)
        myParam(6) = New SqlParameter("@DateMode", intDateMode)
        myParam(7) = New SqlParameter("@StartDate", strStartDate)
        myParam(8) = New SqlParameter("@EndDate", strEndDate)
        ' Seeded with the current count and marked as output; its value is read back after the
        ' call.
        myParam(9) = New SqlParameter("@TotalRecords", intTotalRecords)
        myParam(9).Direction = ParameterDirection.Output
        Dim strStoredProc As String = "sp_Hazard_Search_By_Page"

        Dim oDs As DataSet
        Dim n As Integer
        Dim objValue As Integer
        Dim intOrderBys(10) As Integer
        oDs = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, strStoredProc, myParam)
        ' Read only after ExecuteDataset returns, once the procedure has set the output value.
        intTotalRecords = CInt(myParam(9).Value)
        ' do the query and bind it
        dgHazards.DataSource = oDs.Tables(0).DefaultView
        dgHazards.DataBind()
        ' clean up
        oDs = Nothing
        ' set up the order by ids
        For n = 1 To 10
            If n = Math.Abs(intOrderByID) Then
                objValue = intOrderByID * -1
            Else
                objValue = n
            End If
            intOrderBys(n) = objValue
        Next
        ' Grid columns 5 to 10 map to sort numbers 1, 4, 9, 5, 8 and 3, which reach the procedure
        ' as @SortBy when clicked.
        dgHazards.Columns(5).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(1).ToString & ");' title='Click to sort'>No.</a>"), String)
        dgHazards.Columns(6).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(4).ToString & ");' title='Click to sort'>Description</a>"), String)
        dgHazards.Columns(7).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(9).ToString & ");' title='Click to sort'>Logged</a>"), String)
        dgHazards.Columns(8).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(5).ToString & ");' title='Click to sort'>Date of hazard</a>"), String)
        dgHazards.Columns(9).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(8).ToString & ");' title='Click to sort'>Due</a>"), String)
        dgHazards.Columns(10).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(3).ToString & ");' title='Click to sort'>Status</a>"), String)
    End Function

    ''' <summary>
    ''' Does the same as Hazard_Search_By_Page for incidents: it takes column names from record-type
    ''' row 2 of strSearchAreas, calls sp_Incident_Search_By_Page and fills dgIncidents.
    ''' </summary>
    Function Incident_Search_By_Page(ByVal strKeywords As String, ByVal intSearchWithin As Integer, _
       ByVal intRecordTypeID As Integer, ByVal intStatusID As Integer, ByVal strStartDate As String, _
       ByVal strEndDate As String, ByVal intOrderByID As Integer, ByVal intPageNum As Integer, _
       ByVal intPageSize As Integer, ByRef intTotalRecords As Integer)

        ' misc variables
        Dim intSortOrder As Integer ' 0 ascending 1 desending
        Dim strFilter1, strSearchMode, strStoredProc As String ' SearchMode [1 = Any words] or [2 = exact phrase]
        Dim boolAny As Boolean
        Dim intSaLoop, intWordMax As Integer
        Dim strWord() As String
        Dim intOrderBys(10) As Integer
        Dim intDateMode, intSearchFieldMax As Integer
        Dim n As Integer
        Dim objValue As Integer

        ' 1 selects Any Words, 2 Exact Phrase, and any other value falls back to Any Words.
        strSearchMode = lstSearchUsing.SelectedItem.Value

        If strSearchMode = CStr(1) Then
            boolAny = True
        ElseIf strSearchMode = CStr(2) Then
            boolAny = False
        Else
            boolAny = True
        End If
        ' Doubles single quotes before the words are split or used whole, as in the hazard search.
        strKeywords = Replace(strKeywords, "'", "''")
        If boolAny = True Then
            ' for any words
            strWord = Split(System.Text.RegularExpressions.Regex.Replace(Trim(strKeywords), " +", " "), " ")
            intWordMax = UBound(strWord) ' number of words - 1

        Else
            ' for exact words
            intWordMax = 0
            ReDim strWord(0)
            strWord(0) = strKeywords

        End If

        ' set up the filter
        strFilter1 = ""
        If intSearchWithin = 0 Then ' search in all field
            intSearchFieldMax = UBound(strSearchAreas, 2)
        Else
            intSearchFieldMax = 1
        End If
        For intSaLoop = 1 To intSearchFieldMax
            Dim intSearchArea As Integer
            If intSearchFieldMax = 1 Then ' searching only one field
                intSearchArea = intSearchWithin
            Else
                intSearchArea = intSaLoop
            End If

            For intWordLoop As Integer = 0 To intWordMax
                ' Builds column-name LIKE terms from the incident column names in the same way as
                ' the hazard filter.
                strFilter1 = strFilter1 & strSearchAreas(2, intSearchArea, 2) & " Like '%" & strWord(intWordLoop) & "%'"
                If intWordLoop <> intWordMax And intWordMax <> 0 Then strFilter1 = strFilter1 & " Or "
            Next
            If intSaLoop <> intSearchFieldMax And intSearchFieldMax <> 1 Then strFilter1 = strFilter1 & " Or "
        Next

        intDateMode = CInt(lstDateField.SelectedItem.Value)

        ' Params for SP
        Dim myParam(9) As SqlParameter
        myParam(0) = New SqlParameter("@Filter", strFilter1)
        ' A status of 0 becomes 100, the value of the Current item.
        If intStatusID = 0 Then
            myParam(1) = New SqlParameter("@ReqStatusID", 100)
        Else
            myParam(1) = New SqlParameter("@ReqStatusID", intStatusID)
        End If
        ' As in the hazard search, a positive order-by sends @SortOrder 1, and zero or negative
        ' sends 0.
        myParam(2) = New SqlParameter("@SortBy", Math.Abs(intOrderByID))
        If intOrderByID > 0 Then
            intSortOrder = 1
            myParam(3) = New SqlParameter("@SortOrder", intSortOrder)
        Else
            intSortOrder = 0
            myParam(3) = New SqlParameter("@SortOrder", intSortOrder)
        End If
        myParam(4) = New SqlParameter("@CurrentPage", intPageNum)
        myParam(5) = New SqlParameter("@PageSize", intPageSize)
        myParam(6) = New SqlParameter("@DateMode", intDateMode)
        myParam(7) = New SqlParameter("@StartDate", strStartDate)
        myParam(8) = New SqlParameter("@EndDate", strEndDate)
        myParam(9) = New SqlParameter("@TotalRecords", intTotalRecords)
        myParam(9).Direction = ParameterDirection.Output
        strStoredProc = "sp_Incident_Search_By_Page"

        Dim oDs As DataSet
        oDs = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, strStoredProc, myParam)
        intTotalRecords = CInt(myParam(9).Value)
        ' do the query and bind it
        dgIncidents.DataSource = oDs.Tables(0).DefaultView
        dgIncidents.DataBind()
        ' clean up
        oDs = Nothing
        ' set up the order by ids
        For n = 1 To 10
            ' The sorted column's link carries the negated value, so a second click reverses the
            ' direction.
            If n = Math.Abs(intOrderByID) Then
                objValue = intOrderByID * -1
            Else
                objValue = n
            End If
            intOrderBys(n) = objValue
        Next
        ' Incident grid columns 5 to 10 map to sort numbers 1, 5, 8, 6, 3 and 4, an order
        ' different from the hazard grid.
        dgIncidents.Columns(5).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(1).ToString & ");' title='Click to sort'>No.</a>"), String)
        dgIncidents.Columns(6).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(5).ToString & ");' title='Click to sort'>Description</a>"), String)
        dgIncidents.Columns(7).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(8).ToString & ");' title='Click to sort'>Logged</a>"), String)
        dgIncidents.Columns(8).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(6).ToString & ");' title='Click to sort'>Date of incident</a>"), String)
        dgIncidents.Columns(9).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(3).ToString & ");' title='Click to sort'>Due</a>"), String)
        dgIncidents.Columns(10).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderBys(4).ToString & ");' title='Click to sort'>Status</a>"), String)
    End Function

    ''' <summary>
    ''' Runs for each bound grid item; only Item and AlternatingItem carry a data row, so header,
    ''' footer and pager items are left alone.
    ''' </summary>
    Sub CheckHazard(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drv As DataRowView = DirectCast(objArgs.Item.DataItem, DataRowView)
            ' The row's HazardID is passed to client-side click and double-click handlers.
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & objArgs.Item.DataItem("HazardID") & "');"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & objArgs.Item.DataItem("HazardID") & "');"

            Dim imgField As System.Web.UI.WebControls.Image
            Dim dDate As Date, strFormattedDate, strFormattedDateWithTime As String
            Dim lblField As System.Web.UI.WebControls.Label
            imgField = CType(objArgs.Item.FindControl("imgHazardLocked"), System.Web.UI.WebControls.Image)

            ' The lock icon shows only when HazardLocked is non-null and nonzero; its tooltip is
            ' built from LOCKFN followed by a space and LOCKLN.
            If Not IsDBNull(drv("HazardLocked")) Then
                If drv("HazardLocked") <> 0 Then
                    imgField.ImageUrl = "images/lock1.gif"
                    If Not IsDBNull(drv("LOCKFN")) Then
                        imgField.AlternateText = CType(drv("LOCKFN"), String)
                    End If

                    If Not IsDBNull(drv("LOCKFN")) Then
                        imgField.AlternateText = imgField.AlternateText & " " & drv("LOCKLN")
                    End If
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            imgField = CType(objArgs.Item.FindControl("imgHazardSignOff"), System.Web.UI.WebControls.Image)
            ' Defaults to Sign Off Required; SignOff -1 means complete, any other nonzero value
            ' means in progress, and 0 or null keeps the default. This icon is always visible.
            imgField.ImageUrl = "images/signoff.gif"
            imgField.AlternateText = "Sign Off Required"

            If Not IsDBNull(drv("SignOff")) Then
                If drv("SignOff") = -1 Then
                    imgField.ImageUrl = "images/signoff_complete.gif"
                    imgField.AlternateText = "Sign Off Complete"
                ElseIf drv("SignOff") <> 0 Then
                    imgField.ImageUrl = "images/signoff_started.gif"
                    imgField.AlternateText = "Sign Off In Progress"
                End If
            End If
            imgField.Visible = True

            imgField = CType(objArgs.Item.FindControl("imgHazardEmailUpdate"), System.Web.UI.WebControls.Image)

            ' Each count column shows its icon when the count is non-null and nonzero and hides it
            ' otherwise; the Actions tooltip includes the count, for example Actions (3).
            If Not IsDBNull(drv("NumEmails")) Then
                If drv("NumEmails") <> 0 Then
                    imgField.ImageUrl = "images/email1.gif"
                    imgField.AlternateText = "Email Update"
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            imgField = CType(objArgs.Item.FindControl("imgHazardActions"), System.Web.UI.WebControls.Image)

            If Not IsDBNull(drv("NumActions")) Then
                If drv("NumActions") <> 0 Then
                    imgField.ImageUrl = "images/task1.gif"
                    imgField.AlternateText = "Actions (" & drv("NumActions").ToString() & ")"
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            imgField = CType(objArgs.Item.FindControl("imgHazardAttachment"), System.Web.UI.WebControls.Image)

            If Not IsDBNull(drv("NumAtt")) Then
                If drv("NumAtt") <> 0 Then
                    imgField.ImageUrl = "images/attachments.gif"
                    imgField.AlternateText = "Attachments"
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            'DateEntered
            lblField = CType(objArgs.Item.FindControl("dateHazardEntered"), System.Web.UI.WebControls.Label)

            ' Region 1 prints month first, and every other region prints day first, followed by a
            ' line break and 12-hour time. Under an English culture, 5 March 2024 14:07:09 becomes
            ' 03/05/2024<br>2:07:09 PM for region 1.
            If Not IsDBNull(drv("DateEntered")) Then
                dDate = CType(drv("DateEntered"), Date)
                Select Case intRegion
                    Case 1
                        strFormattedDate = Format(dDate, "MM/dd/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case 2
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case Else
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                End Select
                lblField.Text = strFormattedDate
            End If

            'HazardDate
            lblField = CType(objArgs.Item.FindControl("dateHazard"), System.Web.UI.WebControls.Label)

            If Not IsDBNull(drv("HazardDate")) Then
                dDate = CType(drv("HazardDate"), Date)
                Select Case intRegion
                    Case 1
                        strFormattedDate = Format(dDate, "MM/dd/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case 2
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case Else
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                End Select
                lblField.Text = strFormattedDate
            End If

            'Hazard Overdue 
            lblField = CType(objArgs.Item.FindControl("HazardAlert"), System.Web.UI.WebControls.Label)

            If Not IsDBNull(drv("DueDate")) Then
                dDate = CType(drv("DueDate"), Date)
                Select Case intRegion
                    Case 1
                        strFormattedDateWithTime = Format(dDate, "MM/dd/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case 2
                        strFormattedDateWithTime = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case Else
                        strFormattedDateWithTime = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                End Select
                ' Compare the due date with now & flag it as overdue
                If DateDiff(DateInterval.Minute, DateTime.Now, dDate) < 0 And drv("StatusID") <> 3 And drv("StatusID") <> 6 Then
                    lblField.Text = strFormattedDateWithTime & "<br><b><font color=" + Chr(34) + "#FF0000" + Chr(34) + ">Overdue</font></b>"
                Else
                    lblField.Text = strFormattedDateWithTime
                End If
            End If

            lblField = CType(objArgs.Item.FindControl("hazardStatus"), System.Web.UI.WebControls.Label)

            If Not IsDBNull(drv("Status")) Then
                ' A status of NEW, in any letter case, is shown in bold; other statuses are shown
                ' as stored.
                If UCase(drv("Status")) = "NEW" Then
                    lblField.Text = "<b>" & drv("Status") & "</b>"
                Else
                    lblField.Text = drv("Status")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same per-row rules as CheckHazard, using the incident columns and controls.
    ''' </summary>
    Sub CheckIncident(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drv As DataRowView
            drv = DirectCast(objArgs.Item.DataItem, DataRowView)
            ' The row's IncidentID is passed to the client-side click handlers.
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & objArgs.Item.DataItem("IncidentID") & "');"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & objArgs.Item.DataItem("IncidentID") & "');"

            Dim imgField As System.Web.UI.WebControls.Image
            Dim dDate As Date, strFormattedDate, strFormattedDateWithTime As String
            Dim lblField As System.Web.UI.WebControls.Label

            imgField = CType(objArgs.Item.FindControl("imgIncidentLocked"), System.Web.UI.WebControls.Image)

            ' The lock icon shows for a non-null, nonzero IncidentLocked value, with a tooltip
            ' built from LOCKFN and LOCKLN.
            If Not IsDBNull(drv("IncidentLocked")) Then
                If drv("IncidentLocked") <> 0 Then
                    imgField.ImageUrl = "images/lock1.gif"
                    If Not IsDBNull(drv("LOCKFN")) Then
                        imgField.AlternateText = CType(drv("LOCKFN"), String)
                    End If
                    If Not IsDBNull(drv("LOCKFN")) Then
                        imgField.AlternateText = imgField.AlternateText & " " & drv("LOCKLN")
                    End If
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            imgField = CType(objArgs.Item.FindControl("imgIncidentSignOff"), System.Web.UI.WebControls.Image)

            ' Starts as Sign Off Required; -1 switches to complete, another nonzero value to in
            ' progress, and the icon stays visible.
            imgField.ImageUrl = "images/signoff.gif"
            imgField.AlternateText = "Sign Off Required"
            If Not IsDBNull(drv("SignOff")) Then
                If drv("SignOff") = -1 Then
                    imgField.ImageUrl = "images/signoff_complete.gif"
                    imgField.AlternateText = "Sign Off Complete"
                ElseIf drv("SignOff") <> 0 Then
                    imgField.ImageUrl = "images/signoff_started.gif"
                    imgField.AlternateText = "Sign Off In Progress"
                End If
            End If
            imgField.Visible = True

            imgField = CType(objArgs.Item.FindControl("imgIncidentEmailUpdate"), System.Web.UI.WebControls.Image)

            ' Email, action and attachment icons show only for non-null, nonzero counts.
            If Not IsDBNull(drv("NumEmails")) Then
                If drv("NumEmails") <> 0 Then
                    imgField.ImageUrl = "images/email1.gif"
                    imgField.AlternateText = "Email Update"
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            imgField = CType(objArgs.Item.FindControl("imgIncidentActions"), System.Web.UI.WebControls.Image)

            If Not IsDBNull(drv("NumActions")) Then
                If drv("NumActions") <> 0 Then
                    imgField.ImageUrl = "images/task1.gif"
                    imgField.AlternateText = "Actions (" & drv("NumActions").ToString() & ")"
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            imgField = CType(objArgs.Item.FindControl("imgIncidentAttachment"), System.Web.UI.WebControls.Image)

            If Not IsDBNull(drv("NumAtt")) Then
                If drv("NumAtt") <> 0 Then
                    imgField.ImageUrl = "images/attachments.gif"
                    imgField.AlternateText = "Attachments"
                Else
                    imgField.Visible = False
                End If
            Else
                imgField.Visible = False
            End If

            'DateEntered
            lblField = CType(objArgs.Item.FindControl("dateIncidentEntered"), System.Web.UI.WebControls.Label)

            ' The date layout follows intRegion: month first for 1, day first otherwise.
            If Not IsDBNull(drv("DateEntered")) Then
                dDate = CType(drv("DateEntered"), Date)
                Select Case intRegion
                    Case 1
                        strFormattedDate = Format(dDate, "MM/dd/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case 2
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case Else
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                End Select
                lblField.Text = strFormattedDate
            End If

            'IncidentDate
            lblField = CType(objArgs.Item.FindControl("dateIncident"), System.Web.UI.WebControls.Label)

            If Not IsDBNull(drv("IncidentDate")) Then
                dDate = CType(drv("IncidentDate"), Date)
                Select Case intRegion
                    Case 1
                        strFormattedDate = Format(dDate, "MM/dd/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case 2
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case Else
                        strFormattedDate = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                End Select
                lblField.Text = strFormattedDate
            End If

            'Incident Overdue 
            lblField = CType(objArgs.Item.FindControl("IncidentAlert"), System.Web.UI.WebControls.Label)
            If Not IsDBNull(drv("DueDate")) Then
                dDate = CType(drv("DueDate"), Date)
                Select Case intRegion
                    Case 1
                        strFormattedDateWithTime = Format(dDate, "MM/dd/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case 2
                        strFormattedDateWithTime = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                    Case Else
                        strFormattedDateWithTime = Format(dDate, "dd/MM/yyyy") & "<br>" & Format(dDate, "h:mm:ss tt")
                End Select
                ' Compare the due date with now & flag it as overdue
                If DateDiff(DateInterval.Minute, DateTime.Now, dDate) < 0 And drv("StatusID") <> 3 And drv("StatusID") <> 6 Then
                    lblField.Text = strFormattedDateWithTime & "<br><b><font color=" + Chr(34) + "#FF0000" + Chr(34) + ">Overdue</font></b>"
                Else
                    lblField.Text = strFormattedDateWithTime
                End If
            End If

            lblField = CType(objArgs.Item.FindControl("IncidentStatus"), System.Web.UI.WebControls.Label)


            If Not IsDBNull(drv("Status")) Then
                ' NEW, in any letter case, is shown in bold.
                If UCase(drv("Status")) = "NEW" Then
                    lblField.Text = "<b>" & drv("Status") & "</b>"
                Else
                    lblField.Text = drv("Status")
                End If
            End If
        End If
    End Sub

End Class
