Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Lists the attachments of a saved record, of an action count or of an update GUID, and writes
''' per-row links and delete scripts into the grid.
''' </summary>
Public Class attachments
    Inherits System.Web.UI.Page

    Protected WithEvents dgAttachments As System.Web.UI.WebControls.DataGrid
    Protected WithEvents test As System.Web.UI.WebControls.Label

    Dim strSQL As String
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Dim strTrimLink As String = ConfigurationSettings.AppSettings("TrimLink")
    Dim intRegion As Integer = ConfigurationSettings.AppSettings("Region")
    ''' <summary>
    ''' intMode is 1 only for the saved-record query, whose rows carry ActionDate.
    ''' </summary>
    Dim intMode As Integer = 0

    Public _strUpdateGUID As String
    Public _intRecordID As Integer
    Public _intRecordTypeID As Integer
    Public _strJSFileName As String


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
        'Test if the page is reloading do to a postback
        Dim intActionCount As Integer = 0

        'Reset Recordid and RecordTypeID
        _intRecordID = 0
        _intRecordTypeID = 0
        _strUpdateGUID = ""

        ' This is not a postback, so get the querystring data
        If (Not Page.IsPostBack) Then
            'Get ActionCount from Page and Convert To Number
            If IsNumeric(Request.QueryString("actioncount")) Then
                ' IsNumeric accepts forms such as "1e3" or "2.5", which convert to 1000 or round
                ' to 2; numbers beyond the Integer range pass the test but throw here.
                intActionCount = Request.QueryString("actioncount")
            End If
            'Get RecordID from Page and Convert To Number
            If IsNumeric(Request.QueryString("recordid")) Then
                _intRecordID = Request.QueryString("recordid")
            End If
            'Get RecordTypeID from Page and Convert To Number
            If IsNumeric(Request.QueryString("recordtypeid")) Then
                _intRecordTypeID = Request.QueryString("recordtypeid")
            End If
            'Get GUID from Page 
            _strUpdateGUID = Request.QueryString("updateguid")
            'Let's Show All the Attachments
            Show_Attachments(intActionCount, _intRecordID, _intRecordTypeID, _strUpdateGUID)
        Else
            'This is a post back
            'Get GUID from Form 
            _strUpdateGUID = Request.Form("updateguid")
            'Get ActionCount from Form and Convert To Number
            If IsNumeric(Request.Form("actioncount")) Then
                intActionCount = Request.Form("actioncount")
            Else
                intActionCount = 0
            End If
            'Get seqnum from Page and Convert To Number
            Dim intSeqNum As Integer
            If IsNumeric(Request.Form("seqnum")) Then
                intSeqNum = Request.Form("seqnum")
            Else
                intSeqNum = 0
            End If
            'Get RecordID from Page and Convert To Number
            If IsNumeric(Request.Form("recordid")) Then
                _intRecordID = Request.Form("recordid")
            Else
                _intRecordID = 0
            End If
            'Get RecordTypeID from Page and Convert To Number
            If IsNumeric(Request.Form("recordtypeid")) Then
                _intRecordTypeID = Request.Form("recordtypeid")
            Else
                _intRecordTypeID = 0
            End If
            'Now call function to Attahcments
            If ((intSeqNum <> 0) And (_intRecordID <> 0)) Then
                ' Deletion runs only when both a sequence number and a record id were posted;
                ' either being zero skips it.
                Delete_Attachment(_strUpdateGUID, _intRecordID, _intRecordTypeID, intActionCount, intSeqNum)
            End If
            ' The refresh always passes action count 0, so after a postback the list comes from
            ' the GUID or from the record, never from an action count.
            Show_Attachments(0, _intRecordID, _intRecordTypeID, _strUpdateGUID)
        End If

        'Bind the page to the controls
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' The three checks run in order and each later match replaces strSQL, so a non-empty GUID wins
    ''' over an action count. A missing query string GUID is Nothing, which VB compares equal to "",
    ''' so it takes the empty-GUID path. intMode must be set before dgAttachments.DataBind, because
    ''' CheckAttachment reads it for each row.
    ''' </summary>
    Public Function Show_Attachments(ByVal intActionCount As Integer, ByVal _intRecordID As Integer, ByVal _intRecordTypeID As Integer, ByVal _strUpdateGUID As String)
        Dim objParams As SqlParameter() = New SqlParameter() {}

        If (intActionCount <> 0) Then
            ' A value has been passed to the method - use it
            intMode = 0
            strSQL = "SELECT tbl_RecordAuditAttach.ParentID, tbl_RecordAuditAttach.ActionCount, " _
                    & "tbl_RecordAuditAttach.SeqNum, tbl_RecordAuditAttach.FileName, tbl_RecordAuditAttach.FileSize, tbl_RecordAuditAttach.SiteID " _
                    & "FROM tbl_RecordAuditAttach " _
                    & "WHERE ActionCount = " + intActionCount.ToString + " Order By SeqNum"

            'Set column visbility
            dgAttachments.Columns(1).Visible = False
        End If

        'Test if we are dealing with Update attachments which do not have an actioncount yet.
        If (_strUpdateGUID <> "") Then
            ' A value has been passed to the method - use it
            intMode = 0
            strSQL = "SELECT tbl_RecordAuditAttach.ParentID, tbl_RecordAuditAttach.ActionCount, " _
                    & "tbl_RecordAuditAttach.SeqNum, tbl_RecordAuditAttach.FileName, tbl_RecordAuditAttach.FileSize, tbl_RecordAuditAttach.SiteID " _
                    & "FROM tbl_RecordAuditAttach " _
                    & "WHERE UpdateGUID = @UpdateGUID Order By SeqNum"
            objParams = New SqlParameter() {New SqlParameter("@UpdateGUID", _strUpdateGUID)}

            'Set column visbility
            dgAttachments.Columns(0).Visible = False
            dgAttachments.Columns(1).Visible = False
        End If

        'Test if we are dealing with the attachments of a saved record.
        If ((_strUpdateGUID = "") And (_intRecordID <> 0) And (_intRecordTypeID <> 0)) Then
            ' No value has been passed to the method - get record attacments from database
            intMode = 1
            ' Only this query returns ActionDate, taken from the audit row with the same
            ' ActionCount, and it sorts by ActionCount then SeqNum.
            strSQL = "SELECT tbl_RecordAuditAttach.ParentID, tbl_RecordAuditAttach.ActionCount, " _
                    & "tbl_RecordAuditAttach.SeqNum, tbl_RecordAuditAttach.FileName, tbl_RecordAuditAttach.FileSize, tbl_RecordAuditAttach.SiteID, " _
                    & "(select ActionDate from tbl_RecordAudit where ActionCount = tbl_RecordAuditAttach.ActionCount) AS ActionDate " _
                    & "FROM tbl_RecordAuditAttach " _
                    & "WHERE ParentID = " + _intRecordID.ToString + " AND ParentTypeID = " + _intRecordTypeID.ToString + " Order By ActionCount, SeqNum"

            'Set column visbility
            dgAttachments.Columns(0).Visible = True
            dgAttachments.Columns(2).Visible = False
        End If

        ' Run select the records in the
        Dim ds As New DataSet
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL, objParams)

        'Bind directly to the grid
        dgAttachments.DataSource = ds.Tables(0).DefaultView
        dgAttachments.DataBind()
    End Function

    Public Function Delete_Attachment(ByVal _strUpdateGUID As String, ByVal _intRecordID As Integer, ByVal _intRecordTypeID As Integer, ByVal intActionCount As Integer, ByVal intSeqNum As Integer) As Integer
        Dim execute_count As Integer = 0
        Dim objParams As SqlParameter()
        If (_strUpdateGUID <> "") Then
            ' A pending update's attachment is known by its GUID and sequence number
            strSQL = "DELETE FROM tbl_RecordAuditAttach WHERE UpdateGUID = @UpdateGUID AND SeqNum = @SeqNum"
            objParams = New SqlParameter() {New SqlParameter("@UpdateGUID", _strUpdateGUID), New SqlParameter("@SeqNum", intSeqNum)}
        Else
            strSQL = "DELETE FROM tbl_RecordAuditAttach WHERE ParentID = @ParentID AND ParentTypeID = @ParentTypeID AND ActionCount = @ActionCount AND SeqNum = @SeqNum"
            objParams = New SqlParameter() {New SqlParameter("@ParentID", _intRecordID), New SqlParameter("@ParentTypeID", _intRecordTypeID), _
                New SqlParameter("@ActionCount", intActionCount), New SqlParameter("@SeqNum", intSeqNum)}
        End If
        execute_count = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, objParams)
        Return execute_count
    End Function

    Private Function EscapeJSString(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder(value.Length)
        Dim ch As Char
        For Each ch In value
            Select Case ch
                Case "\"c, "'"c, """"c, "<"c, ">"c, "&"c
                    sb.Append("\u" & AscW(ch).ToString("X4"))
                Case Else
                    If AscW(ch) < 32 OrElse AscW(ch) = &H2028 OrElse AscW(ch) = &H2029 Then
                        sb.Append("\u" & AscW(ch).ToString("X4"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Header, footer and separator rows carry no DataItem, so only data rows are handled.
    ''' </summary>
    Public Sub CheckAttachment(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        ' Get item being data bound (not database record)
        If ((objArgs.Item.ItemType = ListItemType.Item) Or (objArgs.Item.ItemType = ListItemType.AlternatingItem)) Then
            Dim fileName As String
            Dim dateEntered As Date
            Dim rowView As DataRowView = CType(objArgs.Item.DataItem, DataRowView)
            'Add onclick information for attachment
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this);"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this);"

            'Escape the file name for use inside a quoted script string
            If (Not (IsDBNull(rowView("FileName")))) Then
                fileName = rowView("FileName")
                ' After the grid is bound, _strJSFileName holds the value of the last bound row.
                _strJSFileName = EscapeJSString(fileName)
            Else
                fileName = ""
                _strJSFileName = ""
            End If

            'Add link to attachment is physical file already exists
            If (Not (IsDBNull(rowView("FileSize")))) Then
                ' Find the data lists so we can change the content programatically
                Dim link As HtmlControls.HtmlAnchor
                ' A null FileSize leaves the link untouched. A FileSize of 0 marks a reference to
                ' the external records store, as written by SaveTrimReference in AttachmentMgr,
                ' and links to the TrimLink setting followed by the file name; any other size
                ' links to the stored row by site, action count and sequence number.
                link = CType(objArgs.Item.FindControl("attLink"), HtmlControls.HtmlAnchor)

                'Test if the file is virtual
                If (CType(rowView("FileSize"), Integer) = 0) Then
                    'Link to trim document
                    link.HRef = strTrimLink + fileName
                Else
                    'Link to attachment from database
                    link.HRef = "getattachment.aspx?siteid=" & rowView("SiteID") & "&actioncount=" & rowView("ActionCount") & "&seqnum=" & rowView("SeqNum")
                End If
            End If

            'Add the delete script to the button
            Dim button As HtmlControls.HtmlInputButton
            button = CType(objArgs.Item.FindControl("btnDelete"), HtmlControls.HtmlInputButton)
            ' The file name goes in escaped; ActionCount and SeqNum come straight from the row.
            Dim strScript As String = "cmdDelAttachment('" & (rowView("ActionCount")) & "', '" & rowView("SeqNum") & "', '" & _strJSFileName & "');"
            button.Attributes.Add("onclick", strScript)

            If (intMode = 1) Then
                'Get the date the object was entered
                'Set the textbox date depending on the region
                Dim dtmDateEntered As Label
                dtmDateEntered = CType(objArgs.Item.FindControl("dateEntered"), Label)
                ' ActionDate exists only in rows from the mode 1 query, so it is read only here.
                If (Not (IsDBNull(rowView("ActionDate")))) Then
                    dateEntered = rowView("ActionDate")
                    ' Region 1 puts the month first; 2 and any other value put the day first.
                    Select Case intRegion
                        Case 1
                            dtmDateEntered.Text = Format(dateEntered, "MM/dd/yyyy h:mm:ss tt")
                        Case 2
                            dtmDateEntered.Text = Format(dateEntered, "dd/MM/yyyy h:mm:ss tt")
                        Case Else
                            dtmDateEntered.Text = Format(dateEntered, "dd/MM/yyyy h:mm:ss tt")
                    End Select

                End If
            End If

        End If
    End Sub


#Region ": -- DECLARATIONS"
    ' DECLARATIONS -----------------------------------------

    ' These properties will be used by the Page Directive
    '
    '
    '=====================================================================
    '  PAGE DIRECTIVE VARIABLES
    '=====================================================================


    'Declare Variables and Properties
    Public Property UpdateGUID() As String
        Get
            Return _strUpdateGUID
        End Get
        Set(ByVal Value As String)
            _strUpdateGUID = Value
        End Set
    End Property

    Public Property RecordID() As Integer
        Get
            Return _intRecordID
        End Get
        Set(ByVal Value As Integer)
            _intRecordID = Value
        End Set
    End Property

    Public Property RecordTypeID() As Integer
        Get
            Return _intRecordTypeID
        End Get
        Set(ByVal Value As Integer)
            _intRecordTypeID = Value
        End Set
    End Property

    Public Property JSFileName() As String
        Get
            Return _strJSFileName
        End Get
        Set(ByVal Value As String)
            _strJSFileName = Value
        End Set
    End Property

#End Region

End Class
