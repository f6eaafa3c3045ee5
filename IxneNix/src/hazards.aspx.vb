' Lists hazards one page at a time in a sortable grid and keeps the filter, sort and paging state
' in hidden form fields between postbacks. Page_Load checks access, reads state from the query
' string on first load or from the hidden fields on postback, and may release a record lock held
' by the current user. It then calls Show_Hazards_By_Page, which runs a paging stored procedure,
' binds the grid and rebuilds the sort links in the headers. CheckHazard decorates each bound row
' with lock, sign-off and count icons, formatted dates, alert colours and an overdue marker, using
' the alert thresholds loaded earlier in Page_Load.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class hazards : Inherits System.Web.UI.Page

    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents ltSysMsg As System.Web.UI.WebControls.Literal
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton


    Protected WithEvents txtUserID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKey1ID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKey2ID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKey3ID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtHazardStatusID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtOrderByID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtUnlockHazardID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDir As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents dgHazards As System.Web.UI.WebControls.DataGrid

    Dim strSQL As String
    ''' <summary>
    ''' These field initializers run each time the page object is created, so they re-read the app
    ''' settings on every request; CInt fails if Region or AlertUnits is missing or not numeric.
    ''' </summary>
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Dim intRegion As Integer = CInt(ConfigurationSettings.AppSettings("Region"))
    Dim intAlertUnits As Integer = CInt(ConfigurationSettings.AppSettings("AlertUnits"))
	    ''' <summary>
	    ''' Filled from txtMaxPages on postback so the page number can be clamped, then recalculated
	    ''' from the record count after the query.
	    ''' </summary>
	    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    ''' <summary>
    ''' Page step sent by the client in txtDir: added to the current page number on postback and
    ''' reset to 0 before each response.
    ''' </summary>
    Dim intDirection As Integer
    Public oUtils1 As New utils1
    Public oVisualAlerts As New VisualAlerts
    ''' <summary>
    ''' Only indexes 1 to 5 and 1 to 2 are used: column 1 holds a level's threshold as text and
    ''' column 2 its colour, filled in Page_Load and read by CheckHazard.
    ''' </summary>
    Dim strAlerts(5, 2) As String
    Dim oSecurityCheck As New SecurityCheck
    Dim hshSystemLabels As New Hashtable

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

    ''' <summary>
    ''' The order matters: access check, page size, state restore, optional unlock, alert load,
    ''' query, then writing the state back to the hidden fields for the next postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intCurrentUserID As Integer
        Dim intUserID As Integer = 0
        Dim intHazardStatusID As Integer = 0

        Dim intRecordLock As Integer
        Dim intOrderBy As Integer = 1
        Dim intKey1ID As Integer = 0
        Dim intKey2ID As Integer = 0
        Dim intKey3ID As Integer = 0

        If oSecurityCheck.RunCheck = True Then
            intCurrentUserID = oSecurityCheck.UserID
        Else
            intCurrentUserID = -1
            ' Response.Redirect with no second argument ends the request, so the rest of Page_Load
            ' does not run for a user who fails the check.
            Response.Redirect("denied.aspx")
        End If

        'Grab the relevant system variables
		
        intPageSize = 10
        ' Page size defaults to 10 and is clamped to 1..200; for example "0" gives 10, "500" gives
        ' 200 and a non-numeric value leaves 10.
        If IsNumeric(ConfigurationSettings.AppSettings("PageSize")) Then
            intPageSize = CInt(ConfigurationSettings.AppSettings("PageSize"))
            If intPageSize < 1 Then
                intPageSize = 10
            End If
            If intPageSize > 200 Then
                intPageSize = 200
            End If
        End If
		
        ' Taken from application state as a Hashtable; it is not read anywhere else on this page.
        hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

        'Grab the OHSAlert Values
        oVisualAlerts.ConnectionString = strConnect

        ' Reset each request so a first load never moves the page.
        intDirection = 0

        'Set the page
        If Page.IsPostBack = False Then
            'First pass at page:

            If IsNumeric(Request.QueryString("userid")) Then intUserID = CInt(Request.QueryString("userid"))
            ' Query string values are used only when numeric; anything else keeps the default of
            ' 0, or 1 for the sort order.
            If IsNumeric(Request.QueryString("key1")) Then intKey1ID = CInt(Request.QueryString("key1"))
            If IsNumeric(Request.QueryString("key2")) Then intKey2ID = CInt(Request.QueryString("key2"))
            If IsNumeric(Request.QueryString("key3")) Then intKey3ID = CInt(Request.QueryString("key3"))

            If IsNumeric(Request.QueryString("hazardstatusid")) Then intHazardStatusID = CInt(Request.QueryString("hazardstatusid"))
            ' The sign of the order value carries the sort direction and its magnitude the column;
            ' see Show_Hazards_By_Page.
            If IsNumeric(Request.QueryString("orderbyid")) Then intOrderBy = CInt(Request.QueryString("orderbyid"))

        Else
            'Page Reloads
            intUserID = CInt(txtUserID.Value)
            ' On postback the filters come from the hidden fields written at the end of the
            ' previous request, not from the query string.
            intKey1ID = CInt(txtKey1ID.Value)
            intKey2ID = CInt(txtKey2ID.Value)
            intKey3ID = CInt(txtKey3ID.Value)

            intHazardStatusID = CInt(txtHazardStatusID.Value)
            intOrderBy = CInt(txtOrderByID.Value)

            'Get the number of pages
            intMaxPages = CInt(txtMaxPages.Value)

            'Check to see if the txtPageNum is fit for purpose
            If IsNumeric(txtPageNum.Value) Then
                ' txtPageNum is a visible text box, so the user may type into it; a non-numeric
                ' entry falls back to page 1.
                intPageNum = CInt(txtPageNum.Value)
            Else
                intPageNum = 1
            End If

            If IsNumeric(txtDir.Value) Then
                intDirection = CInt(txtDir.Value)
            End If

            ' Step, then clamp: page 3 with direction -1 gives 2, and page 1 with direction -1
            ' gives 0, raised to 1. The upper bound is checked last, so when intMaxPages is 0 the
            ' page ends up as 0.
            intPageNum = intPageNum + intDirection
            If intPageNum < 1 Then intPageNum = 1
            If intPageNum > intMaxPages Then intPageNum = intMaxPages

            ' The client puts a hazard ID here to ask for an unlock; the ID is acted on only when
            ' it is numeric.
            If IsNumeric(txtUnlockHazardID.Value) Then

                intRecordLock = CInt(txtUnlockHazardID.Value)

                ' Lock_Lookup returns the lock value stored on the hazard, or 0; the lock is
                ' cleared only when that value matches the current user's ID.
                If Lock_Lookup(intRecordLock) = intCurrentUserID Then
                    'This user locked the record so unlock it!
                    Lock_Unlock_Hazard(intRecordLock, 0)
                End If

                'Reset the value
                intRecordLock = 0

            End If
        End If

        'Get all the visualalerts
        oVisualAlerts.RecordTypeID = 1 'HAZARDS
        ' Alerts are loaded for record type 1 on every request because strAlerts is a per-request
        ' field that CheckHazard reads while the grid binds.
        oVisualAlerts.GetVisualAlerts()
        strAlerts(1, 1) = oVisualAlerts.Alert1.ToString
        strAlerts(1, 2) = oVisualAlerts.Alert1Colour
        strAlerts(2, 1) = oVisualAlerts.Alert2.ToString
        strAlerts(2, 2) = oVisualAlerts.Alert2Colour
        strAlerts(3, 1) = oVisualAlerts.Alert3.ToString
        strAlerts(3, 2) = oVisualAlerts.Alert3Colour
        strAlerts(4, 1) = oVisualAlerts.Alert4.ToString
        strAlerts(4, 2) = oVisualAlerts.Alert4Colour
        strAlerts(5, 1) = oVisualAlerts.Alert5.ToString
        strAlerts(5, 2) = oVisualAlerts.Alert5Colour

        'Cache the few important bits on the browser
        txtUserID.Value = intUserID.ToString
        ' Echoing the filters back keeps them in force on the next postback, since postbacks never
        ' read the query string.
        txtKey1ID.Value = intKey1ID.ToString
        txtKey2ID.Value = intKey2ID.ToString
        txtKey3ID.Value = intKey3ID.ToString
        txtHazardStatusID.Value = intHazardStatusID.ToString
        txtOrderByID.Value = intOrderBy.ToString
        ' intRecordLock is 0 here on every path, so an unlock request is handled only once.
        txtUnlockHazardID.Value = intRecordLock.ToString

        ' intTotalRecords is passed ByRef and comes back holding the stored procedure's total
        ' record count.
        Show_Hazards_By_Page(intUserID, intKey1ID, intKey2ID, intKey3ID, intHazardStatusID, intOrderBy, intPageNum, intPageSize, intTotalRecords)

        lblPageNum.Text = intPageNum.ToString
        ' Page count rounds up: 23 records at 10 per page gives 2.3 and then 3 pages, and 0
        ' records gives 0 pages.
        intMaxPages = CInt(system.math.Ceiling(intTotalRecords / intPageSize))
        lblNumPages.Text = intMaxPages.ToString
        lblNumRecords.Text = intTotalRecords.ToString

        txtPageNum.Value = intPageNum.ToString
        txtMaxPages.Value = intMaxPages.ToString
        ' Cleared so a postback that does not set a direction stays on the same page.
        txtDir.Value = "0"

        ' With no records the pager and grid are hidden and a message is shown in their place.
        If intMaxPages = 0 Then
            ltSysMsg.Text = "<br>&nbsp;<b>No Records To Display</b>"
            tblPager.Visible = False
            dgHazards.Visible = False
        End If
		
        Page.DataBind()
		
    End Sub

    ''' <summary>
    ''' Paging and sorting happen in sp_Get_Hazards_By_Page; this method builds its parameters,
    ''' binds the first result table to the grid and rewrites the sortable column headers.
    ''' </summary>
    Function Show_Hazards_By_Page(ByVal intUserID As Integer, ByVal intKey1ID As Integer, ByVal intKey2ID As Integer, ByVal intKey3ID As Integer, ByVal intHazardStatusID As Integer, ByVal intOrderByID As Integer, ByVal intPageNum As Integer, ByVal intPageSize As Integer, ByRef intTotalRecords As Integer)
        Dim arrParams(9) As SqlParameter
        Dim ds As DataSet
        Dim intOrderByDirection As Integer
        Dim intColumnOrder(10) As Integer
        Dim intSortToUse As Integer
        Dim intColumnCount As Integer

        arrParams(0) = New SqlParameter("@ReqUserID", intUserID)
        arrParams(1) = New SqlParameter("@ReqKey1ID", intKey1ID)
        arrParams(2) = New SqlParameter("@ReqKey2ID", intKey2ID)
        arrParams(3) = New SqlParameter("@ReqKey3ID", intKey3ID)

        If intHazardStatusID <> 0 Then
            ' A status of 0 means no filter was chosen, and the procedure is then passed 100 in
            ' its place.
            arrParams(4) = New SqlParameter("@ReqStatusID", intHazardStatusID)
        Else
            arrParams(4) = New SqlParameter("@ReqStatusID", 100)
        End If

        ' SortBy gets the column number without its sign; the sign picks SortOrder below.
        arrParams(5) = New SqlParameter("@SortBy", Math.Abs(intOrderByID))

        ' A positive order value sends SortOrder 1 and zero or negative sends 0; for example -3
        ' sorts column 3 with SortOrder 0.
        If intOrderByID > 0 Then
            intOrderByDirection = 1
            arrParams(6) = New SqlParameter("@SortOrder", intOrderByDirection)
        Else
            intOrderByDirection = 0
            arrParams(6) = New SqlParameter("@SortOrder", intOrderByDirection)
        End If

        arrParams(7) = New SqlParameter("@CurrentPage", intPageNum)
        arrParams(8) = New SqlParameter("@PageSize", intPageSize)

        ' Output parameter: its value is read back only after ExecuteDataset returns.
        arrParams(9) = New SqlParameter("@TotalRecords", intTotalRecords)
        arrParams(9).Direction = ParameterDirection.Output

        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_Hazards_By_Page", arrParams)
        ' Copies the output into the ByRef argument so Page_Load can compute the page count.
        intTotalRecords = CInt(arrParams(9).Value)

        dgHazards.DataSource = ds.Tables(0).DefaultView
        dgHazards.DataBind()
        ds = Nothing

        'change Sort By text
        For intColumnCount = 1 To 10

            ' Each header link carries the sort value for its next click. The column now sorted
            ' gets the current value negated, and every other column gets its own positive number.
            ' With order 3, column 3 links to -3 and the rest to 1..10; with order -3, column 3
            ' links to 3.
            If intColumnCount = Math.Abs(intOrderByID) Then
                intSortToUse = intOrderByID * -1
            Else
                intSortToUse = intColumnCount
            End If

            intColumnOrder(intColumnCount) = intSortToUse

        Next intColumnCount


        ' Grid columns 4 to 12 map to sort numbers 1, 2, 8, 3, 4, 5, 6, 7 and 9 in that order, so
        ' a reordered grid column must keep its matching intColumnOrder index.
        dgHazards.Columns(4).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(1).ToString & ");' title='Click to sort'>Hazard ID</a>"), String)

        dgHazards.Columns(5).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(2).ToString & ");' title='Click to sort'>Reference No.</a>"), String)

        dgHazards.Columns(6).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(8).ToString & ");' title='Click to sort'>Due Date</a>"), String)

        dgHazards.Columns(7).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(3).ToString & ");' title='Click to sort'>Status</a>"), String)

        dgHazards.Columns(8).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(4).ToString & ");' title='Click to sort'>Description</a>"), String)

        dgHazards.Columns(9).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(5).ToString & ");' title='Click to sort'>Date of Hazard</a>"), String)

        dgHazards.Columns(10).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(6).ToString & ");' title='Click to sort'>Hazard Type</a>"), String)

        dgHazards.Columns(11).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(7).ToString & ");' title='Click to sort'>Owner</a>"), String)

        dgHazards.Columns(12).HeaderText = CType(oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intColumnOrder(9).ToString & ");' title='Click to sort'>Logged</a>"), String)

    End Function

    ''' <summary>
    ''' Writes intStatus into HazardLocked for one hazard; Page_Load passes 0 to clear a lock. The
    ''' row count is not checked, so an unknown ID changes nothing.
    ''' </summary>
    Function Lock_Unlock_Hazard(ByVal intHazardID As Integer, ByVal intStatus As Integer)
        Dim intRowsAffected As Integer

        ' strSQL is a shared page field that is overwritten by each query method before use.
        strSQL = "UPDATE tbl_Hazards SET HazardLocked = @HazardLocked WHERE HazardID = @HazardID"

        intRowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, New SqlParameter("@HazardLocked", intStatus), New SqlParameter("@HazardID", intHazardID))

    End Function

    ''' <summary>
    ''' Returns the HazardLocked value for the hazard, or 0 when the row is missing or the value is
    ''' null. Page_Load compares this value with the current user's ID.
    ''' </summary>
    Function Lock_Lookup(ByVal intHazardID As Integer) As Integer
        Dim intRecordLock As Integer = 0

        strSQL = "SELECT HazardLocked FROM tbl_Hazards WHERE HazardID = @HazardID"
        Dim dtrHazards As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@HazardID", intHazardID))
        If dtrHazards.Read Then
            If Not IsDBNull(dtrHazards.Item("HazardLocked")) Then
                intRecordLock = CInt(dtrHazards.Item("HazardLocked"))
            End If
        End If

        ' The reader is closed before returning so its connection is not held open.
        dtrHazards.Close()
        dtrHazards = Nothing

        Return intRecordLock

    End Function


    ''' <summary>
    ''' Handles one grid item at a time. Only data rows (Item and AlternatingItem) are decorated,
    ''' and header, footer and other item types pass through unchanged.
    ''' </summary>
    Sub CheckHazard(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        Dim dtmDueDate As DateTime
        Dim dtmHazardDate As DateTime
        Dim dtmDateEntered As DateTime
        Dim dtmHaz As DateTime
        Dim intAlert As Integer
        Dim intAlertAt As Integer
        Dim intAlertTop As Integer
        Dim intAlertTopFrom As Integer
        Dim intAlertBottomFrom As Integer
        Dim intAlertFrom As Integer
        Dim imgLocked As System.Web.UI.WebControls.Image
        Dim lblDate As System.Web.UI.WebControls.Label

        Dim strFN As String
        Dim dateEntered As String
        Dim dateHazard As String
        Dim dateDue As String

        If (objArgs.Item.ItemType = ListItemType.AlternatingItem) Or (objArgs.Item.ItemType = ListItemType.Item) Then
            Dim drv As DataRowView = CType(objArgs.Item.DataItem, DataRowView)


            ' Both client handlers get the row's HazardID as a quoted string argument.
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & objArgs.Item.DataItem("HazardID") & "');"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & objArgs.Item.DataItem("HazardID") & "');"

            imgLocked = CType(objArgs.Item.FindControl("imgLocked"), System.Web.UI.WebControls.Image)

            If Not IsDBNull(drv("HazardLocked")) Then
                ' Any non-zero lock value shows the lock icon. The icon's click sends the ID to
                ' cmdUnlockHazard, and its tooltip is the locker's first and last name where
                ' present.
                If drv("HazardLocked") <> 0 Then
                    imgLocked.ImageUrl = "images/lock1.gif"
                    imgLocked.Attributes.Add("onclick", "cmdUnlockHazard('" & objArgs.Item.DataItem("HazardID") & "');")

                    If Not IsDBNull(drv("LOCKFN")) Then
                        imgLocked.AlternateText = drv("LOCKFN").ToString
                    End If
                    If Not IsDBNull(drv("LOCKLN")) Then
                        imgLocked.AlternateText = imgLocked.AlternateText & " " & drv("LOCKLN").ToString
                    End If
                Else
                    ' A zero or null lock value hides the icon.
                    imgLocked.Visible = False
                End If
            Else
                'Can't check the lock.
                imgLocked.Visible = False
            End If

            'Check all the hazard signoffs:
            imgLocked = CType(objArgs.Item.FindControl("imgSignOff"), System.Web.UI.WebControls.Image)
            ' The same image variable is reused for each icon below. Sign-off defaults to
            ' "required", which stays for 0 or null; -1 means complete and any other non-zero
            ' value means in progress. This icon is always shown.
            imgLocked.ImageUrl = "images/signoff.gif"
            imgLocked.AlternateText = "Sign Off Required"
            If Not IsDBNull(drv("SignOff")) Then

                If drv("SignOff") = -1 Then
                    imgLocked.ImageUrl = "images/signoff_complete.gif"
                    imgLocked.AlternateText = "Sign Off Complete"
                ElseIf drv("SignOff") <> 0 Then
                    imgLocked.ImageUrl = "images/signoff_started.gif"
                    imgLocked.AlternateText = "Sign Off In Progress"
                End If
            End If
            imgLocked.Visible = True

            'Assign values to the graphics...
            imgLocked = CType(objArgs.Item.FindControl("imgEmailUpdate"), System.Web.UI.WebControls.Image)
            ' The email, actions and attachment icons follow one rule: shown when the count is
            ' non-zero and hidden when it is zero or null.
            If Not IsDBNull(drv("NumEmails")) Then
                If drv("NumEmails") <> 0 Then
                    imgLocked.ImageUrl = "images/email1.gif"
                    imgLocked.AlternateText = "Email Update"
                Else
                    imgLocked.Visible = False
                End If
            Else
                imgLocked.Visible = False
            End If

            imgLocked = CType(objArgs.Item.FindControl("imgActions"), System.Web.UI.WebControls.Image)
            If Not IsDBNull(drv("NumActions")) Then
                If drv("NumActions") <> 0 Then
                    imgLocked.ImageUrl = "images/task1.gif"
                    ' The tooltip includes the action count, for example "Actions (4)".
                    imgLocked.AlternateText = "Actions (" & drv("NumActions").ToString & ")"
                Else
                    imgLocked.Visible = False
                End If
            Else
                imgLocked.Visible = False
            End If

            imgLocked = CType(objArgs.Item.FindControl("imgAttachment"), System.Web.UI.WebControls.Image)
            If Not IsDBNull(drv("NumAtt")) Then
                If drv("NumAtt") <> 0 Then
                    imgLocked.ImageUrl = "images/attachments.gif"
                    imgLocked.AlternateText = "Attachments"
                Else
                    imgLocked.Visible = False
                End If
            Else
                imgLocked.Visible = False
            End If

            'Dates
            lblDate = CType(objArgs.Item.FindControl("dateEntered"), System.Web.UI.WebControls.Label)
            If Not IsDBNull(drv("DateEntered")) Then
                ' The entry date is also the start point for percentage alerts. If DateEntered is
                ' null, dtmHaz keeps its default DateTime value.
                dtmDateEntered = CDate(drv("DateEntered"))

                'Set dtmHaz used to calculate alerts with due dates
                dtmHaz = dtmDateEntered

                ' Region 1 puts the month first, and any other region puts the day first; the time
                ' goes on a second line after a <br>.
                Select Case intRegion
                    Case 1
                        dateEntered = Format(dtmDateEntered, "MM/dd/yyyy") & "<br>" & Format(dtmDateEntered, "h:mm:ss tt")
                    Case 2
                        dateEntered = Format(dtmDateEntered, "dd/MM/yyyy") & "<br>" & Format(dtmDateEntered, "h:mm:ss tt")
                    Case Else
                        dateEntered = Format(dtmDateEntered, "dd/MM/yyyy") & "<br>" & Format(dtmDateEntered, "h:mm:ss tt")
                End Select

                lblDate.Text = dateEntered
            End If

            lblDate = CType(objArgs.Item.FindControl("dateHazard"), System.Web.UI.WebControls.Label)
            If Not IsDBNull(drv("HazardDate")) Then
                dtmHazardDate = CDate(drv("HazardDate"))

                Select Case intRegion
                    Case 1
                        dateHazard = Format(dtmHazardDate, "MM/dd/yyyy") & "<br>" & Format(dtmHazardDate, "h:mm:ss tt")
                    Case 2
                        dateHazard = Format(dtmHazardDate, "dd/MM/yyyy") & "<br>" & Format(dtmHazardDate, "h:mm:ss tt")
                    Case Else
                        dateHazard = Format(dtmHazardDate, "dd/MM/yyyy") & "<br>" & Format(dtmHazardDate, "h:mm:ss tt")
                End Select

                lblDate.Text = dateHazard
            End If


            lblDate = CType(objArgs.Item.FindControl("alert"), System.Web.UI.WebControls.Label)
            If Not IsDBNull(drv("DueDate")) Then

                dtmDueDate = CDate(drv("DueDate"))

                Select Case intRegion
                    Case 1
                        dateDue = Format(dtmDueDate, "MM/dd/yyyy") & "<br>" & Format(dtmDueDate, "h:mm:ss tt")
                    Case 2
                        dateDue = Format(dtmDueDate, "dd/MM/yyyy") & "<br>" & Format(dtmDueDate, "h:mm:ss tt")
                    Case Else
                        dateDue = Format(dtmDueDate, "dd/MM/yyyy") & "<br>" & Format(dtmDueDate, "h:mm:ss tt")
                End Select

                intAlert = 0

                ' Rows with StatusID 3 or 6 get no alert colour and no overdue marker.
                If (drv("StatusID") <> 3) And (drv("StatusID") <> 6) Then
                    'Check the dates
                    For intAlertAt = 5 To 1 Step -1
                        'Only check the date if the values arn't null
                        If IsNumeric(strAlerts(intAlertAt, 1)) And (strAlerts(intAlertAt, 2) <> "") Then
                            intAlertFrom = CInt(strAlerts(intAlertAt, 1))
                            Select Case intAlertUnits
                                Case 0
                                    'Days
                                    If DateDiff(DateInterval.Day, System.DateTime.Now, dtmDueDate) < intAlertFrom Then
                                        intAlert = intAlertAt
                                    End If
                                Case 1
                                    'Percentages
                                    'Find % sum
                                    'E.g. Total 20 days, 5 left = 25% of time left (or 75% of time used)

                                    intAlertTopFrom = CInt(DateDiff(DateInterval.Day, dtmHaz, dtmDueDate))
                                    ' Percentage mode: days elapsed since entry over total days
                                    ' from entry to due, times 100. For example, 15 of 20 days
                                    ' gives 75, which matches a threshold of 50. When the due day
                                    ' equals the entry day, the total is 0 and the percentage
                                    ' stays 0.
                                    intAlertBottomFrom = CInt(DateDiff(DateInterval.Day, dtmHaz, System.DateTime.Now))
                                    intAlertTop = 0

                                    If intAlertTopFrom <> 0 Then
                                        ' Math.Abs makes the percentage non-negative, and CInt
                                        ' rounds it to a whole number.
                                        intAlertTop = CInt(Math.Abs(intAlertBottomFrom / intAlertTopFrom * 100))
                                    End If

                                    If intAlertTop > intAlertFrom Then
                                        intAlert = intAlertAt
                                    End If
                            End Select
                        End If
                    Next intAlertAt

                    If intAlert <> 0 Then
                        ' The colour is appended to any style the row already has rather than
                        ' replacing it.
                        objArgs.Item.Attributes("style") = objArgs.Item.Attributes("style") & ";background-color: " & strAlerts(intAlert, 2) & ";"
                    End If
                End If


                ' Only the date part is compared, so a hazard due today is not overdue whatever
                ' its time.
                If (dtmDueDate.Date < System.DateTime.Today) And (drv("StatusID") <> 3) And (drv("StatusID") <> 6) Then
                    lblDate.Text = dateDue & "<br><b><font color=" & Chr(34) & "#FF0000" & Chr(34) & ">" & "Overdue</font></b>"
                Else
                    lblDate.Text = dateDue
                End If
            End If

            lblDate = CType(objArgs.Item.FindControl("hazardStatus"), System.Web.UI.WebControls.Label)
            If Not IsDBNull(drv("Status")) Then
                ' The status is bolded when it equals "NEW" in any letter case, and it is
                ' HTML-encoded in both cases.
                If UCase(drv("Status")) = "NEW" Then
                    lblDate.Text = "<b>" & Server.HtmlEncode(drv("Status").ToString) & "</b>"
                Else
                    lblDate.Text = Server.HtmlEncode(drv("Status").ToString)
                End If
            End If

            'Assign the owner BUG 698 changes
            lblDate = CType(objArgs.Item.FindControl("Owner"), System.Web.UI.WebControls.Label)
            ' The owner name joins first and last name with a space, so a missing first name
            ' leaves a leading space; the result is HTML-encoded before display.
            strFN = ""
            If Not IsDBNull(drv("OwnerFN")) Then
                strFN = drv("OwnerFN")
            End If

            If Not IsDBNull(drv("OwnerLN")) Then
                strFN = strFN & " " & drv("OwnerLN")
            End If
            lblDate.Text = Server.HtmlEncode(strFN)
            'BUG 698 changes end
        End If


    End Sub


End Class
