' Lets an administrator edit one event: the first request loads it and fills the form, and the
' postback writes the form back and closes the window. Page_Load drives both paths. On first load
' it calls Set_Date, Set_Owners, Set_Category and the two record-type fillers. On postback it
' calls SetEvent, then Delete_EventRecordTypes, then Assign_Event. The event id is carried between
' the two requests in the hidden txtEventID field. The chosen record types arrive as a
' comma-separated list in hdnMemlist. Set_Category and Set_Owners share the class-level strSQL
' field, while the record-type fillers use a local one.
Option Explicit On 
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls

Public Class manage_events : Inherits System.Web.UI.Page

    'Data sources
    Private strSQL As String
    Private strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Private intSiteID As Integer = CInt(ConfigurationSettings.AppSettings("SiteID"))
    Private intRegionID As Integer = CInt(ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' A fresh EventDetails is built on every request. When no event is loaded, its default
    ''' property values are what the form shows.
    ''' </summary>
    Private oEventDetails As New EventDetails
    Private oDateFormat As New DateFormat
    Dim hshSystemLabels As New Hashtable

    'Helper classes
    Dim oSecurityCheck As New SecurityCheck
    Dim oSystemTools As New SystemTools

#Region " Web Form Designer Generated Code "

    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstCategory As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents hdnMemlist As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLastUpdated As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDateEntered As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEventItem As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEventID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lstAvailable As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lstCurrent As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field2 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field3 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field4 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field5 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field6 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field7 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents cboxPublish As System.Web.UI.WebControls.CheckBox
    Protected WithEvents startDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents endDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label
    Protected WithEvents lstOwner As System.Web.UI.HtmlControls.HtmlSelect

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim bAccess As Boolean = False
        hshSystemLabels = Application("OHS_LABELS")

        'Set up security check
        oSystemTools.ConnectionString = strConnect

        ' Only a user who passes RunCheck and is an administrator keeps bAccess True. Anyone else
        ' is sent to the denied page by one of the two redirects below, and Response.Redirect ends
        ' the response there.
        If (oSecurityCheck.RunCheck) Then

            'Access check
            If (oSecurityCheck.IsAdministrator) Then bAccess = True
        Else
            'Deny user
            Response.Redirect("../../denied.aspx")
        End If

        ' Covers a user who passes RunCheck but is not an administrator, since the first branch
        ' only redirects when RunCheck fails.
        If Not bAccess Then
            Response.Redirect("../../denied.aspx")
        End If

        Dim intEventID As Integer = 0
        LiteralTitle.Text = "Manage Event"

        oDateFormat.Region = intRegionID

        ' The first request reads the event and fills the controls. A postback saves what was
        ' posted.
        If Not Page.IsPostBack Then

            'Load event being edited, and set values on page

            'Get requested event
            If IsNumeric(Request.QueryString("eventid")) Then
                intEventID = CType(Request.QueryString("eventid"), Integer)
                oEventDetails.EventID = intEventID
                ' When the lookup fails, intEventID falls back to 0 and the form shows defaults.
                ' That 0 is then written to the hidden field, so the save posts EventID 0 to
                ' SetEvent.
                If Not oEventDetails.GetEvent Then intEventID = 0
            End If

            Dim intMonth As Integer
            Dim intDay As Integer
            Dim intYear As Integer

            'Set date values
            If oDateFormat.DisplayShortFormat(oEventDetails.EventStartDate) <> "01/01/0001" Then
                intYear = Year(oEventDetails.EventStartDate)
                intMonth = Month(oEventDetails.EventStartDate)
                intDay = Day(oEventDetails.EventStartDate)
            Else
                intYear = Year(Now())
                intMonth = Month(Now())
                intDay = Day(Now())
            End If
            ' Mode 1 fills the start-date lists field2 to field4. Mode 2 below fills the end-date
            ' lists field5 to field7. A missing date shows today's date.
            Set_Date(1, intDay, intMonth, intYear)
            If oDateFormat.DisplayShortFormat(oEventDetails.EventEndDate) <> "01/01/0001" Then
                intYear = Year(oEventDetails.EventEndDate)
                intMonth = Month(oEventDetails.EventEndDate)
                intDay = Day(oEventDetails.EventEndDate)
            Else
                intYear = Year(Now())
                intMonth = Month(Now())
                intDay = Day(Now())
            End If
            Set_Date(2, intDay, intMonth, intYear)

            txtTitle.Text = oEventDetails.EventTitle
            If oDateFormat.DisplayShortFormat(oEventDetails.DateEntered) <> "01/01/0001" Then
                txtDateEntered.Text = oDateFormat.DisplayShortFormat(oEventDetails.DateEntered)
            Else
                txtDateEntered.Text = oDateFormat.DisplayShortFormat(Now())
            End If
            If oDateFormat.DisplayShortFormat(oEventDetails.LastUpdated) <> "01/01/0001" Then
                txtLastUpdated.Text = oDateFormat.DisplayShortFormat(oEventDetails.LastUpdated)
            Else
                txtLastUpdated.Text = oDateFormat.DisplayShortFormat(Now())
            End If
            ' Both dates are display only. The save path never reads these boxes.
            txtDateEntered.Enabled = False
            txtLastUpdated.Enabled = False
            If oEventDetails.EventPublish Then
                cboxPublish.Checked = True
            Else
                cboxPublish.Checked = False
            End If
            txtEventItem.Text = oEventDetails.EventItem
            Dim intTypeID As Integer = 0
            intTypeID = oEventDetails.RecordTypeID
            ' The event's RecordTypeID is shown as the owner. A value of 0, or one not in the
            ' owner list, leaves the placeholder selected.
            Set_Owners(intTypeID)
            intTypeID = oEventDetails.CategoryID
            Set_Category(intTypeID)

            ' This value round-trips to the postback and becomes the EventID that gets saved.
            txtEventID.Value = intEventID.ToString

            'Filtered view for record types
            Set_AvailableRecordTypes()
            ' For a new event (id 0), this shows any publishing rows stored under EventID 0.
            Set_CurrentRecordTypes(intEventID)


lblCustLabel1.Text = "Record Types"
lblCustLabel2.Text = "Record Types"
lblCustLabel3.Text = "Owner"


        Else
            'Save changes to event and
            'close page
            Dim arrMembers As System.Array
            If bAccess Then

                ' A non-numeric hidden value skips all saving, but the window below still closes.
                If IsNumeric(txtEventID.Value) Then
                    oEventDetails.EventID = CType(txtEventID.Value, Integer)
                    oEventDetails.EventTitle = txtTitle.Text
                    oEventDetails.RecordTypeID = lstOwner.Value
                    oEventDetails.CategoryID = CType(lstCategory.Value, Integer)
                    oEventDetails.EventItem = txtEventItem.Text
                    If cboxPublish.Checked Then
                        oEventDetails.EventPublish = True
                    Else
                        oEventDetails.EventPublish = False
                    End If
                    ' A blank or invalid posted date leaves the property unassigned on this fresh
                    ' object, so SetEvent receives whatever value EventDetails starts with.
                    If IsDate(startDate.Value) Then
                        oEventDetails.EventStartDate = CType(startDate.Value, Date)
                    End If
                    If IsDate(endDate.Value) Then
                        oEventDetails.EventEndDate = CType(endDate.Value, Date)
                    End If
                    ' The id returned by SetEvent, not the posted one, keys the record-type rows
                    ' written next.
                    intEventID = oEventDetails.SetEvent

                    ' The old rows are deleted before the new ones are inserted, so the posted
                    ' list replaces the stored list rather than adding to it. An empty hdnMemlist
                    ' leaves the event with no record types.
                    Delete_EventRecordTypes(intEventID)

                    If hdnMemlist.Value <> "" Then
                        ' For example, "3,7" splits into {"3","7"} and produces two INSERTs. A
                        ' repeated id is inserted twice.
                        arrMembers = Split(hdnMemlist.Value, ",")
                        Assign_Event(intEventID, arrMembers)
                    End If

                End If
            End If

            'Save changes and close page
            Dim ClientUtilities As New ClientUtils
            ' Runs after a save and after a skipped save alike.
            ClientUtilities.CloseThisWindow(Me)

        End If

    End Sub

    ''' <summary>
    ''' Binds all categories in title order, then inserts the "0" placeholder. The insert must come
    ''' after DataBind, because binding rebuilds the item list. A matching value becomes selected; 0
    ''' or an unknown id leaves the placeholder at index 0.
    ''' </summary>
    Public Function Set_Category(ByVal intListValue As Integer)
        Dim hshItem As Integer
        strSQL = "SELECT CategoryID, CategoryTitle From tbl_EventCategories ORDER BY CategoryTitle"
        Dim dsCategories As New DataSet
        dsCategories = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        lstCategory.DataSource = dsCategories.Tables(0).DefaultView
        lstCategory.DataValueField = "CategoryID"
        lstCategory.DataTextField = "CategoryTitle"
        lstCategory.DataBind()
        lstCategory.Items.Insert(0, New ListItem("{ Select Below }", "0"))

        If intListValue <> 0 Then
            ' FindByValue returns Nothing when no item has that value, and IndexOf(Nothing) gives
            ' -1, which the next line skips.
            hshItem = lstCategory.Items.IndexOf(lstCategory.Items.FindByValue(intListValue.ToString))
            If hshItem <> -1 Then lstCategory.SelectedIndex = hshItem
        End If


        dsCategories.Dispose()
        dsCategories = Nothing

    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Dates
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function Set_Date(ByVal intMode As Integer, ByVal intTheDay As Integer, ByVal intTheMonth As Integer, ByVal intTheYear As Integer)
        'Populate dates for month, day, and year
        Dim sngMon(12) As Integer
        Dim intDays As Integer, intCount As Integer
        Dim strListValue As String
        Dim strDay As String = intTheDay.ToString("00")
        Dim strMonth As String = intTheMonth.ToString("00")
        Dim strYear As String = intTheYear.ToString

        ' Days per month, indexed 1 to 12; index 0 is unused. February is computed separately
        ' below. The month comes from a Date, so it is always in 1 to 12.
        sngMon(1) = 31
        sngMon(2) = 28
        sngMon(3) = 31
        sngMon(4) = 30
        sngMon(5) = 31
        sngMon(6) = 30
        sngMon(7) = 31
        sngMon(8) = 31
        sngMon(9) = 30
        sngMon(10) = 31
        sngMon(11) = 30
        sngMon(12) = 31

        ' Any mode other than 1 or 2 fills nothing. Items are appended, so this runs once per
        ' list, on first load only.
        Select Case intMode
            Case 1
                ' Set date
                'Calculate the days
                If intTheMonth <> 2 Then
                    intDays = sngMon(intTheMonth)
                Else
                    ' Leap years are taken as years divisible by 4. For 2024, 2024/4 = 506 equals
                    ' Int(506), giving 29 days. For 2023, 505.75 is not 505, giving 28 days.
                    If intTheYear / 4 = Int(intTheYear / 4) Then
                        intDays = 29
                    Else
                        intDays = 28
                    End If
                End If
                'Day
                For intCount = 1 To intDays
                    'is the value selected
                    strListValue = intCount.ToString("00")
                    field2.Items.Add(New ListItem(strListValue, strListValue))
                Next intCount

                field2.DataBind()
                ' strDay was padded with "00", so day 5 matches the item "05".
                intCount = field2.Items.IndexOf(field2.Items.FindByValue(strDay))
                If intCount <> -1 Then field2.SelectedIndex = intCount

                'Month
                For intCount = 1 To 12
                    'is the value selected
                    strListValue = intCount.ToString("00")
                    field3.Items.Add(New ListItem(strListValue, strListValue))
                Next

                field3.DataBind()
                intCount = field3.Items.IndexOf(field3.Items.FindByValue(strMonth))
                If intCount <> -1 Then field3.SelectedIndex = intCount

                'Year
                For intCount = 2000 To Year(Now()) + 5
                    'is the value selected
                    strListValue = intCount.ToString
                    field4.Items.Add(New ListItem(strListValue, strListValue))
                Next

                field4.DataBind()
                intCount = field4.Items.IndexOf(field4.Items.FindByValue(strYear))
                ' A year outside 2000 to five past the current one is not in the list. The first year stays selected.
                If intCount <> -1 Then field4.SelectedIndex = intCount

            Case 2
                ' Set date
                'Calculate the days
                If intTheMonth <> 2 Then
                    intDays = sngMon(intTheMonth)
                Else
                    If intTheYear / 4 = Int(intTheYear / 4) Then
                        intDays = 29
                    Else
                        intDays = 28
                    End If
                End If
                'Day
                For intCount = 1 To intDays
                    'is the value selected
                    strListValue = intCount.ToString("00")
                    field5.Items.Add(New ListItem(strListValue, strListValue))
                Next

                field5.DataBind()
                intCount = field5.Items.IndexOf(field5.Items.FindByValue(strDay))
                If intCount <> -1 Then field5.SelectedIndex = intCount

                'Month
                For intCount = 1 To 12
                    'is the value selected
                    strListValue = intCount.ToString("00")
                    field6.Items.Add(New ListItem(strListValue, strListValue))
                Next

                field6.DataBind()
                intCount = field6.Items.IndexOf(field6.Items.FindByValue(strMonth))
                If intCount <> -1 Then field6.SelectedIndex = intCount

                'Year
                For intCount = 2000 To Year(Now()) + 5
                    'is the value selected
                    strListValue = intCount.ToString
                    field7.Items.Add(New ListItem(strListValue, strListValue))
                Next

                field7.DataBind()
                intCount = field7.Items.IndexOf(field7.Items.FindByValue(strYear))
                If intCount <> -1 Then field7.SelectedIndex = intCount

        End Select

    End Function

    ''' <summary>
    ''' Lists every record type with an id above 0, ordered by name, for the user to choose from.
    ''' </summary>
    Public Function Set_AvailableRecordTypes()
        Dim strSQL As String
        strSQL = "SELECT tbl_RecordTypes.RecordTypeID, tbl_RecordTypes.RecordType" _
                & " FROM tbl_RecordTypes" _
                & " WHERE RecordTypeID > 0" _
                & " ORDER BY RecordType"

        oSystemTools.Set_HTMLListBox(lstAvailable, strSQL, "RecordTypeID", "RecordType", False, 0)

    End Function
    ''' <summary>
    ''' Shows the record types already published for the event. The LEFT OUTER JOIN keeps a
    ''' publishing row even when its record type no longer exists; that row then has a null
    ''' RecordType.
    ''' </summary>
    Public Function Set_CurrentRecordTypes(ByVal intEventID As Integer)

        Dim strSQL As String
        strSQL = "SELECT tbl_EventPublishing.RecordTypeID, tbl_RecordTypes.RecordType" _
                & " FROM tbl_EventPublishing" _
                & " LEFT OUTER JOIN tbl_RecordTypes ON tbl_EventPublishing.RecordTypeID = tbl_RecordTypes.RecordTypeID " _
                & " WHERE tbl_EventPublishing.EventID = " & intEventID.ToString _
                & " ORDER BY RecordType"

        oSystemTools.Set_HTMLListBox(lstCurrent, strSQL, "RecordTypeID", "RecordType", False, 0)

    End Function

    ''' <summary>
    ''' Issues one INSERT per element of MemList. The record type id goes in as a parameter and the
    ''' event id as integer text. Each call runs on its own, so a failure partway leaves the earlier
    ''' rows in place after the delete has already run.
    ''' </summary>
    Public Function Assign_Event(ByVal intEventID As Integer, ByVal MemList As System.Array)

        'Saves event and record types for the event
        Dim strXSQL As String
        Dim strValues As String
        Dim intCount As Integer
        Dim strFields As String = "(EventID, RecordTypeID)"

        'Save new record types for the event
        For intCount = 0 To MemList.Length - 1
            ' intEventID is an Integer, so only digits and an optional minus sign reach the SQL
            ' text.
            strValues = "(" & intEventID.ToString & ", @RecordTypeID)"
            strXSQL = "INSERT INTO tbl_EventPublishing " & strFields & " VALUES " & strValues
            SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strXSQL, New SqlParameter("@RecordTypeID", CStr(MemList(intCount))))
        Next
    End Function

    ''' <summary>
    ''' Removes every publishing row for the event before Assign_Event writes the new set. The
    ''' affected-row count is kept in intCount but not returned.
    ''' </summary>
    Public Function Delete_EventRecordTypes(ByVal intEventID As Integer)

        Dim strXSQL As String
        Dim intCount As Integer = 0

        strXSQL = "DELETE FROM tbl_EventPublishing WHERE EventID = " & intEventID.ToString

        intCount = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strXSQL)

    End Function

