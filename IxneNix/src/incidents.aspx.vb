' Shows a paged, sortable grid of incidents and lets a user release an incident lock they hold.
' Page_Load checks security and takes filter, sort and page state from the query string on the
' first request or from hidden fields on postback. It then loads the alert thresholds into
' strAlerts, writes the state back into the hidden fields and calls Show_Incidents_By_Page, which
' runs a stored procedure, binds the grid and builds the sort links. CheckIncident reads
' strAlerts, the regional setting and each item's DataItem to style a row, so the alerts must be
' loaded before the grid is bound.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class incidents
    Inherits System.Web.UI.Page

    Protected WithEvents tblPager As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblNumRecords As System.Web.UI.WebControls.Label
    Protected WithEvents ltSysMsg As System.Web.UI.WebControls.Literal
    Protected WithEvents btnPrev As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnNext As System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' These hidden fields carry the filter, sort, page count and unlock request from one render to
    ''' the next postback; Page_Load rewrites them on every request.
    ''' </summary>
    Protected WithEvents txtUserID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKey1ID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKey2ID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtKey3ID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtIncidentStatusID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtOrderByID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtUnlockIncidentID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtMaxPages As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the page step requested by the client; Page_Load adds it to the page number and then
    ''' resets it to "0".
    ''' </summary>
    Protected WithEvents txtDir As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtPageNum As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents dgIncidents As System.Web.UI.WebControls.DataGrid

    Dim strSQL As String
    ''' <summary>
    ''' These settings are read when the page object is built; a non-numeric Region or AlertUnits
    ''' value makes CType throw before Page_Load runs.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intRegion As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("Region"), Integer)
    ''' <summary>
    ''' CheckIncident uses 0 to mean thresholds in days before the due date, and 1 to mean a
    ''' percentage of the time elapsed between entry and due date.
    ''' </summary>
    Dim intAlertUnits As Integer = CType(System.Configuration.ConfigurationSettings.AppSettings("AlertUnits"), Integer)
    Dim intMaxPages As Integer = 0
    Dim intPageSize As Integer
    Dim intPageNum As Integer = 1
    Dim intTotalRecords As Integer = 0
    Dim intDirection As Integer
    Public oUtils1 As New utils1()
    Public oVisualAlerts As New VisualAlerts()
    ''' <summary>
    ''' Only rows 1 to 5 are used; column 1 holds an alert threshold and column 2 its colour, and
    ''' index 0 stays empty.
    ''' </summary>
    Dim strAlerts(5, 2) As String
    Dim oSecurityCheck As New SecurityCheck()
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim intCurrentUserID As Integer
    Dim intUserID As Integer
    Dim intKey1ID, intKey2ID, intKey3ID, intIncidentStatusID, intOrderByID As Integer
    Dim intUnlockIncidentID As Integer

    ' Response.Redirect with one argument ends the response, so the rest of Page_Load does not run
    ' for a denied user.
    If oSecurityCheck.RunCheck Then
        intCurrentUserID = oSecurityCheck.UserID
    Else
        intCurrentUserID = -1
        Response.Redirect("denied.aspx")
    End If

    'get default pagesize
    intPageSize = 10
    ' The page size defaults to 10 and a numeric setting is clamped to 1..200, so "0" becomes 10
    ' and "500" becomes 200.
    If IsNumeric(System.Configuration.ConfigurationSettings.AppSettings("PageSize")) Then
        intPageSize = CType(System.Configuration.ConfigurationSettings.AppSettings("PageSize"), Integer)
        If intPageSize < 1 Then
            intPageSize = 10
        End If
        If intPageSize > 200 Then
            intPageSize = 200
        End If
    End If

    'grab system labels and localized messages from application variable
    hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)
    oVisualAlerts.ConnectionString = strConnect

    'initialize variables
    intUserID = 0
    intKey1ID = 0
    intKey2ID = 0
    intKey3ID = 0
    intIncidentStatusID = 0
    ' The sign of the order ID sets the direction and its absolute value sets the column, so the
    ' default of 1 sorts on column 1 with SortOrder 1.
    intOrderByID = 1
    intDirection = 0
    intUnlockIncidentID = 0

    If Not Page.IsPostBack Then

        'initial display, so initialize variables with querystring values
        If IsNumeric(Request.QueryString("userid")) = True Then
            intUserID = CType(Request.QueryString("userid"), Integer)
        End If

        If IsNumeric(Request.QueryString("key1")) = True Then
            intKey1ID = CType(Request.QueryString("key1"), Integer)
        End If

        If IsNumeric(Request.QueryString("key2")) = True Then
            intKey2ID = CType(Request.QueryString("key2"), Integer)
        End If

        If IsNumeric(Request.QueryString("key3")) = True Then
            intKey3ID = CType(Request.QueryString("key3"), Integer)
        End If

        If IsNumeric(Request.QueryString("incidentstatusid")) = True Then
            intIncidentStatusID = CType(Request.QueryString("incidentstatusid"), Integer)
        End If

        If IsNumeric(Request.QueryString("orderbyid")) = True Then
            intOrderByID = CType(Request.QueryString("orderbyid"), Integer)
        End If

    Else

        'postback, so get existing form values
        intUserID = CType(txtUserID.Value, Integer)
        intKey1ID = CType(txtKey1ID.Value, Integer)
        intKey2ID = CType(txtKey2ID.Value, Integer)
        intKey3ID = CType(txtKey3ID.Value, Integer)
        intIncidentStatusID = CType(txtIncidentStatusID.Value, Integer)
        intOrderByID = CType(txtOrderByID.Value, Integer)
        intMaxPages = CType(txtMaxPages.Value, Integer)

        If IsNumeric(txtPageNum.Value) Then
            intPageNum = CType(txtPageNum.Value, Integer)
        Else
            intPageNum = 1
        End If

        If IsNumeric(txtDir.Value) Then
            intDirection = CType(txtDir.Value, Integer)
        End If
        ' The client sends the step in txtDir, so page 3 with a step of 1 becomes page 4, and a
        ' step of -1 becomes page 2.
        intPageNum += intDirection

        'check our page numbers are within the bounds
        If intPageNum < 1 Then
            intPageNum = 1
        End If
        ' intMaxPages is the count from the previous render, so a request past the end is pulled
        ' back: page 5 of 4 becomes 4. This check runs after the lower bound, so it decides the
        ' result when both apply.
        If intPageNum > intMaxPages Then
            intPageNum = intMaxPages
        End If

        If IsNumeric(txtUnlockIncidentID.Value) = True Then
            intUnlockIncidentID = CType(txtUnlockIncidentID.Value, Integer)

            'if unlock requested by current user, then unlock incident
            If Lock_Lookup(intUnlockIncidentID) = intCurrentUserID Then
                Lock_Unlock_Incident(intUnlockIncidentID, 0)
            End If

            'reset unlock incident id
            intUnlockIncidentID = 0
        End If

    End If

    'get visual alerts
    oVisualAlerts.RecordTypeID = 2
    ' The five threshold and colour pairs are copied into rows 1 to 5 of strAlerts, where
    ' CheckIncident reads them while the grid binds.
    oVisualAlerts.GetVisualAlerts()
    strAlerts(1, 1) = oVisualAlerts.Alert1.ToString()
    strAlerts(1, 2) = oVisualAlerts.Alert1Colour
    strAlerts(2, 1) = oVisualAlerts.Alert2.ToString()
    strAlerts(2, 2) = oVisualAlerts.Alert2Colour
    strAlerts(3, 1) = oVisualAlerts.Alert3.ToString()
    strAlerts(3, 2) = oVisualAlerts.Alert3Colour
    strAlerts(4, 1) = oVisualAlerts.Alert4.ToString()
    strAlerts(4, 2) = oVisualAlerts.Alert4Colour
    strAlerts(5, 1) = oVisualAlerts.Alert5.ToString()
    strAlerts(5, 2) = oVisualAlerts.Alert5Colour

    'reset values of form controls
    txtUserID.Value = intUserID.ToString()
    txtKey1ID.Value = intKey1ID.ToString()
    txtKey2ID.Value = intKey2ID.ToString()
    txtKey3ID.Value = intKey3ID.ToString()
    txtIncidentStatusID.Value = intIncidentStatusID.ToString()
    txtOrderByID.Value = intOrderByID.ToString()
    txtUnlockIncidentID.Value = intUnlockIncidentID.ToString()

    'display incidents
    Show_Incidents_By_Page(intUserID, intKey1ID, intKey2ID, intKey3ID, intIncidentStatusID, intOrderByID, intPageNum, intPageSize, intTotalRecords)
    lblPageNum.Text = intPageNum.ToString()
    ' The / operator divides as floating point, so 23 records at 10 per page gives 2.3, which
    ' rounds up to 3 pages; 0 records gives 0 pages.
    intMaxPages = CType(Math.Ceiling(intTotalRecords / intPageSize), Integer)
    lblNumPages.Text = intMaxPages.ToString()
    lblNumRecords.Text = intTotalRecords.ToString()
    txtPageNum.Value = intPageNum.ToString()
    txtMaxPages.Value = intMaxPages.ToString()
    ' The step is cleared so that a later postback without navigation keeps the current page.
    txtDir.Value = "0"

    'display friendly message if no incidents
    If intMaxPages = 0 Then
        ltSysMsg.Text = "<br>&nbsp;<b>No Records To Display</b>"
        tblPager.Visible = False
        dgIncidents.Visible = False
    End If

    ' Page-level DataBind evaluates the binding expressions in the markup, including those for
    ' child controls.
    DataBind()

    End Sub

    ' Show_Incidents_By_Page: Query database for list of incidents and display them.
    Public Function Show_Incidents_By_Page(ByVal intUserID As Integer, ByVal intKey1ID As Integer, ByVal intKey2ID As Integer, ByVal intKey3ID As Integer, _
    ByVal intIncidentStatusID As Integer, ByVal intOrderByID As Integer, ByVal intPageNum As Integer, ByVal intPageSize As Integer, ByRef intTotalRecords As Integer)
    ' Sends the filters, sort and paging to sp_Get_Incidents_By_Page, binds the first result table
    ' to the grid and returns the total row count through intTotalRecords. The function sets no
    ' return value.
    Dim colNewOrder(10) As Integer
    Dim i As Integer
    Dim sortorder As Integer
    Dim sortby As Integer
    Dim ds As DataSet
    Dim MyParams(9) As SqlParameter

    'IxneNix stored procedure call
    MyParams(0) = New SqlParameter("@ReqUserID", intUserID)
    MyParams(1) = New SqlParameter("@ReqKey1ID", intKey1ID)
    MyParams(2) = New SqlParameter("@ReqKey2ID", intKey2ID)
    MyParams(3) = New SqlParameter("@ReqKey3ID", intKey3ID)
    If intIncidentStatusID <> 0 Then
        MyParams(4) = New SqlParameter("@ReqStatusID", intIncidentStatusID)
    Else
        ' A status filter of 0 is not passed through; the procedure receives 100 in its place.
        MyParams(4) = New SqlParameter("@ReqStatusID", 100)
    End If
    ' SortBy gets the column number without its sign, and SortOrder is 1 for a positive order ID
    ' and 0 otherwise, so -3 sends column 3 with SortOrder 0.
    MyParams(5) = New SqlParameter("@SortBy", Math.Abs(intOrderByID))
    If intOrderByID > 0 Then
        sortorder = 1
        MyParams(6) = New SqlParameter("@SortOrder", sortorder)
    Else
        sortorder = 0
        MyParams(6) = New SqlParameter("@SortOrder", sortorder)
    End If
    MyParams(7) = New SqlParameter("@CurrentPage", intPageNum)
    MyParams(8) = New SqlParameter("@PageSize", intPageSize)
    MyParams(9) = New SqlParameter("@TotalRecords", intTotalRecords)
    ' The output parameter is read only after ExecuteDataset returns, which is when its value is
    ' available.
    MyParams(9).Direction = ParameterDirection.Output

    ds = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "sp_Get_Incidents_By_Page", MyParams)
    intTotalRecords = CType(MyParams(9).Value, Integer)
    dgIncidents.DataSource = ds.Tables(0).DefaultView
    dgIncidents.DataBind()
    ds = Nothing

    'Setup the datagrid sort links
    For i = 1 To 10
        If i = Math.Abs(intOrderByID) Then
            sortby = intOrderByID * -1
        Else
            sortby = i
        End If
        colNewOrder(i) = sortby
    Next

    'Update column headings with sort links
    dgIncidents.Columns(4).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(1).ToString + ");' title='Click to sort'>Incident ID</a>")
    dgIncidents.Columns(5).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(2).ToString + ");' title='Click to sort'>Reference No.</a>")
    dgIncidents.Columns(6).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(3).ToString + ");' title='Click to sort'>Due Date</a>")
    dgIncidents.Columns(7).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(4).ToString + ");' title='Click to sort'>Status</a>")
    dgIncidents.Columns(8).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(5).ToString + ");' title='Click to sort'>Description</a>")
    dgIncidents.Columns(9).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(6).ToString + ");' title='Click to sort'>Date of Incident</a>")
    dgIncidents.Columns(10).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(7).ToString + ");' title='Click to sort'>Owner</a>")
    dgIncidents.Columns(11).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" + colNewOrder(8).ToString + ");' title='Click to sort'>Logged</a>")

    End Function

    ' Lock_Unlock_Incident: Lock or unlock incident using passed incidentid and status.
    Public Function Lock_Unlock_Incident(ByVal intIncidentID As Integer, ByVal intStatus As Integer)
    ' Writes intStatus into IncidentLocked for a single incident; Page_Load passes 0, which
    ' CheckIncident treats as unlocked.
    Dim recordsaffected As Integer
    strSQL = "UPDATE tbl_Incidents " & _
        "SET IncidentLocked = @IncidentLocked " & _
        "WHERE IncidentID = @IncidentID"
    recordsaffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, _
        New SqlParameter("@IncidentLocked", intStatus), New SqlParameter("@IncidentID", intIncidentID))

    End Function

    ' Lock_Lookup: Lookup current lock status for incident.
    Public Function Lock_Lookup(ByVal intIncidentID As Integer) As Integer
    ' Returns the stored IncidentLocked value, or 0 when no row matches or the column is NULL;
    ' Page_Load compares this value with the current user's ID.
    Dim oDataReader As SqlDataReader
    Dim LockStatus As Integer = 0
    'Lookup the record to see if locked and by who
    strSQL = "SELECT IncidentLocked " & _
        "FROM tbl_Incidents " & _
        "WHERE IncidentID = @IncidentID"
    oDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@IncidentID", intIncidentID))
    If oDataReader.Read() Then
        If Not IsDBNull(oDataReader("IncidentLocked")) Then
            LockStatus = CType(oDataReader("IncidentLocked"), Integer)
        End If
    End If
    ' The reader is closed before returning, since the helper hands back an open reader over its
    ' own connection.
    oDataReader.Close()
    oDataReader = Nothing
    Return LockStatus

    End Function

    'CheckIncident: set format of incident row depending on column content
    Public Sub CheckIncident(objSender As Object, objArgs As DataGridItemEventArgs)
    ' Styles a single grid row from its DataRowView: click handlers, status icons, regional date
    ' text, an alert background, an overdue marker and encoded status and owner names.
    Dim objImage As Image
    Dim objLabel As Label
    Dim dteReviewDate As Date
    Dim dteCreationDate As Date
    Dim dteDate As Date
    Dim strHyperLinkColor As String
    Dim strDate As String
    Dim strOwner As String
    Dim objDataRowView As DataRowView
    Dim i As Integer

    ' Header, footer and pager items carry no data row, so only Item and AlternatingItem rows are
    ' formatted.
    If Not objArgs.Item.ItemType = ListItemType.Item And Not objArgs.Item.ItemType = ListItemType.AlternatingItem Then
        Exit Sub
    End If

    objDataRowView = CType(objArgs.Item.DataItem, DataRowView)

    'add click handlers to select or open the row
    objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & objArgs.Item.DataItem("IncidentID") & "');"
    objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & objArgs.Item.DataItem("IncidentID") & "');"

    'set visibility of locked column image
    objImage = objArgs.Item.FindControl("imgLocked")

    ' Any nonzero IncidentLocked shows the lock icon with the locker's first and last names as its
    ' alternate text; NULL or 0 hides it.
    If Not IsDBNull(objDataRowView("IncidentLocked")) Then
        If Not CType(objDataRowView("IncidentLocked"), Integer) = 0 Then
            objImage.ImageUrl = "images/lock1.gif"
            objImage.Attributes.Add("onclick", "cmdUnlockIncident('" & objArgs.Item.DataItem("IncidentID") & "');")
            If Not IsDBNull(objDataRowView("LOCKFN")) Then
                objImage.AlternateText = CType(objDataRowView("LOCKFN"), String)
            End If
            If Not IsDBNull(objDataRowView("LOCKLN")) Then
                objImage.AlternateText = objImage.AlternateText & " " & objDataRowView("LOCKLN")
            End If
        Else
            objImage.Visible = False
        End If
    Else
        objImage.Visible = False
    End If

    'set visibility of signoff column image (images changed across if signoff complete)
    objImage = objArgs.Item.FindControl("imgSignOff")
    objImage.ImageUrl = "images/signoff.gif"
    objImage.AlternateText = "Sign Off Required"
    ' SignOff -1 means complete, any other nonzero value means in progress, and 0 or NULL keeps
    ' the default "Sign Off Required" icon, which is always visible.
    If Not IsDBNull(objDataRowView("SignOff")) Then
        If CType(objDataRowView("SignOff"), Integer) = -1 Then
            objImage.ImageUrl = "images/signoff_complete.gif"
            objImage.AlternateText = "Sign Off Complete"
        ElseIf Not CType(objDataRowView("SignOff"), Integer) = 0 Then
            objImage.ImageUrl = "images/signoff_started.gif"
            objImage.AlternateText = "Sign Off In Progress"
        End If
    End If
    objImage.Visible = True

    'set visibility of email update column image
    objImage = objArgs.Item.FindControl("imgEmailUpdate")
    ' The email, actions and attachment icons follow the same rule: shown when the count is
    ' nonzero and hidden when it is 0 or NULL.
    If Not IsDBNull(objDataRowView("NumEmails")) Then
        If Not CType(objDataRowView("NumEmails"), Integer) = 0 Then
            objImage.ImageUrl = "images/email1.gif"
            objImage.AlternateText = "Email Update"
        Else
            objImage.Visible = False
        End If
    Else
        objImage.Visible = False
    End If

    'set visibility of actions column image
    objImage = objArgs.Item.FindControl("imgActions")
    If Not IsDBNull(objDataRowView("NumActions")) Then
        If Not CType(objDataRowView("NumActions"), Integer) = 0 Then
            objImage.ImageUrl = "images/task1.gif"
            objImage.AlternateText = "Actions (" & objDataRowView("NumActions").ToString() & ")"
        Else
            objImage.Visible = False
        End If
    Else
        objImage.Visible = False
    End If

    'set visibility of attachments column image
    objImage = objArgs.Item.FindControl("imgAttachment")
    If Not IsDBNull(objDataRowView("NumAtt")) Then
        If Not CType(objDataRowView("NumAtt"), Integer) = 0 Then
            objImage.ImageUrl = "images/attachments.gif"
            objImage.AlternateText = "Attachments"
        Else
            objImage.Visible = False
        End If
    Else
        objImage.Visible = False
    End If

    'format creation date
    objLabel = objArgs.Item.FindControl("dateEntered")
    If Not IsDBNull(objDataRowView("DateEntered")) Then
        dteDate = CType(objDataRowView("DateEntered"), Date)
        ' The entry date is kept for the percentage alert mode below; if DateEntered is NULL it
        ' keeps Date's default value.
        dteCreationDate = dteDate
        ' Region 1 formats dates month first and every other region formats them day first, with
        ' the time on a second line.
        Select Case intRegion
            Case 1
                strDate = Format(dteDate, "MM/dd/yyyy") & "<br>" & Format(dteDate, "h:mm:ss tt")
            Case 2
                strDate = Format(dteDate, "dd/MM/yyyy") & "<br>" & Format(dteDate, "h:mm:ss tt")
            Case Else
                strDate = Format(dteDate, "dd/MM/yyyy") & "<br>" & Format(dteDate, "h:mm:ss tt")
        End Select
        objLabel.Text = strDate
    End If

    'format incident date
    objLabel = objArgs.Item.FindControl("dateIncident")
    If Not IsDBNull(objDataRowView("IncidentDate")) Then
        dteDate = CType(objDataRowView("IncidentDate"), Date)
        Select Case intRegion
            Case 1
                strDate = Format(dteDate, "MM/dd/yyyy") & "<br>" & Format(dteDate, "h:mm:ss tt")
            Case 2
                strDate = Format(dteDate, "dd/MM/yyyy") & "<br>" & Format(dteDate, "h:mm:ss tt")
            Case Else
                strDate = Format(dteDate, "dd/MM/yyyy") & "<br>" & Format(dteDate, "h:mm:ss tt")
        End Select
        objLabel.Text = strDate
    End If

    'format due date(with alert) and highlight row if required
    objLabel = objArgs.Item.FindControl("alert")
    If Not IsDBNull(objDataRowView("DueDate")) Then

        ' strHyperLinkColor holds the formatted due date text that ends up in the label.
        dteReviewDate = CType(objDataRowView("DueDate"), Date)
        Select Case intRegion
            Case 1
                strHyperLinkColor = Format(dteReviewDate, "MM/dd/yyyy") & "<br>" & Format(dteReviewDate, "h:mm:ss tt")
            Case 2
                strHyperLinkColor = Format(dteReviewDate, "dd/MM/yyyy") & "<br>" & Format(dteReviewDate, "h:mm:ss tt")
            Case Else
                strHyperLinkColor = Format(dteReviewDate, "dd/MM/yyyy") & "<br>" & Format(dteReviewDate, "h:mm:ss tt")
        End Select

        Dim intStartSeverity As Integer = 0
        ' Rows whose StatusID is 3 or 6 get neither an alert colour nor the overdue marker.
        If Not ((objDataRowView("StatusID") = 3) Or (objDataRowView("StatusID") = 6)) Then
            ' Levels are tested from 5 down to 1 and each match overwrites the last, so the lowest
            ' matching level wins; a row with a non-numeric threshold or an empty colour is
            ' skipped.
            For i = 5 To 1 Step -1
                If IsNumeric(strAlerts(i, 1)) And strAlerts(i, 2) <> "" Then
                    Dim iUnits As Integer = CType(strAlerts(i, 1), Integer)
                    Select Case intAlertUnits
                        Case 0
                            ' Days mode compares the days left until the due date with the
                            ' threshold; a past due date gives a negative count, which passes any
                            ' positive threshold.
                            If DateDiff(DateInterval.Day, System.DateTime.Now, dteReviewDate) < iUnits Then
                                intStartSeverity = i
                            End If
                        Case 1
                            Dim iDateDiff As Integer = 0
                            Dim iDateDiffToNow As Integer = 0
                            Dim iPercentDiff As Integer = 0
                            ' Percentage mode measures elapsed time against the entry-to-due span:
                            ' 8 of 10 days gives 80, which matches a threshold below 80. A
                            ' zero-day span leaves the percentage at 0.
                            iDateDiff = CType(DateDiff(DateInterval.Day, dteCreationDate, dteReviewDate), Integer)
                            iDateDiffToNow = CType(DateDiff(DateInterval.Day, dteCreationDate, System.DateTime.Now), Integer)
                            iPercentDiff = 0
                            If (iDateDiff) Then iPercentDiff = CType((Math.Abs((iDateDiffToNow / iDateDiff) * 100)), Integer)
                            If iPercentDiff > iUnits Then
                                intStartSeverity = i
                            End If
                    End Select
                End If
            Next
            ' A nonzero level appends its colour to the row's inline style, after any style the
            ' row already has.
            If intStartSeverity Then
                objArgs.Item.Attributes("style") &= ";background-color: " & strAlerts(intStartSeverity, 2) & ";"
            End If
        End If

        'format due date (incomplete actions) and highlight if overdue
        If dteReviewDate.Date < System.DateTime.Today And Not ((objDataRowView("StatusID") = 3) Or (objDataRowView("StatusID") = 6)) Then
            objLabel.Text = strHyperLinkColor & "<br><b><font color=" & Chr(34) & "#FF0000" & Chr(34) & ">Overdue</font></b>"
        Else
            objLabel.Text = strHyperLinkColor
        End If

    End If

    'format status name column
    objLabel = objArgs.Item.FindControl("IncidentStatus")
    If Not IsDBNull(objDataRowView("Status")) Then
        ' The status text is compared without regard to case, so "new" and "New" are both shown in
        ' bold; the text is HTML-encoded either way.
        If UCase(objDataRowView("Status")) = "NEW" Then
            objLabel.Text = "<b>" & Server.HtmlEncode(CType(objDataRowView("Status"), String)) & "</b>"
        Else
            objLabel.Text = Server.HtmlEncode(CType(objDataRowView("Status"), String))
        End If
    End If

    'format owner name column
    objLabel = objArgs.Item.FindControl("Owner")
    ' The owner name is built from whichever parts are present, so a missing first name leaves a
    ' leading space; the result is HTML-encoded.
    strOwner = ""
    If Not IsDBNull(objDataRowView("OwnerFN")) Then
        strOwner = objDataRowView("OwnerFN")
    End If
    If Not IsDBNull(objDataRowView("OwnerLN")) Then
        strOwner = strOwner & " " & objDataRowView("OwnerLN")
    End If
    objLabel.Text = Server.HtmlEncode(strOwner)

    End Sub

End Class
