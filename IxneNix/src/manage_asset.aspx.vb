' Shows one asset record in an editable form and writes it back when an administrator submits. On
' the first request Page_Load reads the assetid query value, loads the record into the shared
' oAsset object and fills the lists, boxes and hidden ID fields from it. On postback UpdateAsset
' copies the controls back into a fresh oAsset and saves it, and the window is then closed. The
' hidden ID fields carry keys from the first request to the postback. Non-administrators get a
' read-only view with only a Close button.
Imports System
Imports System.Configuration
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data
Imports System.Math

Public Class manage_asset
	Inherits System.Web.UI.Page

	''  CLASS VARIABLES  ''
	Dim strSQL As String
	''' <summary>
	''' The connection string, site and region are read from application settings each time the page
	''' object is constructed; a missing or non-numeric SiteID or Region makes CInt throw before any
	''' event runs.
	''' </summary>
	Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
	Dim intSiteID As Integer = CInt(ConfigurationSettings.AppSettings("SiteID"))
	Dim intRegionID As Integer = CInt(ConfigurationSettings.AppSettings("Region"))
	''' <summary>
	''' The helper objects are created new with every request, so nothing loaded on the first
	''' request survives into the postback except what the controls carry.
	''' </summary>
	Dim oDateFormat As New DateFormat()
	Dim oAsset As New AssetDetails()
	Dim hshSystemLabels As New Hashtable()
	Dim oSystemTools As New SystemTools()
	Dim oSecurityCheck as new SecurityCheck

	Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
	Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents txtAssetID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtAssetPID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtAssetDisplayID As System.Web.UI.WebControls.TextBox
	Protected WithEvents lstAssetType As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents RecordFrame As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents AttachmentsFrame As System.Web.UI.HtmlControls.HtmlGenericControl
	Protected WithEvents ltHistoryTab As System.Web.UI.WebControls.Literal
	Protected WithEvents txtCompanyID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtContactID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtSupplierID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtSoldToID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents txtComputerName As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtSerialNumber As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtModel As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtAssetTag As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtAssetLocation As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtConfiguration As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtPurchaseDate As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtPurchasePrice As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtPurchaseInvoice As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtSaleDate As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtSalePrice As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtSaleInvoice As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtCurrentValue As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtTotalServiceCost As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtTotalDepreciation As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtWarrantyStart As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtWarrantyExpiry As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtWarrantyDetails As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
	Protected WithEvents lstManufacturer As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents lstAssetStatus As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents cboxComputer As System.Web.UI.HtmlControls.HtmlInputCheckBox
	Protected WithEvents lstSupplier As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents lstSoldTo As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents lstWarrantyType As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents cboxWarranty As System.Web.UI.HtmlControls.HtmlInputCheckBox
	Protected WithEvents lstTitle As System.Web.UI.WebControls.DropDownList
	Protected WithEvents txtCompany As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtFirst As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtPosition As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtMiddle As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtDivision As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtLast As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtDepartment As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtKnownAs As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtLocation As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtPhone As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtFax As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtMobile As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtLeasedFrom As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtLeaseSchedule As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtLeaseStartDate As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtLeaseExpiryDate As System.Web.UI.WebControls.TextBox
	Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
	Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
	Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label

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
	''' Two security checks are made: one here decides which buttons appear, and a second in the
	''' postback branch decides whether anything is saved.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		''	PAGE SECURITY CHECK CODE		''
		btnOK.Visible = FALSE
		' The buttons start in read-only mode and are switched to edit mode only for a user who
		' passes the check and is an administrator.
		btnCancel.Value = "Close"

		''	ONLY RUN IF SECURITY CHECK IS SUCCESSFUL	 ''
		If oSecurityCheck.RunCheck = TRUE Then

			if oSecurityCheck.IsAdministrator = TRUE then
				btnOK.Visible = TRUE
				btnCancel.Value = "Cancel"
			end if

		End If

		' Stays 0 unless the query string holds a number that matches an existing asset; 0 is what
		' goes into the hidden ID field and the record frame URL.
		Dim intAssetID As Integer = 0

		''  INITIALIZE CLASS OBJECTS  ''
		hshSystemLabels = Application("OHS_LABELS")
		LiteralTitle.Text = "Manage Asset"
		oDateFormat.Region = intRegionID
		' Set_HTMLListBox below uses this connection string for its queries, so it must be set
		' before the lists are filled.
		oSystemTools.ConnectionString = strConnect

		' Filling the form only on the first request keeps the user's edits from being overwritten
		' by database values on postback.
		If Not Page.IsPostBack Then

			''	GET THE ASSET ID  ''
			If IsNumeric(Request.QueryString("assetid")) Then
				intAssetID = CInt(Request.QueryString("assetid"))
				' If GetAssetDetails reports failure, intAssetID is set back to 0. The form is
				' still filled from whatever oAsset holds.
				oAsset.AssetID = intAssetID

				''  IF THIS IS NOT A REAL ASSET, SET THE ID TO ZERO  ''
				If oAsset.GetAssetDetails = FALSE Then intAssetID = 0
			End If

			''  SET LITERALS  ''
			ltHistoryTab.Text = replace("<TD class=tabsunselected id=`tab1_6` title=`Record History` onclick=`ontabChange1('6');` noWrap>Record History</TD>", "`", chr(34))

			''  SET LIST BOXES  ''
			oSystemTools.Set_HTMLListBox(lstAssetType, "SELECT AssetTypeID, AssetType From tbl_AssetTypes ORDER BY AssetType", "AssetTypeID", "AssetType", TRUE, oAsset.AssetTypeID)
			' Each list is filled from a lookup table and preselects the matching ID from the
			' loaded asset.
			oSystemTools.Set_HTMLListBox(lstManufacturer, "SELECT AssetManufacturerID, AssetManufacturer From tbl_AssetManufacturer ORDER BY AssetManufacturer", "AssetManufacturerID", "AssetManufacturer", TRUE, oAsset.AssetManufacturerID)
			oSystemTools.Set_HTMLListBox(lstAssetStatus, "SELECT AssetStatusID, AssetStatus From tbl_AssetStatus ORDER BY AssetStatus", "AssetStatusID", "AssetStatus", TRUE, oAsset.AssetStatusID)
			oSystemTools.Set_HTMLListBox(lstWarrantyType, "SELECT WarrantyTypeID, WarrantyType From tbl_AssetWarrantyTypes ORDER BY WarrantyType", "WarrantyTypeID", "WarrantyType", TRUE, oAsset.WarrantyTypeID)

			''  SET CONTACT TITLE  ''
			Set_ContactTitle(oAsset.Title)

			''  SET TEXTBOXES & DROP DOWN LISTS  ''
			txtAssetDisplayID.Text = oAsset.AssetDisplayID
			txtComputerName.Text = oAsset.ComputerName
			txtSerialNumber.Text = oAsset.SerialNumber
			txtModel.Text = oAsset.Model
			txtAssetTag.Text = oAsset.AssetTag
			txtAssetLocation.Text = oAsset.AssetLocation
			txtConfiguration.Text = oAsset.Configuration
			cboxComputer.Checked = oAsset.IsComputer

			' A date is shown only when its short form is not 01/01/0001, which is how an unset
			' Date value displays. Otherwise the box stays empty rather than showing that
			' placeholder.
			If oDateFormat.DisplayShortFormat(oAsset.PurchaseDate) <> "01/01/0001" Then txtPurchaseDate.Text = oDateFormat.DisplayShortFormat(oAsset.PurchaseDate)
			If oDateFormat.DisplayShortFormat(oAsset.SaleDate) <> "01/01/0001" Then txtSaleDate.text = oDateFormat.DisplayShortFormat(oAsset.SaleDate)
			' With the pattern ##,##0.00, 1234.5 appears as 1,234.50 and 0 appears as 0.00, so
			' amounts always show two decimals.
			txtPurchasePrice.Text = Format(oAsset.PurchasePrice, "##,##0.00")
			txtSalePrice.Text = Format(oAsset.SalePrice, "##,##0.00")
			txtPurchaseInvoice.Text = oAsset.PurchaseInvoice
			txtSaleInvoice.Text = oAsset.SaleInvoice
			txtCurrentValue.Text = Format(oAsset.CurrentValue, "##,##0.00")
			txtTotalServiceCost.Text = Format(oAsset.TotalServiceCost, "##,##0.00")
			txtTotalDepreciation.Text = Format(oAsset.TotalDepreciation, "##,##0.00")
			If oDateFormat.DisplayShortFormat(oAsset.WarrantyStartDate) <> "01/01/0001" Then txtWarrantyStart.Text = oDateFormat.DisplayShortFormat(oAsset.WarrantyStartDate)
			If oDateFormat.DisplayShortFormat(oAsset.WarrantyExpiryDate) <> "01/01/0001" Then txtWarrantyExpiry.Text = oDateFormat.DisplayShortFormat(oAsset.WarrantyExpiryDate)
			cboxWarranty.Checked = oAsset.IsUnderWarranty
			txtWarrantyDetails.Text = oAsset.WarrantyDetails
			txtLeasedFrom.Text = oAsset.LeasedFrom
			txtLeaseSchedule.Text = oAsset.LeaseSchedule
			If oDateFormat.DisplayShortFormat(oAsset.LeaseStartDate) <> "01/01/0001" Then txtLeaseStartDate.Text = oDateFormat.DisplayShortFormat(oAsset.LeaseStartDate)
			If oDateFormat.DisplayShortFormat(oAsset.LeaseExpiryDate) <> "01/01/0001" Then txtLeaseExpiryDate.Text = oDateFormat.DisplayShortFormat(oAsset.LeaseExpiryDate)

			''  SET TEXT BOXES  ''
			txtAssetID.Value = intAssetID.ToString
			' The hidden fields hold the record keys for the postback, where UpdateAsset reads
			' them back with CInt; they must hold numeric text.
			txtAssetPID.Value = oAsset.AssetPID.ToString
			txtCompanyID.Value = CStr(oAsset.CompanyID)
			txtContactID.Value = CStr(oAsset.ContactID)
			txtSupplierID.Value = CStr(oAsset.SupplierID)
			' SolToID is the property name on the asset object and must be used as written.
			txtSoldToID.Value = CStr(oAsset.SolToID)
			txtFirst.Text = oAsset.FirstName
			txtMiddle.Text = oAsset.MiddleName
			txtLast.Text = oAsset.Surname
			txtKnownAs.Text = oAsset.KnownAs
			txtCompany.Text = oAsset.Company
			txtPosition.Text = oAsset.Position
			txtDivision.Text = oAsset.Division
			txtDepartment.Text = oAsset.Department
			txtLocation.Text = oAsset.Location
			txtPhone.Text = oAsset.Phone
			txtFax.Text = oAsset.Fax
			txtMobile.Text = oAsset.Mobile
			txtEmail.Text = oAsset.Email
			txtNotes.Text = oAsset.Notes

			''  SET ON-BLUR FOR DATE FIELDS  ''
			txtPurchaseDate.Attributes.Add("onblur", "return ValidateDate(this, " & intRegionID.ToString & ", 0)")
			' Each date box calls the client-side ValidateDate with the region setting, so browser
			' checks match the region used for display.
			txtSaleDate.Attributes.Add("onblur", "return ValidateDate(this, " & intRegionID.ToString & ", 0)")
			txtWarrantyStart.Attributes.Add("onblur", "return ValidateDate(this, " & intRegionID.ToString & ", 0)")
			txtWarrantyExpiry.Attributes.Add("onblur", "return ValidateDate(this, " & intRegionID.ToString & ", 0)")
			txtLeaseStartDate.Attributes.Add("onblur", "return ValidateDate(this, " & intRegionID.ToString & ", 0)")
			txtLeaseExpiryDate.Attributes.Add("onblur", "return ValidateDate(this, " & intRegionID.ToString & ", 0)")

			''  SET ONKEYPRESS FOR NUMERIC FIELDS  ''
			txtPurchasePrice.Attributes.Add("onkeypress", "return Check_Nums1(this);")
			' Client-side Check_Nums1 filters keystrokes in the money boxes; the server still
			' tests each value with IsNumeric before converting it.
			txtSalePrice.Attributes.Add("onkeypress", "return Check_Nums1(this);")
			txtCurrentValue.Attributes.Add("onkeypress", "return Check_Nums1(this);")
			txtTotalServiceCost.Attributes.Add("onkeypress", "return Check_Nums1(this);")
			txtTotalDepreciation.Attributes.Add("onkeypress", "return Check_Nums1(this);")

			''  LOAD IFRAMES  ''
			RecordFrame.Attributes.Add("SRC", "record_assets.aspx?assetid=" & intAssetID.ToString)

			''  SET LABELS ''
			lblCustLabel1.Text = "Org 1"
			lblCustLabel2.Text = "Org 2"
			lblCustLabel3.Text = "Org 3"

		Else

			''	ONLY RUN IF SECURITY CHECK IS SUCCESSFUL	 ''
			If oSecurityCheck.RunCheck = TRUE Then

				if oSecurityCheck.IsAdministrator = TRUE then
					' Saving requires a numeric hidden asset ID as well as administrator rights;
					' other users skip the save.
					If IsNumeric(txtAssetID.Value) Then UpdateAsset()
				end if

			End If

			''  CLOSE WINDOW  ''
			Dim ClntUtils As ClientUtils = New ClientUtils()
			' The window closes after every postback, whether or not anything was saved.
			ClntUtils.CloseThisWindow(Me)

		End If


	End Sub

	''' <summary>
	''' Builds the asset from the posted controls and saves it. It runs only on postback, when
	''' oAsset is a fresh object that has not loaded the stored record.
	''' </summary>
	Function UpdateAsset()

		''  NOTE: DO NOT UPDATE TAB AND LT NUMBERS   ''
		oAsset.SiteID = intSiteID
		' Gives each site its own power of two, for example site 3 gives 8 and site 0 gives 1.
		oAsset.SysReplication = 2 ^ intSiteID
		oAsset.AssetID = CInt(txtAssetID.Value)
		' These CInt calls expect the hidden and list values to be numeric; text that is not
		' numeric makes the conversion throw and stops the save.
		oAsset.AssetPID = CInt(txtAssetPID.Value)
		oAsset.AssetDisplayID = txtAssetDisplayID.Text
		oAsset.AssetManufacturerID = CInt(lstManufacturer.Value)
		oAsset.AssetStatusID = CInt(lstAssetStatus.Value)
		oAsset.AssetTypeID = CInt(lstAssetType.Value)
		oAsset.Supplier = lstSupplier.Value
		oAsset.SupplierID = CInt(txtSupplierID.Value)
		oAsset.SoldTo = lstSoldTo.Value
		oAsset.SolToID = CInt(txtSoldToID.Value)
		oAsset.IsComputer = cboxComputer.Checked
		oAsset.ComputerName = txtComputerName.Text
		oAsset.SerialNumber = txtSerialNumber.Text
		oAsset.Model = txtModel.Text
		oAsset.AssetTag = txtAssetTag.Text
		oAsset.AssetLocation = txtAssetLocation.Text
		oAsset.Configuration = txtConfiguration.Text
		' An empty or unparseable date leaves that property as the fresh object had it, instead of
		' forcing a value.
		If IsDate(txtPurchaseDate.Text) Then oAsset.PurchaseDate = CDate(txtPurchaseDate.Text)
		If IsDate(txtSaleDate.Text) Then oAsset.SaleDate = CDate(txtSaleDate.Text)
		If IsNumeric(txtPurchasePrice.Text) Then
			' IsNumeric and CDbl accept the group separators that Format added, so 1,234.50 reads
			' back as 1234.5 under a culture that groups with commas.
			oAsset.PurchasePrice = CDbl(txtPurchasePrice.Text)
		Else
			' Blank or non-numeric money boxes are saved as 0, unlike dates, which are left unset.
			oAsset.PurchasePrice = 0
		End If
		If IsNumeric(txtSalePrice.Text) Then
			oAsset.SalePrice = CDbl(txtSalePrice.Text)
		Else
			oAsset.SalePrice = 0
		End If
		oAsset.PurchaseInvoice = txtPurchaseInvoice.Text
		oAsset.SaleInvoice = txtSaleInvoice.Text
		If IsNumeric(txtCurrentValue.Text) Then
			oAsset.CurrentValue = CDbl(txtCurrentValue.Text)
		Else
			oAsset.CurrentValue = 0
		End If
		If IsNumeric(txtTotalServiceCost.Text) Then
			oAsset.TotalServiceCost = CDbl(txtTotalServiceCost.Text)
		Else
			oAsset.TotalServiceCost = 0
		End If
		If IsNumeric(txtTotalDepreciation.Text) Then
			oAsset.TotalDepreciation = CDbl(txtTotalDepreciation.Text)
		Else
			oAsset.TotalDepreciation = 0
		End If
		oAsset.WarrantyTypeID = CInt(lstWarrantyType.Value)
		oAsset.IsUnderWarranty = cboxWarranty.Checked
		If IsDate(txtWarrantyStart.Text) Then oAsset.WarrantyStartDate = CDate(txtWarrantyStart.Text)
		If IsDate(txtWarrantyExpiry.Text) Then oAsset.WarrantyExpiryDate = CDate(txtWarrantyExpiry.Text)
		oAsset.WarrantyDetails = txtWarrantyDetails.Text
		If IsDate(txtLeaseStartDate.Text) Then oAsset.LeaseStartDate = CDate(txtLeaseStartDate.Text)
		If IsDate(txtLeaseExpiryDate.Text) Then oAsset.LeaseExpiryDate = CDate(txtLeaseExpiryDate.Text)
		oAsset.LeasedFrom = txtLeasedFrom.Text
		oAsset.LeaseSchedule = txtLeaseSchedule.Text
		' On postback the title items are not added again, so this depends on view state restoring
		' them. The { Select Below } entry posts an empty title.
		oAsset.Title = lstTitle.SelectedItem.Value
		oAsset.Company = txtCompany.Text
		oAsset.CompanyID = CInt(txtCompanyID.Value)
		oAsset.ContactID = CInt(txtContactID.Value)
		oAsset.FirstName = txtFirst.Text
		oAsset.MiddleName = txtMiddle.Text
		oAsset.Surname = txtLast.Text
		oAsset.KnownAs = txtKnownAs.Text
		oAsset.Position = txtPosition.Text
		oAsset.Division = txtDivision.Text
		oAsset.Department = txtDepartment.Text
		oAsset.Location = txtLocation.Text
		oAsset.Phone = txtPhone.Text
		oAsset.Fax = txtFax.Text
		oAsset.Mobile = txtMobile.Text
		oAsset.Email = txtEmail.Text
		' Every property is assigned before SetAssetDetails is called on the next line, so any new
		' field must be set above this point.
		oAsset.Notes = txtNotes.Text
		oAsset.SetAssetDetails

	End Function

	''' <summary>
	''' Builds the fixed title list and selects the saved title by its display text. It is called
	''' only on the first request, because adding the items again on postback would duplicate them.
	''' </summary>
	Function Set_ContactTitle(ByVal strUserTitle As String)
		Dim j As Integer

		''  SET LIST BOXES  ''
		lstTitle.Items.Add(New System.Web.UI.WebControls.ListItem("{ Select Below }", ""))
		' Text and value are the same for every real title, so matching the saved title by text
		' also matches the value that UpdateAsset later saves.
		lstTitle.Items.Add(New System.Web.UI.WebControls.ListItem("Dr", "Dr"))
		lstTitle.Items.Add(New System.Web.UI.WebControls.ListItem("Miss", "Miss"))
		lstTitle.Items.Add(New System.Web.UI.WebControls.ListItem("Mr", "Mr"))
		lstTitle.Items.Add(New System.Web.UI.WebControls.ListItem("Mrs", "Mrs"))
		lstTitle.Items.Add(New System.Web.UI.WebControls.ListItem("Ms", "Ms"))
		lstTitle.Items.Add(New System.Web.UI.WebControls.ListItem("Prof", "Prof"))
		'-- BIND DATA
		lstTitle.DataBind()

		' An empty title keeps the first item, { Select Below }, selected.
		If strUserTitle <> "" Then
			'-- SELECT DEFAULT TITLE
			j = lstTitle.Items.IndexOf(lstTitle.Items.FindByText(strUserTitle))
			' FindByText returns Nothing for a title not in the list, and IndexOf then gives -1,
			' so an unknown saved title leaves the default selection unchanged.
			If j <> -1 Then lstTitle.selectedIndex = j
		End If

	End Function

End Class
