Imports System.Configuration
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient

''' <summary>
''' Saves either an uploaded file or an external store reference as a new attachment row for the
''' record named in the query string.
''' </summary>
Public Class AttachmentMgr
    Inherits System.Web.UI.Page
    Protected WithEvents hdnRecordID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnRecordTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnUpdateGuid As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtFilename As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents chkTrimRef As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtTrimRef As System.Web.UI.HtmlControls.HtmlInputText

    Public strUpdateGUID As String
    Dim intRegion As Integer = ConfigurationSettings.AppSettings("Region")
    Dim intSiteID As Integer = ConfigurationSettings.AppSettings("SiteID")
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Dim strSQL As String

    ''' <summary>
    ''' These hold nothing across requests; on postback they are reloaded from the hidden fields
    ''' written on the first load.
    ''' </summary>
    Dim intRecordID As Integer
    Dim intRecordTypeID As Integer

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

        ' Initialise record identification variables
        intRecordID = 0
        intRecordTypeID = 0

        ' This is not a postback, so get the querystring data
        If (Not Page.IsPostBack) Then
            ' Get RecordID from Page and Convert To Number
            If (IsNumeric(Request.QueryString("recordid"))) Then
                intRecordID = Request.QueryString("recordid")
            End If
            ' Get RecordTypeID from Page and Convert To Number
            If (IsNumeric(Request.QueryString("recordtypeid"))) Then
                intRecordTypeID = Request.QueryString("recordtypeid")
            End If

            ' Test that we have enough information to create an attachement
            If (intRecordID = 0 And intRecordTypeID = 0) Then
                ' Only both ids being zero is refused; one nonzero id is enough. Server.Transfer
                ' ends the current request, so nothing below runs.
                Server.Transfer("denied.aspx")
            End If

            ' Save record identification to hidden controls on client
            hdnRecordID.Value = intRecordID.ToString
            ' The hidden fields carry the ids and GUID into the postback, where the query string
            ' is no longer read.
            hdnRecordTypeID.Value = intRecordTypeID.ToString

            ' Get GUID
            strUpdateGUID = Request.QueryString("UpdateGuid")

            ' Save GUID to hidden controls on client
            hdnUpdateGuid.Value = strUpdateGUID
        Else
            ' This is a postback get the record identification values from hidden controls
            ' Get RecordID from Page and Convert To Number
            If (IsNumeric(hdnRecordID.Value)) Then
                intRecordID = hdnRecordID.Value
            End If
            ' Get RecordTypeID from Page and Convert To Number
            If (IsNumeric(hdnRecordTypeID.Value)) Then
                intRecordTypeID = hdnRecordTypeID.Value
            End If
            ' Test that we have enough information to create an attachement
            If (intRecordID = 0 And intRecordTypeID = 0) Then
                Server.Transfer("denied.aspx")
            End If

            ' Get GUID from Form
            strUpdateGUID = hdnUpdateGuid.Value

            ' Save a trim reference or an uploaded file
            If (chkTrimRef.Checked = True) Then
                ' Only the reference path clears the form; after an upload the checkbox and
                ' reference text keep their values.
                SaveTrimReference()
                ClearData()
            Else
                SaveFileAttachment()
            End If
        End If

        'Bind the page to the controls
        Page.DataBind()
    End Sub

    Public Function ClearData()
        ' Clear the form after the reference was saved
        chkTrimRef.Checked = False
        txtTrimRef.Value = ""
    End Function

    ''' <summary>
    ''' Inserts a row with FileSize 0 and a null FileObject; the attachments page treats FileSize 0
    ''' as a link to the external store and appends Filename to the TrimLink setting.
    ''' </summary>
    Public Function SaveTrimReference()
        Dim strTrimRef As String
        Dim intAttachBytes As Integer
        Dim intActionCount As Integer
        Dim intSeqNum As Integer
        Dim intReplicationFlag As Integer
        Dim objSqlParamByKey As SqlParameter()
        Dim strSqlFieldList As String
        Dim strSqlValueList As String
        Dim intReturnValue As Integer

        ' Create instance of date format sub and set region
        Dim DateFormat As DateFormat = New DateFormat
        DateFormat.Region = intRegion

        'Set the database object
        Dim objSystemTools As SystemTools = New SystemTools
        objSystemTools.ConnectionString = strConnect

        'Create a new actioncount and update gui id
        intActionCount = objSystemTools.Get_TempAttachmnetCount

        ' GET Replication Value based on 2 to the power of SiteID
        ' Convert powered number to integer
        intReplicationFlag = Math.Pow(2, intSiteID)

        ' GET Sequence Number and increase current sequence number by one
        intSeqNum = 0
        ' Sequence numbers count per update GUID. ABS makes negative values count by magnitude:
        ' existing 1, 2 and -3 give 3, so the new row gets 4. With no rows MAX is null and the
        ' first row gets 1.
        strSQL = "SELECT MAX(ABS(SeqNum)) AS MaxSeqNum FROM tbl_RecordAuditAttach WHERE UpdateGUID = @UpdateGUID"

        ' Test if we have a sequence number for the group of attachments
        Dim objDataReader As SqlDataReader
        ' The reader is closed as soon as the value is read, before the insert opens its own
        ' connection.
        objDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@UpdateGUID", IIf(strUpdateGUID = "", DBNull.Value, strUpdateGUID)))
        If (objDataReader.Read AndAlso Not (IsDBNull(objDataReader("MaxSeqNum")))) Then
            intSeqNum = CInt(objDataReader("MaxSeqNum"))
        End If
        ' Increase sequence number by one
        intSeqNum = intSeqNum + 1
        objDataReader.Close()
        objDataReader = Nothing

        ' Get trim reference
        strTrimRef = txtTrimRef.Value

        ' Set file size to zero, because the actual file physcially exists in the trim data store.
        intAttachBytes = 0

        '===============================================================
        '**************Create Parameter Array by Index ***************
        '---------------------------------------------------------------
        'Array members correspond to parameters of Add method
        'Size the array for total parameters of Add method
        'Create new array of SQLParameters
        ReDim objSqlParamByKey(9)
        'Add parameters in order required by Add method
        'Instantiate the array element with a array entry
        objSqlParamByKey(0) = New SqlParameter("@ParentID", SqlDbType.Int, 4, "ParentID")
        objSqlParamByKey(0).Value = intRecordID
        objSqlParamByKey(1) = New SqlParameter("@ParentTypeID", SqlDbType.Int, 4, "ParentTypeID")
        objSqlParamByKey(1).Value = intRecordTypeID
        objSqlParamByKey(2) = New SqlParameter("@ActionCount", SqlDbType.Int, 4, "ActionCount")
        objSqlParamByKey(2).Value = intActionCount
        objSqlParamByKey(3) = New SqlParameter("@SeqNum", SqlDbType.Int, 4, "SeqNum")
        objSqlParamByKey(3).Value = intSeqNum
        ' Parameters are matched to the VALUES list by name, so each name here must appear in
        ' strSqlValueList.
        objSqlParamByKey(4) = New SqlParameter("@Filename", SqlDbType.VarChar, 250, "Filename")
        objSqlParamByKey(4).Value = strTrimRef
        objSqlParamByKey(5) = New SqlParameter("@FileSize", SqlDbType.Int, 4, "FileSize")
        objSqlParamByKey(5).Value = intAttachBytes
        objSqlParamByKey(6) = New SqlParameter("@FileObject", SqlDbType.Image, Integer.MaxValue, "FileObject")
        objSqlParamByKey(6).Value = DBNull.Value
        objSqlParamByKey(7) = New SqlParameter("@UpdateGUID", SqlDbType.UniqueIdentifier, 16, "UpdateGUID")
        ' An empty or missing GUID is stored as null; any other value must parse as a GUID or New
        ' Guid throws.
        If (strUpdateGUID = "") Then
            objSqlParamByKey(7).Value = DBNull.Value
        Else
            objSqlParamByKey(7).Value = New System.Guid(strUpdateGUID)
        End If
        objSqlParamByKey(8) = New SqlParameter("@SiteID", SqlDbType.Int, 4, "SiteID")
        objSqlParamByKey(8).Value = intSiteID
        objSqlParamByKey(9) = New SqlParameter("@SysReplication", SqlDbType.Int, 4, "SysReplication")
        ' The flag is 2 to the power of SiteID, one bit per site: SiteID 3 gives 8. Math.Pow
        ' returns a Double, so SiteID must stay between 0 and 30 for the result to fit an Integer.
        objSqlParamByKey(9).Value = intReplicationFlag

        'Create the sql string
        'Columns to be updated
        strSqlFieldList = "(ParentID, ParentTypeID, ActionCount, SeqNum, Filename, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
        'Values to be inserted
        strSqlValueList = "(@ParentID, @ParentTypeID, @ActionCount, @SeqNum, @Filename, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"
        'Build the sql
        strSQL = "Insert Into tbl_RecordAuditAttach " & strSqlFieldList & " Values " & strSqlValueList

        'Execute the query
        intReturnValue = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, objSqlParamByKey)

        objSystemTools = Nothing
    End Function

    ''' <summary>
    ''' The request must carry at least one posted file, since Request.Files.Item(0) is read without
    ''' a check.
    ''' </summary>
    Public Function SaveFileAttachment()
        Dim intActionCount As Integer
        Dim attachLength As Integer
        Dim intReplicationFlag As Integer
        Dim intReturnValue As Integer
        Dim intSeqNum As Integer
        Dim lngStartIndex As Integer
        Dim lngFileLength As Integer
        Dim strTrimRef As String = ""
        Dim strSqlFieldList As String
        Dim strSqlValueList As String
        Dim objSqlParamByKey As SqlParameter()
        Dim bytAttachment() As Byte

        ' An empty upload is not stored, since a size of 0 marks an external store reference
        If (Request.Files.Item(0).ContentLength = 0) Then
            Exit Function
        End If

        ' Create instance of date format sub and set region
        Dim DateFormat As DateFormat = New DateFormat
        DateFormat.Region = intRegion

        'Set the database object
        Dim objSystemTools As SystemTools = New SystemTools
        objSystemTools.ConnectionString = strConnect

        'Create a new actioncount and update gui id
        intActionCount = objSystemTools.Get_TempAttachmnetCount

        ' GET Replication Value based on 2 to the power of SiteID
        ' Convert powered number to integer
        intReplicationFlag = Math.Pow(2, intSiteID)

        ' Declare attachment as filstream
        Dim postedFile As System.Web.HttpPostedFile = Request.Files.Item(0)

        ' Get the attachment length
        attachLength = postedFile.ContentLength
        ' ReDim takes an upper bound, so this sizes the array to exactly attachLength bytes; a
        ' zero length gives an empty array.
        ReDim bytAttachment(attachLength - 1)

        'Get the trim reference number and name after the last backslash
        strTrimRef = postedFile.FileName
        lngFileLength = Len(strTrimRef)
        lngStartIndex = InStrRev(strTrimRef, "\")
        ' Keeps only the text after the last backslash: for C:\docs\report.pdf, length 18 and last
        ' backslash at 8 give Mid(s, 9, 10) = report.pdf. With no backslash the start index is 0
        ' and the whole name is kept.
        strTrimRef = Mid(strTrimRef, lngStartIndex + 1, lngFileLength - lngStartIndex)

        'Save the file attachment data 
        Dim stmAttachment As System.IO.Stream = postedFile.InputStream
        stmAttachment.Read(bytAttachment, 0, attachLength)

        ' GET Sequence Number and increase current sequence number by one
        intSeqNum = 0
        strSQL = "SELECT MAX(ABS(SeqNum)) AS MaxSeqNum FROM tbl_RecordAuditAttach WHERE UpdateGUID = @UpdateGUID"

        ' Test if we have a sequence number for the group of attachments
        Dim objDataReader As SqlDataReader
        objDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@UpdateGUID", IIf(strUpdateGUID = "", DBNull.Value, strUpdateGUID)))
        If (objDataReader.Read AndAlso Not (IsDBNull(objDataReader("MaxSeqNum")))) Then
            intSeqNum = CInt(objDataReader("MaxSeqNum"))
        End If
        ' Increase sequence number by one
        intSeqNum = intSeqNum + 1
        objDataReader.Close()
        objDataReader = Nothing

        '===============================================================
        '**************Create Parameter Array by Index ***************
        '---------------------------------------------------------------
        'Array members correspond to parameters of Add method
        'Size the array for total parameters of Add method
        'Create new array of SQLParameters
        ReDim objSqlParamByKey(9)
        'Add parameters in order required by Add method
        'Instantiate the array element with a array entry
        objSqlParamByKey(0) = New SqlParameter("@ParentID", SqlDbType.Int, 4, "ParentID")
        objSqlParamByKey(0).Value = intRecordID
        objSqlParamByKey(1) = New SqlParameter("@ParentTypeID", SqlDbType.Int, 4, "ParentTypeID")
        objSqlParamByKey(1).Value = intRecordTypeID
        objSqlParamByKey(2) = New SqlParameter("@ActionCount", SqlDbType.Int, 4, "ActionCount")
        objSqlParamByKey(2).Value = intActionCount
        objSqlParamByKey(3) = New SqlParameter("@SeqNum", SqlDbType.Int, 4, "SeqNum")
        objSqlParamByKey(3).Value = intSeqNum
        objSqlParamByKey(4) = New SqlParameter("@Filename", SqlDbType.VarChar, 250, "Filename")
        objSqlParamByKey(4).Value = strTrimRef
        objSqlParamByKey(5) = New SqlParameter("@FileSize", SqlDbType.Int, 4, "FileSize")
        ' FileSize holds the posted length, and the attachments page reads a size of 0 as an
        ' external store reference rather than a stored file.
        objSqlParamByKey(5).Value = attachLength
        objSqlParamByKey(6) = New SqlParameter("@FileObject", SqlDbType.Image, Integer.MaxValue, "FileObject")
        objSqlParamByKey(6).Value = bytAttachment
        objSqlParamByKey(7) = New SqlParameter("@UpdateGUID", SqlDbType.UniqueIdentifier, 16, "UpdateGUID")
        If (strUpdateGUID = "") Then
            objSqlParamByKey(7).Value = DBNull.Value
        Else
            objSqlParamByKey(7).Value = New System.Guid(strUpdateGUID)
        End If
        objSqlParamByKey(8) = New SqlParameter("@SiteID", SqlDbType.Int, 4, "SiteID")
        objSqlParamByKey(8).Value = intSiteID
        objSqlParamByKey(9) = New SqlParameter("@SysReplication", SqlDbType.Int, 4, "SysReplication")
        objSqlParamByKey(9).Value = intReplicationFlag

        'Create the sql string
        'Columns to be updated
        strSqlFieldList = "(ParentID, ParentTypeID, ActionCount, SeqNum, Filename, FileSize, FileObject, UpdateGUID, SiteID, SysReplication)"
        'Values to be inserted
        strSqlValueList = "(@ParentID, @ParentTypeID, @ActionCount, @SeqNum, @Filename, @FileSize, @FileObject, @UpdateGUID, @SiteID, @SysReplication)"
        'Build the sql
        strSQL = "Insert Into tbl_RecordAuditAttach " & strSqlFieldList & " Values " & strSqlValueList

        'Execute the query
        intReturnValue = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL, objSqlParamByKey)

        objSystemTools = Nothing
    End Function

    Public Property UpdateGUID() As String
        Get
            Return strUpdateGUID
        End Get
        Set(ByVal Value As String)
            strUpdateGUID = Value
        End Set
    End Property

    Public ReadOnly Property RecordID() As String
        Get
            Return intRecordID.ToString
        End Get
    End Property

    Public ReadOnly Property RecordTypeID() As String
        Get
            Return intRecordTypeID.ToString
        End Get
    End Property

End Class
