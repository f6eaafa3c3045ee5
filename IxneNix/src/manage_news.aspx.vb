' Renders and saves an administrator-only form for one news item. HotNewsDetails loads and stores
' the item itself, and direct SQL against tbl_HotNewsPublishing handles the record types it is
' published to. On first load, Page_Load reads the item named by the newsid query value and fills
' the text boxes, the day/month/year pulldowns (through Set_Date), the owner and category lists,
' and the available and current record-type lists. The item ID travels to the postback in the
' hidden txtNewsID field. On postback the form values are copied back, the item is saved, its
' publishing rows are deleted and reinserted from the comma-separated hdnMemlist value, and the
' window is closed.
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Collections
Imports System.Web.UI.WebControls
Imports IxneNix.Components

Public Class manage_news
    Inherits System.Web.UI.Page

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
    ''' strSQL is shared by Set_Category and Set_Owners, each overwriting it before its own query;
    ''' the other fields are read from appSettings or created afresh whenever a page object is
    ''' built.
    ''' </summary>
    Dim strSQL As String
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Dim intSiteID As Int32 = CInt(ConfigurationSettings.AppSettings("SiteID"))
    Dim intRegionID As Int32 = CInt(ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' On first load this carries the loaded item, or its unset values when none was found, into
    ''' every control; on postback it collects the form values for saving.
    ''' </summary>
    Dim oHotNewsDetails As New HotNewsDetails
    Dim oDateFormat As New DateFormat
    Dim hshSystemLabels As Hashtable = New Hashtable
    Dim oSecurityCheck As New SecurityCheck
    Dim oSystemTools As New SystemTools

    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstCategory As System.Web.UI.HtmlControls.HtmlSelect
    ''' <summary>
    ''' Comma-separated record type IDs posted back; each becomes one tbl_HotNewsPublishing row for
    ''' the item.
    ''' </summary>
    Protected WithEvents hdnMemlist As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLastUpdated As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDateEntered As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewsItem As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds the item ID between the first load and the postback; 0 means no existing item was
    ''' loaded.
    ''' </summary>
    Protected WithEvents txtNewsID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lstAvailable As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lstCurrent As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field2 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field3 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field4 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field5 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field6 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents field7 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents cboxPublish As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Posted start and end dates, read on postback only when IsDate accepts them.
    ''' </summary>
    Protected WithEvents startDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents endDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label
    Protected WithEvents lstOwner As System.Web.UI.HtmlControls.HtmlSelect

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim intNewsID As Int32
        Dim intDay, intMonth, intYear As Int32

        ' Get the system labels
        hshSystemLabels = Application("OHS_LABELS")

        oSystemTools.ConnectionString = strConnect

        ' Check Security
        Dim boolIsAuthorized As Boolean
        ' Only a user who passes RunCheck and is an administrator gets boolIsAuthorized. A failed
        ' check redirects here; a passed check without admin rights redirects on the next line.
        ' Response.Redirect with one argument ends the response, so nothing below runs for them.
        If oSecurityCheck.RunCheck() Then
            If oSecurityCheck.IsAdministrator Then
                boolIsAuthorized = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If

        If Not boolIsAuthorized Then Response.Redirect("../../denied.aspx")

        intNewsID = 0
        LiteralTitle.Text = "Manage News Item"

        ' Region is set before any DisplayShortFormat call below.
        oDateFormat.Region = intRegionID

        If Not (Page.IsPostBack) Then

            ' A missing or non-numeric newsid leaves intNewsID at 0. A numeric ID for which
            ' GetHotNewsItem returns False is also reset to 0, and the form is then filled from an
            ' unloaded HotNewsDetails.
            If IsNumeric(Request.QueryString("newsid")) Then
                intNewsID = CInt(Request.QueryString("newsid"))
                oHotNewsDetails.NewsID = intNewsID
                If Not oHotNewsDetails.GetHotNewsItem Then
                    intNewsID = 0
                End If
            End If

            ' A start date whose short form is 01/01/0001, the DateTime default written that way,
            ' counts as unset and today is used instead; either way the mode 1 pulldowns are
            ' built.
            If oDateFormat.DisplayShortFormat(oHotNewsDetails.NewsStartDate) = "01/01/0001" Then
                intYear = Year(Now())
                intMonth = Month(Now())
                intDay = Day(Now())
            Else
                intYear = Year(oHotNewsDetails.NewsStartDate)
                intMonth = Month(oHotNewsDetails.NewsStartDate)
                intDay = Day(oHotNewsDetails.NewsStartDate)
            End If
            Set_Date(1, intDay, intMonth, intYear)

            ' Same rule for the end date, which feeds the mode 2 pulldowns.
            If oDateFormat.DisplayShortFormat(oHotNewsDetails.NewsEndDate) = "01/01/0001" Then
                intYear = Year(Now())
                intMonth = Month(Now())
                intDay = Day(Now())
            Else
                intYear = Year(oHotNewsDetails.NewsEndDate)
                intMonth = Month(oHotNewsDetails.NewsEndDate)
                intDay = Day(oHotNewsDetails.NewsEndDate)
            End If
            Set_Date(2, intDay, intMonth, intYear)

            txtTitle.Text = oHotNewsDetails.NewsTitle

            ' Entered and last-edit dates fall back to today when unset; both boxes are disabled
            ' just below, so they only display.
            If oDateFormat.DisplayShortFormat(oHotNewsDetails.DateEntered) <> "01/01/0001" Then
                txtDateEntered.Text = oDateFormat.DisplayShortFormat(oHotNewsDetails.DateEntered)
            Else
                txtDateEntered.Text = oDateFormat.DisplayShortFormat(Now())
            End If
            If oDateFormat.DisplayShortFormat(oHotNewsDetails.LastEdit) <> "01/01/0001" Then
                txtLastUpdated.Text = oDateFormat.DisplayShortFormat(oHotNewsDetails.LastEdit)
            Else
                txtLastUpdated.Text = oDateFormat.DisplayShortFormat(Now())
            End If

            txtDateEntered.Enabled = False
            txtLastUpdated.Enabled = False

            If oHotNewsDetails.NewsPublish Then
                cboxPublish.Checked = True
            Else
                cboxPublish.Checked = False
            End If

            txtNewsItem.Text = oHotNewsDetails.NewsItem

            ' Owner and category are preselected from the loaded IDs; an ID of 0 leaves each
            ' list's placeholder first.
            Set_Owners(oHotNewsDetails.RecordTypeID)
            Set_Category(oHotNewsDetails.CategoryID)

            ' Written after intNewsID may have been reset, so a failed lookup posts back 0 rather
            ' than the requested ID.
            txtNewsID.Value = intNewsID.ToString()

            Set_AvailableRecordTypes()
            ' The current list is filtered by intNewsID, so a new or not-found item shows whatever
            ' publishing rows have NewsID 0.
            Set_CurrentRecordTypes(intNewsID)

            lblCustLabel1.Text = "Record Types"
            lblCustLabel2.Text = "Record Types"
            lblCustLabel3.Text = "Owner"

        Else

            If boolIsAuthorized Then
                ' A non-numeric hidden ID skips saving entirely, but the window is still closed
                ' below.
                If IsNumeric(txtNewsID.Value) Then

                    oHotNewsDetails.NewsID = txtNewsID.Value
                    oHotNewsDetails.NewsTitle = txtTitle.Text
                    ' Owner and category take the posted select values; their placeholders post as
                    ' -1 and 0.
                    oHotNewsDetails.RecordTypeID = lstOwner.Value
                    oHotNewsDetails.CategoryID = lstCategory.Value
                    oHotNewsDetails.NewsItem = txtNewsItem.Text

                    If cboxPublish.Checked Then
                        oHotNewsDetails.NewsPublish = True
                    Else
                        oHotNewsDetails.NewsPublish = False
                    End If

                    ' Dates that fail IsDate are simply not assigned to the object.
                    If IsDate(startDate.Value) Then oHotNewsDetails.NewsStartDate = CDate(startDate.Value)
                    If IsDate(endDate.Value) Then oHotNewsDetails.NewsEndDate = CDate(endDate.Value)

                    ' The ID returned by SetHotNewsItem, not the posted one, keys the publishing
                    ' rows, so rows go under whatever ID the save returns.
                    intNewsID = oHotNewsDetails.SetHotNewsItem

                    ' Old publishing rows are removed first so the posted list replaces them;
                    ' without this, previously assigned record types would remain alongside the
                    ' new ones.
                    Delete_News(intNewsID)

                    ' An empty hdnMemlist leaves the item with no publishing rows after the
                    ' delete. A value of "4,9" splits into "4" and "9" and inserts two rows.
                    If hdnMemlist.Value <> "" Then
                        Dim MemList() As String = Split(hdnMemlist.Value, ",")
                        Assign_News(intNewsID, MemList)
                    End If

                End If
            End If

            ' Reached on every postback, whether or not anything was saved.
            Dim oClientUtils As New ClientUtils
            oClientUtils.CloseThisWindow(Me)

        End If

    End Sub

    ''' <summary>
    ''' Loads all categories ordered by title into lstCategory and inserts a placeholder valued 0 at
    ''' the top. It then selects the item whose value equals intListValue; 0, or an ID not in the
    ''' list, leaves the placeholder first.
    ''' </summary>
    Public Function Set_Category(ByVal intListValue As Int32)

        strSQL = "SELECT CategoryID, CategoryTitle From tbl_HotNewsCategories ORDER BY CategoryTitle"
        Dim dstContent As DataSet
        Dim intListIndex As Int32
        dstContent = New DataSet
        dstContent = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        lstCategory.DataSource = dstContent.Tables(0).DefaultView
        lstCategory.DataValueField = "CategoryID"
        lstCategory.DataTextField = "CategoryTitle"
        lstCategory.DataBind()
        ' The placeholder is inserted after DataBind, which rebuilds the item list from the data
        ' source.
        lstCategory.Items.Insert(0, (New ListItem("{ Select Below }", "0")))

        If intListValue <> 0 Then
            intListIndex = lstCategory.Items.IndexOf(lstCategory.Items.FindByValue(intListValue.ToString))
            If intListIndex <> -1 Then
                lstCategory.SelectedIndex = intListIndex
            End If
        End If

        dstContent.Dispose()
        dstContent = Nothing

    End Function

    ''' <summary>
    ''' Fills one set of day, month and year pulldowns: mode 1 targets field2 to field4 (start
    ''' date), mode 2 targets field5 to field7 (end date), and any other mode builds nothing. Items
    ''' carry two-digit text and values, and the passed day, month and year are preselected where a
    ''' matching item exists.
    ''' </summary>
    Public Function Set_Date(ByVal intMode As Int32, ByVal intTheDay As Int32, ByVal intTheMonth As Int32, ByVal intTheYear As Int32)
        Dim intIndex As Int32
        Dim intMaxDays As Int32
        Dim intDayArray(12) As Int32
        ' Two-digit form so the day and month match item values: day 7 becomes "07".
        Dim strTheDay As String = intTheDay.ToString("00")
        Dim strDayDisplay As String
        Dim strTheMonth As String = intTheMonth.ToString("00")
        Dim strTheYear As String = intTheYear.ToString

        'Fill array with the number of days for each month (non-leap year)
        intDayArray(1) = 31
        intDayArray(2) = 28
        intDayArray(3) = 31
        intDayArray(4) = 30
        intDayArray(5) = 31
        intDayArray(6) = 30
        intDayArray(7) = 31
        intDayArray(8) = 31
        intDayArray(9) = 30
        intDayArray(10) = 31
        intDayArray(11) = 30
        intDayArray(12) = 31

        'Determine the scope of this event
        Select Case intMode

            Case 1
                'Create pulldowns for start date
                'Determine if the actual date is a leap year
                'Determine number of days for the month

                If intTheMonth = 2 Then
                    ' February gets 29 days when intTheYear divides by four with no fraction,
                    ' otherwise 28; other months use intDayArray, so month 4 gives items "01" to
                    ' "30". A day beyond the month's length, such as 31 in month 4, matches no
                    ' item and no day is preselected.
                    If ((intTheYear / 4) = Int(intTheYear / 4)) Then
                        intMaxDays = 29
                    Else
                        intMaxDays = 28
                    End If
                Else
                    intMaxDays = intDayArray(intTheMonth)
                End If

                For intIndex = 1 To intMaxDays Step 1
                    strDayDisplay = intIndex.ToString("00")
                    field2.Items.Add(New ListItem(strDayDisplay, strDayDisplay))
                Next

                field2.DataBind()
                ' FindByValue returns Nothing when no item matches; IndexOf then gives -1 and the
                ' selection is left alone.
                intIndex = field2.Items.IndexOf(field2.Items.FindByValue(strTheDay))
                If intIndex <> -1 Then field2.SelectedIndex = intIndex

                For intIndex = 1 To 12 Step 1
                    strDayDisplay = intIndex.ToString("00")
                    field3.Items.Add(New ListItem(strDayDisplay, strDayDisplay))
                Next

                field3.DataBind()
                intIndex = field3.Items.IndexOf(field3.Items.FindByValue(strTheMonth))
                If intIndex <> -1 Then field3.SelectedIndex = intIndex

                ' Years 2000 to five past the current one are offered. A date outside that range matches no item
                ' and no year is preselected.
                For intIndex = 2000 To Year(Now()) + 5 Step 1
                    strDayDisplay = intIndex.ToString
                    field4.Items.Add(New ListItem(strDayDisplay, strDayDisplay))
                Next

                field4.DataBind()
                intIndex = field4.Items.IndexOf(field4.Items.FindByValue(strTheYear))
                If intIndex <> -1 Then field4.SelectedIndex = intIndex

            Case 2
                'Create pullouts for the end date
                'Determine if the actual date is a leap year
                'Determine number of days for the month
                If intTheMonth = 2 Then
                    ' The end-date pulldowns follow the same day-count, year-range and
                    ' preselection rules as mode 1, applied to field5 to field7.
                    If ((intTheYear / 4) = Int(intTheYear / 4)) Then
                        intMaxDays = 29
                    Else
                        intMaxDays = 28
                    End If
                Else
                    intMaxDays = intDayArray(intTheMonth)
                End If

                For intIndex = 1 To intMaxDays Step 1
                    strDayDisplay = intIndex.ToString("00")
                    field5.Items.Add(New ListItem(strDayDisplay, strDayDisplay))
                Next

                field5.DataBind()
                intIndex = field5.Items.IndexOf(field5.Items.FindByValue(strTheDay))
                If intIndex <> -1 Then field5.SelectedIndex = intIndex

                For intIndex = 1 To 12 Step 1
                    strDayDisplay = intIndex.ToString("00")
                    field6.Items.Add(New ListItem(strDayDisplay, strDayDisplay))
                Next

                field6.DataBind()
                intIndex = field6.Items.IndexOf(field6.Items.FindByValue(strTheMonth))
                If intIndex <> -1 Then field6.SelectedIndex = intIndex

                For intIndex = 2000 To Year(Now()) + 5 Step 1
                    strDayDisplay = intIndex.ToString
                    field7.Items.Add(New ListItem(strDayDisplay, strDayDisplay))
                Next

                field7.DataBind()
                intIndex = field7.Items.IndexOf(field7.Items.FindByValue(strTheYear))
                If intIndex <> -1 Then field7.SelectedIndex = intIndex
        End Select

    End Function

    ''' <summary>
    ''' Fills lstAvailable with every record type whose ID is above 0, ordered by name, through
    ''' SystemTools.Set_HTMLListBox; the handling of the last two arguments is decided there.
    ''' </summary>
    Public Function Set_AvailableRecordTypes()
        oSystemTools.Set_HTMLListBox(lstAvailable, "SELECT tbl_RecordTypes.RecordTypeID, tbl_RecordTypes.RecordType FROM tbl_RecordTypes WHERE RecordTypeID > 0 ORDER BY RecordType", "RecordTypeID", "RecordType", False, 0)
    End Function

    ''' <summary>
    ''' Lists the record types the item is published to. The left join means a publishing row whose
    ''' RecordTypeID has no matching record type still appears, with no name.
    ''' </summary>
    Public Function Set_CurrentRecordTypes(ByVal intNewsID As Int32)
        oSystemTools.Set_HTMLListBox(lstCurrent, "SELECT tbl_HotNewsPublishing.RecordTypeID, tbl_RecordTypes.RecordType " & _
            "FROM tbl_HotNewsPublishing LEFT OUTER JOIN tbl_RecordTypes ON tbl_HotNewsPublishing.RecordTypeID = tbl_RecordTypes.RecordTypeID " & _
            " WHERE tbl_HotNewsPublishing.NewsID = " & intNewsID.ToString() & _
            " ORDER BY RecordType", "RecordTypeID", "RecordType", False, 0)

    End Function


    Public Function Assign_News(ByVal intNewsID As Int32, ByVal MemList As Array)
        Dim i As Integer
        Dim strNewsMemberFieldList As String = "(NewsID, RecordTypeID)"
        Dim strNewsMemberValueList, strSQLInsertQuery As String
        Dim iResults As Integer
        For i = 0 To MemList.Length - 1
            strNewsMemberValueList = "(" & intNewsID.ToString & ", @RecordTypeID)"
            strSQLInsertQuery = "INSERT INTO tbl_HotNewsPublishing " & strNewsMemberFieldList & " VALUES " & strNewsMemberValueList
            iResults = iResults + SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQLInsertQuery, New SqlParameter("@RecordTypeID", MemList(i)))
        Next
    End Function

    Public Function Delete_News(ByVal intNewsID As Int32)
        Dim strSQLDeleteQuery As String
        ' Removes all publishing rows for the given item; when none match, the delete affects
        ' nothing.
        strSQLDeleteQuery = "DELETE FROM tbl_HotNewsPublishing WHERE NewsID = " & intNewsID.ToString
        Dim iResults As Integer
        iResults = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQLDeleteQuery)
    End Function

    ''' <summary>
    ''' Fills lstOwner with record types whose Status is 1, in the order the query returns, and puts
    ''' a placeholder valued -1 first. An intListValue of 0, or an owner not among those record
    ''' types, leaves the placeholder first.
    ''' </summary>
    Public Function Set_Owners(ByVal intListValue As Int32)

        strSQL = "SELECT RecordTypeID, RecordType FROM tbl_RecordTypes WHERE Status = 1"
        Dim dstContent As DataSet
        Dim intListIndex As Int32
        dstContent = New DataSet
        dstContent = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        lstOwner.DataSource = dstContent.Tables(0).DefaultView
        lstOwner.DataValueField = "RecordTypeID"
        lstOwner.DataTextField = "RecordType"
        lstOwner.DataBind()
        lstOwner.Items.Insert(0, (New ListItem("{ Select Below }", "-1")))

        If intListValue <> 0 Then
            intListIndex = lstOwner.Items.IndexOf(lstOwner.Items.FindByValue(intListValue.ToString))
            If intListIndex <> -1 Then
                lstOwner.SelectedIndex = intListIndex
            End If
        End If

        ' The bound items remain in lstOwner after the DataSet is disposed.
        dstContent.Dispose()
        dstContent = Nothing

    End Function

End Class
