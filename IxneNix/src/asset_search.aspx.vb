' Runs an asset search page. On a first request it builds the search tab, the status, search-field
' and match-mode lists, and hides the results. On postback it reads those lists plus hidden fields
' for sort, page and direction, then shows one page of matching assets. Asset_Search_By_Page turns
' the keywords and chosen field into a Like filter over the columns in strSearchAreas, runs a
' paging stored procedure, binds the rows to dgAssets and returns the total count through its
' ByRef argument. Page_Load turns that count into a page count, clamps the page number and writes
' both to hidden fields so the next postback can step from them. CheckAsset adds click handlers to
' each data row of the grid.
Imports System.Web.UI.WebControls

Public Class asset_search
    Inherits System.Web.UI.Page


    Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim intReqUserID As Integer
    ''' <summary>
    ''' Page count carried between postbacks through txtMaxPages; it is 0 until a search has run in
    ''' this request.
    ''' </summary>
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    ''' <summary>
    ''' Signed step added to the page number; it stays 0 when txtDir isn't numeric, which leaves the
    ''' page unchanged.
    ''' </summary>
    Dim intDirection As Integer

    Public oUtils1 As New utils1()
    ''' <summary>
    ''' Rows 1 to 6 hold a display name in column 1 and a table column in column 2; row 0 and column
    ''' 0 are never used. A row index doubles as the value of its lstSearchWithin item.
    ''' </summary>
    Dim strSearchAreas(6, 2) As String
    Dim oSecurityCheck As New SecurityCheck()

    ''' <summary>
    ''' Replaced in Page_Load by the Application-wide label table, which supplies three grid header
    ''' captions.
    ''' </summary>
    Dim hshSystemLabels As Hashtable = New Hashtable()


    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents ltSysMsg As System.Web.UI.WebControls.Literal
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtOrderByID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKeywords As System.Web.UI.WebControls.TextBox
    Protected WithEvents dgAssets As System.Web.UI.WebControls.DataGrid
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
    Protected WithEvents ltSearchTab As System.Web.UI.WebControls.Literal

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
        '------------------------------------------------------------------------------------
        '   Call Name:      Page_Load
        '   Purpose:        Sets page properties before load
        '
        '   Details:        
        '------------------------------------------------------------------------------------
        
        Dim intOrderByID As Integer
        Dim intStatus As Integer
        Dim intSearchWithin As Integer
        Dim strKeywords As String

        '--- Set the default search time length
        If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("AssetSearchWithin")) Then
            ' A missing or non-numeric setting falls back to 1, which preselects the first search
            ' area, Asset ID, on a fresh page.
            intSearchWithin = System.Configuration.ConfigurationSettings.AppSettings("AssetSearchWithin")
        Else
            intSearchWithin = 1
        End If

        '--- Set Page Size Limit
        intPageSize = 10
        If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("PageSize")) Then
            intPageSize = System.Configuration.ConfigurationSettings.AppSettings("PageSize")
            ' Clamped to 1..200: a setting of 0 gives 10 and a setting of 500 gives 200.
            If intPageSize < 1 Then intPageSize = 10
            If intPageSize > 200 Then intPageSize = 200
        End If

        ' Must already be in Application state before a postback search runs, because header
        ' building reads SysLabel28 to SysLabel30 from it.
        hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

        '--- Options: "Field Name", "DB Object Name"
        strSearchAreas(1, 1) = "Asset ID"
        strSearchAreas(2, 1) = "Model"
        strSearchAreas(3, 1) = "Computer Name"
        strSearchAreas(4, 1) = "Serial No."
        strSearchAreas(5, 1) = "Assigned To First Name"
        strSearchAreas(6, 1) = "Assigned To Surname"

        ' Column 2 names are copied verbatim into the Like filter string sent as @Filter.
        strSearchAreas(1, 2) = "tbl_Assets.AssetDisplayID"
        strSearchAreas(2, 2) = "tbl_Assets.Model"
        strSearchAreas(3, 2) = "tbl_Assets.ComputerName"
        strSearchAreas(4, 2) = "tbl_Assets.SerialNumber"
        strSearchAreas(5, 2) = "tbl_Assets.FirstName"
        strSearchAreas(6, 2) = "tbl_Assets.Surname"

        '--- Check the user has logged in
        If oSecurityCheck.RunCheck() Then
            intReqUserID = oSecurityCheck.UserID
        Else
            intReqUserID = -1
            ' Response.Redirect with only a URL ends the response, so a failed check never reaches
            ' the list building or the search below.
            Response.Redirect("denied.aspx")
        End If

        '--- Set initial values for each control on a fresh page request
        If Not Page.IsPostBack Then

            '--- Tabs
            '--- Asset Search
            ltSearchTab.Text = Replace("<TD class=tabselected id=`tab1_1` title=`Asset Search` onclick=`ontabChange1('1');` noWrap>Asset Search</TD>", "`", Chr(34))

            ' Runs before the lists are filled, so the list builders below rely on their own
            ' DataBind calls.
            Page.DataBind()

            '--- Status filters
            Call Set_Status(0)

            '--- Search areas
            Call Set_SearchWithin(intSearchWithin)
            ' Passing 0 to each builder leaves its first item selected, such as Doesn't Matter and
            ' Any Words.
            Call Set_SearchUsing(0)

            intOrderByID = 0
            ' 0 means no sort column, so Asset_Search_By_Page sends @SortBy 0 with descending
            ' order.
            txtOrderByID.Value = intOrderByID.ToString()

            '--- Results
            txtPageNum.Value = "1"
            txtMaxPages.Value = "1"
            tblPager.Visible = False
            dgAssets.Visible = False
            '--- If the page has posted back
        Else


            ' These hidden values are converted implicitly, so each must hold a number. The page
            ' number is checked with IsNumeric instead because txtPageNum is a visible text box.
            intOrderByID = txtOrderByID.Value
            intStatus = lstStatus.SelectedItem.Value
            intSearchWithin = lstSearchWithin.SelectedItem.Value
            intMaxPages = txtMaxPages.Value

            ' Get the Current Page ID
            If IsNumeric(txtPageNum.Value) Then
                intPageNum = txtPageNum.Value
            Else
                intPageNum = 1
            End If

            '--- Get the Direction of Requested Page
            If IsNumeric(txtDir.Value) Then
                intDirection = txtDir.Value
            End If

            '--- Increment the Current Page Number
            intPageNum = intPageNum + intDirection

            '--- Restrain the Current Page Number to legal values
            If (intPageNum < 1) Then
                intPageNum = 1
            End If

            ' The upper bound is the page count from the previous search, held in txtMaxPages. For
            ' example, page 3 plus a step of 1 with 3 pages stays on page 3.
            If (intPageNum > intMaxPages) Then
                intPageNum = intMaxPages
            End If

            strKeywords = txtKeywords.Text
            txtKeywords.Text = strKeywords

            ' Fills dgAssets and sets intTotalRecords through its ByRef argument.
            Call Asset_Search_By_Page(strKeywords, intSearchWithin, intStatus, intOrderByID, intPageNum, intPageSize, intTotalRecords)

            ' '/' divides as Double, so 23 records at 10 per page gives Ceiling(2.3) = 3 pages,
            ' and 0 records gives 0 pages.
            intMaxPages = Math.Ceiling(intTotalRecords / intPageSize)
            ' If the new search has fewer pages than the requested page, the search runs again at
            ' the last page. For example, page 5 of an old search that now yields 12 rows at 10
            ' per page moves to page 2. The first test skips this for empty results, where the
            ' page count is 0.
            If intTotalRecords > 0 And intPageNum > intMaxPages Then
                intPageNum = intMaxPages
                Call Asset_Search_By_Page(strKeywords, intSearchWithin, intStatus, intOrderByID, intPageNum, intPageSize, intTotalRecords)
                intMaxPages = Math.Ceiling(intTotalRecords / intPageSize)
            End If
            lblPageNum.Text = intPageNum.ToString()
            lblNumPages.Text = intMaxPages.ToString()
            lblNumRecords.Text = intTotalRecords.ToString()

            txtPageNum.Value = intPageNum.ToString()
            txtMaxPages.Value = intMaxPages.ToString()

            '--- Reset the direction so we are idle after this query
            txtDir.Value = "0"


            '--- No Records
            If intTotalRecords = 0 Then
                ltSysMsg.Text = "<br>&nbsp;<b>No Records To Display</b>"
                ' Overrides the page count of 0 written just above, so the next postback's upper
                ' clamp keeps the page number at 1 rather than 0.
                txtMaxPages.Value = "1"
                tblPager.Visible = False
                dgAssets.Visible = False
            Else
                ltSysMsg.Text = ""
                tblPager.Visible = True
                dgAssets.Visible = True
            End If

            Page.DataBind()

        End If


    End Sub

    ''' <summary>
    ''' Loads the status list from tbl_AssetStatus, then puts a Doesn't Matter entry with value 101
    ''' first. A nonzero argument selects the item with that value if one exists; otherwise the
    ''' first item stays selected.
    ''' </summary>
    Function Set_Status(ByVal intListValue As Integer)
        '------------------------------------------------------------------------------------
        '   Call Name:      Set_Status()
        '   Purpose:        Fills the control with data from the DB
        '
        '   Details:        
        '------------------------------------------------------------------------------------
        Dim intItemIndex As Integer
        Dim dsScratch As DataSet

        strSQL = "Select AssetStatusID, AssetStatus From tbl_AssetStatus Order By AssetStatusID"

        '--- Fetch the data using strConnect
        dsScratch = New DataSet
        dsScratch = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        '--- Set the control to the DataSet provided
        lstStatus.DataSource = dsScratch.Tables(0).DefaultView
        lstStatus.DataValueField = "AssetStatusID"
        lstStatus.DataTextField = "AssetStatus"
        lstStatus.DataBind()

        '--- Force a "Doesn't Matter" Entry at the Top of the List
        lstStatus.Items.Insert(0, New ListItem("Doesn't Matter", "101"))

        '--- Set the Initial Value of the DropDownList if one was Passed
        If intListValue <> 0 Then
            ' FindByValue returns Nothing when no item matches, which IndexOf reports as -1, so an
            ' unknown value leaves the selection as it is.
            intItemIndex = lstStatus.Items.IndexOf(lstStatus.Items.FindByValue(intListValue.ToString()))
            If intItemIndex <> -1 Then lstStatus.SelectedIndex = intItemIndex
        End If

        dsScratch.Dispose()
        dsScratch = Nothing
    End Function

    ''' <summary>
    ''' Adds one item per non-empty row of strSearchAreas, using the row number as the item value,
    ''' then puts All Fields with value 0 first. Asset_Search_By_Page treats 0 as every row and any
    ''' other value as that row's column, so this list and the array must stay in step.
    ''' </summary>
    Function Set_SearchWithin(ByVal intListValue As Integer)
        '------------------------------------------------------------------------------------
        '   Call Name:      Set_SearchWithin()
        '   Purpose:        Fills the control with data 
        '
        '   Details:        
        '------------------------------------------------------------------------------------
        Dim intItemIndex As Integer
        Dim intI As Integer

        '--- Add the items
        For intI = 1 To UBound(strSearchAreas, 1)

            ' Skipping empty names lets a row be left blank without creating a list item.
            If Not strSearchAreas(intI, 1) = "" Then
                lstSearchWithin.Items.Add(New ListItem(strSearchAreas(intI, 1), intI.ToString()))
            End If

        Next

        lstSearchWithin.DataBind()

        '--- Force an "All Fields" Entry at the Top of the List
        lstSearchWithin.Items.Insert(0, New ListItem("All Fields", "0"))

        '--- Set the Initial Value of the DropDownList if one was Passed
        If Not intListValue = 0 Then
            intItemIndex = lstSearchWithin.Items.IndexOf(lstSearchWithin.Items.FindByValue(intListValue.ToString()))
            If intItemIndex <> -1 Then lstSearchWithin.SelectedIndex = intItemIndex
        End If

    End Function

    ''' <summary>
    ''' Fills lstDateField with four fixed date choices valued 1 to 4 and preselects the given value
    ''' when it matches. Unlike the status and search-field lists, it adds no leading catch-all
    ''' item.
    ''' </summary>
    Function Set_DateFields(ByVal intListValue As Integer)
        '------------------------------------------------------------------------------------
        '   Call Name:      Set_DateFields()
        '   Purpose:        Fills the control with data
        '
        '   Details:        
        '------------------------------------------------------------------------------------
        Dim intItemIndex As Integer

        '--- Add the items
        lstDateField.Items.Add(New ListItem("Logged Date", "1"))
        lstDateField.Items.Add(New ListItem("Due Date", "2"))
        lstDateField.Items.Add(New ListItem("Est Solution Date", "3"))
        lstDateField.Items.Add(New ListItem("Closed Date", "4"))

        lstDateField.DataBind()

        '--- Set the Initial Value of the DropDownList if one was Passed
        If Not intListValue = 0 Then
            intItemIndex = lstDateField.Items.IndexOf(lstDateField.Items.FindByValue(intListValue.ToString()))
            If intItemIndex <> -1 Then lstDateField.SelectedIndex = intItemIndex
        End If
    End Function

    ''' <summary>
    ''' Values 1 and 2 map to any-word and exact-phrase matching in Asset_Search_By_Page, which
    ''' treats any other value as any-word.
    ''' </summary>
    Function Set_SearchUsing(ByVal intListValue As Integer)
        '------------------------------------------------------------------------------------
        '   Call Name:      Set_SearchUsing()
        '   Purpose:        Fills the control with data 
        '
        '   Details:        
        '------------------------------------------------------------------------------------
        Dim intItemIndex As Integer
        '--- Add the items
        lstSearchUsing.Items.Add(New ListItem("Any Words", "1"))
        lstSearchUsing.Items.Add(New ListItem("Exact Phrase", "2"))
        lstSearchUsing.DataBind()

        '--- Set the Initial Value of the DropDownList if one was Passed
        If Not intListValue = 0 Then
            intItemIndex = lstSearchUsing.Items.IndexOf(lstSearchUsing.Items.FindByValue(intListValue.ToString()))
            If intItemIndex <> -1 Then lstSearchUsing.SelectedIndex = intItemIndex
        End If
    End Function

    ''' <summary>
    ''' Builds a filter string from the keywords and sends it, with status, sort and paging values,
    ''' to sp_Asset_Search_By_Page. It then binds the returned rows to dgAssets and writes sort
    ''' links into header columns 1 to 10. The match mode is read from lstSearchUsing directly
    ''' rather than passed in.
    ''' </summary>
    Function Asset_Search_By_Page(ByVal strKeywords As String, ByVal intSearchWithin As Integer, ByVal intAssetStatusID As Integer, ByVal intOrderByID As Integer, ByVal intPageNum As Integer, ByVal intPageSize As Integer, ByRef intTotalRecords As Integer)
        '------------------------------------------------------------------------------------
        '   Call Name:      Asset_Search_By_Page()
        '   Purpose:        Routine searches for assets by keywords and returns a paginated
        '                       list of results
        '
        '   Details:        
        '------------------------------------------------------------------------------------
        Dim intSortOrder As Integer
        Dim strFilter As String
        Dim intSearchArea As Integer
        Dim intSearchField As Integer
        Dim intOrderID(10) As Integer
        Dim intI As Integer
        Dim intNewID As Integer
        Dim blnFindAny As Boolean
        Dim tempString As String()
        Dim strKeywordsArray As String()
        Dim intEndRange As Integer

        ' Doubling apostrophes keeps each keyword inside the single-quoted Like literal built
        ' below; for example, O'Neil becomes O''Neil.
        strKeywords = Replace(strKeywords, "'", "''")

        Select Case lstSearchUsing.SelectedItem.Value
            Case 1
                blnFindAny = True
            Case 2
                blnFindAny = False
            Case Else
                blnFindAny = True
        End Select

        '--- Compose parameter list and fire command
        If blnFindAny Then
            ' Splitting on single spaces means that two spaces in a row, or an empty keyword box,
            ' yield an empty word whose term is Like '%'.
            strKeywordsArray = Split(strKeywords, " ")
            intEndRange = UBound(strKeywordsArray, 1)
        Else
            ' The whole text becomes one term, so only values that start with the full phrase
            ' match.
            intEndRange = 0
            ReDim strKeywordsArray(0)
            strKeywordsArray(0) = strKeywords
        End If
        

        strFilter = ""
        ' All Fields runs the loop over all six rows; a specific choice runs it once, with
        ' intSearchWithin as the row.
        If intSearchWithin = 0 Then
            intSearchArea = UBound(strSearchAreas, 1)
        Else
            intSearchArea = 1
        End If


        For intI = 1 To intSearchArea

            If intSearchArea = 1 Then
                intSearchField = intSearchWithin
            Else
                intSearchField = intI
            End If

            ' For the words dell and lat in the Model field, this builds tbl_Assets.Model Like
            ' 'dell%' Or tbl_Assets.Model Like 'lat%'. The % comes only at the end, so a term
            ' matches values that start with the word.
            For intNewID = 0 To intEndRange
                tempString = New String(4) {}
                tempString(0) = strFilter
                tempString(1) = strSearchAreas(intSearchField, 2)
                tempString(2) = " Like '"
                tempString(3) = strKeywordsArray(intNewID)
                tempString(4) = "%'"
                strFilter = String.Concat(tempString)
                ' An Or follows every word except the last; with a single word, none is added.
                If (Not intNewID = intEndRange And Not intEndRange = 0) Then
                    strFilter = strFilter & " Or "
                End If
            Next

            ' Joins the per-field groups with Or for All Fields, with none after the last. The
            ' groups are not parenthesised, so all terms form one flat Or chain.
            If Not (intI = intSearchArea) And Not (intSearchArea = 1) Then
                strFilter = strFilter & " Or "
            End If
        Next


        Dim prams(7) As SqlClient.SqlParameter
        prams(0) = New SqlClient.SqlParameter("@Filter", strFilter)
        ' A status of 0 is sent as 100; any other value, including the Doesn't Matter value 101,
        ' passes through unchanged.
        If intAssetStatusID <> 0 Then
            prams(1) = New SqlClient.SqlParameter("@ReqStatusID", intAssetStatusID)
        Else
            prams(1) = New SqlClient.SqlParameter("@ReqStatusID", 100)
        End If

        ' The sign of intOrderByID carries the direction and its magnitude the column: 4 sorts
        ' column 4 ascending, -4 sorts it descending, and 0 sends column 0 descending.
        prams(2) = New SqlClient.SqlParameter("@SortBy", Math.Abs(intOrderByID))
        If intOrderByID > 0 Then
            intSortOrder = 1 'Sort Ascending
            prams(3) = New SqlClient.SqlParameter("@SortOrder", intSortOrder)
        Else
            intSortOrder = 0 'Sort Descending
            prams(3) = New SqlClient.SqlParameter("@SortOrder", intSortOrder)
        End If

        prams(4) = New SqlClient.SqlParameter("@CurrentPage", intPageNum)
        prams(5) = New SqlClient.SqlParameter("@PageSize", intPageSize)
        ' Declared Output; its value is read back from the same parameter object once the
        ' procedure has run.
        prams(6) = New SqlClient.SqlParameter("@TotalRecords", intTotalRecords)
        prams(6).Direction = ParameterDirection.Output

        Dim dsTempSet As DataSet
        dsTempSet = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Asset_Search_By_Page", prams)
        intTotalRecords = prams(6).Value

        dgAssets.DataSource = dsTempSet.Tables(0).DefaultView
        dgAssets.DataBind()
        dsTempSet.Dispose()
        dsTempSet = Nothing


        '--- Set the Column Headers
        For intI = 1 To 10
            If (intI = Math.Abs(intOrderByID)) Then
                intNewID = intOrderByID * -1
            Else
                intNewID = intI
            End If
            intOrderID(intI) = intNewID

        Next

        ' dgAssets must have column indexes 1 to 10, since each is set here; headers 7 to 9 take
        ' their captions from the application label table.
        dgAssets.Columns(1).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(1).ToString() & ");' title='Click to sort'>Asset ID</a>")
        dgAssets.Columns(2).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(2).ToString() & ");' title='Click to sort'>Type</a>")
        dgAssets.Columns(3).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(3).ToString() & ");' title='Click to sort'>Model</a>")
        dgAssets.Columns(4).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(4).ToString() & ");' title='Click to sort'>Computer Name</a>")
        dgAssets.Columns(5).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(5).ToString() & ");' title='Click to sort'>Serial No.</a>")
        dgAssets.Columns(6).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(6).ToString() & ");' title='Click to sort'>Assigned To</a>")
        dgAssets.Columns(7).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(7).ToString() & ");' title='Click to sort'>" & hshSystemLabels("SysLabel28") & "</a>")
        dgAssets.Columns(8).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(8).ToString() & ");' title='Click to sort'>" & hshSystemLabels("SysLabel29") & "</a>")
        dgAssets.Columns(9).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(9).ToString() & ");' title='Click to sort'>" & hshSystemLabels("SysLabel30") & "</a>")
        dgAssets.Columns(10).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrderID(10).ToString() & ");' title='Click to sort'>Status</a>")

    End Function

    ''' <summary>
    ''' Takes a DataGridItemEventArgs for one grid row. For ordinary and alternating data rows only,
    ''' it adds client-side click and double-click calls that pass the row's AssetID. Header, footer
    ''' and pager rows are skipped, since they carry no data item.
    ''' </summary>
    Sub CheckAsset(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        '------------------------------------------------------------------------------------
        '   Call Name:      CheckAsset()
        '   Purpose:        
        '
        '   Details:        
        '------------------------------------------------------------------------------------
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drvTemp As DataRowView
            drvTemp = objArgs.Item.DataItem
            ' The AssetID is placed inside single quotes in the script text for both handlers.
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & objArgs.Item.DataItem("AssetID") & "');"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & objArgs.Item.DataItem("AssetID") & "');"
        End If
    End Sub


End Class