''' <summary>
''' Lists only record types with Status = 1, in database order with no ORDER BY. An event whose
''' owner is inactive is not found in the list, so the placeholder stays selected and a save without
''' a change posts "-1".
''' </summary>
Public Function Set_Owners(ByVal intListValue As Integer)
        Dim hshItem As Integer

        strSQL = "SELECT RecordTypeID, RecordType" _
        & " FROM tbl_RecordTypes" _
		& " WHERE Status = 1"
        Dim dsOwner As New DataSet
        dsOwner = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        lstOwner.DataSource = dsOwner.Tables(0).DefaultView
        lstOwner.DataValueField = "RecordTypeID"
        lstOwner.DataTextField = "RecordType"
        lstOwner.DataBind()
        ' Unlike the category list, this placeholder posts "-1", which is saved as
        ' RecordTypeID.
        lstOwner.Items.Insert(0, New ListItem("{ Select Below }", "-1"))

        If intListValue <> 0 Then
            hshItem = lstOwner.Items.IndexOf(lstOwner.Items.FindByValue(intListValue.ToString))
            If hshItem <> -1 Then lstOwner.SelectedIndex = hshItem
        End If

        ' The DataSet is disposed only after DataBind has copied its rows into the list items.
        dsOwner.Dispose()
        dsOwner = Nothing

    End Function

End Class
