' Runs an administrator-only page that creates or edits one knowledge base article. On a first
' request it checks the security token, loads the article named by the articleid query value and
' fills the text boxes, section headings and list boxes from it and from lookup tables. The
' article ID goes into the hidden txtArticleID field so it survives the round trip. On postback it
' copies the form values back into a KnowledgeBase object, calls SetKnowledgeBaseArticle, and then
' closes the browser window.
#Region "Namespaces"
Imports System
Imports system.web
Imports System.Web.UI.WebControls
Imports system.data.sqlclient
Imports Microsoft.ApplicationBlocks.data
#End Region

''' <summary>
''' Each request builds a new instance, so every field below is created or read again from
''' configuration each time.
''' </summary>
Public Class manage_article
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shared SQL text, reused by Set_Category and Set_Owners; Set_SectionHeadings declares its own
    ''' local variable of the same name instead.
    ''' </summary>
    Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' AppSettings returns a string that is converted to Integer implicitly, so a missing or
    ''' non-numeric value makes the page fail as soon as it is constructed.
    ''' </summary>
    Dim intSiteID As Integer = System.Configuration.ConfigurationSettings.AppSettings("SiteID")
    Dim intRegionID As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim strKBArticlePrefix As String = System.Configuration.ConfigurationSettings.AppSettings("KBArticlePrefix")
    Dim oKnowledgeBase As New KnowledgeBase
    Dim oDateFormat As New DateFormat
    ''' <summary>
    ''' This empty table is replaced in Page_Load by whatever the application state holds under
    ''' OHS_LABELS.
    ''' </summary>
    Dim hshSystemLabels As New Hashtable
    Dim oSecurityCheck As New SecurityCheck
    Dim oSystemTools As New SystemTools


    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    'BEGIN MODAL BUTTONS
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    'INCIDENT MODIFIERS
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstCategory As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents hdnMemlist As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtLastUpdated As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDateEntered As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAppliesTo1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAppliesTo2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAppliesTo3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAppliesTo4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAppliesTo5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtArticleID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lstAvailable As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lstCurrent As System.Web.UI.HtmlControls.HtmlSelect

    Protected WithEvents txtSection1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSection2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSection3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSection4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSection5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSection6 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSection7 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSection1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSection2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSection3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSection4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSection5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSection6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSection7 As System.Web.UI.WebControls.Label

    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label
    Protected WithEvents lstOwner As System.Web.UI.HtmlControls.HtmlSelect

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
    ''' Checks security first. A first request then loads the article into the form. A postback
    ''' saves the form back and closes the window. The hidden txtArticleID field links the two
    ''' requests.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim blnAdmin As Boolean = False

        'MAKE SURE THIS IS THERE
        hshSystemLabels = Application("OHS_LABELS")

        ' SystemTools needs the connection string before Set_AvailableRecordTypes and
        ' Set_CurrentRecordTypes call Set_HTMLListBox.
        oSystemTools.ConnectionString = strConnect
        'BEGIN SECURITY CHECK
        'LOOK FOR AN APPROVED TOKEN - IF OK CONTINUE
        If oSecurityCheck.RunCheck Then
            'PERMISSION GRANTED - BUT CHECK SUPER ADMIN ONLY
            If oSecurityCheck.IsAdministrator Then
                ' Only administrators may continue; a valid token alone still ends at the redirect
                ' below.
                blnAdmin = True
            End If

        Else
            'SORRY NO TOKEN
            Response.Redirect("../../denied.aspx")
        End If
        'END SECURITY CHECK

        'IF NO PERMISSIONS SEND TO DENIED
        If Not blnAdmin Then
            ' Catches the case where the token passed but the user is not an administrator.
            Response.Redirect("../../denied.aspx")
        End If

        ' Stays 0 when the query value is missing, non-numeric or names an article that
        ' GetKnowledgeBaseArticle could not load.
        Dim intArticleID As Integer = 0
        LiteralTitle.Text = "Manage Article"
        oDateFormat.Region = intRegionID
        ' Controls are only filled on the first request; on postback their posted values are read
        ' instead.
        If Not Page.IsPostBack Then
            'BUILD SECTION HEADINGS
            Call Set_SectionHeadings()
            'look for article
            If IsNumeric(Request.QueryString("articleid")) Then
                intArticleID = Request.QueryString("articleid")
                oKnowledgeBase.ArticleID = intArticleID
                ' On a failed load the ID is reset to 0. The form is still filled from whatever
                ' the KnowledgeBase object holds.
                If Not oKnowledgeBase.GetKnowledgeBaseArticle Then
                    intArticleID = 0
                End If
            End If

            txtTitle.Text = oKnowledgeBase.ArticleTitle
            txtAppliesTo1.Text = oKnowledgeBase.ArticleGroup1
            txtAppliesTo2.Text = oKnowledgeBase.ArticleGroup2
            txtAppliesTo3.Text = oKnowledgeBase.ArticleGroup3
            txtAppliesTo4.Text = oKnowledgeBase.ArticleGroup4
            txtAppliesTo5.Text = oKnowledgeBase.ArticleGroup5

            ' The formatted date is compared as text with 01/01/0001; only on that exact string
            ' does the field show today's date instead.
            If Not oDateFormat.DisplayShortFormat(oKnowledgeBase.ArticleDate) = "01/01/0001" Then
                txtDateEntered.Text = oDateFormat.DisplayShortFormat(oKnowledgeBase.ArticleDate)
            Else
                txtDateEntered.Text = oDateFormat.DisplayShortFormat(Now())
            End If
            If Not oDateFormat.DisplayShortFormat(oKnowledgeBase.ArticleUpDate) = "01/01/0001" Then
                txtLastUpdated.Text = oDateFormat.DisplayShortFormat(oKnowledgeBase.ArticleUpDate)
            Else
                txtLastUpdated.Text = oDateFormat.DisplayShortFormat(Now())
            End If

            ' The date boxes are display-only, and the postback branch never reads them back.
            txtDateEntered.Enabled = False
            txtLastUpdated.Enabled = False

            txtSection1.Text = oKnowledgeBase.Section1
            txtSection2.Text = oKnowledgeBase.Section2
            txtSection3.Text = oKnowledgeBase.Section3
            txtSection4.Text = oKnowledgeBase.Section4
            txtSection5.Text = oKnowledgeBase.Section5
            txtSection6.Text = oKnowledgeBase.Section6
            txtSection7.Text = oKnowledgeBase.Section7


            ' The owner and category lists are built with the loaded IDs so the article's current
            ' choices come up selected.
            Call Set_Owners(oKnowledgeBase.RecordTypeID)
            Call Set_Category(oKnowledgeBase.CategoryID)

            ' For example, ?articleid=42 with a successful load stores "42" here, while a failed
            ' load stores "0"; this value is the one the postback sends as ArticleID.
            txtArticleID.Value = intArticleID.ToString
            lblCustLabel1.Text = "Record Types"
            lblCustLabel2.Text = "Record Types"
            lblCustLabel3.Text = "Owner"

            ' The available list shows every record type with an ID above 0, while the current
            ' list shows only the record type joined to this article's row.
            Call Set_AvailableRecordTypes()
            Call Set_CurrentRecordTypes(intArticleID)

        Else

            ' Always true at this point, because non-administrators were redirected earlier in
            ' this method.
            If blnAdmin Then
                ' Nothing is saved unless the hidden ID survived the round trip as a number; 0 is
                ' numeric and is passed on.
                If IsNumeric(txtArticleID.Value) Then
                    oKnowledgeBase.ArticleID = txtArticleID.Value
                    oKnowledgeBase.ArticlePrefix = strKBArticlePrefix
                    oKnowledgeBase.ArticleTitle = txtTitle.Text
                    oKnowledgeBase.ArticleGroup1 = txtAppliesTo1.Text
                    oKnowledgeBase.ArticleGroup2 = txtAppliesTo2.Text
                    oKnowledgeBase.ArticleGroup3 = txtAppliesTo3.Text
                    oKnowledgeBase.ArticleGroup4 = txtAppliesTo4.Text
                    oKnowledgeBase.ArticleGroup5 = txtAppliesTo5.Text
                    'articleinfo
                    oKnowledgeBase.RecordTypeID = lstOwner.Value
                    ' Values are posted as strings and converted implicitly. An untouched owner
                    ' list posts its placeholder "-1", and an untouched category list posts "0".
                    oKnowledgeBase.CategoryID = lstCategory.Value
                    '7 sections
                    oKnowledgeBase.Section1 = txtSection1.Text
                    oKnowledgeBase.Section2 = txtSection2.Text
                    oKnowledgeBase.Section3 = txtSection3.Text
                    oKnowledgeBase.Section4 = txtSection4.Text
                    oKnowledgeBase.Section5 = txtSection5.Text
                    oKnowledgeBase.Section6 = txtSection6.Text
                    oKnowledgeBase.Section7 = txtSection7.Text
                    'set
                    oKnowledgeBase.SetKnowledgeBaseArticle()
                End If

            End If
            'close method 2
            Dim oClientUtils As New ClientUtils
            ' Runs on every postback, whether or not anything was saved.
            oClientUtils.CloseThisWindow(Me)

        End If

    End Sub

    ''' <summary>
    ''' Reads one heading row and fills the seven section labels. A NULL column shows "Not Set", and
    ''' so does every label when no row is found.
    ''' </summary>
    Public Function Set_SectionHeadings()

        Dim strSQL As String
        Dim objData As SqlDataReader

        ' Fixed to KBID 1 and SectionID 1, so every article shares the same seven headings.
        strSQL = "SELECT Section1, Section2, Section3, Section4, Section5, Section6, Section7 FROM tbl_kbsections WHERE KBID = 1 AND SectionID = 1"
        objData = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        ' Only the first row is read; any further rows are ignored.
        If objData.Read Then
            If Not IsDBNull(objData("Section1")) Then
                lblSection1.Text = objData("Section1")
            Else
                lblSection1.Text = "Not Set"
            End If

            If Not IsDBNull(objData("Section2")) Then
                lblSection2.Text = objData("Section2")
            Else
                lblSection2.Text = "Not Set"
            End If

            If Not IsDBNull(objData("Section3")) Then
                lblSection3.Text = objData("Section3")
            Else
                lblSection3.Text = "Not Set"
            End If

            If Not IsDBNull(objData("Section4")) Then
                lblSection4.Text = objData("Section4")
            Else
                lblSection4.Text = "Not Set"
            End If

            If Not IsDBNull(objData("Section5")) Then
                lblSection5.Text = objData("Section5")
            Else
                lblSection5.Text = "Not Set"
            End If

            If Not IsDBNull(objData("Section6")) Then
                lblSection6.Text = objData("Section6")
            Else
                lblSection6.Text = "Not Set"
            End If

            If Not IsDBNull(objData("Section7")) Then
                lblSection7.Text = objData("Section7")
            Else
                lblSection7.Text = "Not Set"
            End If

        Else
            ' With no heading row, all seven labels fall back to the same placeholder text.
            lblSection1.Text = "Not Set"
            lblSection2.Text = "Not Set"
            lblSection3.Text = "Not Set"
            lblSection4.Text = "Not Set"
            lblSection5.Text = "Not Set"
            lblSection6.Text = "Not Set"
            lblSection7.Text = "Not Set"
        End If
        ' The reader is closed on the normal path; an exception above would skip this line.
        objData.Close()
        objData = Nothing

    End Function

    ''' <summary>
    ''' Binds all categories for KBID 1, sorted by title, puts a "{ Select Below }" item with value
    ''' "0" first, and then selects the item matching intListValue when there is one.
    ''' </summary>
    Public Function Set_Category(ByVal intListValue As Integer)

        strSQL = "SELECT CategoryID, CategoryTitle From tbl_kbcategory WHERE KBID = 1 ORDER BY CategoryTitle"

        Dim intLCV As Integer
        Dim objData As DataSet

        objData = New DataSet

        objData = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        lstCategory.DataSource = objData.Tables(0).DefaultView
        lstCategory.DataValueField = "CategoryID"
        lstCategory.DataTextField = "CategoryTitle"
        lstCategory.DataBind()
        ' The placeholder is inserted after DataBind, so it sits at index 0 and every data item
        ' moves down one.
        lstCategory.Items.Insert(0, New ListItem("{ Select Below }", "0"))
        If Not intListValue = 0 Then
            ' For example, with intListValue 7 FindByValue("7") returns that item and IndexOf
            ' gives its position, say 3. An absent value gives Nothing, IndexOf returns -1, and
            ' the placeholder stays selected.
            intLCV = lstCategory.Items.IndexOf(lstCategory.Items.FindByValue(intListValue.ToString))
            If Not intLCV = -1 Then
                lstCategory.SelectedIndex = intLCV
            End If
        End If

        objData.Dispose()
        objData = Nothing

    End Function

    ''' <summary>
    ''' Fills the left-hand list with every record type whose ID is above 0, ordered by name.
    ''' </summary>
    Public Function Set_AvailableRecordTypes()
        'NEW LISTBOX DESIGN
        oSystemTools.Set_HTMLListBox(lstAvailable, "SELECT tbl_RecordTypes.RecordTypeID, tbl_RecordTypes.RecordType FROM tbl_RecordTypes WHERE RecordTypeID > 0 ORDER BY RecordType", "RecordTypeID", "RecordType", False, 0)
    End Function

    ''' <summary>
    ''' The ID is put straight into the SQL text. An ID of 0 selects whatever rows in tbl_kbarticles
    ''' have ArticleID 0.
    ''' </summary>
    Public Function Set_CurrentRecordTypes(ByVal intNewsID As Integer)
        'NEW LISTBOX DESIGN
        oSystemTools.Set_HTMLListBox(lstCurrent, "SELECT tbl_kbarticles.RecordTypeID, tbl_RecordTypes.RecordType FROM tbl_kbarticles INNER JOIN tbl_RecordTypes ON tbl_kbarticles.RecordTypeID = tbl_RecordTypes.RecordTypeID  WHERE tbl_kbarticles.ArticleID = " & intNewsID.ToString & " ORDER BY RecordType", "RecordTypeID", "RecordType", False, 0)
    End Function

    ''' <summary>
    ''' Same pattern as Set_Category but for active record types (Status = 1), unsorted, with the
    ''' placeholder valued "-1".
    ''' </summary>
    Public Function Set_Owners(ByVal intListValue As Integer)
        strSQL = "SELECT RecordTypeID, RecordType FROM tbl_RecordTypes WHERE Status = 1"

        Dim intLCV As Integer
        Dim objData As DataSet

        objData = New DataSet

        objData = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

        lstOwner.DataSource = objData.Tables(0).DefaultView
        lstOwner.DataValueField = "RecordTypeID"
        lstOwner.DataTextField = "RecordType"
        lstOwner.DataBind()
        ' The placeholder value "-1" differs from the category list's "0", so an unchosen owner
        ' posts back as -1.
        lstOwner.Items.Insert(0, New ListItem("{ Select Below }", "-1"))
        If Not intListValue = 0 Then
            intLCV = lstOwner.Items.IndexOf(lstOwner.Items.FindByValue(intListValue.ToString))
            If Not intLCV = -1 Then
                lstOwner.SelectedIndex = intLCV
            End If
        End If
        objData.Dispose()
        objData = Nothing

    End Function


End Class
