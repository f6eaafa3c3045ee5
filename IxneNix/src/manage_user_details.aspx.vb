' Shows one contact record to an administrator and saves the administrator's edits back to that
' record. Page_Load serves both requests. The first request checks access, loads the record named
' by the recnum query string through OHSContacts and fills the form. A postback calls Update_Click
' and then redirects to close.htm. Both paths share oContactDetails and a set of hidden inputs
' (record ID, CID, current password, organisation and site fields) that carry loaded values
' through the round trip so they can be written back unchanged.
Option Strict Off

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Configuration

Public Class manage_user_details
    Inherits System.Web.UI.Page
    Dim strSQL As String
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Only the exact string "1" turns on encryption of username and password, both when loading
    ''' and when saving. Any other value, including a missing key, leaves them as stored or typed.
    ''' </summary>
    Dim strUNPWDEncryption As String = ConfigurationSettings.AppSettings("UNPWDEncryption")
    ''' <summary>
    ''' Set on the contact as SiteID on every save in Update_Click. CInt throws if the setting is
    ''' present but not numeric.
    ''' </summary>
    Dim intSiteID As Integer = CInt(ConfigurationSettings.AppSettings("SiteID"))
    Dim oSecurityCheck As New SecurityCheck
    Dim oUtils As New utils1
    ''' <summary>
    ''' Filled with the loaded record on first view and reused as the object that is written back on
    ''' postback.
    ''' </summary>
    Public oContactDetails As New OHSContacts
    Dim hshSystemLabels As New Collections.Hashtable


	''' <summary>
	''' Posted flag read by Update_Click. A value of 1 means the password box holds a new password;
	''' otherwise the value in hdnPassword is saved back.
	''' </summary>
	Protected WithEvents pwdupdate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblRecNum As System.Web.UI.WebControls.Label
    Protected WithEvents hdnCID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnEmployeeNumber As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnOrgLevel1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnOrgLevel2 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnOrgLevel3 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnOrgLevel4 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSite As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnCostCentre As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnComputerNumber As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Holds the current password (decrypted when encryption is on) so it can be written back when
    ''' the administrator does not change it.
    ''' </summary>
    Protected WithEvents hdnPassword As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtFirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtJobTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtKnownAs As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMiddleName As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Carries the record ID from the first view to the postback, where Update_Click reloads and
    ''' saves that ID.
    ''' </summary>
    Protected WithEvents hdnRecNum As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtStreet As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtState As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtZip As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCountry As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFax As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMobile As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents divSignature As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtSignature As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtHomeStreet As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomeCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomeState As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomeZip As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomeCountry As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomePhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomeFax As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomeMobile As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHomeEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents divHomeSignature As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtHomeSignature As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstUserType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbLog As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbReports As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbAdminReports As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtCompany As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Button2 As System.Web.UI.HtmlControls.HtmlInputButton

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

        hshSystemLabels = Application("OHS_LABELS")

        ' Starts at 0 on every request, so a missing or unfound recnum shows the form as "New".
        oContactDetails.ID = 0

        'Put user code to initialize the page here
        If Me.Page.IsPostBack = False Then
            ' Response.Redirect ends the response here, so a caller who is not an administrator
            ' never sees record data.
            If Not (oSecurityCheck.RunCheck AndAlso oSecurityCheck.IsAdministrator) Then Response.Redirect("close.htm")
            Dim intRecnum As Integer = 0
            ' Absent or non-numeric values keep 0. For example "?recnum=7" loads record 7, and
            ' "?recnum=abc" opens a blank new form.
            If IsNumeric(Request.QueryString("recnum")) Then intRecnum = CType(Request.QueryString("recnum"), Integer)

            If IsNumeric(intRecnum) Then
                Dim strUsername, strPassword As String
                Dim intAddressCount, intCount As Integer
                Dim strTitle As String = ""

                intAddressCount = 0

                oContactDetails.ID = intRecnum

                ' When this returns False, the controls stay empty and the user-type list falls
                ' back to its placeholder in the Else branch.
                If oContactDetails.Get_ContactDetails Then

                    ' Credentials are decrypted so the administrator sees the plain username. The
                    ' password goes only to the hidden field, not the visible box.
                    If strUNPWDEncryption = "1" Then
                        oContactDetails.Username = oUtils.DecryptString(oContactDetails.Username)
                        oContactDetails.Password = oUtils.DecryptString(oContactDetails.Password)
                    End If

                    Me.txtUsername.Text = oContactDetails.Username
                    Me.hdnPassword.Value = oContactDetails.Password
                    Me.hdnEmployeeNumber.Value = oContactDetails.EmployeeNumber
                    Me.hdnCID.Value = oContactDetails.CID

                    strTitle = oContactDetails.Title
                    Me.txtTitle.Text = strTitle
                    Me.txtFirstName.Text = oContactDetails.FirstName
                    Me.txtMiddleName.Text = oContactDetails.MiddleName
                    Me.txtLastName.Text = oContactDetails.Surname
                    Me.txtKnownAs.Text = oContactDetails.KnownAs
                    Me.txtJobTitle.Text = oContactDetails.JobTitle
                    Me.txtCompany.Text = oContactDetails.Company
                    Me.hdnOrgLevel1.Value = oContactDetails.Org1
                    Me.hdnOrgLevel2.Value = oContactDetails.Org2
                    Me.hdnOrgLevel3.Value = oContactDetails.Org3
                    Me.hdnOrgLevel4.Value = oContactDetails.Org4
                    Me.hdnSite.Value = oContactDetails.Site
                    Me.hdnCostCentre.Value = oContactDetails.CostCentre
                    Me.hdnComputerNumber.Value = oContactDetails.ComputerNumber
                    Me.txtStreet.Text = oContactDetails.Street
                    Me.txtCity.Text = oContactDetails.City
                    Me.txtState.Text = oContactDetails.State
                    Me.txtZip.Text = oContactDetails.Zip
                    Me.txtCountry.Text = oContactDetails.Country
                    Me.txtPhone.Text = oContactDetails.Phone
                    Me.txtFax.Text = oContactDetails.Fax
                    Me.txtMobile.Text = oContactDetails.Mobile
                    Me.txtEmail.Text = oContactDetails.Email

                    ' The signature is posted back through the hidden input and shown as HTML in
                    ' the div. The div content is not posted, so Update_Click reads the hidden
                    ' input.
                    Me.txtSignature.Value = oContactDetails.EmailSignature
                    Me.divSignature.InnerHtml = oContactDetails.EmailSignature

                    Me.txtHomeStreet.Text = oContactDetails.HomeStreet
                    Me.txtHomeCity.Text = oContactDetails.HomeCity
                    Me.txtHomeState.Text = oContactDetails.HomeState
                    Me.txtHomeZip.Text = oContactDetails.HomeZip
                    Me.txtHomeCountry.Text = oContactDetails.HomeCountry
                    Me.txtHomePhone.Text = oContactDetails.HomePhone
                    Me.txtHomeFax.Text = oContactDetails.HomeFax
                    Me.txtHomeMobile.Text = oContactDetails.HomeMobile
                    Me.txtHomeEmail.Text = oContactDetails.HomeEmail

                    Me.txtHomeSignature.Value = oContactDetails.HomeEmailSignature
                    Me.divHomeSignature.InnerHtml = oContactDetails.HomeEmailSignature

                    Me.txtNotes.Text = oContactDetails.Notes

                    ' Administrator takes precedence over IsUser. A non-administrator with IsUser
                    ' False maps to 0 (placeholder), and any other case maps to 2 (User). This is
                    ' the reverse of the Select Case in Update_Click.
                    If oContactDetails.IsAdministrator Then
                        Me.Set_UserType(1)
                    ElseIf oContactDetails.IsUser = False Then
                        Me.Set_UserType(0)
                    Else
                        Me.Set_UserType(2)
                    End If

                    ' The boxes start unchecked, so only True values need setting.
                    If oContactDetails.LogonStatus = True Then
                        Me.cbLog.Checked = True
                    End If

                    If oContactDetails.CanRunReports = True Then
                        Me.cbReports.Checked = True
                    End If

                    If oContactDetails.CanRunAdminReports = True Then
                        Me.cbAdminReports.Checked = True
                    End If

                Else

                    Me.Set_UserType(0)

                End If

            End If

            ' Clicking the password box runs the client-side cmdPWDChange handler.
            Me.txtPassword.Attributes.Add("onclick", "cmdPWDChange();")
            ' If the load fails for a nonzero recnum, this still holds that number, and the label
            ' shows it rather than "New".
            Me.hdnRecNum.Value = oContactDetails.ID
            If oContactDetails.ID = 0 Then lblRecNum.Text = "New" Else lblRecNum.Text = oContactDetails.ID.ToString
            ' Evaluates any data-binding expressions in the page markup after the controls are
            ' filled.
            Me.Page.DataBind()
        Else
            ' The save runs only if the caller is still an administrator. The redirect happens in
            ' every case, so other postbacks close without saving.
            If oSecurityCheck.RunCheck Then
                If oSecurityCheck.IsAdministrator Then
                    Update_Click()
                End If
            End If

            Response.Redirect("close.htm")

        End If
    End Sub

    ''' <summary>
    ''' Builds the saved record by reloading it by the posted ID, overwriting its fields from the
    ''' controls, and calling Set_ContactDetails. It relies on the hidden inputs filled in Page_Load
    ''' and on pwdupdate to choose the password source.
    ''' </summary>
    Function Update_Click()
        Dim intID, intCID, intRecnum As Integer
        Dim strUser As String = Me.txtUsername.Text
        Dim strPassword As String = Me.txtPassword.Text

        ' Both values are encrypted up front. strPassword is only used when pwdupdate is 1.
        If strUNPWDEncryption = "1" Then
            strUser = oUtils.EncryptString(strUser)
            strPassword = oUtils.EncryptString(strPassword)
        End If

        ' Hidden inputs arrive as strings. Non-numeric or empty values become 0, which makes the
        ' load and save use ID 0.
        If IsNumeric(hdnRecNum.Value) Then
            intRecnum = hdnRecNum.Value
        Else
            intRecnum = 0
        End If

        If IsNumeric(Me.hdnCID.Value) Then
            intCID = Me.hdnCID.Value
        Else
            intCID = 0
        End If

        Dim intUserType As Integer
        ' Loading first means any property not assigned below keeps its stored value. The return
        ' value is not checked, so a failed load still proceeds to save.
        oContactDetails.ID = intRecnum
        oContactDetails.Get_ContactDetails()
        oContactDetails.CID = intCID

        oContactDetails.SiteID = intSiteID
        ' ID is set again after the load so the save targets the posted ID, whatever the load left
        ' in it.
        oContactDetails.ID = intRecnum
        oContactDetails.Username = strUser

        ' With pwdupdate = 1 the typed (and possibly encrypted) password is used. Otherwise the
        ' hidden plain password from the first view is restored and encrypted again when
        ' encryption is on, because it was decrypted for display.
        If CDbl(Me.pwdupdate.Value) = 1 Then
            oContactDetails.Password = strPassword
        Else
            oContactDetails.Password = Me.hdnPassword.Value
            If strUNPWDEncryption = "1" Then oContactDetails.Password = oUtils.EncryptString(oContactDetails.Password)
        End If

        oContactDetails.Title = Me.txtTitle.Text
        oContactDetails.FirstName = Me.txtFirstName.Text
        oContactDetails.MiddleName = Me.txtMiddleName.Text
        oContactDetails.Surname = Me.txtLastName.Text
        oContactDetails.KnownAs = Me.txtKnownAs.Text
        oContactDetails.Company = Me.txtCompany.Text
        oContactDetails.JobTitle = Me.txtJobTitle.Text
        oContactDetails.EmployeeNumber = Me.hdnEmployeeNumber.Value
        oContactDetails.Org1 = Me.hdnOrgLevel1.Value
        oContactDetails.Org2 = Me.hdnOrgLevel2.Value
        oContactDetails.Org3 = Me.hdnOrgLevel3.Value
        oContactDetails.Org4 = Me.hdnOrgLevel4.Value
        oContactDetails.Site = Me.hdnSite.Value
        oContactDetails.CostCentre = Me.hdnCostCentre.Value
        oContactDetails.ComputerNumber = Me.hdnComputerNumber.Value
        oContactDetails.Street = Me.txtStreet.Text
        oContactDetails.City = Me.txtCity.Text
        oContactDetails.State = Me.txtState.Text
        oContactDetails.Zip = Me.txtZip.Text
        oContactDetails.Country = Me.txtCountry.Text
        oContactDetails.Phone = Me.txtPhone.Text
        oContactDetails.Fax = Me.txtFax.Text
        oContactDetails.Mobile = Me.txtMobile.Text
        oContactDetails.Email = Me.txtEmail.Text

        oContactDetails.EmailSignature = Me.txtSignature.Value

        oContactDetails.HomeStreet = Me.txtHomeStreet.Text
        oContactDetails.HomeCity = Me.txtHomeCity.Text
        oContactDetails.HomeState = Me.txtHomeState.Text
        oContactDetails.HomeZip = Me.txtHomeZip.Text
        oContactDetails.HomeCountry = Me.txtHomeCountry.Text
        oContactDetails.HomePhone = Me.txtHomePhone.Text
        oContactDetails.HomeFax = Me.txtHomeFax.Text
        oContactDetails.HomeMobile = Me.txtHomeMobile.Text
        oContactDetails.HomeEmail = Me.txtHomeEmail.Text

        oContactDetails.HomeEmailSignature = Me.txtHomeSignature.Value
        oContactDetails.Notes = Me.txtNotes.Text
        oContactDetails.LogonStatus = Me.cbLog.Checked
        oContactDetails.CanRunReports = Me.cbReports.Checked
        oContactDetails.CanRunAdminReports = Me.cbAdminReports.Checked


        ' Maps the list value to the two role flags: "0" means neither, "1" means administrator
        ' and user, and "2" means user only. Any other value leaves the flags as loaded.
        intUserType = CType(lstUserType.SelectedValue, Integer)

        Select Case intUserType
            Case 0
                oContactDetails.IsUser = False
                oContactDetails.IsAdministrator = False
            Case 1
                oContactDetails.IsUser = True
                oContactDetails.IsAdministrator = True
            Case 2
                oContactDetails.IsUser = True
                oContactDetails.IsAdministrator = False
        End Select

        ' Writes the merged record back through OHSContacts.
        oContactDetails.Set_ContactDetails()

    End Function

    ''' <summary>
    ''' Adds the three user-type items and selects the one matching intUserType. Each call appends
    ''' the items again, so it is called only once, on the first view. For example, 2 finds value
    ''' "2" at index 2 and selects "User". A value of 0, or a value that is not found (IndexOf
    ''' returns -1), leaves the first item, the placeholder, selected.
    ''' </summary>
    Function Set_UserType(ByVal intUserType As Integer)

        'populate the list
        lstUserType.Items.Add(New ListItem("{ Select Below }", "0"))
        ' These values must stay in step with the mapping in Page_Load and the Select Case in
        ' Update_Click.
        lstUserType.Items.Add(New ListItem("Administrator", "1"))
        lstUserType.Items.Add(New ListItem("User", "2"))
        lstUserType.DataBind()

        Dim intIndex As Integer

        'set the selected status [when returning back to the page]
        If intUserType <> 0 Then
            ' FindByValue returns Nothing when no item matches, and IndexOf then gives -1, which
            ' the next check skips.
            intIndex = lstUserType.Items.IndexOf(lstUserType.Items.FindByValue(intUserType.ToString))
            If intIndex <> -1 Then
                lstUserType.SelectedIndex = intIndex
            End If
        End If
    End Function

End Class
