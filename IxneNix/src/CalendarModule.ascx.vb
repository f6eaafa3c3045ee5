' Renders a one-month calendar of published events, with category checkboxes, a keyword search and
' a paged, sortable results grid, as an ASP.NET user control. Init builds the category checkboxes
' from the categories table. Load then checks security, reads an optional queue filter and takes
' one of three paths: it draws the current month on a first request, moves one month when
' hdnMonthDir is posted as -1 or 1, or otherwise runs the paged search. Hidden inputs (hdnYear,
' hdnMonth, hdnDay, hdnSortBy, hdnMaxPages) carry the shown month, selected day, sort and page
' count between postbacks. Drawing goes CreateCalendar, then header, weekday row and day cells,
' with one event query per day; searching goes DoPaging, then Show_Events_By_Page, Get_Keywords
' and Get_Categories, ending in a stored procedure call.
Option Strict Off
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' Properties are set as strings from the control's tag attributes. Every setter ignores an empty
''' string, so an attribute left blank keeps the field's default shown below.
''' </summary>
Public MustInherit Class CalendarModule
    Inherits System.Web.UI.UserControl
    Public oDateFormat As New DateFormat()
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Set_Categories runs in Init so the dynamic checkboxes and hidden inputs exist, with the same
    ''' IDs, before ASP.NET loads posted form data. That is what lets their checked state come back
    ''' on each postback.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        Call Set_Categories()
    End Sub

