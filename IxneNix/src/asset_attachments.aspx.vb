' Lists attachment rows from tbl_CallAuditAttach in the dgAttachments grid and deletes a single
' row on postback. Page_Load opens the shared connection first and reads actioncount, callid and
' updateguid, plus seqnum on postback. It may call Delete_Attachment, then calls Show_Attachments,
' which picks one of three queries and hides grid columns to suit it. The connection, data set and
' strSQL are class fields, so Show_Attachments and Delete_Attachment rely on Page_Load having
' opened objConnect. CheckAttachment formats a date for each row as the grid binds.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class asset_attachments
    Inherits System.Web.UI.Page
    Protected WithEvents dgAttachments As System.Web.UI.WebControls.DataGrid
    Protected WithEvents test As System.Web.UI.WebControls.Label

    Dim strSQL As String
    Dim objConnect As New System.Data.OleDb.OleDbConnection
    Dim objDataSet As New System.Data.DataSet
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Region selects the date layout in CheckAttachment and is converted implicitly to Integer
    ''' when the page is created.
    ''' </summary>
    Private intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Public _strUpdateGUID As String
    Public _intCallID As Integer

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
        objConnect.ConnectionString = strConnect
        objConnect.Open()
        Try
        Dim intActionCount As Integer = 0
        ' Reset on every request so that any value missing from the request stays 0 or empty.
        _intCallID = 0
        _strUpdateGUID = ""

        If Not Me.Page.IsPostBack Then
            ' -----------------------------------------------------------------
            ' Get the Query String that tells which asset to display
            ' -----------------------------------------------------------------
            If IsNumeric(Request.QueryString("actioncount")) Then intActionCount = CInt(Request.QueryString("actioncount"))
            If IsNumeric(Request.QueryString("callid")) Then _intCallID = CInt(Request.QueryString("callid"))
            ' A missing updateguid yields Nothing, which VB string comparison treats as equal to
            ' "", so Show_Attachments then falls through to the CallID query.
            _strUpdateGUID = Request.QueryString("updateguid")

            Show_Attachments(intActionCount, _intCallID, _strUpdateGUID)

            objConnect.Close()
            Page.DataBind()
        Else
            _strUpdateGUID = Request.Form("updateguid")
            If IsNumeric(Request.Form("actioncount")) Then
                intActionCount = CInt(Request.Form("actioncount"))
            Else
                intActionCount = 0
            End If
            Dim intSeqNum As Integer
            If IsNumeric(Request.Form("seqnum")) Then
                intSeqNum = CInt(Request.Form("seqnum"))
            Else
                intSeqNum = 0
            End If
            If IsNumeric(Request.Form("callid")) Then
                _intCallID = CInt(Request.Form("callid"))
            Else
                _intCallID = 0
            End If

            ' Deletion needs both a non-zero seqnum and a non-zero callid, even when the row is
            ' matched by GUID; VB And evaluates both sides.
            If intSeqNum <> 0 And _intCallID <> 0 Then Delete_Attachment(_strUpdateGUID, _intCallID, intActionCount, intSeqNum)

            ' Resetting the action count means the redisplay is chosen by GUID or CallID only.
            intActionCount = 0

            Show_Attachments(intActionCount, _intCallID, _strUpdateGUID)

            objConnect.Close()
            Page.DataBind()
        End If
        Finally
            ' Closes again on whichever path ran and after an exception; closing an already closed
            ' OleDbConnection does nothing.
            objConnect.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Parameters are untyped, so comparisons are late-bound. Each later If overwrites strSQL, so a
    ''' non-empty GUID wins over the action count, and CallID is used only when the GUID is empty.
    ''' For example, callid 12 alone returns every row for call 12, ordered by ActionCount then
    ''' SeqNum, with columns 1 and 3 hidden.
    ''' </summary>
    Function Show_Attachments(ByVal intActionCount, ByVal _intCallID, ByVal _strUpdateGUID)
        Dim objDataAdapter As OleDbDataAdapter
        If intActionCount <> 0 Then
            strSQL = "SELECT tbl_CallAuditAttach.CallID, tbl_CallAuditAttach.ActionCount, tbl_CallAuditAttach.SeqNum, tbl_CallAuditAttach.FileName, " & "tbl_CallAuditAttach.FileSize, tbl_CallAuditAttach.SiteID " & "FROM tbl_CallAuditAttach " & "WHERE ActionCount = " & intActionCount & " Order By SeqNum"
            dgAttachments.Columns(0).Visible = False
        End If
        If _strUpdateGUID <> "" Then
            strSQL = "SELECT tbl_CallAuditAttach.CallID, tbl_CallAuditAttach.ActionCount, tbl_CallAuditAttach.SeqNum, tbl_CallAuditAttach.FileName, " & "tbl_CallAuditAttach.FileSize, tbl_CallAuditAttach.SiteID " & "FROM tbl_CallAuditAttach " & "WHERE UpdateGUID = ? Order By SeqNum"
            dgAttachments.Columns(0).Visible = False
        End If
        If _strUpdateGUID = "" And _intCallID <> 0 Then
            strSQL = "SELECT tbl_CallAuditAttach.CallID, tbl_CallAuditAttach.ActionCount, tbl_CallAuditAttach.SeqNum, tbl_CallAuditAttach.FileName, " & "tbl_CallAuditAttach.FileSize, tbl_CallAuditAttach.SiteID " & "FROM tbl_CallAuditAttach " & "WHERE CallID = " & _intCallID & " Order By ActionCount, SeqNum"
            dgAttachments.Columns(1).Visible = False
            dgAttachments.Columns(3).Visible = False
        End If
        ' strSQL starts as Nothing, which compares equal to "", so when no case matched the grid
        ' is left unbound.
        If strSQL = "" Then Exit Function
        objDataAdapter = New OleDbDataAdapter(strSQL, objConnect)
        ' Only the GUID query has a ? placeholder, and this parameter is added under the same
        ' condition that chose that query.
        If _strUpdateGUID <> "" Then objDataAdapter.SelectCommand.Parameters.AddWithValue("?", _strUpdateGUID)
        ' Fill appends into the "Attachments" table of the class-level data set, which backs the
        ' grid.
        objDataAdapter.Fill(objDataSet, "Attachments")
        dgAttachments.DataSource = objDataSet.Tables("Attachments").DefaultView
        dgAttachments.DataBind()
        objDataAdapter = Nothing
    End Function

    ''' <summary>
    ''' With a GUID the row is matched by GUID and SeqNum only; without one, by CallID, ActionCount
    ''' and SeqNum. Returns the number of rows deleted, which is 0 when nothing matched.
    ''' </summary>
    Function Delete_Attachment(ByVal _strUpdateGUID As String, ByVal _intCallID As Integer, ByVal intActionCount As Integer, ByVal intSeqNum As Integer) As Integer
        Dim objCommand As New OleDbCommand("", objConnect)
        Dim intRows As Integer = 0

        If _strUpdateGUID <> "" Then
            objCommand.CommandText = "DELETE FROM tbl_CallAuditAttach WHERE UpdateGUID = ? AND SeqNum = " & intSeqNum.ToString
            objCommand.Parameters.AddWithValue("?", _strUpdateGUID)
        Else
            objCommand.CommandText = "DELETE FROM tbl_CallAuditAttach WHERE CallID = " & _intCallID.ToString & " AND ActionCount = " & intActionCount.ToString & " AND SeqNum = " & intSeqNum.ToString
        End If
        If objCommand.CommandText <> "" Then
            intRows = objCommand.ExecuteNonQuery()
            objCommand = Nothing
        End If

        Return intRows
    End Function

    ''' <summary>
    ''' Runs for each grid item but formats only data rows; header, footer and other item types are
    ''' skipped.
    ''' </summary>
    Sub CheckAttachment(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then
            Dim objDataRowView As DataRowView = objArgs.Item.DataItem
            Dim lblDate As Label
            Dim strDate As String
            Dim dtmDateEntered As DateTime

            ' -----------------------------------------------------------------
            ' Display the date
            ' -----------------------------------------------------------------
            lblDate = objArgs.Item.FindControl("dateEntered")
            ' A null date leaves the label unchanged.
            If Not IsDBNull(objDataRowView("DateEntered")) Then
                dtmDateEntered = CDate(objDataRowView("DateEntered"))
                ' Region 1 writes month-first dates and every other value day-first. The label
                ' text is the full date and time, then the characters "> and then the date alone.
                Select Case intRegion
                    Case 1
                        strDate = Format(dtmDateEntered, "MM/dd/yyyy h:mm:ss tt") & """>" & _
                                  Format(dtmDateEntered, "MM/dd/yyyy")
                    Case 2
                        strDate = Format(dtmDateEntered, "dd/MM/yyyy h:mm:ss tt") & """>" & _
                                  Format(dtmDateEntered, "dd/MM/yyyy")
                    Case Else
                        strDate = Format(dtmDateEntered, "dd/MM/yyyy h:mm:ss tt") & """>" & _
                                  Format(dtmDateEntered, "dd/MM/yyyy")
                End Select
                lblDate.Text = strDate
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exposes the field set by Page_Load.
    ''' </summary>
    Public Property UpdateGUID() As String
        Get
            Return _strUpdateGUID
        End Get
        Set(ByVal Value As String)
            _strUpdateGUID = Value
        End Set
    End Property

    Public Property CallID() As Integer
        Get
            Return _intCallID
        End Get
        Set(ByVal Value As Integer)
            _intCallID = Value
        End Set
    End Property

End Class
