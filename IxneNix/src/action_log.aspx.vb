' Shows the audit trail of one hazard or incident record in a DataGrid. Page_Load reads the parent
' record id and type from the query string and sends the user to denied.aspx when both are missing
' or the hazard or incident access check fails. Otherwise it passes the ids, an optional link id
' and a mode to Show_ActionLog. Show_ActionLog joins audit rows to their action names and logging
' contact, narrows them by link and mode, and binds them to the grid newest first. CheckAuditLog
' then formats each data row with click handlers, a region-dependent timestamp, detail text and an
' email icon.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class action_log
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents dgAuditLog As System.Web.UI.WebControls.DataGrid

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Shared query text, rebuilt from scratch on every Show_ActionLog call.
    ''' </summary>
    Private strSQL As String
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' The configured Region chooses the timestamp layout in CheckAuditLog and is converted to
    ''' Integer implicitly.
    ''' </summary>
    Private intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Private oSecurityCheck As New SecurityCheck

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim intPageAction As Integer = 0
        Dim intPageActionID As Integer = 0

        ' Loading and binding happen only on the first request, so postbacks keep the grid's
        ' existing state.
        If Not Page.IsPostBack Then

            Dim booCanView As Boolean

            booCanView = False
            ' 1) Get Passed Parameters
            If IsNumeric(Trim(Request.QueryString("parentid"))) Then
                intPageAction = Request.QueryString("parentid")
            End If
            If IsNumeric(Trim(Request.QueryString("parenttypeid"))) Then
                intPageActionID = Request.QueryString("parenttypeid")
            End If
            ' The request is denied only when both values are zero; a record id with no type, or a
            ' type with no id, carries on.
            If intPageAction = 0 And intPageActionID = 0 Then
                Server.Transfer("denied.aspx")
            End If

            booCanView = True

            ' Only types 1 and 2 are checked against the session user, and a result of 0 blocks
            ' viewing; any other type leaves booCanView True.
            Select Case intPageActionID
                Case 1
                    If oSecurityCheck.CheckHazard(intPageAction, Session("OHS_USER").UserID) = 0 Then
                        booCanView = False
                    End If
                Case 2
                    If oSecurityCheck.CheckIncident(intPageAction, Session("OHS_USER").UserID) = 0 Then
                        booCanView = False
                    End If
            End Select

            Dim intLinkID As Integer
            ' A missing or non-numeric linkid becomes 0, which tells Show_ActionLog not to filter
            ' by link.
            If IsNumeric(Request.QueryString("linkid")) Then
                intLinkID = Request.QueryString("linkid")
            Else
                intLinkID = 0
            End If


            Dim intALMode As Integer
            If IsNumeric(Trim(Request.QueryString("almode"))) Then
                intALMode = Request.QueryString("almode")
            Else
                intALMode = 0
            End If


            If booCanView Then
                Show_ActionLog(intPageAction, intPageActionID, intLinkID, intALMode)
            Else
                Server.Transfer("denied.aspx")
            End If

        End If


    End Sub

    ''' <summary>
    ''' Declared as a Function but returns nothing; its result is the bound grid.
    ''' </summary>
    Function Show_ActionLog(ByVal intParentID As Integer, ByVal intParentTypeID As Integer, ByVal intLinkID As Integer, ByVal intALMode As Integer)
        Dim dsActionLog As DataSet
        strSQL = "SELECT tbl_RecordAudit.ActionCount, tbl_RecordAudit.ActionID, " _
                & "tbl_RecordAudit.ActionDate, tbl_RecordAudit.LoggedByID, " _
                & "tbl_RecordAudit.Description, tbl_RecordAudit.IsUnRead, " _
                & "tbl_RecordActions.ActionName, " _
                & "tbl_Contacts.FirstName As ABFN, tbl_Contacts.Surname As ABLN " _
                & "FROM tbl_RecordAudit Inner Join tbl_RecordActions " _
                & "On tbl_RecordAudit.ActionID = tbl_RecordActions.ActionID " _
                & "Inner Join tbl_Contacts On tbl_RecordAudit.LoggedByID = tbl_Contacts.RecNum " _
                & "WHERE ParentID = " & intParentID.ToString & " AND ParentTypeID = " _
                & intParentTypeID.ToString

        ' A nonzero link id narrows the log to entries recorded against that one link.
        If intLinkID <> 0 Then
            strSQL = strSQL & " AND tbl_RecordAudit.LinkID = " & intLinkID.ToString
        End If

        ' Mode 1 or 2 adds an ActionID filter only when the parent type is 1 or 2, so mode 2 with
        ' type 1 keeps only ActionID 112. Mode 0 or any other value leaves every action in.
        Select Case intALMode
            Case 1 ' For Logs Only
                Select Case intParentTypeID
                    Case 1 ' Audit Hazard Log
                        strSQL &= " And tbl_RecordAudit.ActionID=113"
                    Case 2 ' Audit Incident Log
                        strSQL &= " And tbl_RecordAudit.ActionID=238"
                End Select
            Case 2 ' Comment Only
                Select Case intParentTypeID
                    Case 1 ' Comment Hazard Log
                        strSQL &= " And (tbl_RecordAudit.ActionID=112)"
                    Case 2 ' Comment Incident Log
                        strSQL &= " And (tbl_RecordAudit.ActionID=237)"
                End Select
        End Select

        ' Sorting by ActionDate descending puts the most recent entries at the top of the grid.
        strSQL &= " Order By ActionDate DESC"

        dsActionLog = New DataSet
        dsActionLog = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        ' Binds the default view of the first table returned by the query.
        dgAuditLog.DataSource = dsActionLog.Tables(0).DefaultView
        dgAuditLog.DataBind()

        ' The DataSet can be released here because DataBind has already read every row into the
        ' grid items.
        dsActionLog.Dispose()
        dsActionLog = Nothing
    End Function


    ''' <summary>
    ''' Formats one grid item from its DataRowView; header, footer and other item types are left
    ''' untouched.
    ''' </summary>
    Public Sub CheckAuditLog(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        ' Check if the Control Item is Type not Header or Footer
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim drvTemp As DataRowView = objArgs.Item.DataItem
            Dim datDateTime As Date
            Dim strDateTime As String

            Dim intActionID As Integer = 0

            ' Set the Record Link Click function
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & objArgs.Item.DataItem("ActionCount") & "');"
            ' The row element and its ActionCount go to the client-side click and double-click
            ' functions, so ActionCount is what identifies the row in the browser.
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & objArgs.Item.DataItem("ActionCount") & "');"

            ' Find Control - Column Action Date
            Dim lblTS As Label = objArgs.Item.FindControl("lblActionDate")
            If Not IsDBNull(drvTemp("ActionDate")) Then
                datDateTime = CDate(drvTemp("ActionDate"))
                ' Region 1 writes month first, and every other value writes day first. For
                ' example, 5 March at 14:07:09 shows as 03/05/yyyy 2:07:09 PM under region 1 and
                ' as 05/03/yyyy 2:07:09 PM otherwise.
                Select Case intRegion
                    Case 1
                        strDateTime = Format(datDateTime, "MM/dd/yyyy h:mm:ss tt")
                    Case 2
                        strDateTime = Format(datDateTime, "dd/MM/yyyy h:mm:ss tt")
                    Case Else
                        strDateTime = Format(datDateTime, "dd/MM/yyyy h:mm:ss tt")
                End Select
                lblTS.Text = strDateTime
            End If

            ' Find Control - Column Details
            lblTS = objArgs.Item.FindControl("lblDetails")
            intActionID = 0
            If Not IsDBNull(drvTemp("ActionID")) Then
                intActionID = CInt(drvTemp("ActionID"))
            End If
            Select Case intActionID
                ' IDs in these ranges show a placeholder instead of the description. For example,
                ' ActionID 100 falls in 79 To 111 and shows See Details, while 112 shows its
                ' Description. A null ActionID counts as 0 and so shows the description.
                Case 79 To 111, 118, 121, 122, 123, 201 To 236, 243 To 245
                    lblTS.Text = "<i>See Details</i>"
                Case Else
                    ' Concatenating with an empty string turns a DBNull description into empty
                    ' text.
                    lblTS.Text = "" & objArgs.Item.DataItem("Description")
            End Select
            Dim imgEmailUpdate As Image = objArgs.Item.FindControl("imgEmailUpdate")
            imgEmailUpdate.Visible = False

            ' The icon appears only for ActionID 114 or 239 with a non-null IsUnRead flag. An
            ' unread entry gets email1.gif and a read one gets email2.gif.
            If Not IsDBNull(drvTemp("IsUnRead")) AndAlso (intActionID = 114 Or intActionID = 239) Then
                imgEmailUpdate.Visible = True
                If drvTemp("IsUnRead") = True Then
                    imgEmailUpdate.ImageUrl = "images/email1.gif"
                    imgEmailUpdate.AlternateText = "Email Update"
                Else
                    imgEmailUpdate.ImageUrl = "images/email2.gif"
                    imgEmailUpdate.AlternateText = "Email Update"
                End If
            End If

        End If

    End Sub

End Class
