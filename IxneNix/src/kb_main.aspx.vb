Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Configuration
'''<summary>
'''kb_main Class
'''</summary>
Public Class kb_main
    Inherits System.Web.UI.Page

    '''<summary>
    '''ltPageTitle control
    '''</summary>
    Protected WithEvents ltPageTitle As System.Web.UI.WebControls.Literal

    '''<summary>
    '''txtKeyWords control
    '''</summary>
    Protected WithEvents txtKeyWords As System.Web.UI.WebControls.TextBox

    '''<summary>
    '''lstUsing control
    '''</summary>
    Protected WithEvents lstUsing As System.Web.UI.HtmlControls.HtmlSelect

    '''<summary>
    '''cboxCat1 control
    '''</summary>
    Protected WithEvents cboxCat1 As System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxCat2 control
    '''</summary>
    Protected WithEvents cboxCat2 As System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxCat3 control
    '''</summary>
    Protected WithEvents cboxCat3 As System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxCat4 control
    '''</summary>
    Protected WithEvents cboxCat4 As System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxCat5 control
    '''</summary>
    Protected WithEvents cboxCat5 As System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxCat6 control
    '''</summary>
    Protected WithEvents cboxCat6 As System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''txtCategoryID1 control
    '''</summary>
    Protected WithEvents txtCategoryID1 As System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCategoryID2 control
    '''</summary>
    Protected WithEvents txtCategoryID2 As System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCategoryID3 control
    '''</summary>
    Protected WithEvents txtCategoryID3 As System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCategoryID4 control
    '''</summary>
    Protected WithEvents txtCategoryID4 As System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCategoryID5 control
    '''</summary>
    Protected WithEvents txtCategoryID5 As System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''txtCategoryID6 control
    '''</summary>
    Protected WithEvents txtCategoryID6 As System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''lblCatTitle1 control
    '''</summary>
    Protected WithEvents lblCatTitle1 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatTitle2 control
    '''</summary>
    Protected WithEvents lblCatTitle2 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatTitle3 control
    '''</summary>
    Protected WithEvents lblCatTitle3 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatTitle4 control
    '''</summary>
    Protected WithEvents lblCatTitle4 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatTitle5 control
    '''</summary>
    Protected WithEvents lblCatTitle5 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatTitle6 control
    '''</summary>
    Protected WithEvents lblCatTitle6 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatDesc1 control
    '''</summary>
    Protected WithEvents lblCatDesc1 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatDesc2 control
    '''</summary>
    Protected WithEvents lblCatDesc2 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatDesc3 control
    '''</summary>
    Protected WithEvents lblCatDesc3 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatDesc4 control
    '''</summary>
    Protected WithEvents lblCatDesc4 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatDesc5 control
    '''</summary>
    Protected WithEvents lblCatDesc5 As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCatDesc6 control
    '''</summary>
    Protected WithEvents lblCatDesc6 As System.Web.UI.WebControls.Label

    '''<summary>
    '''ltKBMode control
    '''</summary>
    Protected WithEvents ltKBMode As System.Web.UI.WebControls.Literal

    '''<summary>
    '''btnCancel control
    '''</summary>
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton

    Dim strSQL As String
    ''' <summary>
    ''' Read from the DSN app setting each time the page object is created.
    ''' </summary>
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Declared with upper bounds, so this is 7 by 4; row 0 and column 0 stay unused. Rows 1 to
    ''' 6 are category slots; column 1 holds the ID, 2 the title, 3 the description.
    ''' </summary>
    Dim strCategoryData(6, 3) As String

    '/// Page Events...
    '//////////////////////////////////////////////////////////////////////////////////////
    '/ These are the primary drivers for the page being displayed...
    '//////////////////////////////////////////////////////////////////////////////////////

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
    ''' Sets the title, and on the first request fills the six category slots and hides the ones
    ''' with no data.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ltPageTitle.Text = "Knowledge Base"

        ' Categories are loaded only on the first request, not on postbacks.
        If Me.Page.IsPostBack = False Then
            ' Only a numeric kbmode is echoed into the page; any other value leaves ltKBMode
            ' as it is in the markup.
            If IsNumeric(Request.QueryString("kbmode")) Then
                ltKBMode.Text = Request.QueryString("kbmode")
            End If

            ' Must run before the slot checks below, which read strCategoryData.
            Call Set_Categories()
            ' A slot shows only when it has both an ID and a title; an empty description is
            ' allowed. Slots never filled are Nothing, which VB compares equal to "", so they
            ' are hidden as well.
            If strCategoryData(1, 1) <> "" And strCategoryData(1, 2) <> "" Then
                lblCatTitle1.Text = strCategoryData(1, 2)
                lblCatDesc1.Text = strCategoryData(1, 3)
                txtCategoryID1.Value = strCategoryData(1, 1)
            Else
                cboxCat1.Visible = False
            End If

            If strCategoryData(2, 1) <> "" And strCategoryData(2, 2) <> "" Then
                lblCatTitle2.Text = strCategoryData(2, 2)
                lblCatDesc2.Text = strCategoryData(2, 3)
                txtCategoryID2.Value = strCategoryData(2, 1)
            Else
                cboxCat2.Visible = False
            End If

            If strCategoryData(3, 1) <> "" And strCategoryData(3, 2) <> "" Then
                lblCatTitle3.Text = strCategoryData(3, 2)
                lblCatDesc3.Text = strCategoryData(3, 3)
                txtCategoryID3.Value = strCategoryData(3, 1)
            Else
                cboxCat3.Visible = False
            End If

            If strCategoryData(4, 1) <> "" And strCategoryData(4, 2) <> "" Then
                lblCatTitle4.Text = strCategoryData(4, 2)
                lblCatDesc4.Text = strCategoryData(4, 3)
                txtCategoryID4.Value = strCategoryData(4, 1)
            Else
                cboxCat4.Visible = False
            End If

            If strCategoryData(5, 1) <> "" And strCategoryData(5, 2) <> "" Then
                lblCatTitle5.Text = strCategoryData(5, 2)
                lblCatDesc5.Text = strCategoryData(5, 3)
                txtCategoryID5.Value = strCategoryData(5, 1)
            Else
                cboxCat5.Visible = False
            End If

            If strCategoryData(6, 1) <> "" And strCategoryData(6, 2) <> "" Then
                lblCatTitle6.Text = strCategoryData(6, 2)
                lblCatDesc6.Text = strCategoryData(6, 3)
                txtCategoryID6.Value = strCategoryData(6, 1)
            Else
                cboxCat6.Visible = False
            End If

            ' The handler's return value decides whether the keypress goes through to the
            ' keyword box.
            txtKeyWords.Attributes.Add("onkeypress", "return Check_Key();")

            ' Binding runs last so that any binding expressions in the markup see the category
            ' values set above.
            Me.Page.DataBind()
        End If
    End Sub

    '/// Functional Procedures...
    '//////////////////////////////////////////////////////////////////////////////////////
    '/ Custom Procedures are placed here (varied in nature)...
    '//////////////////////////////////////////////////////////////////////////////////////
    '///----------------------
    '///  Sets Category Data
    '///----------------------
    Public Function Set_Categories()
        ' The ordering decides which six categories fill the slots, and in which order they
        ' appear on the page.
        Dim strActionSQL As String = "SELECT CategoryID, " & _
                                     "CategoryTitle, " & _
                                     "CategoryDesc " & _
                                     "FROM tbl_kbcategory " & _
                                     "WHERE KBID = 1 " & _
                                     "ORDER BY CategoryID"
        Dim dbReader As SqlDataReader
        Dim i As Integer

        strSQL = "SELECT CallID From tbl_Counters Where RecID=1"

        dbReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strActionSQL)
        ' The counter starts at 0 and is raised before each use, so the first row lands in
        ' slot 1.
        i = 0
        Do While dbReader.Read()
            i = i + 1
            ' Keeps at most six categories to match the six checkboxes; further rows are still
            ' read but dropped.
            If i < 7 Then
                ' Nulls become "" so that the checks in Page_Load hide slots with no ID or
                ' title.
                If Not IsDBNull(dbReader("CategoryID")) Then
                    ' The ID is stored as text and ends up in a hidden field, so the browser
                    ' posts it back with the form.
                    strCategoryData(i, 1) = dbReader("CategoryID")
                Else
                    strCategoryData(i, 1) = ""
                End If

                If Not IsDBNull(dbReader("CategoryTitle")) Then
                    strCategoryData(i, 2) = dbReader("CategoryTitle")
                Else
                    strCategoryData(i, 2) = ""
                End If

                If Not IsDBNull(dbReader("CategoryDesc")) Then
                    strCategoryData(i, 3) = dbReader("CategoryDesc")
                Else
                    strCategoryData(i, 3) = ""
                End If
            End If
        Loop
        ' Closed after the loop has read every row, including any rows beyond the sixth.
        dbReader.Close()
        dbReader = Nothing
    End Function
End Class
