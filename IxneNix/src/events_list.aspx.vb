' Lists events in a DataGrid, filtered by the first letter of their title, and can delete one
' event first when the query string asks for it. Page_Load lets in administrators and members of
' the queue named by recordtypeid, and redirects everyone else. On first load it may call
' Delete_EventItem, then always calls Set_EventItems to bind the grid. Set_EventItems builds a
' SELECT from the alpha letter and, for non-administrators, from the record type. CheckEvents then
' runs for each bound row to add a client click handler and to format both dates by the configured
' region.
Imports System.Configuration.ConfigurationSettings
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class events_list
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents dgEvents As System.Web.UI.WebControls.DataGrid

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private strSQL As String
    ''' <summary>
    ''' Read once per page instance from configuration; Delete_EventItem and Set_EventItems both
    ''' connect with it.
    ''' </summary>
    Private strConnect As String = AppSettings("DSN")
    ''' <summary>
    ''' Sets the date order used in CheckEvents: 1 gives month first, and any other value gives day
    ''' first.
    ''' </summary>
    Private intRegion As Integer = CInt(AppSettings("Region"))
    Private hshSystemLabels As New Hashtable
    Private oEventDetails As New EventDetails
    Private oSecurityCheck As New SecurityCheck

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim blnAdministrator As Boolean = False
        Dim blnAccessRights As Boolean = False
        Dim intEventID As Integer
        Dim intRecordTypeID As Integer
        ' Replaces the empty table created on the field with the shared label table held in
        ' application state.
        hshSystemLabels = Application("OHS_LABELS")
        ' intRecordTypeID stays 0 for administrators, because only the queue-member branch assigns
        ' it.
        If oSecurityCheck.RunCheck() = True Then
            If oSecurityCheck.IsAdministrator = True Then
                blnAdministrator = True
            ElseIf IsNumeric(Request.QueryString("recordtypeid")) AndAlso oSecurityCheck.IsQueueMember(CInt(Request.QueryString("recordtypeid"))) Then
                intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
                blnAccessRights = True
            End If
        Else
            Response.Redirect("../../denied.aspx")
        End If
        ' Catches a passed security check where the user is neither an administrator nor a member
        ' of the requested queue, including a missing or non-numeric recordtypeid.
        If blnAdministrator = False And blnAccessRights = False Then Response.Redirect("../../denied.aspx")
        If Page.IsPostBack = False Then
            'DELETE
            If IsNumeric(Request.QueryString("del")) Then
                If CInt(Request.QueryString("del")) = 1 Then
                    If IsNumeric(Request.QueryString("eventid")) Then
                        intEventID = CInt(Request.QueryString("eventid"))
                        oEventDetails.EventID = intEventID
                        If (oEventDetails.GetEvent = True) Then
                            ' A non-administrator may delete only events of the record type they
                            ' were admitted for; administrators may delete any event.
                            If oEventDetails.RecordTypeID = intRecordTypeID Or blnAdministrator = True Then
                                Delete_EventItem(intEventID)
                            End If
                        End If
                    End If
                End If
            End If
            'DELETE
            Set_EventItems(blnAdministrator, intRecordTypeID)
        End If
    End Sub
    ''' <summary>
    ''' Removes one row from tbl_Events by its key; zero affected rows raise no error here.
    ''' </summary>
    Public Function Delete_EventItem(ByVal intEventID As Integer)
        Dim strDeleteSQL As String
        strDeleteSQL = "DELETE FROM tbl_Events WHERE EventID = " & intEventID.ToString
        Dim rowsAffected As Integer
        rowsAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strDeleteSQL)
    End Function

    Public Function Set_EventItems(ByVal blnAdmin As Boolean, ByVal intRecordTypeID As Integer)
        Dim dsEventItems As DataSet
        Dim intAlpha As Integer
        Dim strAlpha As String
        ' alpha picks the first letter of the title: 1 to 26 map to A to Z, and 27 lists every
        ' title. Any other number, or a missing or non-numeric value, falls back to A.
        If IsNumeric(Request.QueryString("alpha")) Then
            intAlpha = CInt(Request.QueryString("alpha"))
            If intAlpha = 27 Then
                'SHOW ALL
                strAlpha = ""
            Else
                'CORRECT EXCESSIVE MODIFICATIONS
                If intAlpha < 1 Or intAlpha > 26 Then
                    intAlpha = 1
                End If
                ' Adds 64 to reach the character code, so alpha 3 gives Chr(67), which is "C".
                strAlpha = Chr(intAlpha + 64)
            End If
        Else
            intAlpha = 1
            strAlpha = Chr(intAlpha + 64)
        End If

        strSQL = "SELECT tbl_Events.EventID, tbl_Events.EventTitle, tbl_Events.EventStartDate, tbl_Events.EventEndDate, (Select RecordType From tbl_RecordTypes Where RecordTypeID = tbl_Events.RecordTypeID) As RecordType FROM tbl_Events"

        ' With a letter the query opens a WHERE with Like 'C%', and the record-type test for
        ' non-administrators is joined with AND. Without a letter that test opens the WHERE
        ' itself, so there is only ever one WHERE keyword.
        If strAlpha <> "" Then
            strSQL = strSQL & " WHERE tbl_Events.EventTitle Like '" & strAlpha & "%'"
        End If

        If blnAdmin = False Then
            If strAlpha <> "" Then
                strSQL = strSQL & " AND tbl_Events.RecordTypeID = " & intRecordTypeID.ToString
            Else
                strSQL = strSQL & " WHERE tbl_Events.RecordTypeID = " & intRecordTypeID.ToString
            End If
        End If
        strSQL = strSQL & " ORDER BY tbl_Events.EventTitle"

        dsEventItems = New DataSet
        ' The result replaces the empty DataSet created just above; the grid binds to the first
        ' table's default view, in title order from the ORDER BY.
        dsEventItems = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        dgEvents.DataSource = dsEventItems.Tables(0).DefaultView
        dgEvents.DataBind()
        dsEventItems.Dispose()
        dsEventItems = Nothing
    End Function

    ''' <summary>
    ''' Runs for every DataGrid item; header, footer and other item types skip all of it, since only
    ''' data rows carry a DataRowView.
    ''' </summary>
    Public Sub CheckEvents(ByVal objSender As System.Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
        'Add client onclick event.
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim dvItem As DataRowView = objArgs.Item.DataItem
            Dim intEventID As Integer = 0
            Dim strEventTitle As String = ""
            ' A null ID becomes 0 and a null title stays empty, so the click handler always gets
            ' two arguments.
            If IsDBNull(dvItem("EventID")) = False Then intEventID = CInt(dvItem("EventID"))
            If IsDBNull(dvItem("EventTitle")) = False Then
                strEventTitle = CStr(dvItem("EventTitle"))
                ' Backslashes are doubled before quotes are escaped, so the backslash added for a
                ' quote is not doubled again. O'Neil becomes O\'Neil inside the single-quoted
                ' JavaScript argument.
                strEventTitle = Replace(strEventTitle, "\", "\\")
                strEventTitle = Replace(strEventTitle, "'", "\'")
            End If
            objArgs.Item.Attributes("onclick") = "cmdSelect(this, '" & intEventID.ToString & "', '" & strEventTitle & "');"

            'make start date format even when DB is really an SQL type
            Dim startDate As DateTime
            Dim endDate As DateTime
            Dim sDate As String

            ' When the date column is null, the label keeps whatever text its template gave it.
            Dim labelStart As Label = objArgs.Item.FindControl("startdate")
            If IsDBNull(dvItem("EventStartDate")) = False Then
                startDate = CDate(dvItem("EventStartDate"))
                ' Region 1 puts the month first, so the third of April shows as 04/03 before the
                ' year; region 2 and every other value show 03/04.
                Select Case intRegion
                    Case 1
                        sDate = Format(startDate, "MM/dd/yyyy")
                    Case 2
                        sDate = Format(startDate, "dd/MM/yyyy")
                    Case Else
                        sDate = Format(startDate, "dd/MM/yyyy")
                End Select
                labelStart.Text = sDate
            End If

            Dim labelEnd As Label = objArgs.Item.FindControl("enddate")
            If IsDBNull(dvItem("EventEndDate")) = False Then
                endDate = CDate(dvItem("EventEndDate"))
                Select Case intRegion
                    Case 1
                        sDate = Format(endDate, "MM/dd/yyyy")
                    Case 2
                        sDate = Format(endDate, "dd/MM/yyyy")
                    Case Else
                        sDate = Format(endDate, "dd/MM/yyyy")
                End Select
                labelEnd.Text = sDate
            End If
        End If
    End Sub
End Class
