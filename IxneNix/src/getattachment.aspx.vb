' Sends one stored attachment to the browser, selected by the siteid, actioncount and seqnum query
' values that the email details page puts in its links. Page_Load requires SecurityCheck.RunCheck,
' then uses GetRecord to find the parent record of the action count. It allows parent type 0
' outright, and types 1 and 2 only when CheckHazard or CheckIncident returns a positive value for
' the user. Load_FileTypes must fill hshFileTypes before SetContentType looks up the MIME type by
' upper-cased extension. The bytes are written only when the requested site equals the configured
' one.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports Microsoft.VisualBasic

Public Class getattachment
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

    Private strSQL As String
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' This configured site is the default when siteid is missing, and it is the only site whose
    ''' attachments this page writes out.
    ''' </summary>
    Private intSiteID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("SiteID"))
    ''' <summary>
    ''' Maps an upper-cased extension to a MIME type and is filled anew on each request.
    ''' </summary>
    Private hshFileTypes As New Hashtable
    Private oSecurityCheck As New SecurityCheck
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim lngUserID As Integer
        Dim intActionCount As Integer
        Dim intSiteID_Local As Integer
        Dim strContentType As String = ""
        Dim strFileName As String = ""
        Dim intFileSize As Integer = 0
        Dim objFileObject As Object
        Dim intRecordID, intRecordTypeID, intSeqNum As Integer
        Dim boolProceed As Boolean = False

        If oSecurityCheck.RunCheck() Then
            lngUserID = oSecurityCheck.UserID
        Else
            Server.Transfer("denied.aspx")
        End If


        If Not Page.IsPostBack Then

            ' A missing or empty siteid falls back to the configured site.
            If IsNumeric(Request.QueryString("siteid")) Then
                intSiteID_Local = CInt(Request.QueryString("siteid"))
            Else
                intSiteID_Local = intSiteID
            End If

            If IsNumeric(Request.QueryString("actioncount")) Then
                intActionCount = CInt(Request.QueryString("actioncount"))
            Else
                intActionCount = 0
            End If

            If IsNumeric(Request.QueryString("seqnum")) Then
                intSeqNum = CInt(Request.QueryString("seqnum"))
            Else
                intSeqNum = 0
            End If

            ' A missing action count or sequence number defaults to zero, which skips all work and
            ' leaves an empty response.
            If (intActionCount <> 0) And (intSeqNum <> 0) And (intSiteID <> 0) Then

                ' Hashtable.Add throws if two FileExtension values differ only in case, such as
                ' "pdf" and "PDF".
                Load_FileTypes()

                '	RS to see what FLRA/Hazard associated with the Action Count
                GetRecord(intActionCount, intRecordID, intRecordTypeID)


                ' GetRecord leaves 0 and -99 when no audit row exists, so boolProceed stays False
                ' and the user is sent to denied.aspx.
                If (intRecordID <> 0) And (intRecordTypeID <> -99) Then
                    boolProceed = True

                    Select Case intRecordTypeID
                        ' Type 0 is the parent type the email details page uses for mail, and it
                        ' needs no further check.
                        Case 0

                        Case 1
                            If oSecurityCheck.CheckHazard(intRecordID, lngUserID) > 0 Then

                            Else
                                boolProceed = False
                            End If

                        Case 2
                            If oSecurityCheck.CheckIncident(intRecordID, lngUserID) > 0 Then

                            Else
                                boolProceed = False
                            End If

                        Case Else
                            boolProceed = False

                    End Select

                End If

                If boolProceed Then

                    ' When the sites differ, nothing is written and no denial is sent either.
                    If intSiteID_Local = intSiteID Then

                        strSQL = "Select FileName, FileSize, FileObject From tbl_RecordAuditAttach " & _
                                    "Where ActionCount=" & intActionCount.ToString & " AND SeqNum=" & intSeqNum.ToString

                        Dim rs As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

                        If rs.Read Then

                            If Not IsDBNull(rs("FileName")) Then strFileName = rs("FileName")
                            If Not IsDBNull(rs("FileSize")) Then intFileSize = rs("FileSize")
                            If Not IsDBNull(rs("FileObject")) Then objFileObject = rs("FileObject")

                            ' For "report.pdf" the lookup key is "PDF", and an unknown extension
                            ' yields an empty content type.
                            strContentType = SetContentType(strFileName)

                            Response.Clear()
                            Response.ContentType = strContentType
                            Response.AddHeader("Content-Disposition", "filename=" + strFileName)

                            Response.BinaryWrite(CType(objFileObject, Byte()))

                            rs.Close()
                            ' Response.End stops processing here, which is why the reader is
                            ' closed just before it.
                            Response.End()

                        End If

                        rs.Close()
                        rs = Nothing
                    End If
                Else
                    Server.Transfer("denied.aspx")
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' The extension is the text after the last dot, or the last three characters when there is no
    ''' dot, so "readme" gives "dme". A dotless name shorter than three characters gives Mid a start
    ''' below 1, and Mid throws.
    ''' </summary>
    Public Function SetContentType(ByVal strFileName As String) As String

        Dim strExtension As String = ""
        Dim strMimeType As String = ""

        'Get the extension in the file name
        If Len(strFileName) <> 0 Then
            If InStrRev(strFileName, ".") > 0 Then
                strExtension = Mid(strFileName, InStrRev(strFileName, ".") + 1)
            Else
                strExtension = Mid(strFileName, Len(strFileName) - 2, 3)
            End If

            If hshFileTypes.ContainsKey(UCase(strExtension)) Then
                strMimeType = hshFileTypes(UCase(strExtension))
            End If

        End If

        Return strMimeType
    End Function

    ''' <summary>
    ''' Returns through the ByRef arguments from the first matching audit row. It resets them to 0
    ''' and -99 first so that "no row" can be recognised.
    ''' </summary>
    Public Sub GetRecord(ByVal intActionCount As Integer, ByRef intRecordID As Integer, ByRef intRecordTypeID As Integer)

        intRecordID = 0
        intRecordTypeID = -99

        'RS to see what FLRA/Hazard associated with the Action Count
        strSQL = "SELECT ParentID, ParentTypeID FROM tbl_RecordAudit WHERE ActionCount = " & intActionCount.ToString
        Dim rs As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If rs.Read Then
            If Not IsDBNull(rs("ParentID")) Then intRecordID = rs("ParentID")
            If Not IsDBNull(rs("ParentTypeID")) Then intRecordTypeID = rs("ParentTypeID")
        End If

        rs.Close()
        rs = Nothing

    End Sub

    ''' <summary>
    ''' Adds only rows where both columns are non-null, keyed by the upper-cased extension.
    ''' </summary>
    Public Function Load_FileTypes()

        strSQL = "SELECT FileExtension, MimeType FROM tbl_FileTypes"

        Dim rs As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        While rs.Read
            If Not IsDBNull(rs("FileExtension")) AndAlso Not IsDBNull(rs("MimeType")) Then
                hshFileTypes.Add(UCase(rs("FileExtension")), rs("MimeType"))
            End If
        End While

        rs.Close()
        rs = Nothing

    End Function

End Class
