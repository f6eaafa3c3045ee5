''' <summary>
''' Serves a date-and-time picker page whose values come from the query string: the target field
''' name, the current date and a calendar mode. The current date is normalised through DateFormat
''' for the configured Region and split into day, month, year, a 12-hour hour, minutes and an AM/PM
''' flag, falling back to today at 12:00 AM when it is not a valid date. All of these are written
''' into literals that are data-bound into the page. Calendar mode 1 hides the time panel.
''' </summary>
Public Class calendar
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Literal1 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal2 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal3 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal4 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal5 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal6 As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal7 As System.Web.UI.WebControls.Literal
    Protected WithEvents settime As System.Web.UI.WebControls.Panel
    Protected WithEvents Literal8 As System.Web.UI.WebControls.Literal

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Public oDateFormat As New DateFormat
    Protected WithEvents Literal9 As System.Web.UI.WebControls.Literal

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            Dim intDay As Integer
            Dim intHour As Integer
            Dim intMonth As Integer
            Dim intMins As Integer
            Dim intYear As Integer
            Dim intOriginalTime As Integer
            Dim strCurrentDate As String
            Dim strField As String

            strField = Request.QueryString("field")
            strCurrentDate = Request.QueryString("currdate")

            Dim strCalMode As String = Request.QueryString("calmode")

            ' A missing calmode counts as 0, which leaves the time panel visible.
            If strCalMode = "" Then
                strCalMode = "0"
            End If

            If strCalMode = "1" Then
                settime.Visible = False
            End If

            oDateFormat.Region = CType(System.Configuration.ConfigurationSettings.AppSettings("Region"), Integer)
            ' CorrectFormat rearranges the input for the region before IsDate tests it, so the
            ' same string is tested and then parsed.
            If IsDate(oDateFormat.CorrectFormat(strCurrentDate)) Then 'if not suitable format? 
                strCurrentDate = oDateFormat.CorrectFormat(strCurrentDate)
                intDay = Day(CDate(strCurrentDate))
                intMonth = Month(CDate(strCurrentDate))
                intYear = Year(CDate(strCurrentDate))

                intHour = Hour(CDate(strCurrentDate))
                ' Converts from 24-hour to 12-hour time. For example, 00:30 gives 12, 15:45 gives
                ' 3 and 12:10 stays 12.
                If intHour = 0 Then
                    intHour = 12
                End If
                If intHour > 12 Then
                    intHour = intHour - 12
                End If

                ' The AM/PM flag comes from the text rather than the hour: it is 0 only if "AM"
                ' appears in the string, so a value with no marker, such as 09:00, gets 1.
                If InStr(UCase(strCurrentDate), "AM") <> 0 Then
                    intOriginalTime = 0
                Else
                    intOriginalTime = 1
                End If

                intMins = Minute(CDate(strCurrentDate))
            Else
                ' Invalid or empty input shows today's date at 12:00 AM.
                intDay = Day(Today)
                intMonth = Month(Today)
                intYear = Year(Today)
                intHour = 12
                intMins = 0
                intOriginalTime = 0
            End If

            ' Field name and mode come from the query string and are HTML-encoded before being
            ' written out; the numeric values are Integers.
            Literal1.Text = Server.HtmlEncode(strField)
            Literal2.Text = ""
            Literal3.Text = intDay
            Literal4.Text = intMonth
            Literal5.Text = intYear
            Literal6.Text = intHour
            Literal7.Text = intMins
            Literal8.Text = intOriginalTime

            Literal9.Text = Server.HtmlEncode(strCalMode)

            Page.DataBind()
        End If
    End Sub

End Class
