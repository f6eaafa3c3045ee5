' Edits one contact record through an ASP.NET form backed by an OHSContacts object. On the first
' request it reads a record number from the query string and, if the number is nonzero, calls
' Get_ContactDetails. It then copies the contact's fields into the controls and keeps the number
' in a hidden field. On postback it reads the number back from that field, reloads the record,
' overwrites it with the posted values, saves it with Set_ContactDetails and redirects to a
' closing page.
Imports System.Configuration
Imports System.Web.UI.WebControls

Public Class CRM_Contact
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents txtContactID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtCompanyID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtRecNum As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lstTitle As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstTCustom1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtFirst As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMiddle As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLast As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCompany As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPosition As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDepartment As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDivision As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFax As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMobile As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtKnownAs As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnUpdate As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private strConnect As String = ConfigurationSettings.AppSettings("CRMDSN")
    ''' <summary>
    ''' A new OHSContacts is created for every request, so between the two branches the record
    ''' number survives only in the hidden field.
    ''' </summary>
    Public oOHSContacts As New OHSContacts()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Me.Page.IsPostBack = False Then
            Dim CompanyID As Integer
            Dim ContactID As Integer
            Dim nRecNum As Integer

            ' A missing or non-numeric recnum becomes 0. For example, "?recnum=abc" gives 0, so
            ' Get_ContactDetails is skipped and the controls show the new object's own property
            ' values.
            If IsNumeric(Request.QueryString("recnum")) Then
                nRecNum = CInt(Request.QueryString("recnum"))
            Else
                nRecNum = 0
            End If
            If nRecNum <> 0 Then
                oOHSContacts.ID = nRecNum
                oOHSContacts.Get_ContactDetails()
            End If

            ' Round-trips the record number so the postback branch can find the same record again.
            txtRecNum.Value = nRecNum.ToString
            txtCompanyID.Value = CompanyID.ToString
            txtContactID.Value = ContactID.ToString

            ' The title list is filled and preselected only on this first request; the postback
            ' branch reads its selection but never refills it.
            Set_ContactTitle(oOHSContacts.Title)
            txtFirst.Text = oOHSContacts.FirstName()
            txtMiddle.Text = oOHSContacts.MiddleName()
            txtLast.Text = oOHSContacts.Surname()
            txtKnownAs.Text = oOHSContacts.KnownAs()
            txtCompany.Text = oOHSContacts.Company()
            txtPosition.Text = oOHSContacts.JobTitle()
            txtDivision.Text = oOHSContacts.Org1()
            txtDepartment.Text = oOHSContacts.Org2()
            txtPhone.Text = oOHSContacts.Phone()
            txtFax.Text = oOHSContacts.Fax()
            txtEmail.Text = oOHSContacts.Email()
            txtMobile.Text = oOHSContacts.Mobile()


        Else
            Dim nRecNum As Integer

            ' The hidden value comes back from the browser, so a non-numeric value falls back to
            ' ID 0.
            If IsNumeric(txtRecNum.Value) Then
                oOHSContacts.ID = CInt(txtRecNum.Value)
            Else
                oOHSContacts.ID = 0
            End If
            ' The record is reloaded before the posted values are assigned, so any property the
            ' form does not set keeps whatever Get_ContactDetails left in it.
            oOHSContacts.Get_ContactDetails()
            ' If the placeholder item is still selected, Title becomes an empty string.
            oOHSContacts.Title = lstTitle.SelectedItem.Value()
            oOHSContacts.FirstName = txtFirst.Text()
            oOHSContacts.MiddleName = txtMiddle.Text()
            oOHSContacts.Surname = txtLast.Text()
            oOHSContacts.KnownAs = txtKnownAs.Text()
            oOHSContacts.Company = txtCompany.Text()
            oOHSContacts.JobTitle = txtPosition.Text()
            oOHSContacts.Org1 = txtDivision.Text()
            oOHSContacts.Org2 = txtDepartment.Text()
            oOHSContacts.Phone = txtPhone.Text()
            oOHSContacts.Fax = txtFax.Text()
            oOHSContacts.Mobile = txtMobile.Text()
            oOHSContacts.Email = txtEmail.Text()

            oOHSContacts.TCustom1 = lstTCustom1.SelectedItem.Value

            ' Response.Redirect ends the response, so on postback the DataBind call below is not
            ' reached.
            nRecNum = oOHSContacts.Set_ContactDetails
            Response.Redirect("../../close.htm")

        End If

        Me.Page.DataBind()
    End Sub

    ''' <summary>
    ''' Adds a placeholder with an empty value, then six fixed titles, and selects the item whose
    ''' text exactly matches the given title. For "Mr" that is index 3. An unmatched title leaves
    ''' the placeholder selected, because IndexOf of Nothing returns -1.
    ''' </summary>
    Public Function Set_ContactTitle(ByVal strUserTitle As String) As Object
        Dim nIndex As Integer
        lstTitle.Items.Add(New ListItem("{ Select Below }", ""))
        lstTitle.Items.Add(New ListItem("Dr", "Dr"))
        lstTitle.Items.Add(New ListItem("Miss", "Miss"))
        lstTitle.Items.Add(New ListItem("Mr", "Mr"))
        lstTitle.Items.Add(New ListItem("Mrs", "Mrs"))
        lstTitle.Items.Add(New ListItem("Ms", "Ms"))
        lstTitle.Items.Add(New ListItem("Prof", "Prof"))
        lstTitle.DataBind()

        ' An empty title skips the lookup and keeps the placeholder selected.
        If strUserTitle <> "" Then
            nIndex = lstTitle.Items.IndexOf(lstTitle.Items.FindByText(strUserTitle))
            If nIndex <> -1 Then
                lstTitle.SelectedIndex = nIndex
            End If
        End If
    End Function
End Class
