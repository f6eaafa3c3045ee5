' Shows one mail record chosen by the numeric "mailid" query value and lists its attachments as
' download links. On the first request only, Page_Load needs both SecurityCheck.RunCheck and
' MailDetails.Get_Details to succeed, and otherwise transfers to denied.aspx. On success it marks
' an unread mail as read, fills the hidden body field and the address boxes, and builds the
' attachment area. GetActionCount finds the mail's audit row. BuildAttachmentLinks passes that
' row's ActionCount to GetAttachmentList and turns each returned file into a link to
' getattachment.aspx.
Imports Microsoft.ApplicationBlocks.Data

Public Class email_details
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents divDescription As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents divMessage As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hdnMessage As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Page_Load sets Region and ConnectionString on this object before it calls Get_Details, and
    ''' that order must be kept.
    ''' </summary>
    Public oMailDetails1 As New MailDetails
    Public oUtils1 As New utils1
    Private strSQL As String
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' These settings are read when the page object is created, so a non-numeric Region or SiteID
    ''' value makes CInt throw before Page_Load runs.
    ''' </summary>
    Private intRegionID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    Private intSiteID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("SiteID"))
    Private oSecurityCheck As New SecurityCheck

    Private hshSystemLabels As New Hashtable

    Protected WithEvents txtFrom As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBcc As System.Web.UI.WebControls.TextBox

    Protected WithEvents divAttachments As System.Web.UI.HtmlControls.HtmlGenericControl

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim boolAccessCheck As Boolean = False
        Dim intATCount As Integer
        Dim intMailID As Integer

        ' A postback runs none of this, so the controls keep only what view state restored.
        If Not Page.IsPostBack Then

            hshSystemLabels = Application("OHS_LABELS")

            ' IsNumeric also accepts values such as "12.7", which CInt then rounds to mail id 13.
            If IsNumeric(Request.QueryString("mailid")) Then

                intMailID = CInt(Request.QueryString("mailid"))

                oMailDetails1.Region = intRegionID
                oMailDetails1.ConnectionString = strConnect

                ' AndAlso makes Get_Details run only after RunCheck passes, and both must return
                ' True for the mail to be shown.
                If oSecurityCheck.RunCheck() AndAlso oMailDetails1.Get_Details(intMailID) Then

                    boolAccessCheck = True

                End If
            End If


            If boolAccessCheck Then

                'mark record as read
                If oMailDetails1.IsUnread = 1 Then
                    ' Only an IsUnread value of exactly 1 triggers the update, so reopening a read
                    ' mail does not call MarkAsRead again.
                    oMailDetails1.MarkAsRead(intMailID, intSiteID)
                End If

                ' For a plain-text body, each carriage return becomes "<br>", so "a" CR LF "b" is
                ' stored as "a<br>" followed by LF and "b". HTML bodies are kept unchanged.
                If Not oUtils1.HTMLCheck(oMailDetails1.Body) Then
                    hdnMessage.Value = Replace(oMailDetails1.Body, Chr(13), "<br>")
                Else
                    hdnMessage.Value = oMailDetails1.Body
                End If

                txtFrom.Text = oMailDetails1.MailFrom
                txtTo.Text = oMailDetails1.MailTo
                txtCc.Text = oMailDetails1.MailCc
                txtBcc.Text = oMailDetails1.MailBcc

                ' A result of 0 means there is no audit row or its ActionCount is null, so the
                ' attachment table is not queried.
                intATCount = GetActionCount(intMailID)

                If intATCount <> 0 Then
                    divAttachments.InnerHtml = BuildAttachmentLinks(intATCount)
                Else
                    divAttachments.InnerHtml = "No Attachments"
                End If

                ' For mailid=42 the title reads "Email Details [ Mail #42 ]".
                LiteralTitle.Text = "Email Details [ Mail #" & intMailID.ToString & " ]"

                lblCustLabel1.Text = "Mail ID"


                LiteralTitle.DataBind()

                Page.DataBind()

            Else
                ' Server.Transfer runs denied.aspx within this same request.
                Server.Transfer("denied.aspx")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads only the first tbl_RecordAudit row for this mail with ParentTypeID 0 and returns its
    ''' ActionCount, or 0 when there is no row or the value is null.
    ''' </summary>
    Public Function GetActionCount(ByVal intMailID As Integer) As Integer

        Dim intActionCount As Integer = 0
        Dim strSQL As String

        strSQL = "SELECT ActionCount FROM tbl_RecordAudit WHERE ParentID = " & intMailID.ToString & " AND ParentTypeID = 0"

        Dim rs As System.Data.SqlClient.SqlDataReader = Microsoft.ApplicationBlocks.Data.SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

        If rs.Read Then
            If Not IsDBNull(rs("ActionCount")) Then intActionCount = CInt(rs("ActionCount"))
        End If

        rs.Close()
        rs = Nothing

        Return intActionCount

    End Function

    ''' <summary>
    ''' Builds one anchor for each row whose SeqNum and Filename are both non-null, in the SeqNum
    ''' order GetAttachmentList returns. An argument of -1 skips the query, and an empty result
    ''' becomes "No Attachments".
    ''' </summary>
    Public Function BuildAttachmentLinks(ByVal intActionCount As Integer) As String

        Dim objReturnString As String = ""
        Dim intEventCount As Integer = 0
        Dim intLineCount As Integer = 0
        Dim intFileSize As Integer = 0
        Dim strFileSize As String = ""
        Dim intSiteID As Integer = 0
        Dim strSiteID As String = ""

        Dim i As Integer = 0


        Dim ds As New DataSet

        If intActionCount <> -1 Then

            ds.Clear()

            ds = GetAttachmentList(intActionCount)

            For i = 0 To ds.Tables(0).Rows.Count - 1


                If Not (IsDBNull(ds.Tables(0).Rows(i).Item("SeqNum"))) Then
                    intLineCount = CInt(ds.Tables(0).Rows(i).Item("SeqNum"))
                Else
                    ' A null SeqNum is marked as -1, so that row gets no link below.
                    intLineCount = -1
                End If

                If Not (IsDBNull(ds.Tables(0).Rows(i).Item("FileSize"))) Then
                    intFileSize = CInt(ds.Tables(0).Rows(i).Item("FileSize"))
                Else
                    intFileSize = 0
                End If
                strFileSize = ""
                ' Sizes up to 1024 are shown in bytes. Larger sizes are divided by 1024 and
                ' rounded by CInt to the nearest even on ties, so 1536 shows "(2 KB)" and 2560
                ' also shows "(2 KB)". A null size shows "(0 bytes)".
                If intFileSize <= 1024 Then
                    strFileSize = "(" & intFileSize.ToString & " bytes)"
                Else
                    strFileSize = "(" & CInt(intFileSize / 1024).ToString & " KB)"
                End If

                If Not (IsDBNull(ds.Tables(0).Rows(i).Item("SiteID"))) Then
                    intSiteID = CInt(ds.Tables(0).Rows(i).Item("SiteID"))
                    strSiteID = intSiteID.ToString
                Else
                    ' An empty siteid is not numeric, so getattachment.aspx falls back to its own
                    ' configured SiteID.
                    strSiteID = ""
                End If

                If intLineCount <> -1 Then
                    If Not (IsDBNull(ds.Tables(0).Rows(i).Item("Filename"))) Then
                        ' Only the file name comes from stored text and is HTML-encoded, while the
                        ' link parameters are all integers.
                        objReturnString &= "<a href='getattachment.aspx?siteid=" & strSiteID & "&actioncount=" & intActionCount.ToString & _
                                                "&seqnum=" & intLineCount.ToString & "' target='_blank'>" & _
                                                "<img src='images/attach1.gif' width='15' height='16' border='0' " & _
                                                "alt='Click to view attachment, right-click to save' hspace='2' vspace='0'>" & Server.HtmlEncode(CStr(ds.Tables(0).Rows(i).Item("Filename"))) & "&nbsp;" & _
                                                strFileSize & "</a>&nbsp;"

                        intEventCount += 1
                    End If
                End If

            Next
        End If

        ds = Nothing


        If objReturnString = "" Then
            objReturnString = "No Attachments"
        Else
            ' Every single quote in the built markup becomes a double quote, which turns
            ' href='...' into href="...".
            objReturnString = Replace(objReturnString, "'", """")
        End If

        Return objReturnString

    End Function

    ''' <summary>
    ''' Returns every attachment row for the action count, ordered by SeqNum, and the caller reads
    ''' only Tables(0).
    ''' </summary>
    Public Function GetAttachmentList(ByVal intActionCount As Integer) As DataSet

        Dim myDS As New DataSet
        Dim strSQL As String

        strSQL = "SELECT SeqNum, FileName, FileSize, SiteID FROM tbl_RecordAuditAttach WHERE ActionCount = " & intActionCount.ToString & " ORDER BY SeqNum"

        myDS = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        Return myDS

    End Function
End Class
