<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.manage_asset" %>
<html><head><title><asp:Literal id="LiteralTitle" runat="server" /></title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
function ontabChange1(strTab) {
    for (var i = 1; i <= 6; i++) f('tabpage1_' + i).style.display = (i == strTab ? '' : 'none');
}
function ValidateDate(oField, intRegion, intTime) {
    if (oField.value == '') return true;
    var a = oField.value.split(/[\/\-\.]/), d = a[intRegion == 1 ? 1 : 0], m = a[intRegion == 1 ? 0 : 1];
    var oDate = new Date(a[2], m - 1, d);
    if (a.length != 3 || isNaN(oDate) || oDate.getDate() != d * 1 || oDate.getMonth() != m - 1) {
        alert('Please enter a valid date (' + (intRegion == 1 ? 'mm/dd/yyyy' : 'dd/mm/yyyy') + ')');
        oField.value = '';
        return false;
    }
    return true;
}
function Check_Nums1(oField) {
    var k = window.event ? window.event.keyCode : 0;
    return k == 0 || (k >= 48 && k <= 57) || k == 44 || k == 45 || k == 46;
}
function cmdSave() { document.forms[0].submit(); }
function cmdContact() { window.open('modules/CRM_Contacts/CRM_Search_Panels.aspx?mode=4&rec=0', 'contacts', 'width=800,height=600,resizable=yes'); }
// Called by the contact search (CRM_Search_Panel2, mode 4) with the chosen contact
function cmdAddContact(intMode, intSlot, c) {
    f('txtContactID').value = c.ID; f('txtFirst').value = c.FirstName; f('txtMiddle').value = c.MiddleName;
    f('txtLast').value = c.Surname; f('txtKnownAs').value = c.KnownAs; f('txtCompany').value = c.Company;
    f('txtPosition').value = c.JobTitle; f('txtDivision').value = c.Org1; f('txtDepartment').value = c.Org2; f('txtLocation').value = c.Org3;
    f('txtPhone').value = c.Phone; f('txtFax').value = c.Fax; f('txtMobile').value = c.Mobile; f('txtEmail').value = c.Email;
    var oTitle = f('lstTitle');
    for (var i = 0; i < oTitle.options.length; i++) if (oTitle.options[i].value == c.Title) oTitle.selectedIndex = i;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="txtAssetID" runat="server" /><input type="hidden" id="txtAssetPID" runat="server" />
<input type="hidden" id="txtCompanyID" runat="server" /><input type="hidden" id="txtContactID" runat="server" />
<input type="hidden" id="txtSupplierID" runat="server" /><input type="hidden" id="txtSoldToID" runat="server" />
<table border="1" cellpadding="3"><tr>
<td id="tab1_1" onclick="ontabChange1('1');" nowrap>Asset</td>
<td id="tab1_2" onclick="ontabChange1('2');" nowrap>Purchase and sale</td>
<td id="tab1_3" onclick="ontabChange1('3');" nowrap>Warranty and lease</td>
<td id="tab1_4" onclick="ontabChange1('4');" nowrap>Assigned to</td>
<td id="tab1_5" onclick="ontabChange1('5');" nowrap>Notes</td>
<asp:Literal id="ltHistoryTab" runat="server" /></tr></table>

<div id="tabpage1_1"><table>
<tr><td>Asset ID</td><td><asp:TextBox id="txtAssetDisplayID" runat="server" /></td>
<td>Type</td><td><select id="lstAssetType" runat="server"></select></td></tr>
<tr><td>Manufacturer</td><td><select id="lstManufacturer" runat="server"></select></td>
<td>Status</td><td><select id="lstAssetStatus" runat="server"></select></td></tr>
<tr><td>Model</td><td><asp:TextBox id="txtModel" runat="server" /></td>
<td>Serial No.</td><td><asp:TextBox id="txtSerialNumber" runat="server" /></td></tr>
<tr><td>Asset tag</td><td><asp:TextBox id="txtAssetTag" runat="server" /></td>
<td>Location</td><td><asp:TextBox id="txtAssetLocation" runat="server" /></td></tr>
<tr><td>Computer</td><td><input type="checkbox" id="cboxComputer" runat="server" /></td>
<td>Computer name</td><td><asp:TextBox id="txtComputerName" runat="server" /></td></tr>
<tr><td>Configuration</td><td colspan="3"><asp:TextBox id="txtConfiguration" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
</table></div>

<div id="tabpage1_2" style="display:none"><table>
<tr><td>Supplier</td><td><select id="lstSupplier" runat="server"><option value=""></option></select></td>
<td>Sold to</td><td><select id="lstSoldTo" runat="server"><option value=""></option></select></td></tr>
<tr><td>Purchase date</td><td><asp:TextBox id="txtPurchaseDate" runat="server" /></td>
<td>Sale date</td><td><asp:TextBox id="txtSaleDate" runat="server" /></td></tr>
<tr><td>Purchase price</td><td><asp:TextBox id="txtPurchasePrice" runat="server" /></td>
<td>Sale price</td><td><asp:TextBox id="txtSalePrice" runat="server" /></td></tr>
<tr><td>Purchase invoice</td><td><asp:TextBox id="txtPurchaseInvoice" runat="server" /></td>
<td>Sale invoice</td><td><asp:TextBox id="txtSaleInvoice" runat="server" /></td></tr>
<tr><td>Current value</td><td><asp:TextBox id="txtCurrentValue" runat="server" /></td>
<td>Total service cost</td><td><asp:TextBox id="txtTotalServiceCost" runat="server" /></td></tr>
<tr><td>Total depreciation</td><td><asp:TextBox id="txtTotalDepreciation" runat="server" /></td></tr>
</table></div>

<div id="tabpage1_3" style="display:none"><table>
<tr><td>Under warranty</td><td><input type="checkbox" id="cboxWarranty" runat="server" /></td>
<td>Warranty type</td><td><select id="lstWarrantyType" runat="server"></select></td></tr>
<tr><td>Warranty start</td><td><asp:TextBox id="txtWarrantyStart" runat="server" /></td>
<td>Warranty expiry</td><td><asp:TextBox id="txtWarrantyExpiry" runat="server" /></td></tr>
<tr><td>Warranty details</td><td colspan="3"><asp:TextBox id="txtWarrantyDetails" runat="server" TextMode="MultiLine" Rows="3" Columns="60" /></td></tr>
<tr><td>Leased from</td><td><asp:TextBox id="txtLeasedFrom" runat="server" /></td>
<td>Lease schedule</td><td><asp:TextBox id="txtLeaseSchedule" runat="server" /></td></tr>
<tr><td>Lease start</td><td><asp:TextBox id="txtLeaseStartDate" runat="server" /></td>
<td>Lease expiry</td><td><asp:TextBox id="txtLeaseExpiryDate" runat="server" /></td></tr>
</table></div>

<div id="tabpage1_4" style="display:none"><table>
<tr><td colspan="4"><input type="button" value="Find contact..." onclick="cmdContact();" /></td></tr>
<tr><td>Title</td><td><asp:DropDownList id="lstTitle" runat="server" /></td>
<td>Company</td><td><asp:TextBox id="txtCompany" runat="server" /></td></tr>
<tr><td>First name</td><td><asp:TextBox id="txtFirst" runat="server" /></td>
<td>Position</td><td><asp:TextBox id="txtPosition" runat="server" /></td></tr>
<tr><td>Middle name</td><td><asp:TextBox id="txtMiddle" runat="server" /></td>
<td><asp:Label id="lblCustLabel1" runat="server" /></td><td><asp:TextBox id="txtDivision" runat="server" /></td></tr>
<tr><td>Last name</td><td><asp:TextBox id="txtLast" runat="server" /></td>
<td><asp:Label id="lblCustLabel2" runat="server" /></td><td><asp:TextBox id="txtDepartment" runat="server" /></td></tr>
<tr><td>Known as</td><td><asp:TextBox id="txtKnownAs" runat="server" /></td>
<td><asp:Label id="lblCustLabel3" runat="server" /></td><td><asp:TextBox id="txtLocation" runat="server" /></td></tr>
<tr><td>Phone</td><td><asp:TextBox id="txtPhone" runat="server" /></td>
<td>Email</td><td><asp:TextBox id="txtEmail" runat="server" /></td></tr>
<tr><td>Fax</td><td><asp:TextBox id="txtFax" runat="server" /></td>
<td>Mobile</td><td><asp:TextBox id="txtMobile" runat="server" /></td></tr>
</table></div>

<div id="tabpage1_5" style="display:none"><asp:TextBox id="txtNotes" runat="server" TextMode="MultiLine" Rows="10" Columns="80" /></div>

<div id="tabpage1_6" style="display:none">
<iframe id="RecordFrame" runat="server" width="100%" height="300"></iframe>
<iframe id="AttachmentsFrame" runat="server" width="100%" height="150"></iframe></div>

<p><input type="button" id="btnOK" runat="server" value="OK" onclick="cmdSave();" />
<input type="button" id="btnCancel" runat="server" value="Cancel" onclick="window.close();" /></p>
</form>
</body></html>
