' Runs XML report templates posted from the page against the database and shows each query's
' result as an HTML table with an optional chart image, or sends the report as a Word or Excel
' download. Page_Load checks report rights. On a first request it sets the date pickers to the
' range from one month ago to today. On a post it reads the dates, the seven parameter lists and
' the template, then calls Custom_Query. Custom_Query substitutes placeholders, parses the XML and
' can repeat every Report element once per row of a parameters query; each query is screened by
' QueryCheck, run, built into a table by Add_Report_Table and adjusted by SetColumns. The class
' fields blnPrint and arrChartXData/arrChartYData carry state between these steps: blnPrint
' chooses the screen or print placeholder, and the chart lists pass values from table building to
' chart building.
Option Explicit On 

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration
Imports System.Web.Configuration
Imports CustomItemHandler.clsItemDetails

Public Class reporting_dashboard
    Inherits System.Web.UI.Page

    Protected WithEvents pgBody As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents pnlSection1 As System.Web.UI.WebControls.Panel
    Protected WithEvents plcReport1 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents plcReport2 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents ltSysMsg As System.Web.UI.WebControls.Literal
    Protected WithEvents ltDebug As System.Web.UI.WebControls.Literal
    Protected WithEvents field2 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field3 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field4 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field5 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field6 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field7 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txtPrint As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents startDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents endDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtReport As System.Web.UI.HtmlControls.HtmlTextArea
    Protected WithEvents lstParam1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstParam2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstParam3 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstParam5 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstParam7 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstParam4 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstParam6 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel5 As System.Web.UI.WebControls.Label
    Protected WithEvents rbExport1 As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rbExport2 As System.Web.UI.HtmlControls.HtmlInputRadioButton
    Protected WithEvents rbExport3 As System.Web.UI.HtmlControls.HtmlInputRadioButton

    Public oUtils1 As New utils1
    ''' <summary>
    ''' strSQL is written by the Set_ list methods. objDataSet is where those methods expect their
    ''' tables, named Queues, Groups, CallStatus, Priority, CallTypes and ReceivedBy.
    ''' </summary>
    Dim strSQL As String
    Dim objDataSet As New DataSet
    ''' <summary>
    ''' Connection string from the DSN app setting, read once per page instance; every SqlHelper
    ''' call in the page uses it, including the template lookup in Page_Load.
    ''' </summary>
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")

    Dim intRegion As Integer = CType(ConfigurationSettings.AppSettings("Region"), Integer)
    ''' <summary>
    ''' Base address of the chart image; Custom_Query appends a query string holding the chart
    ''' values and options.
    ''' </summary>
    Dim strChartBaseURL As String = ConfigurationSettings.AppSettings("ChartBaseURL")

    'Global Constants to be used for controlling generic module logic
    Dim blnChartData As Boolean = False
    ''' <summary>
    ''' blnPrint is set in Page_Load from the hidden txtPrint field before Custom_Query runs. It
    ''' decides whether output goes to plcReport1 (screen) or plcReport2 (print or export).
    ''' blnChartData is overwritten for each Report element in Custom_Query.
    ''' </summary>
    Dim blnPrint As Boolean = False
    Dim oSecurityCheck As New SecurityCheck
    Dim hshSystemLabels As New Hashtable

    ''' <summary>
    ''' Chart buffers shared between methods: Add_Report_Table clears and refills them from the
    ''' chosen x and y columns of each table, and Custom_Query reads them straight afterwards to
    ''' build that table's chart URL, so the two calls must stay in that order.
    ''' </summary>
    Dim arrChartXData As New ArrayList
    Dim arrChartYData As New ArrayList
    ''' <summary>
    ''' Number of data rows in the table most recently built by Add_Report_Table.
    ''' </summary>
    Dim intNumData As Integer = 0

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Gates access, then either sets the defaults on a first request or runs the posted template;
    ''' a print request afterwards switches the body layout and may stream only the report
    ''' placeholder as a document.
    ''' </summary>
    Private Sub Page_Load(ByVal Sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim blnCanReport As Boolean
        Dim intStartDay, intStartMonth, intStartYear As Integer
        Dim strParam(7) As String

        Dim oUserDetails As New UserDetails
        hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

        blnCanReport = False

        ' Rights are looked up only when RunCheck passes; otherwise blnCanReport stays False and
        ' the request goes to denied.aspx.
        If oSecurityCheck.RunCheck() Then
            'Set class variables
            oUserDetails.UserID = CType(Session("OHS_USER").UserID, Integer)
            oUserDetails.SetUserDetails()

            ' Either report right, ordinary or admin, is enough to use the page.
            If oUserDetails.CanRunReports = True Then
                blnCanReport = True
            End If

            If oUserDetails.CanRunAdminReports = True Then
                blnCanReport = True
            End If

            ' Non-administrators may view the template text but cannot edit it in the browser.
            If oSecurityCheck.IsAdministrator = False Then
                txtReport.Attributes.Add("readonly", "true")
            End If

        End If

        If blnCanReport = False Then
            ' Server.Transfer ends processing of this page, so nothing below runs for a user
            ' without report rights.
            Server.Transfer("denied.aspx")
        End If

        'user defaults
        If Request.TotalBytes = 0 Then

            'Two ways to get to the page, ad initial load or as post back
            'This block handles weather or not this is a new page or a page
            'loading from form data

            SetBody(1)
            Me.Page.DataBind()

            ' The default start date is one month before today; DateAdd clamps the day, so on 31
            ' March the start becomes the last day of February.
            intStartYear = Year(DateAdd(DateInterval.Month, -1, Now))
            intStartMonth = Month(DateAdd(DateInterval.Month, -1, Now))
            intStartDay = Day(DateAdd(DateInterval.Month, -1, Now))

            Set_Date(1, intStartDay, intStartMonth, intStartYear)

            ' The default end date is today.
            intStartYear = Year(Now)
            intStartMonth = Month(Now)
            intStartDay = Day(Now)

            Set_Date(2, intStartDay, intStartMonth, intStartYear)

        Else

            'Parse page variables

            If IsNumeric(Request.Form("txtPrint")) = True Then
                ' Print mode is turned on only by a txtPrint value of exactly 1; a non-numeric
                ' value is ignored rather than converted.
                If CType(Request.Form("txtPrint"), Integer) = 1 Then
                    blnPrint = True
                End If
            End If

            ' The hidden startDate and endDate fields carry the dates as strings, and each must
            ' convert to Date, because the CType calls below throw on text that is not a date.
            Dim strStartDate1 As String = Request.Form("startDate")
            Dim strEndDate1 As String = Request.Form("endDate")

            intStartYear = Year(CType(strStartDate1, Date))
            intStartMonth = Month(CType(strStartDate1, Date))
            intStartDay = Day(CType(strStartDate1, Date))

            Set_Date(1, intStartDay, intStartMonth, intStartYear)

            intStartYear = Year(CType(strEndDate1, Date))
            intStartMonth = Month(CType(strEndDate1, Date))
            intStartDay = Day(CType(strEndDate1, Date))

            Set_Date(2, intStartDay, intStartMonth, intStartYear)


            'Get Report Template
            Dim strCustomXML As String
            strCustomXML = Request.Form("txtReport")
            ' The template is read-only to a user who is not an administrator (UserType 1, from the lookup above): he runs a stored report only
            If oSecurityCheck.UserType <> 1 AndAlso SqlHelper.ExecuteDataset(strConnect, CommandType.Text, "SELECT ReportID FROM tbl_Reports WHERE REPLACE(Report, CHAR(13), '') = @Report", New SqlClient.SqlParameter("@Report", Replace("" & strCustomXML, vbCr, ""))).Tables(0).Rows.Count = 0 Then strCustomXML = ""
            ' The seven list values fill [PARAM1] to [PARAM7] in the template; index 0 of strParam
            ' is left empty so that index n matches PARAMn.
            strParam(1) = Request.Form("lstParam1")
            strParam(2) = Request.Form("lstParam2")
            strParam(3) = Request.Form("lstParam3")
            strParam(4) = Request.Form("lstParam4")
            strParam(5) = Request.Form("lstParam5")
            strParam(6) = Request.Form("lstParam6")
            strParam(7) = Request.Form("lstParam7")

            ' Custom_Query adds controls to the placeholders as it goes, and returns False on any
            ' failure to parse, screen or run a query.
            If Custom_Query(strStartDate1, strEndDate1, strParam, strCustomXML) = False Then
                ltSysMsg.Text = "Invalid Report"
            Else
                ltSysMsg.Text = ""
            End If

            Me.Page.DataBind()

        End If

        ' Print mode hides the input panel and uses the plain body layout. With the first export
        ' option the page renders normally; otherwise only the report is sent as a file.
        If blnPrint = True Then

            SetBody(2)
            pnlSection1.Visible = False

            If rbExport1.Checked = False Then

                ' The Word and Excel outputs are the same HTML markup; only the content type and
                ' the file name differ.
                If rbExport2.Checked = True Then
                    'Export to Word
                    Response.ContentType = "application/msword"
                    Response.AddHeader("Content-Disposition", "filename=Report.doc")
                End If

                If rbExport3.Checked = True Then
                    'Export to Excel
                    Response.ContentType = "application/vnd.ms-excel"
                    Response.AddHeader("Content-Disposition", "filename=Report.xls")
                End If

                ' The charset is blanked and view state turned off before the placeholder is
                ' rendered on its own.
                Response.Charset = ""
                Me.EnableViewState = False
                Dim oStringWriter As New System.IO.StringWriter()
                Dim oHtmlTextWriter As New System.Web.UI.HtmlTextWriter(oStringWriter)
                ' Only plcReport2 is rendered, which is why Custom_Query sends its controls there
                ' when blnPrint is True.
                plcReport2.RenderControl(oHtmlTextWriter)
                Response.Write(oStringWriter.ToString())
                ' Response.End stops the page, so the normal page markup is not added to the
                ' downloaded document.
                Response.End()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Fills one set of day, month and year pickers and selects the given date. Mode 1 fills the
    ''' start date (field2, field3, field4) and mode 2 the end date (field5, field6, field7); any
    ''' other mode does nothing. Day and month are zero-padded to match the list values, so day 7
    ''' becomes "07".
    ''' </summary>
    Public Function Set_Date(ByVal intMode As Integer, ByVal intTheDay As Integer, ByVal intTheMonth As Integer, ByVal intTheYear As Integer)
        Dim intLoop As Integer
        Dim intLastDay As Integer
        Dim arrDays(12) As Integer
        Dim strDay As String = intTheDay.ToString("00")
        Dim strMonth As String = intTheMonth.ToString("00")
        Dim strYear As String = intTheYear.ToString
        Dim strListItem As String

        'Create array of days per month for use below
        arrDays(1) = 31
        ' Index 0 is unused, so the array is indexed by month number 1 to 12. February's entry is
        ' replaced by the leap-year test below.
        arrDays(2) = 28
        arrDays(3) = 31
        arrDays(4) = 30
        arrDays(5) = 31
        arrDays(6) = 30
        arrDays(7) = 31
        arrDays(8) = 31
        arrDays(9) = 30
        arrDays(10) = 31
        arrDays(11) = 30
        arrDays(12) = 31

        'Configure list box per Start Date or End Date
        Select Case intMode
            Case 1
                'Dates forced to 4 and 2 digits
                'Set list box for start day. Set to current day 
                field2.Items.Clear()
                ' The lists are cleared first so that repeated calls do not add duplicate entries.
                field3.Items.Clear()
                field4.Items.Clear()

                'Leep year check for February
                If intTheMonth <> 2 Then
                    intLastDay = arrDays(intTheMonth)
                Else
                    ' Any year divisible by four gets 29 days. 2024/4 = 506 equals its integer
                    ' part, giving 29; 2023/4 = 505.75 does not, giving 28.
                    If (intTheYear / 4) = Int(intTheYear / 4) Then
                        intLastDay = 29
                    Else
                        intLastDay = 28
                    End If
                End If

                ' The day list length follows the month: for April, arrDays(4) = 30 gives items 01
                ' to 30.
                For intLoop = 1 To intLastDay
                    strListItem = intLoop.ToString("00")
                    field2.Items.Add(New ListItem(strListItem, strListItem))
                Next

                field2.DataBind()

                ' FindByValue returns Nothing for a day not in the list and IndexOf then gives -1,
                ' so the existing selection is kept.
                intLoop = field2.Items.IndexOf(field2.Items.FindByValue(strDay))
                If intLoop <> -1 Then
                    field2.SelectedIndex = intLoop
                End If

                For intLoop = 1 To 12
                    strListItem = intLoop.ToString("00")
                    field3.Items.Add(New ListItem(strListItem, strListItem))
                Next

                field3.DataBind()

                intLoop = field3.Items.IndexOf(field3.Items.FindByValue(strMonth))
                If intLoop <> -1 Then
                    field3.SelectedIndex = intLoop
                End If

                ' The year list runs from 2000 to five years after the current year. A date before
                ' 2000 finds no item, and the year selection is left unchanged.
                For intLoop = 2000 To Year(Now) + 5
                    strListItem = intLoop.ToString()
                    field4.Items.Add(New ListItem(strListItem, strListItem))
                Next

                field4.DataBind()

                intLoop = field4.Items.IndexOf(field4.Items.FindByValue(strYear))
                If intLoop <> -1 Then
                    field4.SelectedIndex = intLoop
                End If


            ' Works the same way as mode 1, for the end-date pickers.
            Case 2
                field5.Items.Clear()
                field6.Items.Clear()
                field7.Items.Clear()

                If intTheMonth <> 2 Then
                    intLastDay = arrDays(intTheMonth)
                Else
                    If (intTheYear / 4) = Int(intTheYear / 4) Then
                        intLastDay = 29
                    Else
                        intLastDay = 28
                    End If
                End If

                For intLoop = 1 To intLastDay
                    strListItem = intLoop.ToString("00")
                    field5.Items.Add(New ListItem(strListItem, strListItem))
                Next

                field5.DataBind()

                intLoop = field5.Items.IndexOf(field5.Items.FindByValue(strDay))
                If intLoop <> -1 Then
                    field5.SelectedIndex = intLoop
                End If

                For intLoop = 1 To 12
                    strListItem = intLoop.ToString("00")
                    field6.Items.Add(New ListItem(strListItem, strListItem))
                Next

                field6.DataBind()

                intLoop = field6.Items.IndexOf(field6.Items.FindByValue(strMonth))
                If intLoop <> -1 Then
                    field6.SelectedIndex = intLoop
                End If

                For intLoop = 2000 To Year(Now) + 5
                    strListItem = intLoop.ToString()
                    field7.Items.Add(New ListItem(strListItem, strListItem))
                Next

                field7.DataBind()

                intLoop = field7.Items.IndexOf(field7.Items.FindByValue(strYear))
                If intLoop <> -1 Then
                    field7.SelectedIndex = intLoop
                End If

        End Select

    End Function

    ''' <summary>
    ''' Expands the placeholders in the template text and parses it as XML. For each parameter row
    ''' and each Report element it runs the screened query and adds a title label, a result table
    ''' and an optional chart to the active placeholder. The report-level title and header come once
    ''' before all passes and the footer once after them. Returns True only when every step
    ''' completes; on False, controls added before the failure stay in the placeholder.
    ''' </summary>
    Public Function Custom_Query(ByVal strStartDate1 As String, ByVal strEndDate1 As String, ByVal strParam() As String, ByVal strReport As String) As Boolean
        'This routine parses a OHS XML report template
        'Returns true if Report is parsed successfully, false on error

        Dim oXMLReport As New System.Xml.XmlDocument
        Dim intRecordCount As Integer
        Dim oReportDetailCollection As XmlNodeList
        Dim oColumnNodes As XmlNodeList

        Dim oReportItem As XmlNode
        Dim oReportDetail As XmlNode
        Dim strReportDetail As String
        Dim strReportItemTitle As String
        Dim blnTotalsMode, blnColumnMode As Boolean
        Dim blnShowQuery As Boolean = True
        Dim blnGetData, blnAggregateQueryMode As Boolean
        Dim oAttribute As XmlAttribute
        Dim colAttributes As XmlAttributeCollection
        Dim oNode As XmlNode
        Dim j As Integer
        Dim intXColumn, intYColumn, intWidth, intHeight, intPie As Integer
        Dim strTransform As String = ""
        Dim intAvailableParametersCount As Integer
        Dim arrAggregateQueries As New Hashtable
        Dim k As Integer
        Dim arrRecordCount As Integer = 0
        Dim intNumColumns As Integer = 0
        Dim intNumRows As Integer = 0

        ' -1 means "not given" for the chart options. The chart URL includes only options other
        ' than -1, and Add_Report_Table collects no data for an axis left at -1.
        intXColumn = -1
        intYColumn = -1
        intWidth = -1
        intHeight = -1
        intPie = -1

        blnAggregateQueryMode = False
        Dim blnAvailableParametersQuery As Boolean = True
        Dim objAvailableParametersQueryResults As New DataSet

        Dim myLiteral As Literal
        Dim myLabel As Label
        Dim strReportDetailTitle As String
        Dim strReportDetailHeader As String
        Dim strReportDetailFooter As String
        Dim strParameterQueries As String

        'Convert String to XMLDocument and do some initial parsing
        Dim strTempReport As String = strReport

        ' Entities are decoded before parsing so that a template posted with escaped markup still
        ' loads; the text must be well-formed XML after this step and the substitutions below.
        strTempReport = Replace(strTempReport, "&gt;", ">")
        strTempReport = Replace(strTempReport, "&lt;", "<")
        strTempReport = Replace(strTempReport, "&quot;", Chr(34))

        ' A date placeholder is replaced only by a value that parses as a date; otherwise the
        ' literal [STARTDATE1] text stays in the template.
        If IsDate(strStartDate1) = True Then
            strTempReport = Replace(strTempReport, "[STARTDATE1]", strStartDate1)
        End If

        If IsDate(strEndDate1) = True Then
            strTempReport = Replace(strTempReport, "[ENDDATE1]", strEndDate1)
        End If

        ' Plain text replacement before parsing: if the template contains [PARAM2] and lstParam2
        ' posted 5, every occurrence becomes 5, inside queries and titles alike.
        For intRecordCount = 1 To 7
            strTempReport = Replace(strTempReport, "[PARAM" & intRecordCount.ToString & "]", strParam(intRecordCount))
        Next

        Try
            ' Any parse error ends the report with False before any control is added.
            oXMLReport.LoadXml(strTempReport)
        Catch
            blnGetData = False
            Return blnGetData
        End Try

        'Get report and subcollections
        Try
            ' Only the first ReportTitle element is used. When the element is missing, Item(0) is
            ' Nothing and the exception that follows is caught to mean "no title". Header, footer
            ' and parameters query use the same pattern.
            strReportDetailTitle = oXMLReport.GetElementsByTagName("ReportTitle").Item(0).InnerXml
        Catch
            strReportDetailTitle = ""
        End Try

        Try
            strReportDetailHeader = oXMLReport.GetElementsByTagName("ReportHeader").Item(0).InnerXml
        Catch
            strReportDetailHeader = ""
        End Try

        Try
            strReportDetailFooter = oXMLReport.GetElementsByTagName("ReportFooter").Item(0).InnerXml
        Catch
            strReportDetailFooter = ""
        End Try

        Try
            strParameterQueries = oXMLReport.GetElementsByTagName("ParametersQuery").Item(0).InnerXml
        Catch
            strParameterQueries = ""
        End Try

        'Determine number of loops necessary for report (some queries executed per parameter record)
        intAvailableParametersCount = 1
        ' The default is a single pass with no [QPARAMn] substitution.
        blnAvailableParametersQuery = False
        If strParameterQueries <> "" Then
            ' The parameters query is screened by QueryCheck like every report query, and a
            ' flagged keyword fails the whole report.
            If QueryCheck(strParameterQueries) = True Then
                blnGetData = False
                Return blnGetData
            End If
            'If parameters query has been executed, return null results if not
            objAvailableParametersQueryResults = GetQueryParameters(strParameterQueries)

            ' Each returned row drives one full pass over all Report elements. For example, 3 rows
            ' produce three copies of every table, and pass n uses row n-1 for [QPARAMn]. Zero
            ' rows still give one pass, with the placeholders left as written.
            intAvailableParametersCount = objAvailableParametersQueryResults.Tables(0).Rows.Count
            If intAvailableParametersCount = 0 Then
                intAvailableParametersCount = 1
            Else
                blnAvailableParametersQuery = True
            End If

        End If

        ' The report title label goes in before the parameter loop, so it appears once at the top.
        If strReportDetailTitle <> "" Then
            myLabel = New Label()
            myLabel.Text = strReportDetailTitle & "<br><br>"
            myLabel.Attributes.Add("class", "heading2")
            If blnPrint = False Then
                plcReport1.Controls.Add(myLabel)
            Else
                plcReport2.Controls.Add(myLabel)
            End If
        End If

        If strReportDetailHeader <> "" Then
            myLiteral = New Literal()
            myLiteral.Text = strReportDetailHeader
            If blnPrint = False Then
                plcReport1.Controls.Add(myLiteral)
            Else
                plcReport2.Controls.Add(myLiteral)
            End If
        End If


        '*******PARAMETERS LOOP LEVEL 1

        For intRecordCount = 1 To intAvailableParametersCount

            ' GetElementsByTagName finds Report elements at any depth in the document.
            oReportDetailCollection = oXMLReport.GetElementsByTagName("Report")

            ' j numbers the Report elements within a pass; together with the pass number it forms
            ' each table's ID.
            j = 0
            For Each oReportDetail In oReportDetailCollection

                ' Only these flags and the chart type are reset for each Report.
                ' strReportItemTitle, strReportDetail and the chart column settings keep the
                ' previous Report's values unless this Report supplies its own.
                blnColumnMode = False
                blnChartData = False
                blnTotalsMode = False
                blnAggregateQueryMode = False
                strTransform = "BAR"

                '******REPORT DETAIL LOOP LEVEL 2

                'Evaluate each part of the detail record, title, query, totals on/off, custom columns
                For Each oReportItem In oReportDetail.ChildNodes

                    ' Element names are matched case-sensitively, and unrecognised child elements
                    ' are ignored.
                    If 0 = String.Compare(oReportItem.Name, "Title") Then
                        'Get Report Title
                        strReportItemTitle = oReportItem.InnerXml
                        ' The title gets the current parameter row's values, so each pass can have
                        ' its own heading.
                        strReportItemTitle = ReplaceQueryParameters(blnAvailableParametersQuery, objAvailableParametersQueryResults, intRecordCount - 1, strReportItemTitle)
                    End If

                    If 0 = String.Compare(oReportItem.Name, "Query") Then
                        'Get report detail query text, check it for DML and execute it if clear
                        strReportDetail = oReportItem.InnerText
                        ' The query is screened here, before its [QPARAMn] values are substituted
                        ' at run time; a flagged keyword fails the whole report.
                        If QueryCheck(strReportDetail) = True Then
                            'Error
                            blnGetData = False
                            Return blnGetData
                        End If
                    End If

                    If 0 = String.Compare(oReportItem.Name, "AggregateQuery") Then
                        'Use this only if you non use queries and want to run more than one query per report record, used for drill down into data
                        Dim oAggregateQueries As XmlNodeList = CType(oReportDetail("AggregateQuery"), XmlNode).ChildNodes
                        blnAggregateQueryMode = True
                        arrAggregateQueries.Clear()
                        arrAggregateQueries = Get_AggregateQueries(oAggregateQueries)
                        ' An AggregateQuery with no non-empty children leaves aggregate mode off,
                        ' so the Query text is used instead.
                        If arrAggregateQueries.Count = 0 Then
                            blnAggregateQueryMode = False
                        Else
                            For k = 0 To arrAggregateQueries.Count - 1
                                strReportDetail = CType(arrAggregateQueries(k), String)
                                If QueryCheck(strReportDetail) = True Then
                                    'Error
                                    blnGetData = False
                                    Return blnGetData
                                End If
                            Next
                        End If

                    End If

                    If 0 = String.Compare(oReportItem.Name, "Totals") Then
                        'If tags is there and turns on, totals are set to "on"
                        If oReportItem.InnerText.ToUpper = "TRUE" Then
                            blnTotalsMode = True
                        Else
                            blnTotalsMode = False
                        End If
                    End If

                    If 0 = String.Compare(oReportItem.Name, "Columns") Then
                        ' The Column nodes are kept for the totals check in Add_Report_Table and
                        ' for SetColumns.
                        oColumnNodes = CType(oReportDetail("Columns"), XmlNode).ChildNodes
                        blnColumnMode = True

                    End If

                    If 0 = String.Compare(oReportItem.Name, "ChartData") Then
                        ' Each ChartData element starts from the "not given" values of -1, so only
                        ' its own attributes apply.
                        intXColumn = -1
                        intYColumn = -1
                        intWidth = -1
                        intHeight = -1
                        intPie = -1

                        'Get report detail chart data
                        If oReportItem.InnerText.ToUpper = "TRUE" Then
                            blnChartData = True
                        Else
                            blnChartData = False
                        End If

                        oNode = oReportItem
                        colAttributes = oNode.Attributes
                        ' search for graph elements attributes...
                        For Each oAttribute In colAttributes
                            ' xcol and ycol are 1-based column numbers, matched against the result
                            ' table's columns; a non-numeric value is ignored and leaves -1.
                            If 0 = String.Compare(oAttribute.Name, "xcol") Then
                                If IsNumeric(oAttribute.InnerXml.ToString) Then
                                    intXColumn = CType(oAttribute.InnerXml.ToString, Integer)
                                End If
                            End If
                            If 0 = String.Compare(oAttribute.Name, "ycol") Then
                                If IsNumeric(oAttribute.InnerXml.ToString) Then
                                    intYColumn = CType(oAttribute.InnerXml.ToString, Integer)
                                End If
                            End If
                            If 0 = String.Compare(oAttribute.Name, "width") Then
                                If IsNumeric(oAttribute.InnerXml.ToString) Then
                                    intWidth = CType(oAttribute.InnerXml.ToString, Integer)
                                End If
                            End If
                            If 0 = String.Compare(oAttribute.Name, "height") Then
                                If IsNumeric(oAttribute.InnerXml.ToString) Then
                                    intHeight = CType(oAttribute.InnerXml.ToString, Integer)
                                End If
                            End If
                            If 0 = String.Compare(oAttribute.Name, "perimeter") Then
                                If IsNumeric(oAttribute.InnerXml.ToString) Then
                                    intPie = CType(oAttribute.InnerXml.ToString, Integer)
                                End If
                            End If
                            If 0 = String.Compare(oAttribute.Name, "type") Then
                                strTransform = oAttribute.InnerXml.ToString
                                ' Any type other than BAR or PIE, in any letter case, falls back
                                ' to BAR.
                                If strTransform.ToUpper <> "BAR" And strTransform.ToUpper <> "PIE" Then
                                    strTransform = "BAR"
                                End If
                            End If
                        Next

                    End If
                Next
                '******END DETAIL LOOP LEVEL 2

                'Create and fill HTMLTable object with data

                Dim objResultsDataSet As New DataSet
                objResultsDataSet.Clear()

                Try
                    ' Either the single query runs after [QPARAMn] substitution, or every
                    ' aggregate query runs in key order 0 to Count-1 and the results are merged
                    ' into one DataSet.
                    If blnAggregateQueryMode = False Then
                        strReportDetail = ReplaceQueryParameters(blnAvailableParametersQuery, objAvailableParametersQueryResults, intRecordCount - 1, strReportDetail)
                        objResultsDataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strReportDetail)
                    Else
                        For k = 0 To arrAggregateQueries.Count - 1
                            strReportDetail = CType(arrAggregateQueries(k), String)
                            strReportDetail = ReplaceQueryParameters(blnAvailableParametersQuery, objAvailableParametersQueryResults, intRecordCount - 1, strReportDetail)
                            objResultsDataSet.Merge(SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strReportDetail))
                        Next
                    End If

                Catch ex As Exception
                    ' Handle the exception if Database does not exist 
                    blnGetData = False
                    ' A database error ends the report with False; controls added for earlier
                    ' Report elements remain in place.
                    Return blnGetData
                End Try

                myLabel = New Label()
                ' Each table is preceded by its Report title between line breaks; an unset title
                ' gives a label with only the breaks.
                myLabel.Text = "<br><br>" & strReportItemTitle & "<br><br>"
                myLabel.Attributes.Add("class", "bold1")
                If blnPrint = False Then
                    plcReport1.Controls.Add(myLabel)
                Else
                    plcReport2.Controls.Add(myLabel)
                End If

                Dim myHTMLTable As New HtmlTable

                ' Only the first table of the result DataSet is rendered.
                intNumColumns = objResultsDataSet.Tables(0).Columns.Count
                intNumRows = objResultsDataSet.Tables(0).Rows.Count

                'Fill HTMLTable object and return
                Dim strID As String
                ' Example: the third Report (j = 2) in the second parameter pass gives "2_2", so
                ' the table ID is tblResults_2_2.
                strID = intRecordCount.ToString & "_" & j.ToString
                ' intNumRows is passed ByRef and comes back one higher when a totals row was
                ' added; SetColumns relies on this to reach the last row.
                myHTMLTable = Add_Report_Table(objResultsDataSet, intNumRows, intNumColumns, strID, blnTotalsMode, blnColumnMode, oColumnNodes, intXColumn, intYColumn, intWidth, intHeight, intPie)

                ' SetColumns runs after the table is built, because it relabels headers and edits
                ' cells already in the table.
                SetColumns(intNumRows, blnColumnMode, oColumnNodes, myHTMLTable)

                If blnPrint = False Then
                    plcReport1.Controls.Add(myHTMLTable)
                Else
                    plcReport2.Controls.Add(myHTMLTable)
                End If

                objResultsDataSet = Nothing

                If blnChartData = True Then

                    Dim intChartItems As Integer = 0
                    Dim strChartURL As String = ""
                    Dim strChartXData As String = ""
                    Dim strChartYData As String = ""

                    ' Chart values come from the class-level lists that Add_Report_Table has just
                    ' filled for this table, and at most the first 29 x values are used.
                    intChartItems = arrChartXData.Count

                    If intChartItems > 29 Then
                        intChartItems = 29
                    End If

                    ' Values are joined with "|": x data A, B and C become "A|B|C", with no
                    ' trailing separator.
                    For k = 0 To intChartItems - 1
                        If k <> intChartItems - 1 Then
                            strChartXData = strChartXData & arrChartXData(k) & "|"
                            strChartYData = strChartYData & arrChartYData(k) & "|"
                        Else
                            strChartXData = strChartXData & arrChartXData(k)
                            strChartYData = strChartYData & arrChartYData(k)
                        End If
                    Next

                    ' Example: the base URL plus ?xValues=A|B&yValues=3|5&ChartType=bar. Width,
                    ' height and perimeter follow only when given, and &Print=False is always
                    ' added.
                    strChartURL = strChartBaseURL & "?xValues=" & strChartXData & "&yValues=" & strChartYData & "&ChartType=" & strTransform.ToLower
                    If intWidth <> -1 Then
                        strChartURL = strChartURL & "&ChartWidth=" & intWidth.ToString
                    End If
                    If intHeight <> -1 Then
                        strChartURL = strChartURL & "&ChartHeight=" & intHeight.ToString
                    End If
                    If intPie <> -1 Then
                        strChartURL = strChartURL & "&PiePerimeter=" & intPie.ToString
                    End If
                    strChartURL = strChartURL & "&Print=False"


                    Dim imgGraphics As New HtmlImage
                    imgGraphics.Src = strChartURL
                    imgGraphics.Attributes.Add("style", "border-width:0px;")
                    imgGraphics.Visible = True

                    If blnPrint = False Then
                        plcReport1.Controls.Add(imgGraphics)
                    Else
                        plcReport2.Controls.Add(imgGraphics)
                    End If

                End If

                j = j + 1

            Next

        Next


        '*******END OF PARAMETERS LOOP LEVEL 1


        If strReportDetailFooter <> "" Then
            ' The footer goes in once, after every parameter pass has finished.
            myLiteral = New Literal()
            myLiteral.Text = strReportDetailFooter
            If blnPrint = False Then
                plcReport1.Controls.Add(myLiteral)
            Else
                plcReport2.Controls.Add(myLiteral)
            End If
        End If
        ' The parameters DataSet is released only after every pass that reads its rows has
        ' finished.
        objAvailableParametersQueryResults.Dispose()
        objAvailableParametersQueryResults = Nothing

        blnGetData = True
        Return blnGetData

    End Function

    ''' <summary>
    ''' Builds a bordered HtmlTable from the first table of the DataSet: a header row of column
    ''' names, one row per data row, and an optional totals row. While filling cells it also refills
    ''' the shared chart lists from columns intXCol and intYCol.
    ''' </summary>
    Public Function Add_Report_Table(ByVal objResultsDataSet As DataSet, ByRef intNumRows As Integer, ByVal intNumColumns As Integer, ByVal id As String, ByVal blnTotalsRow As Boolean, ByVal blnCustomColumns As Boolean, ByVal ColumnsNodes As XmlNodeList, ByVal intXCol As Integer, ByVal intYCol As Integer, ByVal intChartWidth As Integer, ByVal intChartHeight As Integer, ByVal intPiePerimeter As Integer) As HtmlTable

        Dim objCustomWebTable As New HtmlTable
        Dim blnCustomTable As Boolean = True
        Dim intColumnLoopCounter, intRowLoopCounter As Integer
        Dim objCustomHTMLTableRow As HtmlTableRow
        Dim objCustomHTMLTableRowCell As HtmlTableCell
        Dim strCellContents As String
        ' Declared Double so that column sums keep fractional parts.
        Dim intColumnTotal As Double

        ' Resetting here makes the chart lists hold only this table's values.
        intNumData = 0
        arrChartXData.Clear()
        arrChartYData.Clear()

        ' blnCustomTable is set True and never changed, so the header row is always built.
        If blnCustomTable = True Then
            objCustomWebTable.ID = "tblResults_" & id
            objCustomWebTable.Border = 1
            objCustomWebTable.CellSpacing = 0
            objCustomWebTable.CellPadding = 2
            objCustomWebTable.Width = "100%"
            objCustomWebTable.Attributes.Add("style", "background-color:White;width:100%;border-collapse:collapse;")

            objCustomHTMLTableRow = New HtmlTableRow
            objCustomHTMLTableRow.BgColor = "#cccccc"
            objCustomHTMLTableRow.BorderColor = "#cccccc"
            objCustomHTMLTableRow.Attributes.Add("class", "style1")

            'Header row
            For intColumnLoopCounter = 1 To intNumColumns
                objCustomHTMLTableRowCell = New HtmlTableCell
                objCustomHTMLTableRowCell.Align = "left"
                objCustomHTMLTableRowCell.VAlign = "top"
                ' Header text is the column name the query returns, such as an alias in the
                ' SELECT; SetColumns may replace it.
                objCustomHTMLTableRowCell.InnerHtml = objResultsDataSet.Tables(0).Columns(intColumnLoopCounter - 1).ColumnName
                objCustomHTMLTableRow.Cells.Add(objCustomHTMLTableRowCell)
            Next
            objCustomWebTable.Rows.Add(objCustomHTMLTableRow)
        End If

        'Data rows
        For intRowLoopCounter = 1 To intNumRows
            intNumData = intNumData + 1
            objCustomHTMLTableRow = New HtmlTableRow
            ' Each data row calls the client function cmdSelect when clicked. Odd rows (1, 3, ...)
            ' are shaded #eeeeee and even rows white.
            objCustomHTMLTableRow.Attributes.Add("onclick", "cmdSelect(this);")
            If intRowLoopCounter Mod 2 <> 0 Then
                objCustomHTMLTableRow.BgColor = "#eeeeee"
                objCustomHTMLTableRow.BorderColor = "#cccccc"
            Else
                objCustomHTMLTableRow.BgColor = "#ffffff"
                objCustomHTMLTableRow.BorderColor = "#cccccc"
            End If
            objCustomHTMLTableRow.Attributes.Add("class", "style1")

            For intColumnLoopCounter = 1 To intNumColumns

                objCustomHTMLTableRowCell = New HtmlTableCell
                objCustomHTMLTableRowCell.Align = "left"
                objCustomHTMLTableRowCell.VAlign = "top"

                'Code will have to handle for DBNull situation (Collect NULLS)
                strCellContents = ""
                ' A null cell stays empty and adds an empty string to the chart data, which keeps
                ' the x and y lists in step with the rows.
                If Not IsDBNull(objResultsDataSet.Tables(0).Rows(intRowLoopCounter - 1)(intColumnLoopCounter - 1)) Then
                    strCellContents = CType(objResultsDataSet.Tables(0).Rows(intRowLoopCounter - 1)(intColumnLoopCounter - 1), String)
                    ' Values are HTML-encoded, so markup returned by a query shows as text;
                    ' SetColumns later wraps prefix, suffix and link markup around this encoded
                    ' text.
                    objCustomHTMLTableRowCell.InnerHtml = HttpUtility.HtmlEncode(strCellContents)
                End If

                objCustomHTMLTableRow.Cells.Add(objCustomHTMLTableRowCell)

                'if graphing and if column is chart column, collect data
                If intXCol <> -1 Then
                    ' The 1-based loop counter is compared with the configured column, so xcol="1"
                    ' picks the first result column.
                    If intColumnLoopCounter = intXCol Then
                        'add data cell contents to arraylist
                        arrChartXData.Add(strCellContents)
                    End If
                End If
                If intYCol <> -1 Then
                    If intColumnLoopCounter = intYCol Then
                        'add data cell contents to arraylist
                        arrChartYData.Add(strCellContents)
                    End If
                End If
            Next
            objCustomWebTable.Rows.Add(objCustomHTMLTableRow)

        Next

        'Totals Row
        If blnTotalsRow = True Then
            objCustomWebTable.ID = "tblResults_" & id
            objCustomWebTable.Border = 1
            objCustomWebTable.CellSpacing = 0
            objCustomWebTable.CellPadding = 2
            objCustomWebTable.Width = "100%"
            objCustomWebTable.Attributes.Add("style", "background-color:White;width:100%;border-collapse:collapse;")

            objCustomHTMLTableRow = New HtmlTableRow
            objCustomHTMLTableRow.BgColor = "#cccccc"
            objCustomHTMLTableRow.BorderColor = "#cccccc"
            objCustomHTMLTableRow.Attributes.Add("class", "style1")

            'TOTALS row
            For intColumnLoopCounter = 1 To intNumColumns

                objCustomHTMLTableRowCell = New HtmlTableCell
                objCustomHTMLTableRowCell.Align = "left"
                objCustomHTMLTableRowCell.VAlign = "top"

                ' Each column's total adds only the values IsNumeric accepts; for example 2, "n/a"
                ' and 3.5 total 5.5.
                intColumnTotal = 0
                For intRowLoopCounter = 1 To intNumRows

                    'Code will have to handle for DBNull situation (Collect NULLS)
                    If IsNumeric(objResultsDataSet.Tables(0).Rows(intRowLoopCounter - 1)(intColumnLoopCounter - 1)) Then
                        intColumnTotal = intColumnTotal + objResultsDataSet.Tables(0).Rows(intRowLoopCounter - 1)(intColumnLoopCounter - 1)
                    End If

                Next

                ' The sum is worked out for every column but shown only for columns marked
                ' total="true" under Columns; other cells stay empty.
                If DisplayColumnTotal(intColumnLoopCounter, blnCustomColumns, ColumnsNodes) = True Then
                    strCellContents = intColumnTotal.ToString
                Else
                    strCellContents = ""
                End If

                objCustomHTMLTableRowCell.InnerHtml = strCellContents
                objCustomHTMLTableRow.Cells.Add(objCustomHTMLTableRowCell)

            Next
            objCustomWebTable.Rows.Add(objCustomHTMLTableRow)
            ' Counting the totals row in the caller's row count lets SetColumns reach it.
            intNumRows = intNumRows + 1
        End If

        'Return custom web HTML Table
        Return objCustomWebTable

    End Function

    ''' <summary>
    ''' Scans the attributes of every Column node in document order and returns True when a total
    ''' attribute reads TRUE (any case) while the last id read equals intColumn. The id is
    ''' remembered across attributes and nodes, so id must come before total in each node, or total
    ''' is compared with an earlier node's id. Without custom columns the result is False.
    ''' </summary>
    Public Function DisplayColumnTotal(ByVal intColumn As Integer, ByVal blnCustomColumns As Boolean, ByVal ColumnsNodes As XmlNodeList) As Boolean
        'Returns true if column should be totaled, false if not tottaled or no totals are specified at all

        Dim blnTotal As Boolean = False
        Dim intColumnNodeID As Integer
        Dim oAttributes As XmlAttribute
        Dim colAttributes As XmlAttributeCollection
        Dim ColumnsNode As XmlNode

        If blnCustomColumns = True Then
            For Each ColumnsNode In ColumnsNodes
                colAttributes = ColumnsNode.Attributes
                ' search for columns elements attributes...
                For Each oAttributes In colAttributes
                    If 0 = String.Compare(oAttributes.Name, "id") Then
                        If IsNumeric(oAttributes.InnerXml.ToString) Then
                            intColumnNodeID = CType(oAttributes.InnerXml.ToString, Integer)
                        End If
                    End If
                    If 0 = String.Compare(oAttributes.Name, "total") Then
                        If oAttributes.InnerXml.ToUpper = "TRUE" Then
                            If intColumnNodeID = intColumn Then
                                blnTotal = True
                            End If
                        End If
                    End If
                Next
            Next
        End If

        Return blnTotal

    End Function

    ''' <summary>
    ''' Collects the inner text of each non-empty child node into a Hashtable keyed 0, 1, 2 ... in
    ''' document order, so callers can index it like an array. Empty nodes are skipped without
    ''' leaving gaps in the keys.
    ''' </summary>
    Public Function Get_AggregateQueries(ByVal AggregateQueryNodes As XmlNodeList) As Hashtable
        Dim i As Integer = 0
        Dim oReportItem As XmlNode
        Dim aryAggregateQueries As New Hashtable
        aryAggregateQueries.Clear()

        For Each oReportItem In AggregateQueryNodes
            If oReportItem.InnerText <> "" Then
                aryAggregateQueries.Add(i, oReportItem.InnerText)
                i = i + 1
            End If

        Next

        Return aryAggregateQueries

    End Function

    ''' <summary>
    ''' Applies each Column node's settings to the table column at the same position, counting nodes
    ''' from 0 whatever their id. Non-empty node text replaces the header text. visible, width and
    ''' align act on rows 0 to intNumRows, header included; prefix, suffix and href act on rows 1 to
    ''' intNumRows, which include the totals row when one was added. There must be no more Column
    ''' nodes than result columns, because cells are indexed by position.
    ''' </summary>
    Public Function SetColumns(ByVal intNumRows As Integer, ByVal blnCustomColumns As Boolean, ByVal ColumnsNodes As XmlNodeList, ByRef objCustomHTMLTable As HtmlTable)

        Dim intColumnLoopCounter, intRowLoopCounter As Integer

        Dim ColumnsNode As XmlNode
        Dim oAttribute As XmlAttribute
        Dim colAttributes As XmlAttributeCollection
        Dim strHREF() As String

        intColumnLoopCounter = 0

        'Pulls in most PROPERTIES FOR COLUMNS
        If blnCustomColumns = True Then
            For Each ColumnsNode In ColumnsNodes

                If ColumnsNode.InnerText <> "" Then
                    objCustomHTMLTable.Rows(0).Cells(intColumnLoopCounter).InnerText = ColumnsNode.InnerText
                End If

                colAttributes = ColumnsNode.Attributes
                ' search for columns elements attributes...
                For Each oAttribute In colAttributes
                    ' id is read only by DisplayColumnTotal; here the node's position decides the
                    ' column.
                    If 0 = String.Compare(oAttribute.Name, "id") Then
                    End If
                    If 0 = String.Compare(oAttribute.Name, "visible") Then
                        If oAttribute.InnerXml.ToUpper = "FALSE" Then
                            ' A hidden column hides its cell in every row, so the other columns
                            ' stay aligned.
                            For intRowLoopCounter = 0 To intNumRows
                                objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).Visible = False
                            Next
                        End If
                    End If
                    If 0 = String.Compare(oAttribute.Name, "width") Then
                        If IsNumeric(oAttribute.InnerXml) Then
                            For intRowLoopCounter = 0 To intNumRows
                                objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).Width = oAttribute.InnerXml.ToString
                            Next
                        End If
                    End If
                    If 0 = String.Compare(oAttribute.Name, "align") Then
                        ' Only left, right or center, in any case, are applied; any other value is
                        ' ignored.
                        If oAttribute.InnerXml.ToUpper = "LEFT" Or oAttribute.InnerXml.ToUpper = "RIGHT" Or oAttribute.InnerXml.ToUpper = "CENTER" Then
                            For intRowLoopCounter = 0 To intNumRows
                                objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).Align = oAttribute.InnerXml.ToString
                            Next
                        End If
                    End If
                    If 0 = String.Compare(oAttribute.Name, "prefix") Then
                        If oAttribute.InnerXml.ToUpper <> "" Then
                            If intNumRows > 0 Then
                                ' Attributes act in document order, so their order matters: prefix
                                ' "$" followed by href "x.aspx" turns 5 into <a
                                ' href="x.aspx">$5</a>, while href first would leave the $ outside
                                ' the link.
                                For intRowLoopCounter = 1 To intNumRows
                                    objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).InnerHtml = oAttribute.InnerXml.ToString & objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).InnerHtml
                                Next
                            End If
                        End If
                    End If
                    If 0 = String.Compare(oAttribute.Name, "suffix") Then
                        If oAttribute.InnerXml.ToUpper <> "" Then
                            If intNumRows > 0 Then
                                For intRowLoopCounter = 1 To intNumRows
                                    objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).InnerHtml = objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).InnerHtml & oAttribute.InnerXml.ToString
                                Next
                            End If
                        End If
                    End If
                    If 0 = String.Compare(oAttribute.Name, "href") Then
                        If oAttribute.InnerXml.ToUpper <> "" Then
                            If intNumRows > 0 Then
                                For intRowLoopCounter = 1 To intNumRows
                                    ' The link wraps the cell's current markup, which already
                                    ' holds any earlier prefix or suffix.
                                    strHREF = New String() { _
                                        "<a href=" & Chr(34), _
                                       oAttribute.InnerXml.ToString, _
                                        Chr(34), _
                                        ">", _
                                        objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).InnerHtml, _
                                       "</a>" _
                                       }
                                    objCustomHTMLTable.Rows(intRowLoopCounter).Cells(intColumnLoopCounter).InnerHtml = String.Concat(strHREF)
                                Next
                            End If
                        End If
                    End If
                Next
                intColumnLoopCounter = intColumnLoopCounter + 1
            Next
        End If

    End Function

    ''' <summary>
    ''' Binds lstParam1 from the Queues table of objDataSet, which must already be filled, and
    ''' selects intListValue. strSQL receives the matching query text. Because Nothing equals 0 for
    ''' an Integer, a value of 0 keeps the default selection.
    ''' </summary>
    Public Function Set_Queues(ByVal intUserID As Integer, ByVal intListValue As Integer)
        Dim intIndex As Integer
        strSQL = "SELECT tbl_QueueUsers.UserID, tbl_QueueUsers.QueueID AS QID, tbl_Queues.QueueName, tbl_Queues.QueueStatus FROM tbl_QueueUsers INNER JOIN tbl_Queues ON tbl_QueueUsers.QueueID = tbl_Queues.QueueID WHERE UserID = " & intUserID.ToString & " AND QueueStatus = 1"
        lstParam1.DataSource = objDataSet.Tables("Queues").DefaultView
        lstParam1.DataValueField = "QID"
        lstParam1.DataTextField = "QueueName"
        lstParam1.DataBind()
        If Not intListValue = Nothing Then
            intIndex = lstParam1.Items.IndexOf(lstParam1.Items.FindByValue(intListValue.ToString()))
            If intIndex <> -1 Then
                lstParam1.SelectedIndex = intIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Same pattern for lstParam2 and the Groups table: GroupID values, GroupName text, and 0 means
    ''' no selection.
    ''' </summary>
    Public Function Set_SkillGroups(ByVal intListValue As Integer)
        Dim intIndex As Integer
        strSQL = "SELECT GroupID, GroupName From tbl_Groups Order By GroupName"
        lstParam2.DataSource = objDataSet.Tables("Groups").DefaultView
        lstParam2.DataValueField = "GroupID"
        lstParam2.DataTextField = "GroupName"
        lstParam2.DataBind()
        If Not intListValue = Nothing Then
            intIndex = lstParam2.Items.IndexOf(lstParam2.Items.FindByValue(intListValue.ToString()))
            If intIndex <> -1 Then
                lstParam2.SelectedIndex = intIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Rebinds lstParam3 with the data source it already has, then selects intListValue unless it
    ''' is 0.
    ''' </summary>
    Public Function Set_Users(ByVal intListValue As Integer)
        Dim intIndex As Integer
        strSQL = "SELECT tbl_Users.UserID, tbl_Users.FirstName, tbl_Users.LastName FROM tbl_Users WHERE Archived = 0 OR Archived IS NULL ORDER BY tbl_Users.LastName"
        lstParam3.DataBind()
        If Not intListValue = Nothing Then
            intIndex = lstParam3.Items.IndexOf(lstParam3.Items.FindByValue(intListValue.ToString()))
            If intIndex <> -1 Then
                lstParam3.SelectedIndex = intIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Same pattern for lstParam5 and the CallStatus table, keyed by CallStatusID.
    ''' </summary>
    Public Function Set_CallStatus(ByVal intListValue As Integer)
        Dim intIndex As Integer
        strSQL = "Select CallStatusID, CallStatusTitle From tbl_CallStatus Order By CallStatusID"
        lstParam5.DataSource = objDataSet.Tables("CallStatus").DefaultView
        lstParam5.DataValueField = "CallStatusID"
        lstParam5.DataTextField = "CallStatusTitle"
        lstParam5.DataBind()
        If Not intListValue = Nothing Then
            intIndex = lstParam5.Items.IndexOf(lstParam5.Items.FindByValue(intListValue.ToString()))
            If intIndex <> -1 Then
                lstParam5.SelectedIndex = intIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Same pattern for lstParam7 and the Priority table, keyed by PriorityID.
    ''' </summary>
    Public Function Set_Priority(ByVal intListValue As Integer)
        Dim intIndex As Integer
        strSQL = "SELECT PriorityID, PriorityDesc From tbl_Priority Order By PriorityID"
        lstParam7.DataSource = objDataSet.Tables("Priority").DefaultView
        lstParam7.DataValueField = "PriorityID"
        lstParam7.DataTextField = "PriorityDesc"
        lstParam7.DataBind()
        If Not intListValue = Nothing Then
            intIndex = lstParam7.Items.IndexOf(lstParam7.Items.FindByValue(intListValue.ToString()))
            If intIndex <> -1 Then
                lstParam7.SelectedIndex = intIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Same pattern for lstParam4 and the CallTypes table, keyed by CallTypeID.
    ''' </summary>
    Public Function Set_CallTypes(ByVal intListValue As Integer)
        Dim intIndex As Integer
        strSQL = "SELECT CallTypeID, CallTypeTitle From tbl_CallType Order By CallTypeTitle"
        lstParam4.DataSource = objDataSet.Tables("CallTypes").DefaultView
        lstParam4.DataValueField = "CallTypeID"
        lstParam4.DataTextField = "CallTypeTitle"
        lstParam4.DataBind()
        If Not intListValue = Nothing Then
            intIndex = lstParam4.Items.IndexOf(lstParam4.Items.FindByValue(intListValue.ToString()))
            If intIndex <> -1 Then
                lstParam4.SelectedIndex = intIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Same pattern for lstParam6 and the ReceivedBy table, keyed by ReceivedByID.
    ''' </summary>
    Public Function Set_ReceivedBy(ByVal intListValue As Integer)
        Dim intIndex As Integer
        strSQL = "SELECT ReceivedByID, ReceivedByTitle From tbl_ReceivedBy Order By ReceivedByTitle"
        lstParam6.DataSource = objDataSet.Tables("ReceivedBy").DefaultView
        lstParam6.DataValueField = "ReceivedByID"
        lstParam6.DataTextField = "ReceivedByTitle"
        lstParam6.DataBind()
        If Not intListValue = Nothing Then
            intIndex = lstParam6.Items.IndexOf(lstParam6.Items.FindByValue(intListValue.ToString()))
            If intIndex <> -1 Then
                lstParam6.SelectedIndex = intIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns True, meaning reject, when the text contains any listed keyword as a whole word in
    ''' any letter case. "SELECT Created FROM t" passes because a letter follows CREATE, whereas
    ''' "SELECT * INTO t2 FROM t" is flagged by INTO. Callers treat True as failure of the whole
    ''' report.
    ''' </summary>
    Public Function QueryCheck(ByVal strQuery As String) As Boolean
        Dim blnBadQuery As Boolean = False
        ' Whole words, so that a column such as LastUpdated is not taken for UPDATE
        If System.Text.RegularExpressions.Regex.IsMatch(strQuery, "\b(DELETE|UPDATE|INSERT|APPEND|MERGE|DROP|TRUNCATE|ALTER|CREATE|EXEC|EXECUTE|INTO|GRANT|REVOKE|DENY|BACKUP|RESTORE|DBCC|SHUTDOWN|KILL|RECONFIGURE)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            blnBadQuery = True
        End If
        Return blnBadQuery
    End Function

    ''' <summary>
    ''' Mode 1 sets the client start-up and resize scripts and the dialog-style margins for the
    ''' input screen. Mode 2 removes every body attribute, scripts included, and sets margins of 10
    ''' for printing. Any other mode changes nothing.
    ''' </summary>
    Public Function SetBody(ByVal intMode As Integer)
        Select Case intMode
            Case 1
                ' Form the body tag and fire the input window
                pgBody.Attributes.Add("onload", "initReportService();cmdSetDefaultTab('1');disableControls(-1);loadXMLFromForm();cmdUpdateScreen();")
                pgBody.Attributes.Add("onresize", "cmdUpdateScreen();")
                ' Setup to display as a "modal dialog"
                pgBody.Attributes.Add("leftMargin", "0")
                pgBody.Attributes.Add("topMargin", "0")
                pgBody.Attributes.Add("scroll", "no")
                pgBody.Attributes.Add("class", "dlgBody")
            Case 2
                pgBody.Attributes.Clear()
                pgBody.Attributes.Add("leftMargin", "10")
                pgBody.Attributes.Add("topMargin", "10")
        End Select
    End Function

    ''' <summary>
    ''' Runs the parameters query as plain text on the DSN connection; the caller screens it with
    ''' QueryCheck first and reads only its first table.
    ''' </summary>
    Public Function GetQueryParameters(ByVal strParametersQuery As String) As DataSet
        Dim objAvailableParameters As New DataSet
        objAvailableParameters = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strParametersQuery)
        Return objAvailableParameters
    End Function

    ''' <summary>
    ''' When a parameters query returned rows, replaces [QPARAM1], [QPARAM2] ... with columns 1, 2
    ''' ... of row intQueryItem, matching the placeholder in any letter case. For example, row
    ''' values 7 and "North" turn "WHERE Q = [QPARAM1]" into "WHERE Q = 7". A null column is
    ''' skipped, leaving its placeholder text in place; without rows the text is returned unchanged.
    ''' </summary>
    Public Function ReplaceQueryParameters(ByVal blnAvailableParametersQuery As Boolean, ByVal objQueryParameters As DataSet, ByVal intQueryItem As Integer, ByVal strSourceString As String) As String

        Dim intLoop As Integer
        Dim strFind As String
        Dim strReplace As String = strSourceString

        If blnAvailableParametersQuery = True Then
            For intLoop = 0 To objQueryParameters.Tables(0).Columns.Count - 1
                If Not IsDBNull(objQueryParameters.Tables(0).Rows(intQueryItem)(intLoop)) Then
                    strFind = "[QPARAM" & (intLoop + 1).ToString & "]"
                    strReplace = CType(objQueryParameters.Tables(0).Rows(intQueryItem)(intLoop), String)
                    strSourceString = Replace(strSourceString, strFind, strReplace, 1, -1, CompareMethod.Text)
                End If
            Next

        End If
        Return strSourceString

    End Function

End Class