#End Region
    '
    ' --- Variables
    '
    Dim _blnShowTitle As Boolean = False
    Dim _blnNewLine As Boolean = False
    Dim _blnShowGrid As Boolean = True
    Dim _blnCanRecordEvents As Boolean = False
    ''' <summary>
    ''' Pixel width of one day cell, used only when TableSize is empty; the calendar is then seven
    ''' cells wide, 350 pixels by default.
    ''' </summary>
    Dim _intCellSize As Integer = 50
    ''' <summary>
    ''' Page size sent to the stored procedure, and the divisor DoPaging uses to work out the page
    ''' count.
    ''' </summary>
    Dim _intRecordsPerPage As Integer = 10
    Dim _blnMonthName As Boolean = False
    Dim _blnDayName As Boolean = False
    ''' <summary>
    ''' Either a pixel number such as "700" or a percentage such as "70%". CreateCalendar divides it
    ''' by seven to size each day column.
    ''' </summary>
    Dim _strTableSize As String
    Dim _strHeaderColour As String = "#FFFFFF"
    Dim _strHeaderBColour As String = "#CCCCCC"
    Dim _strWeekdayColour As String = "#FFFFFF"
    Dim _strWeekdayBColour As String = "#DDDDDD"
    Dim _strDayColour As String = "#FE6634"
    Dim _strDayBColour As String = "#FFFFFF"
    ''' <summary>
    ''' Background for today's cell and for the day held in hdnDay.
    ''' </summary>
    Dim _strSelectedColour As String = "#2FA7DF"
    Dim blnAlreadyCreated As Boolean = False
    ''' <summary>
    ''' Filled from the stored procedure's output parameter in Show_Events_By_Page, then read by
    ''' DoPaging to set the record and page counts.
    ''' </summary>
    Dim intTotalRecords As Integer
    Dim strNewCellSize As String
    ''' <summary>
    ''' Connection string read from the DSN application setting when the control is constructed;
    ''' every query in the class uses it.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intApplicationID As Integer
    ''' <summary>
    ''' Shared by ContainEvent and GetUserQueues, which each overwrite it before running their
    ''' query.
    ''' </summary>
    Dim strSQL As String
    Dim intRecordTypeID As Integer = 0
    ''' <summary>
    ''' Comma-separated record type IDs spliced into the IN (...) clause of ContainEvent; Page_Load
    ''' narrows it to one ID when the query string carries a nonzero recordtypeid.
    ''' </summary>
    Dim strQueueIDList As String = "1, 2"
    Dim oSecurityCheck As New SecurityCheck()
    Protected WithEvents hdnMonth As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnYear As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Day of the shown month picked for highlighting; an empty value means no day is picked.
    ''' </summary>
    Protected WithEvents hdnDay As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCal As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents tblTemp As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblNewLine As System.Web.UI.WebControls.Label
    Protected WithEvents trHeader As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents hldMonthYear As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents tblCalendar As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tdCalendar As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tblMainCalendar As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents txtKeyWords As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents plcCategories As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents hldCSortVal As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents btnSelectAll As System.Web.UI.WebControls.Button
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblNext As System.Web.UI.WebControls.Label
    Protected WithEvents btnClearAll As System.Web.UI.WebControls.Button
    Protected WithEvents dgEventCalendar As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnNext As System.Web.UI.WebControls.Button
    Protected WithEvents tblSearch As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPrev As System.Web.UI.WebControls.Label
    Protected WithEvents lstUsing As System.Web.UI.HtmlControls.HtmlSelect
    ''' <summary>
    ''' Page count from the last search. The Prev and Next handlers clamp the page number to it.
    ''' </summary>
    Protected WithEvents hdnMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnPrev As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Signed sort column: the absolute value picks the column, and a value below 1 means
    ''' descending order.
    ''' </summary>
    Protected WithEvents hdnSortBy As System.Web.UI.HtmlControls.HtmlInputHidden

    Property ApplicationID() As Integer
        Get
            Return intApplicationID
        End Get
        Set(ByVal Value As Integer)
            intApplicationID = Value
        End Set
    End Property

    ''' <summary>
    ''' Untyped property: with Option Strict Off, a value such as "True" or "false" is converted to
    ''' Boolean when it is stored. Text VB cannot read as a Boolean raises InvalidCastException.
    ''' </summary>
    Public Property ShowTitle()
        Get
            Return _blnShowTitle
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _blnShowTitle = Value
            End If
        End Set
    End Property

    Public Property NewLine()
        Get
            Return _blnNewLine
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _blnNewLine = Value
            End If
        End Set
    End Property

    Public Property ShowGrid()
        Get
            Return _blnShowGrid
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _blnShowGrid = Value
            End If
        End Set
    End Property

    Public Property CanRecordEvents()
        Get
            Return _blnCanRecordEvents
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _blnCanRecordEvents = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Exposes the Integer field as a string, so "60" is stored as 60; non-numeric text fails
    ''' conversion and raises an error.
    ''' </summary>
    Public Property CellSize() As String
        Get
            Return _intCellSize
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _intCellSize = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as an integer in the same way as CellSize; the stored procedure and the page-count
    ''' division both read the integer field.
    ''' </summary>
    Public Property RecordsPerPage() As String
        Get
            Return _intRecordsPerPage
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _intRecordsPerPage = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept as text because it may end in "%"; both CreateCalendar and AddAllDays check for that
    ''' sign.
    ''' </summary>
    Public Property TableSize() As String
        Get
            Return _strTableSize
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _strTableSize = Value
            End If
        End Set
    End Property

    Public Property FullMonthName()
        Get
            Return _blnMonthName
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _blnMonthName = Value
            End If
        End Set
    End Property

    Public Property FullDayName()
        Get
            Return _blnDayName
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _blnDayName = Value
            End If
        End Set
    End Property

    Public Property HeaderColour() As String
        Get
            Return _strHeaderColour
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _strHeaderColour = Value
            End If
        End Set
    End Property

    Public Property HeaderBColour()
        Get
            Return _strHeaderBColour
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _strHeaderBColour = Value
            End If
        End Set
    End Property

    Public Property WeekDaysColour() As String
        Get
            Return _strWeekdayColour
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _strWeekdayColour = Value
            End If
        End Set
    End Property

    Public Property WeekDaysBColour()
        Get
            Return _strWeekdayBColour
        End Get
        Set(ByVal Value)
            If Not (Value = "") Then
                _strWeekdayBColour = Value
            End If
        End Set
    End Property

    Public Property DaysColour() As String
        Get
            Return _strDayColour
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _strDayColour = Value
            End If
        End Set
    End Property

    Public Property DaysBColour() As String
        Get
            Return _strDayBColour
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _strDayBColour = Value
            End If
        End Set
    End Property

    Public Property SelectedCellColour() As String
        Get
            Return _strSelectedColour
        End Get
        Set(ByVal Value As String)
            If Not (Value = "") Then
                _strSelectedColour = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs on every request after Init, so the category controls already exist here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Response.Redirect with only a URL ends the response, so nothing below runs when the
        ' check fails.
        If Not oSecurityCheck.RunCheck() Then
            ' Return to the denied page
            Response.Redirect("../../denied.aspx")
        End If

        ' A numeric recordtypeid narrows events to that one type, and zero restores the pair "1,
        ' 2". An absent or non-numeric value leaves the field's default in place.
        If IsNumeric(Request.QueryString("recordtypeid")) Then
            intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
            If Not intRecordTypeID = 0 Then
                strQueueIDList = intRecordTypeID.ToString
            Else
                strQueueIDList = "1, 2"
            End If

        End If

        ' The outer layout table takes the configured size; with no TableSize set, this gets an
        ' empty width.
        tblTemp.Width = _strTableSize
        'Build the title and new line controls based on properties
        If _blnNewLine = True Then
            lblNewLine.Text = "<br>"
        Else
            lblNewLine.Visible = False
        End If
        If _blnShowTitle = True Then
            Call DisplayTitle()
        Else
            lblTitle.Visible = False
        End If
        'Build the records table control
        dgEventCalendar.Attributes("style") = "BORDER-LEFT:1px solid #999999; BORDER-BOTTOM:1px solid #999999; BORDER-RIGHT:1px solid #999999"
        'Add the explicit sorting hidden control
        Dim hdnSortLink As New System.Web.UI.HtmlControls.HtmlInputHidden

        ' The ID is fixed so FindControl and the form-key scans in DoPaging and
        ' Show_Events_By_Page can find this field. It is added again on every load because dynamic
        ' controls are not kept between requests.
        hdnSortLink.ID = "hdnCSortVal"
        hldCSortVal.Controls.Add(hdnSortLink)
        ' A first request always opens on the current month with no day selected, and the search
        ' grid and pager hidden.
        If Not Page.IsPostBack Then
            'Set values of hidden field controls
            hdnYear.Value = Year(Now)
            hdnMonth.Value = Month(Now)
            hdnDay.Value = ""
            tblPager.Visible = False
            dgEventCalendar.Visible = False
            'Display the contents of the page
            Call CreateCalendar()
        Else
            ' hdnMonthDir is read straight from the posted form, since it is not a server control
            ' here. -1 and 1 step the month; any other number leaves the page as it is in this
            ' method, and a missing or non-numeric value switches to the paged search.
            If IsNumeric(Request.Form("hdnMonthDir")) Then
                If CDbl(Request.Form("hdnMonthDir")) = -1 Then
                    Call Month_Previous()
                ElseIf CDbl(Request.Form("hdnMonthDir")) = 1 Then
                    Call Month_Next()
                End If
            Else
                tblMainCalendar.Visible = False
                Call DoPaging()
            End If
        End If
    End Sub

    Public Function DisplayTitle()
        Dim lblTitle As New Label()

        lblTitle.CssClass = "heading3"
        lblTitle.Text = ""
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the events visible on one day as a flat comma list of ID and title pairs, for
    ''' example "5,Board meeting,7,Lunch", or "" when there are none. AddAllDays splits the result
    ''' back into pairs.
    ''' </summary>
    Public Function ContainEvent(ByVal thisYear As Integer, ByVal thisMonth As Integer, ByVal thisDay As Integer, ByVal strQueueIDList As String) As String
        Dim arrCriteria
        Dim i As Integer
        Dim oDateFormat As New DateFormat()
        Dim Result As String = ""
        Dim dr As SqlClient.SqlDataReader
        ' Built without zero padding, so 5 March 2024 becomes "2024/3/5"; the database parses it
        ' inside the DateDiff calls.
        Dim strDate As String = thisYear & "/" & thisMonth & "/" & thisDay

        oDateFormat.Region = System.Configuration.ConfigurationSettings.AppSettings("Region")

        ' Keeps published events whose record type is in the queue list and whose start date is on
        ' or before the day and whose end date is on or after it, counted in whole days. DISTINCT
        ' folds an event published under several record types into one row.
        strSQL = "SELECT DISTINCT tbl_EventPublishing.EventID, dbo.tbl_Events.EventTitle FROM tbl_EventPublishing LEFT OUTER JOIN tbl_Events ON dbo.tbl_EventPublishing.EventID = dbo.tbl_Events.EventID " & _
            "WHERE (tbl_EventPublishing.RecordTypeID IN (" & strQueueIDList & ")) AND (tbl_Events.EventPublish = 1) AND (DateDiff(d,EventStartDate,'" & strDate & "') >= 0 AND DateDiff(d,EventEndDate,'" & strDate & "') <= 0) "

        dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        ' The first pair is written without a leading comma; each later pair is joined with one,
        ' so the list never starts with an empty item.
        Do While dr.Read
            If Result = "" Then
                Result = dr("EventID") & "," & dr("EventTitle")
            Else
                Result = Result & "," & dr("EventID") & "," & dr("EventTitle")
            End If
        Loop
        dr.Close()
        dr = Nothing
        Return Result
    End Function

    ''' <summary>
    ''' Shows the calendar tables and sets the per-column width, then adds the header, the weekday
    ''' row and the day rows in that order. The day rows go below the weekday row because both
    ''' append to tblCalendar.
    ''' </summary>
    Public Sub CreateCalendar()

        'Enable the calendar table
        tblMainCalendar.Visible = True
        tblCalendar.Visible = True

        'Build the table and cell size controls based on properties
        If Not (_strTableSize = "") Then
            If InStr(_strTableSize, "%") > 0 Then
                ' A percentage table is split into seven columns: "70%" gives 10 giving "10%", and
                ' "80%" gives 11.43, which CInt rounds to "11%".
                strNewCellSize = CInt(CDbl(Replace(_strTableSize, "%", "")) / 7) & "%"
            Else
                ' A pixel table is split the same way: "700" gives 100 pixels per column.
                strNewCellSize = CInt(CDbl(_strTableSize) / 7)
            End If
            tblMainCalendar.Width = _strTableSize
        Else
            strNewCellSize = _intCellSize
            ' With no table size, the per-cell size sets the whole width: 50 gives 350.
            tblMainCalendar.Width = _intCellSize * 7
        End If

        'Add all contents to the table based on properties
        Call AddCalendarHeader()
        Call AddDaysHeader()
        Call AddAllDays()

    End Sub

    ''' <summary>
    ''' Fills the header row with the month and year text plus the "&lt;&lt;" and "&gt;&gt;" labels
    ''' in the first and third header cells; the page's client script is expected to post
    ''' hdnMonthDir when those are clicked.
    ''' </summary>
    Public Sub AddCalendarHeader()
        'Builds the calendar table header
        Dim lblMonthYear As New Label()

        '---Assign the text or labels, colour schemes and days a cell is selected in now---
        'Set the colours for the labels
        lblMonthYear.Attributes("style") = "color:" & _strHeaderColour
        ' Month value 13 stands for the current month: the text uses today's month and year, and
        ' the hidden fields are reset to them.
        If CInt(hdnMonth.Value) <> 13 Then
            If _blnMonthName = True Then
                ' MonthName with False gives the full name, for example "March 2024"; the
                ' abbreviated form gives "Mar 2024".
                lblMonthYear.Text = MonthName(hdnMonth.Value, False) & " " & hdnYear.Value
            Else
                lblMonthYear.Text = MonthName(hdnMonth.Value, True) & " " & hdnYear.Value
            End If
        Else
            If _blnMonthName = True Then
                lblMonthYear.Text = MonthName(Month(Now), False) & " " & Year(Now)
            Else
                lblMonthYear.Text = MonthName(Month(Now), True) & " " & Year(Now)
            End If
            hdnMonth.Value = Month(Now)
            hdnYear.Value = Year(Now)
        End If

        '---Previous Month cell details----
        trHeader.Cells(0).Attributes("onmouseover") = "this.style.cursor='hand';"
        lblPrev.Attributes("style") = "color:" & _strHeaderColour
        lblPrev.Text = "<<"
        '---Current Month cell details----
        hldMonthYear.Controls.Clear()
        ' Cleared first so that drawing the calendar twice in one request still shows only one
        ' month label.
        hldMonthYear.Controls.Add(lblMonthYear)

        '---Next Month cell details----
        trHeader.Cells(2).Attributes("onmouseover") = "this.style.cursor='hand';"
        lblNext.Attributes("style") = "color:" & _strHeaderColour
        lblNext.Text = ">>"

        '---Colour of the table---
        trHeader.BgColor = _strHeaderBColour

    End Sub

    ''' <summary>
    ''' Appends one row of seven weekday headings, each inside its own one-cell table so text
    ''' alignment and padding are set per heading.
    ''' </summary>
    Public Sub AddDaysHeader()

        'Add a new row to the main table
        tblCalendar.Rows.Add(New HtmlTableRow())
        Dim intCol As Integer
        Dim intColIndex As Integer

        'Add all the day names at the beginning of each month
        For intColIndex = 0 To 6

            'Declare all variables and controls used in adding a days name
            Dim lblDayName As New Label()
            Dim tblDayName As New HtmlTable()

            '---Assing text or labels, colour scheme and dates---
            'Set the colours of the labels
            lblDayName.CssClass = "style1"
            lblDayName.Attributes("style") = "color:" & _strWeekdayColour

            'Build a new table for each wrapping cell based on properties
            tblDayName.Width = "100%"
            tblDayName.Height = "100%"
            tblDayName.CellPadding = "3"
            tblDayName.CellSpacing = "0"
            tblDayName.Rows.Add(New HtmlTableRow())

            tblDayName.Rows(tblDayName.Rows.Count - 1).Cells.Add(New HtmlTableCell())
            tblDayName.Rows(tblDayName.Rows.Count - 1).Cells(0).Align = "left"
            tblDayName.Rows(tblDayName.Rows.Count - 1).Cells(0).VAlign = "middle"
            tblDayName.Rows(tblDayName.Rows.Count - 1).Cells(0).NoWrap = True
            tblDayName.Rows(tblDayName.Rows.Count - 1).Cells(0).Width = "100%"
            tblDayName.Rows(tblDayName.Rows.Count - 1).Cells(0).Height = "100%"

            'Assign the label weekday name to the temp table label
            If _blnDayName = True Then
                ' With Monday as the first day, index 1 is Monday and 7 is Sunday, matching the
                ' column order of the day rows AddAllDays builds.
                lblDayName.Text = WeekdayName(intColIndex + 1, False, FirstDayOfWeek.Monday)
            Else
                lblDayName.Text = WeekdayName(intColIndex + 1, True, FirstDayOfWeek.Monday)
            End If

            'Add the assigned label to the table
            tblDayName.Rows(tblDayName.Rows.Count - 1).Cells(0).Controls.Add(lblDayName)

            '---Add the day name details to main table control---

            'Set the cell type to get each row
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells.Add(New HtmlTableCell())
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intColIndex).Align = "left"
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intColIndex).VAlign = "middle"
            ' Uses the width worked out in CreateCalendar, so that method must run first.
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intColIndex).Width = strNewCellSize
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intColIndex).NoWrap = True
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intColIndex).Height = "30"
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intColIndex).BgColor = _strWeekdayBColour

            'Add the table control to the main table
            tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(intColIndex).Controls.Add(tblDayName)
        Next
    End Sub

    ''' <summary>
    ''' Appends week rows of seven cells for the month in hdnYear and hdnMonth. Leading cells before
    ''' the 1st and trailing cells after the last day stay blank; each real day gets its number,
    ''' highlighting and a link per event.
    ''' </summary>
    Public Sub AddAllDays()

        'Build all the day names within the main table structure
        Dim oDateFormat As New DateFormat()
        Dim intRow As Integer
        Dim intCol As Integer
        Dim iloop As Integer
        ' The Region setting must be numeric, or this conversion fails before anything is drawn.
        Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
        Dim strCalendar As String

        oDateFormat.Region = intRegion

        Dim intTrueMonth As Integer
        Dim intTrueDay As Integer
        ' Both hidden values must be numeric here; Page_Load or the month handlers set them before
        ' this runs.
        Dim intTheYear As Integer = hdnYear.Value
        Dim intTheMonth As Integer = hdnMonth.Value
        Dim intTheDay As Integer = 1
        Dim datCalendar As String
        Dim datFirstWeekday As String
        Dim intFirstWeekDay As Integer
        Dim datLastDayOfMonth As Integer


        '---Reads the hidden inputted month and year within the table cell---
        If intTheMonth = 13 Then
            ' The month sentinel 13 is swapped for today's month so the date arithmetic below
            ' stays valid.
            intTheMonth = Month(Now)
            intTrueMonth = 13
            hdnMonth.Value = intTrueMonth
        Else
            intTrueMonth = intTheMonth
        End If

        datCalendar = intTheYear & "/" & intTheMonth & "/" & intTheDay
        ' Checks that the year and month form a real date and normalises it to a "yyyy/MM/dd"
        ' string for GetLastDay.
        datCalendar = Format(CDate(datCalendar), "yyyy/MM/dd")
        ' intTrueDay stays 0 unless the shown month is the current one, and since days start at 1,
        ' no cell then gets the today highlight.
        If intTheYear = Year(Now) And intTheMonth = Month(Now) Then
            intTrueDay = Day(Now)
        End If

        datFirstWeekday = CStr(DateSerial(intTheYear, intTheMonth, 1))
        ' Gives 1 for Monday up to 7 for Sunday; a month starting on a Wednesday gets 3, which
        ' produces two blank leading cells.
        intFirstWeekDay = Weekday(datFirstWeekday, FirstDayOfWeek.Monday)

        'Gets the last day of the month
        datLastDayOfMonth = GetLastDay(datCalendar)

        Dim dayCount As Integer
        Dim intDay As Integer
        Dim hla As HtmlAnchor
        Dim strDate As String
        Dim table As HtmlTable
        Dim lbl As Label
        Dim strOriginalCellSize As String

        intDay = 1
        ' Each pass adds one week row and fills all seven cells. After the last day, intDay
        ' exceeds the month length and the loop ends, so a 31-day month starting on a Sunday takes
        ' six rows.
        Do While intDay <= datLastDayOfMonth
            tblCalendar.Rows.Add(New HtmlTableRow()) ' Add a row to the main calendar table
            For dayCount = 0 To 6
                ' A fresh anchor and wrapper table are made for every cell, because a control can
                ' sit in only one parent.
                hla = New HtmlAnchor
                hla.Attributes("class") = "style1"
                hla.Attributes("style") = "color:" & _strDayColour
                hla.InnerText = intDay

                table = New HtmlTable
                table.Width = "100%"
                table.Height = "100%"
                table.Border = "0"
                table.CellPadding = "3"
                table.CellSpacing = "0"
                table.Rows.Add(New HtmlTableRow())

                'Set the cell type that focuses on a cell
                'Set the colours of the grid cells
                table.Rows(table.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                table.Rows(table.Rows.Count - 1).Cells(0).Align = "left"
                table.Rows(table.Rows.Count - 1).Cells(0).VAlign = "top"
                table.Rows(table.Rows.Count - 1).Cells(0).NoWrap = True
                table.Rows(table.Rows.Count - 1).Cells(0).Width = "100%"
                table.Rows(table.Rows.Count - 1).Cells(0).Height = "100%"
                table.Rows(table.Rows.Count - 1).Cells(0).Attributes("style") = "width:100%;height:100%"

                '---Build the normal calendar---
                If intFirstWeekDay > 1 Then
                    ' Leading blank: counting intFirstWeekDay down to 1 uses up the cells before
                    ' the 1st, and intDay does not advance meanwhile.
                    lbl = New Label()
                    lbl.CssClass = "style1"
                    lbl.Text = "&nbsp;"
                    table.Rows(table.Rows.Count - 1).Cells(0).Controls.Add(lbl)
                    intFirstWeekDay = intFirstWeekDay - 1
                Else
                    ' Trailing blank cells in the final week, once every day has been placed.
                    If intDay > datLastDayOfMonth Then
                        lbl = New Label()
                        lbl.CssClass = "style1"
                        lbl.Text = "&nbsp;"
                        table.Rows(table.Rows.Count - 1).Cells(0).Controls.Add(lbl)
                    Else
                        ' Today gets the selected background and bold text; all other days get the
                        ' normal day background.
                        If (intDay = intTrueDay) Then
                            table.Attributes("style") = "text-decoration:none;font-weight:bold;color:" & _strDayColour
                            table.Rows(table.Rows.Count - 1).Cells(0).BgColor = _strSelectedColour
                        Else
                            'Set the background colours of each date cell wrapped around a table
                            table.Rows(table.Rows.Count - 1).Cells(0).BgColor = _strDayBColour
                        End If
                        ' The picked day overrides the background again, so when today and a
                        ' picked day differ, both appear highlighted.
                        If Not hdnDay.Value = "" Then
                            If intDay = hdnDay.Value Then
                                hla.Attributes("style") = "text-decoration:none;font-weight:bold;color:" & _strDayColour
                                table.Rows(table.Rows.Count - 1).Cells(0).BgColor = _strSelectedColour
                            End If
                        End If

                        ' Only when recording is enabled does each day cell get the tooltip, hand
                        ' cursor and double-click call to the page's CmdRecordEvent script.
                        If _blnCanRecordEvents = True Then
                            table.Rows(table.Rows.Count - 1).Cells(0).Attributes("title") = "double click to record new event."
                            table.Rows(table.Rows.Count - 1).Cells(0).Attributes("onMouseOver") = "this.style.cursor='hand'"
                            table.Rows(table.Rows.Count - 1).Cells(0).Attributes("ondblClick") = "CmdRecordEvent();"
                        End If
                        table.Rows(table.Rows.Count - 1).Cells(0).Controls.Add(hla)

                        '---Event setting based on current day---
                        If ContainEvent(intTheYear, intTheMonth, intDay, strQueueIDList) <> "" Then
                            Dim arrTempArray() As String
                            ' The flat list is split into ID, title, ID, title and so on; UBound
                            ' minus 1 stops the loop on the last ID so the title after it always
                            ' exists.
                            arrTempArray = Split(ContainEvent(intTheYear, intTheMonth, intDay, strQueueIDList), ",")
                            ' Steps two items per pass: the iloop += 1 below plus Next move from
                            ' one ID to the next. For "5,Meeting,7,Lunch", the passes run at 0 and
                            ' 2, and the loop ends at 4.
                            For iloop = 0 To UBound(arrTempArray) - 1
                                If IsNumeric(arrTempArray(iloop)) Then
                                    ' Each event becomes a link that calls the page's cmdViewEvent
                                    ' script with the event's ID.
                                    Dim strFunEvent As String = "Javascript:cmdViewEvent(" & arrTempArray(iloop) & ");"

                                    Dim hlk_Link As New HyperLink()
                                    hlk_Link.CssClass = "style1"

                                    'Only used if strNewCellSize is already assigned a text with a percentage taken away.
                                    'Otherwise the cell size is a fixed pixel amount.
                                    If InStr(strNewCellSize, "%") > 0 Then
                                        ' The "%" is dropped while the links are added, and
                                        ' restored after each pass further down so the outer cell
                                        ' width below still gets the percentage.
                                        strOriginalCellSize = strNewCellSize
                                        strNewCellSize = CInt(Replace(strNewCellSize, "%", ""))
                                    End If

                                    hlk_Link.Text = arrTempArray(iloop + 1) & "<br>"
                                    hlk_Link.NavigateUrl = strFunEvent
                                    If iloop = 0 Then
                                        ' The first event link starts on a new line under the day
                                        ' number; each link then ends with its own line break.
                                        hlk_Link.Text = "<br>" & arrTempArray(iloop + 1) & "<br>"
                                    End If
                                    table.Rows(table.Rows.Count - 1).Cells(0).Controls.Add(hlk_Link)
                                End If
                                iloop += 1
                                If strOriginalCellSize <> "" Then
                                    strNewCellSize = strOriginalCellSize
                                End If
                            Next
                            strDate = intTheYear & "/" & intTheMonth & "/" & intDay
                        End If
                    End If
                    ' Advances for real days and for trailing blanks alike, so the week loop above
                    ' can tell when the month is done.
                    intDay = intDay + 1
                End If

                'Set the cell type to get each row
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells.Add(New HtmlTableCell())
                ' The outer cell takes the column width. For a percentage table, the height is
                ' fixed at 50 pixels, since a percentage height would not give a square cell.
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).NoWrap = False
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).Align = "left"
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).VAlign = "top"
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).Width = strNewCellSize
                If InStr(_strTableSize, "%") > 0 Then
                    tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).Height = "50"
                Else
                    tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).Height = strNewCellSize
                End If
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).BgColor = _strWeekdayBColour

                'Add the assigned table with html controls 
                tblCalendar.Rows(tblCalendar.Rows.Count - 1).Cells(dayCount).Controls.Add(table)
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Returns the number of days in the month of the given date by trying days 28 to 31 and
    ''' keeping the largest one that stays in that month.
    ''' </summary>
    Public Function GetLastDay(ByVal datTheDate)
        Dim intCont As Integer
        Dim intMonth As Integer = Month(datTheDate)
        Dim intYear As Integer = Year(datTheDate)
        Dim datTempDate As String
        Dim intResult As Integer

        ' DateSerial rolls an out-of-range day into the next month, so for February 2024, day 29
        ' stays in February while days 30 and 31 become March 1 and 2; the result is 29.
        For intCont = 28 To 31
            datTempDate = CStr(DateSerial(intYear, intMonth, intCont))
            If Month(datTempDate) = intMonth Then
                'If the end of the week is the last day of the month save it and exit
                intResult = intCont
            End If
        Next
        GetLastDay = intResult
    End Function

    ''' <summary>
    ''' Builds the WHERE text for the event search from the keyword box, the match mode and the
    ''' checked categories. It returns an empty or Nothing string when no category is checked, which
    ''' makes the caller search without a filter.
    ''' </summary>
    Function Get_Keywords() As String
        Dim arrFields() As String
        Dim blnUsingOR As Boolean
        Dim intTotKeywords As Integer
        Dim intCont As Integer
        Dim intTemp As Integer
        Dim intLastField As Integer
        Dim intFinalCont As Integer
        Dim builder As New System.Text.StringBuilder()
        Dim strCat As String
        Dim strSearch As String
        Dim arrFieldNames(10) As String
        Dim strKeywords As String
        Dim strCategories() As String
        Dim strUserQueues As String = ""

        Dim intTotCriteria As Integer
        Dim intTempCont As Integer

        ' Fields 1 to 8 are searched; slot 0 and slots above 8 of the array are not used.
        intLastField = 8
        arrFieldNames(1) = "EventTitle"
        arrFieldNames(2) = "EventSummary"
        arrFieldNames(3) = "EventLocation"
        arrFieldNames(4) = "EventDetails"
        arrFieldNames(5) = "EventLink"
        arrFieldNames(6) = "EventEmail"
        arrFieldNames(7) = "EventContact"
        arrFieldNames(8) = "EventID"
        ' Apostrophes are doubled before the text goes inside quoted Like patterns, so "O'Neil"
        ' becomes "O''Neil".
        strSearch = txtKeyWords.Text

        'Get the type of searching the user wants
        If IsNumeric(lstUsing.Value) Then
            ' Mode 1 splits the text into words and mode 2 matches the whole phrase; any other
            ' value falls back to mode 1.
            intFinalCont = CInt(lstUsing.Value)
            If Not (intFinalCont = 1 Or intFinalCont = 2) Then
                intFinalCont = 1
            End If
        Else
            intFinalCont = 1
        End If

        'get the list of categories that the expert is permitted to access
        strCat = Get_Categories()

        'Set up the search if there are categories selected
        If Not (strCat = "") Then
            'Set the valid single apostrophy in each search criteria
            strSearch = Replace(strSearch, "'", "''")

            'Develop the OR criteria
            If intFinalCont = 1 Then
                blnUsingOR = True
            ElseIf intFinalCont = 2 Then
                blnUsingOR = False
            Else
                blnUsingOR = True
            End If

            If blnUsingOR Then
                ' Splitting on single spaces means an empty box or a double space yields an empty
                ' word, whose Like '%%' matches any non-null field value.
                arrFields = Split(strSearch, " ")
                intTotKeywords = UBound(arrFields)
            Else
                intTotKeywords = 0
                ReDim arrFields(0)
                arrFields(0) = strSearch
            End If

            'Add the number of categories selected to the total number of criterias in report
            intTotCriteria = -1
            ' Category IDs arrive as a comma list such as "4,9" from Get_Categories.
            If Not (strCat = "") Then
                strCategories = Split(strCat, ",")
                intTotCriteria = UBound(strCategories)
            End If


            If intFinalCont = 1 Then
                ' Every field is tested against every word, all joined with Or. For the words "a
                ' b", the text begins "(tbl_EventCalendar.EventTitle Like '%a%' Or
                ' tbl_EventCalendar.EventTitle Like '%b%' Or tbl_EventCalendar.EventSummary ..."
                ' and closes after the eighth field.
                strKeywords = "("
                For intTemp = 1 To intLastField
                    For intCont = 0 To intTotKeywords
                        strKeywords = strKeywords & "tbl_EventCalendar." & arrFieldNames(intTemp) & " Like '%" & arrFields(intCont) & "%'"
                        ' Inserts Or between words but not after the last one; with a single word,
                        ' intTotKeywords is 0 and no Or is added here.
                        If Not (intCont = intTotKeywords) And Not (intTotKeywords = 0) Then strKeywords = strKeywords & " Or "
                    Next
                    If Not (intTemp = intLastField) Then
                        strKeywords = strKeywords & " Or "
                    End If
                Next
                strKeywords = strKeywords & ")"
            End If

            If intFinalCont = 2 Then
                ' Phrase mode tests the full text once per field. strKeywords starts as Nothing
                ' here, and concatenation treats that as empty.
                strKeywords = strKeywords & "("
                For intTemp = 1 To intLastField
                    strKeywords = strKeywords & "tbl_EventCalendar." & arrFieldNames(intTemp) & " Like '%" & strSearch & "%'"
                    If Not (intTemp = intLastField) Then
                        strKeywords = strKeywords & " Or "
                    End If

                Next
                strKeywords = strKeywords & ")"
            End If

            'Add the categories the expert has access to, to see the search criteria
            If Not (intTotCriteria = -1) Then
                For intTempCont = 0 To intTotCriteria
                    If intTempCont = 0 Then
                        ' Appends the category filter as one bracketed group, for example " And
                        ' (tbl_EventCalendar.CategoryID = 4 Or tbl_EventCalendar.CategoryID = 9)".
                        strKeywords = strKeywords & " And (" & "tbl_EventCalendar.CategoryID = " & strCategories(intTempCont)
                    Else
                        strKeywords = strKeywords & " Or " & "tbl_EventCalendar.CategoryID = " & strCategories(intTempCont)
                    End If
                Next
                strKeywords = strKeywords & ")"
            End If
        End If
        Get_Keywords = strKeywords
    End Function

    ''' <summary>
    ''' Runs the paged search stored procedure for the current page and sort, binds the grid to the
    ''' first result table, and rewrites four column headers as sort links.
    ''' </summary>
    Public Function Show_Events_By_Page(ByVal SortBy)
        Dim arrDisplayLabels(6, 2) As String
        Dim ds As DataSet
        Dim objParams() As SqlClient.SqlParameter
        Dim intCont As Integer
        Dim intMid As Integer

        Dim strHiddenField As String

        Dim strSortValue As String
        Dim strFormSortValue As String
        Dim i As Integer
        Dim strSortArrow As String
        Dim arrUpDown(6) As String

        Dim strCriteria As String

        strCriteria = ""
        ' Add the keywords to the search criteria
        If Not (Get_Keywords() = "") Then
            ' The clause is passed as text to the stored procedure through @ReqCriteria, with "
            ' Where " already in front.
            strCriteria = " Where " & Get_Keywords()
        End If

        ReDim objParams(5)
        objParams(0) = New SqlClient.SqlParameter("@ReqCriteria", strCriteria)
        ' The sign of SortBy becomes @SortOrder: for example, -3 sends column 3 with order -1, and
        ' 3 sends column 3 with order 1. A value of 0 also counts as descending.
        objParams(1) = New SqlClient.SqlParameter("@SortBy", Math.Abs(SortBy))

        hdnSortBy.Value = SortBy

        If SortBy < 1 Then
            objParams(2) = New SqlClient.SqlParameter("@SortOrder", -1)
        Else
            objParams(2) = New SqlClient.SqlParameter("@SortOrder", 1)
        End If
        ' The page number is taken from txtPageNum, which DoPaging or the Prev and Next handlers
        ' have already clamped.
        objParams(3) = New SqlClient.SqlParameter("@CurrentPage", txtPageNum.Value)
        objParams(4) = New SqlClient.SqlParameter("@PageSize", _intRecordsPerPage)
        ' Output parameter; its value is readable only after the procedure has run, and the next
        ' line reads it.
        objParams(5) = New SqlClient.SqlParameter("@TotalRecords", intTotalRecords)
        objParams(5).Direction = ParameterDirection.Output

        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_Events_By_Page", objParams)

        intTotalRecords = CInt(objParams(5).Value)

        'Set the grid display control var
        dgEventCalendar.DataSource = ds.Tables(0).DefaultView

        'Assign the label headings
        For intCont = 1 To 6
            ' The active column's link carries the negated sort value, so clicking it again
            ' reverses the direction; the other columns carry their own positive number. With
            ' SortBy 3, column 3's link passes -3 and shows the ascending arrow.
            If intCont = Math.Abs(SortBy) Then
                intMid = SortBy * -1
                If SortBy < 1 Then
                    strSortArrow = "<img src=""images/descending.gif"">"
                Else
                    strSortArrow = "<img src=""images/ascending.gif"">"
                End If
            Else
                intMid = intCont
                strSortArrow = ""
            End If
            arrDisplayLabels(intCont, 1) = CStr(intMid)
            arrDisplayLabels(intCont, 2) = strSortValue

            arrUpDown(intCont) = strSortArrow
        Next

        'Add hidden field to the text value for sorting within grid
        For i = 0 To Request.Form.Count - 1
            ' The hidden sort field's full form name includes its naming container prefix, so it
            ' is matched by substring. Its UniqueID is handed to the client CmdSortValue script
            ' only when the form actually posted it.
            strFormSortValue = Request.Form.Keys(i)
            If InStr(strFormSortValue, "hdnCSortVal") <> 0 Then
                strHiddenField = Me.FindControl("hdnCSortVal").UniqueID
                Exit For
            End If
        Next

        'Set the Grid Labels
        dgEventCalendar.Columns(0).HeaderText = "<a href=""javascript:CmdSortValue('" & arrDisplayLabels(2, 1) & "', '" & strHiddenField & "');"" title='Click to sort'>Event Title</a>&nbsp;<span class='footer1'>" & arrDisplayLabels(2, 2) & "</span>" & arrUpDown(2)

        ' Grid columns 0 to 3 use label slots 2 to 5, so sort numbers 2 to 5 stand for title,
        ' category, start date and end date.
        dgEventCalendar.Columns(1).HeaderText = "<a href=""javascript:CmdSortValue('" & arrDisplayLabels(3, 1) & "', '" & strHiddenField & "');"" title='Click to sort'>Event Category</a>&nbsp;<span class='footer1'>" & arrDisplayLabels(3, 2) & "</span>" & arrUpDown(3)

        dgEventCalendar.Columns(2).HeaderText = "<a href=""javascript:CmdSortValue('" & arrDisplayLabels(4, 1) & "', '" & strHiddenField & "');"" title='Click to sort'>Start Date</a>&nbsp;<span class='footer1'>" & arrDisplayLabels(4, 2) & "</span>" & arrUpDown(4)

        dgEventCalendar.Columns(3).HeaderText = "<a href=""javascript:CmdSortValue('" & arrDisplayLabels(5, 1) & "', '" & strHiddenField & "');"" title='Click to sort'>End Date</a>&nbsp;<span class='footer1'>" & arrDisplayLabels(5, 2) & "</span>" & arrUpDown(5)

        'Construct the records table
        dgEventCalendar.DataBind()
        ds = Nothing
    End Function

    ''' <summary>
    ''' Per-row handler for the results grid: only data and alternating rows get the click and
    ''' double-click scripts, so header and footer rows are skipped. The row's DataItem is a
    ''' DataRowView because the grid is bound to the table's DefaultView.
    ''' </summary>
    Public Sub Check_Events(ByVal sender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then
            Dim drOrder As DataRowView
            drOrder = objArgs.Item.DataItem
            objArgs.Item.Attributes("onMouseOver") = "this.style.cursor='default'"
            objArgs.Item.Attributes("onClick") = "CmdRecordClick(this)"
            objArgs.Item.Attributes("ondblClick") = "cmdViewEvent('" & drOrder("EventID") & "')"
        End If
    End Sub

    ''' <summary>
    ''' Prepares a search page request: reads the posted sort value, clamps the page number, runs
    ''' the query, then updates the page and record counts shown in the pager.
    ''' </summary>
    Public Function DoPaging()
        Dim intCont As Integer
        Dim strSortValue As String
        Dim strFormSortValue As String
        Dim strHiddenField
        Dim strNewSortBy As Integer
        Dim strTempDate
        'Sorts By date for current display

        tblMainCalendar.Visible = False
        tblPager.Visible = True
        tblPager.Width = _strTableSize

        Dim conCount As Integer = Request.Form.Count - 1

        ' The first posted key containing hdnCSortVal supplies the sort value; a missing or
        ' non-numeric value means ascending on column 1.
        For intCont = 0 To conCount
            strFormSortValue = Request.Form.Keys(intCont)
            If InStr(strFormSortValue, "hdnCSortVal") <> 0 Then
                strSortValue = Request.Form(intCont)
                Exit For
            End If
        Next

        If IsNumeric(strSortValue) Then
            hdnSortBy.Value = CInt(strSortValue)
        Else
            hdnSortBy.Value = 1
        End If

        If hdnSortBy.Value = "" Then
            strNewSortBy = 1
        ElseIf IsNumeric(hdnSortBy.Value) Then
            strNewSortBy = CInt(hdnSortBy.Value)
        End If

        If Not IsNumeric(txtPageNum.Value) Then
            txtPageNum.Value = 1
        Else
            ' A page below 1 goes to 1. A page above the last known page count, held in the label
            ' from the previous render, falls back to the page that was last shown.
            If CInt(txtPageNum.Value) < 1 Then
                txtPageNum.Value = 1
            ElseIf IsNumeric(lblNumPages.Text) Then
                If CInt(txtPageNum.Value) > CInt(lblNumPages.Text) Then
                    txtPageNum.Value = lblPageNum.Text
                End If
            End If
        End If

        ' Must run before the counts below, because it is what fills intTotalRecords.
        Call Show_Events_By_Page(strNewSortBy)
        lblPageNum.Text = txtPageNum.Value


        ' Rounds up so a partial page counts: 23 records at 10 per page gives 3 pages, while 0
        ' records gives 0.
        hdnMaxPages.Value = Math.Ceiling(intTotalRecords / _intRecordsPerPage)


        lblNumPages.Text = hdnMaxPages.Value.ToString
        lblNumRecords.Text = intTotalRecords.ToString

    End Function

    ''' <summary>
    ''' ASP.NET runs Page_Load before click handlers, so the grid may already have been bound there;
    ''' this moves back one page, clamps it to 1 through hdnMaxPages, and rebinds through DoPaging.
    ''' </summary>
    Public Sub btnPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrev.Click
        If IsNumeric(txtPageNum.Value) Then
            txtPageNum.Value = CInt(txtPageNum.Value) - 1
            If CInt(txtPageNum.Value) < 1 Then
                txtPageNum.Value = 1
            End If
            ' Guards a stale page number above the last count; hdnMaxPages must hold a number from
            ' an earlier search for this conversion to succeed.
            If CInt(txtPageNum.Value) > CInt(hdnMaxPages.Value) Then
                txtPageNum.Value = hdnMaxPages.Value
            End If
        End If
        DoPaging()
    End Sub

    ''' <summary>
    ''' Same as Prev but one page forward, with the same clamping to 1 through hdnMaxPages before
    ''' rebinding.
    ''' </summary>
    Public Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click
        If IsNumeric(txtPageNum.Value) Then
            txtPageNum.Value = CInt(txtPageNum.Value) + 1
            If CInt(txtPageNum.Value) < 1 Then
                txtPageNum.Value = 1
            End If
            If CInt(txtPageNum.Value) > CInt(hdnMaxPages.Value) Then
                txtPageNum.Value = hdnMaxPages.Value
            End If
        End If
        DoPaging()
    End Sub

    ''' <summary>
    ''' Unchecks every category box, then hides the search results and redraws the calendar.
    ''' </summary>
    Public Sub btnClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAll.Click
        Dim arrQueues
        Dim intResult As Boolean
        Dim intTemp
        Dim strTemp As String
        Dim intCont As Integer
        Dim chkNewsCat As CheckBox
        Dim hdnCategories As New HtmlInputHidden()
        Dim intNumCats As Integer

        tblPager.Visible = False
        dgEventCalendar.Visible = False


        hdnCategories = Me.FindControl("hdnNumCats")
        chkNewsCat = New CheckBox()
        If IsNumeric(hdnCategories.Value) Then
            intNumCats = CInt(hdnCategories.Value)
        End If

        ' Boxes are found by their numbered IDs 1 to hdnNumCats, the count Set_Categories wrote
        ' during Init.
        For intCont = 1 To intNumCats
            chkNewsCat = Me.FindControl("chkNewsCat_" & intCont.ToString)
            chkNewsCat.Checked = False
        Next intCont

        'Call displays the new category selection criteria
        Call CreateCalendar()
    End Sub

    ''' <summary>
    ''' Checks every category box, then hides the search results and redraws the calendar in the
    ''' same way as the clear handler.
    ''' </summary>
    Public Sub btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAll.Click
        Dim intResult As Boolean
        Dim intTemp
        Dim intCont As Integer
        Dim chkNewsCat As CheckBox
        Dim hdnCategories As New HtmlInputHidden()
        Dim intNumCats As Integer

        tblPager.Visible = False
        dgEventCalendar.Visible = False

        hdnCategories = Me.FindControl("hdnNumCats")
        chkNewsCat = New CheckBox()
        If IsNumeric(hdnCategories.Value) Then
            intNumCats = CInt(hdnCategories.Value)
        End If

        For intCont = 1 To intNumCats
            chkNewsCat = Me.FindControl("chkNewsCat_" & intCont.ToString)
            chkNewsCat.Checked = True
        Next intCont

        'Call displays the new category selection criteria
        Call CreateCalendar()
    End Sub

    ''' <summary>
    ''' Starts a new search on page 1 with the calendar hidden and the grid and pager shown.
    ''' </summary>
    Public Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        tblPager.Visible = True
        dgEventCalendar.Visible = True
        tblMainCalendar.Visible = False
        txtPageNum.Value = 1
        Call DoPaging()
    End Sub

    ''' <summary>
    ''' Returns the category IDs of the checked boxes as a comma list; for example, boxes 1 and 3
    ''' checked with hidden IDs 4 and 9 give "4,9". It returns "" when none are checked.
    ''' </summary>
    Function Get_Categories() As String
        Dim intCount As Integer
        Dim intNumCats As Integer
        Dim chkNewsCat As CheckBox
        Dim hdnNewsCat As HtmlInputHidden
        Dim strCat As String = ""
        Dim hdnCategories As New HtmlInputHidden()
        Dim blnRemoveComma As Boolean = False

        hdnCategories = Me.FindControl("hdnNumCats")
        chkNewsCat = New CheckBox()

        If IsNumeric(hdnCategories.Value) Then
            intNumCats = CInt(hdnCategories.Value)
        End If

        ' Each checkbox is paired with the hidden input of the same number, which holds the
        ' database ID behind it.
        For intCount = 1 To intNumCats
            chkNewsCat = Me.FindControl("chkNewsCat_" & intCount.ToString)
            hdnNewsCat = Me.FindControl("hdnNewsCat_" & intCount.ToString)
            If chkNewsCat.Checked = True Then

                'Only numeric category ids are used in the search criteria
                If IsNumeric(hdnNewsCat.Value) Then
                    If strCat = "" Then
                        strCat = hdnNewsCat.Value
                    Else
                        strCat = strCat & "," & hdnNewsCat.Value
                    End If
                End If
            End If
        Next intCount

        Return strCat
    End Function

    ''' <summary>
    ''' Reads every category and lays them out two per row as checkbox and text pairs, numbering the
    ''' controls 1, 2, 3 and so on in reading order. It stores the total in the hidden hdnNumCats so
    ''' later handlers know how many to look up.
    ''' </summary>
    Public Function Set_Categories()
        Dim intCount As Integer
        Dim intControlCount As Integer
        Dim ds As DataSet
        Dim hdnNumCat As System.Web.UI.HtmlControls.HtmlInputHidden
        Dim tblCategories As System.Web.UI.HtmlControls.HtmlTable
        Dim strSQL As String
        Dim intNumCats As Integer
        Dim strCategoryID As String
        Dim strCategory As String
        Dim strCategoryDescription As String
        Dim strCategoryID1 As String
        Dim strCategoryID2 As String
        Dim strCategory1 As String
        Dim strCategory2 As String
        Dim strCategoryDescription1 As String
        Dim strCategoryDescription2 As String


        ' The two slot sets are filled alternately: even rows go to slot 1 and odd rows to slot 2.
        strCategory1 = ""
        strCategoryDescription1 = ""
        strCategoryID1 = ""
        strCategory2 = ""
        strCategoryDescription2 = ""
        strCategoryID2 = ""

        'Add the options to the test table
        tblCategories = New HtmlTable()
        tblCategories.ID = "tblCategories"
        tblCategories.Border = 0
        tblCategories.CellSpacing = 0
        tblCategories.CellPadding = 4
        tblCategories.Width = "500"
        tblCategories.Attributes.Add("style", "background-color:White;width:100%;border-collapse:collapse;")

        strSQL = "SELECT CategoryID, CategoryTitle, CategoryDesc FROM tbl_EventCategories ORDER BY CategoryID"
        ds = New DataSet()
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)


        ' Counts every row read, including any whose ID was null and therefore got no checkbox.
        intNumCats = ds.Tables(0).Rows.Count
        intControlCount = 1
        'Build the columns of the table
        For intCount = 0 To ds.Tables(0).Rows.Count - 1
            ' Null columns become empty strings; an empty ID means AddCategoryRow draws the text
            ' without a checkbox.
            If Not IsDBNull(ds.Tables(0).Rows(intCount)("CategoryID")) Then
                strCategoryID = ds.Tables(0).Rows(intCount)("CategoryID")
            Else
                strCategoryID = ""
            End If
            If Not IsDBNull(ds.Tables(0).Rows(intCount)("CategoryTitle")) Then
                strCategory = ds.Tables(0).Rows(intCount)("CategoryTitle")
            Else
                strCategory = ""
            End If
            If Not IsDBNull(ds.Tables(0).Rows(intCount)("CategoryDesc")) Then
                strCategoryDescription = ds.Tables(0).Rows(intCount)("CategoryDesc")
            Else
                strCategoryDescription = ""
            End If

            If intCount Mod 2 = 0 Then
                strCategoryID1 = strCategoryID
                strCategory1 = strCategory
                strCategoryDescription1 = strCategoryDescription
            Else
                strCategoryID2 = strCategoryID
                strCategory2 = strCategory
                strCategoryDescription2 = strCategoryDescription
            End If
            'Add the Row to the table
            If Not (intCount Mod 2 = 0) Or intCount = ds.Tables(0).Rows.Count - 1 Then
                ' A row is emitted after each second category, and also after the last one when
                ' the count is odd. With 5 categories, rows hold controls 1-2, 3-4 and 5, and the
                ' fifth row leaves slot 2 blank.
                Dim rowCategory As New System.Web.UI.HtmlControls.HtmlTableRow()
                rowCategory = AddCategoryRow(intControlCount, strCategoryID1, strCategory1, strCategoryDescription1, strCategoryID2, strCategory2, strCategoryDescription2)
                tblCategories.Rows.Add(rowCategory)

                strCategoryID1 = ""
                strCategory1 = ""
                strCategoryDescription1 = ""
                strCategoryID2 = ""
                strCategory2 = ""
                strCategoryDescription2 = ""
                ' Advances by two so the next row's first control continues the numbering.
                intControlCount = intControlCount + 2
            End If
        Next intCount

        'Clean up database adapters and connections
        ds.Dispose()
        ds = Nothing

        'Add the number of categories within the database table
        hdnNumCat = New System.Web.UI.HtmlControls.HtmlInputHidden()
        ' Given a fixed ID so FindControl in the handlers and in Get_Categories can find it.
        hdnNumCat.ID = "hdnNumCats"
        hdnNumCat.Value = intNumCats.ToString
        plcCategories.Controls.Add(hdnNumCat)

        'Add the table to the place holder control
        plcCategories.Controls.Add(tblCategories)

    End Function

    ''' <summary>
    ''' Builds one four-cell row: a checkbox with its hidden ID, the first category's bold title and
    ''' description, then the same two cells for the second category.
    ''' </summary>
    Public Function AddCategoryRow(ByVal intControlIndex As Integer, ByVal strCategoryID1 As String, ByVal strCategory1 As String, ByVal strCategoryDescription1 As String, ByVal strCategoryID2 As String, ByVal strCategory2 As String, ByVal strCategoryDescription2 As String) As HtmlTableRow
        'Adds a 4 cell row containing a checkbox and a category label
        Dim hdnCategory1 As New HtmlInputHidden()
        Dim hdnCategory2 As New HtmlInputHidden()

        Dim chkCategory1 As New CheckBox()
        Dim chkCategory2 As New CheckBox()

        ' A control gets its numbered ID and hidden value only when its slot has a category ID;
        ' otherwise it is created but never added to the row.
        If Not (strCategoryID1 = "") Then
            chkCategory1.ID = "chkNewsCat_" & intControlIndex.ToString
            hdnCategory1.ID = "hdnNewsCat_" & intControlIndex.ToString
            hdnCategory1.Value = strCategoryID1
        End If

        If Not (strCategoryID2 = "") Then
            chkCategory2.ID = "chkNewsCat_" & (intControlIndex + 1).ToString
            hdnCategory2.ID = "hdnNewsCat_" & (intControlIndex + 1).ToString
            hdnCategory2.Value = strCategoryID2
        End If


        '*** Create the row ***
        Dim newHTMLRow As New HtmlTableRow()

        'Set the row properties
        newHTMLRow.BgColor = "#ffffff"
        newHTMLRow.BorderColor = "#cccccc"
        newHTMLRow.Attributes.Add("class", "style1")


        '*** Question/First Cell ***
        Dim newHTMLCell As New HtmlTableCell()

        newHTMLCell.Align = "left"
        newHTMLCell.VAlign = "top"
        newHTMLCell.Width = "20"
        newHTMLCell.InnerHtml = ""

        'Add the cell to the row
        If Not (strCategoryID1 = "") Then
            newHTMLCell.Controls.Add(chkCategory1)
            newHTMLCell.Controls.Add(hdnCategory1)
        End If
        ' The checkbox cell is added even when empty, so every row keeps four columns.
        newHTMLRow.Cells.Add(newHTMLCell)

        '*** Answer/Second Cell ***
        newHTMLCell = New HtmlTableCell()
        newHTMLCell.Align = "left"
        newHTMLCell.VAlign = "top"
        newHTMLCell.Width = "230"

        'Add this option as a text label to the cell
        newHTMLCell.InnerHtml = "<b>" & strCategory1 & "</b><br>" & strCategoryDescription1
        'Add the cell to the row
        newHTMLRow.Cells.Add(newHTMLCell)


        '*** Question/Third Cell ***
        newHTMLCell = New HtmlTableCell()
        newHTMLCell.Align = "left"
        newHTMLCell.VAlign = "top"
        newHTMLCell.Width = "20"
        newHTMLCell.InnerHtml = ""

        'Add the cell to the row
        If Not (strCategoryID2 = "") Then
            newHTMLCell.Controls.Add(chkCategory2)
            newHTMLCell.Controls.Add(hdnCategory2)
        End If
        newHTMLRow.Cells.Add(newHTMLCell)


        '*** Answer/Fourth Cell ***
        newHTMLCell = New HtmlTableCell()
        newHTMLCell.Align = "left"
        newHTMLCell.VAlign = "top"
        newHTMLCell.Width = "230"

        'Add this option as a text label to the cell
        newHTMLCell.InnerHtml = "<b>" & strCategory2 & "</b><br>" & strCategoryDescription2
        'Add the cell to the row
        newHTMLRow.Cells.Add(newHTMLCell)

        Return newHTMLRow
    End Function

    ''' <summary>
    ''' Moves the shown month forward one, rolling December into January of the next year, clears
    ''' the picked day, hides the search results and redraws.
    ''' </summary>
    Public Sub Month_Next()
        'Increases the month value and starts the process for the next month
        tblPager.Visible = False
        dgEventCalendar.Visible = False

        If IsNumeric(hdnMonth.Value) Then

            ' For example, month 12 of 2024 becomes month 1 of 2025.
            If CDbl(hdnMonth.Value) < 12 Then
                hdnMonth.Value = CDbl(hdnMonth.Value) + 1
                hdnDay.Value = ""
            Else
                hdnDay.Value = ""
                hdnMonth.Value = 1
                hdnYear.Value = CDbl(hdnYear.Value) + 1
            End If
        Else
            'Locate current month
            hdnMonth.Value = Month(Now)
            ' When the stored month is unreadable, the calendar jumps to today and picks today's
            ' day.
            hdnYear.Value = Year(Now)
            hdnDay.Value = Day(Now)
        End If

        Call CreateCalendar()
    End Sub

    ''' <summary>
    ''' Moves the shown month back one, rolling January into December of the previous year, and
    ''' otherwise behaves like Month_Next.
    ''' </summary>
    Public Sub Month_Previous()
        'Decrements the month value and starts the process for the previous month
        tblPager.Visible = False
        dgEventCalendar.Visible = False

        If IsNumeric(hdnMonth.Value) Then
            ' For example, month 1 of 2025 becomes month 12 of 2024.
            If CDbl(hdnMonth.Value) > 1 Then
                hdnMonth.Value = CDbl(hdnMonth.Value) - 1
                hdnDay.Value = ""
            Else
                hdnDay.Value = ""
                hdnMonth.Value = 12
                hdnYear.Value = CDbl(hdnYear.Value) - 1
            End If
        Else
            'Locate current month
            hdnMonth.Value = Month(Now)
            hdnYear.Value = Year(Now)
            hdnDay.Value = Day(Now)
        End If

        Call CreateCalendar()
    End Sub

    ''' <summary>
    ''' Returns the IDs of the active queues the given user belongs to, ordered by queue name and
    ''' joined with ", ", for example "3, 7". That is the same format as strQueueIDList. It returns
    ''' "" when the user has none.
    ''' </summary>
    Function GetUserQueues(ByVal intHDUserID As Integer) As String
        Dim dr As SqlClient.SqlDataReader
        Dim intCount As Integer = 0
        Dim strQueues As String = ""
        strSQL = "SELECT tbl_QueueUsers.UserID, tbl_QueueUsers.QueueID AS QID, tbl_Queues.QueueName, tbl_Queues.QueueStatus " & _
                    "FROM tbl_QueueUsers INNER JOIN tbl_Queues ON tbl_QueueUsers.QueueID = tbl_Queues.QueueID " & _
                    "WHERE UserID = " & intHDUserID.ToString & " AND QueueStatus = 1 ORDER BY QueueName"
        dr = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        ' The first ID is written without a separator; each later one is prefixed with ", ".
        Do While dr.Read
            If intCount = 0 Then
                strQueues = dr("QID")
            Else
                strQueues = strQueues & ", " & dr("QID")
            End If
            intCount = intCount + 1
        Loop

        dr.Close()
        dr = Nothing

        Return strQueues
    End Function
End Class
