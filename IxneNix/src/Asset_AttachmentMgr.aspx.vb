' Stores one uploaded file as a new attachment row in tbl_CallAuditAttach. On a first request the
' page only reads callid and updateguid from the query string and data-binds. On a postback it
' reads them from form fields and loads the first posted file into memory. It numbers the file one
' past the highest SeqNum already stored for the same UpdateGUID and inserts it through an
' OleDbDataAdapter. The call ID and GUID are kept in public fields, also exposed as properties, so
' the page can bind them after either path.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Web.UI

Public Class Asset_AttachmentMgr
    Inherits System.Web.UI.Page
    Protected WithEvents txtFilename As System.Web.UI.HTMLControls.HTMLInputFile
    Public _strUpdateGUID As String
    Public _intCallID As Integer
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' SiteID is converted implicitly to Integer when the page object is created, so a non-numeric
    ''' setting makes construction fail.
    ''' </summary>
    Private intSiteID As Integer = System.Configuration.ConfigurationSettings.AppSettings("SiteID")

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
        If Not Me.Page.IsPostBack Then
            ' A missing or non-numeric callid leaves _intCallID at its default of 0 rather than
            ' raising.
            If IsNumeric(Request.QueryString("callid")) Then _intCallID = CInt(Request.QueryString("callid"))
            _strUpdateGUID = Request.QueryString("updateguid")
            Page.DataBind()
        Else
            ' On postback the same values arrive as form fields, so the posted form must carry
            ' callid and updateguid for the new row to be linked to them.
            If IsNumeric(Request.Form("callid")) Then _intCallID = CInt(Request.Form("callid"))
            _strUpdateGUID = Request.Form("updateguid")

            ' Get the HttpFileCollection
            Dim hfc As System.Web.HttpFileCollection
            hfc = Request.Files
            ' Only the first posted file is stored, and indexing raises if no file was posted,
            ' before any database work starts.
            Dim hpf As System.Web.HttpPostedFile = hfc(0)
            Dim intFileLen As Integer = hpf.ContentLength
            ' A VB array bound of length minus one gives exactly length bytes, so a 500-byte
            ' upload gets a 500-byte buffer and an empty file gets an empty array.
            Dim arrFileObject(intFileLen - 1) As [Byte]

            ' Get File Content
            Dim strFilename As String = hpf.FileName
            Dim intLen As Integer
            intLen = Len(strFilename)
            Dim intLoca As Integer
            ' Strips any client-side path, since InStrRev gives the last backslash position or 0.
            ' For "C:\docs\a.pdf" (length 13, last backslash at 8) Mid(name, 9, 5) keeps "a.pdf",
            ' and a name with no backslash is kept whole.
            intLoca = InStrRev(strFilename, "\")
            strFilename = Mid(strFilename, intLoca + 1, intLen - intLoca)
            Dim FileObject As IO.Stream
            FileObject = hpf.InputStream
            ' Copies the upload into the buffer with a single Read call.
            FileObject.Read(arrFileObject, 0, intFileLen)

            Dim objConnect As New System.Data.OleDb.OleDbConnection
            Dim objDataAdapter As New System.Data.OleDb.OleDbDataAdapter
            Dim objInsert As New System.Data.OleDb.OleDbCommand
            Dim objSelect As New System.Data.OleDb.OleDbCommand
            Dim objDataSet As New System.Data.DataSet
            Dim objCommand As OleDbCommand
            Dim objDataReader As OleDbDataReader
            Dim intRowsAffected As Integer
            Dim intSeqNum As Integer
            Dim intSysReplication As Integer
            Dim objDataColumn As DataColumn
            Dim strSQL As String

            objConnect.ConnectionString = strConnect
            Try
            objConnect.Open()

            intSeqNum = 0
            ' The next sequence number within this UpdateGUID is MAX(SeqNum) plus one, so stored
            ' numbers 1 and 2 give 3, and no rows (MAX returns NULL) give 1.
            strSQL = "SELECT MAX(SeqNum) AS MaxSeqNum FROM tbl_CallAuditAttach WHERE UpdateGUID = ?"
            objCommand = New OleDbCommand(strSQL, objConnect)
            ' A null GUID is sent as an empty string so the parameter always carries a value.
            objCommand.Parameters.AddWithValue("?", If(_strUpdateGUID, ""))
            objDataReader = objCommand.ExecuteReader
            If objDataReader.Read AndAlso Not IsDBNull(objDataReader("MaxSeqNum")) Then
                intSeqNum = CInt(objDataReader("MaxSeqNum"))
            End If
            intSeqNum = intSeqNum + 1
            ' The reader is closed and cleared before the adapter reuses the same connection, and
            ' clearing it lets the Finally check skip it.
            objDataReader.Close()
            objDataReader = Nothing

            ' Two raised to the SiteID, so SiteID 3 stores 8. The Double result of ^ is converted
            ' implicitly to Integer.
            intSysReplication = 2 ^ intSiteID

            objDataAdapter.InsertCommand = objInsert
            objDataAdapter.SelectCommand = objSelect

            objDataAdapter.TableMappings.AddRange(New DataTableMapping() {New DataTableMapping("Table", "tbl_CallAuditAttach", New DataColumnMapping() {New DataColumnMapping("CallID", "CallID"), New DataColumnMapping("ActionCount", "ActionCount"), New DataColumnMapping("SeqNum", "SeqNum"), New DataColumnMapping("FileName", "FileName"), New DataColumnMapping("FileSize", "FileSize"), New DataColumnMapping("FileObject", "FileObject"), New DataColumnMapping("UpdateGUID", "UpdateGUID"), New DataColumnMapping("SiteID", "SiteID"), New DataColumnMapping("SysReplication", "SysReplication")})})

            ' Set the Select command to get everything from the table
            objSelect.CommandText = "SELECT CallID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication FROM tbl_CallAuditAttach WHERE CallID = -1"
            ' This select exists so that Fill builds a table named "test" with the nine columns.
            ' The WHERE CallID = -1 filter limits which stored rows come back with it.
            objSelect.Connection = objConnect

            ' Set up the Insert command
            objInsert.CommandText = "INSERT INTO tbl_CallAuditAttach (CallID, ActionCount, SeqNum, FileName, FileSize, FileObject, UpdateGUID, SiteID, SysReplication) " & "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)"
            ' Positional ? parameters bind in the order they are added, each taking its value from
            ' the named source column of the row being inserted, so this order must match the
            ' INSERT column list.
            objInsert.Connection = objConnect

            ' Add Parameters to the Insert command
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.Integer, 4, "CallID"))
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.Integer, 4, "ActionCount"))
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.Integer, 4, "SeqNum"))
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.VarChar, 250, "FileName"))
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.Integer, 4, "FileSize"))
            ' FileObject is declared with the largest size so the whole byte array is sent.
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.VarBinary, Integer.MaxValue, "FileObject"))
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.VarChar, 100, "UpdateGUID"))
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.Integer, 4, "SiteID"))
            objInsert.Parameters.Add(New OleDbParameter("?", OleDbType.Integer, 4, "SysReplication"))

            ' Before Filling the Dataset clear it
            objDataSet.DataSetName = "myDataSet"
            objDataSet.Clear()

            ' Fill the records from the objects
            objDataAdapter.Fill(objDataSet, "test")

            ' Create a dataview based on the dataset
            Dim objDataView As DataView
            Dim objDataTable As DataTable
            objDataView = New DataView(objDataSet.Tables("test"))

            ' Use a DataTable to store the created temp results
            objDataTable = New DataTable("test")
            ' A separate table with the same column names is used only to create and fill the new
            ' row.
            objDataColumn = objDataTable.Columns.Add("CallID", System.Type.GetType("System.Int32"))
            objDataColumn = objDataTable.Columns.Add("ActionCount", System.Type.GetType("System.Int32"))
            objDataColumn = objDataTable.Columns.Add("SeqNum", System.Type.GetType("System.Int32"))
            objDataColumn = objDataTable.Columns.Add("FileName", System.Type.GetType("System.String"))
            objDataColumn = objDataTable.Columns.Add("FileSize", System.Type.GetType("System.Int32"))
            objDataColumn = objDataTable.Columns.Add("FileObject", System.Type.GetType("System.Array"))
            objDataColumn = objDataTable.Columns.Add("UpdateGUID", System.Type.GetType("System.String"))
            objDataColumn = objDataTable.Columns.Add("SiteID", System.Type.GetType("System.Int32"))
            objDataColumn = objDataTable.Columns.Add("SysReplication", System.Type.GetType("System.Int32"))

            Dim _objDataRow As DataRow
            _objDataRow = objDataTable.NewRow()
            _objDataRow("CallID") = _intCallID
            _objDataRow("ActionCount") = 0
            _objDataRow("SeqNum") = intSeqNum
            _objDataRow("FileName") = strFilename
            _objDataRow("FileSize") = intFileLen
            _objDataRow("FileObject") = arrFileObject
            _objDataRow("UpdateGUID") = _strUpdateGUID
            _objDataRow("SiteID") = intSiteID
            _objDataRow("SysReplication") = intSysReplication
            objDataTable.Rows.Add(_objDataRow)
            ' Adding the row to objDataTable marks it Added, and ImportRow copies it into the
            ' filled table keeping that state. That state is what makes Update run the
            ' InsertCommand for it.
            objDataSet.Tables("test").ImportRow(_objDataRow)

            ' Update sends one INSERT for each Added row in "test", and intRowsAffected receives
            ' the count.
            intRowsAffected = objDataAdapter.Update(objDataSet, "test")
            Finally
                ' Runs whether or not the insert succeeded. An exception still propagates after
                ' the connection closes, so the DataBind below is then skipped.
                If objDataReader IsNot Nothing Then objDataReader.Close()
                objConnect.Close()
            End Try

            Page.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Exposes the field that Page_Load fills, whichever path ran.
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
