<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.manage_user_details" ValidateRequest="false" %>
<html><head><title>User details</title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
function cmdPWDChange() { f('pwdupdate').value = '1'; }
function cmdCompanyInfo() { window.open('CompanyInfo.aspx', 'companyinfo', 'width=420,height=320,resizable=yes'); }
function cmdSave() {
    f('txtSignature').value = f('divSignature').innerHTML;
    f('txtHomeSignature').value = f('divHomeSignature').innerHTML;
    document.forms[0].submit();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="pwdupdate" runat="server" value="0" /><input type="hidden" id="hdnPassword" runat="server" />
<input type="hidden" id="hdnRecNum" runat="server" /><input type="hidden" id="hdnCID" runat="server" />
<input type="hidden" id="hdnEmployeeNumber" runat="server" /><input type="hidden" id="hdnSite" runat="server" />
<input type="hidden" id="hdnCostCentre" runat="server" /><input type="hidden" id="hdnComputerNumber" runat="server" />
<input type="hidden" id="hdnOrgLevel1" runat="server" /><input type="hidden" id="hdnOrgLevel2" runat="server" />
<input type="hidden" id="hdnOrgLevel3" runat="server" /><input type="hidden" id="hdnOrgLevel4" runat="server" />
<input type="hidden" id="txtSignature" runat="server" /><input type="hidden" id="txtHomeSignature" runat="server" />
<table>
<tr><td>User</td><td><asp:Label id="lblRecNum" runat="server" /></td></tr>
<tr><td>Logon name</td><td><asp:TextBox id="txtUsername" runat="server" /></td>
<td>Password</td><td><asp:TextBox id="txtPassword" runat="server" TextMode="Password" onchange="cmdPWDChange();" /></td></tr>
<tr><td>User type</td><td><asp:DropDownList id="lstUserType" runat="server" /></td>
<td colspan="2"><asp:CheckBox id="cbLog" runat="server" Text="Logon enabled" />
<asp:CheckBox id="cbReports" runat="server" Text="Can run reports" />
<asp:CheckBox id="cbAdminReports" runat="server" Text="Can run admin reports" /></td></tr>
<tr><td>Title</td><td><asp:TextBox id="txtTitle" runat="server" /></td>
<td>First name</td><td><asp:TextBox id="txtFirstName" runat="server" /></td></tr>
<tr><td>Middle name</td><td><asp:TextBox id="txtMiddleName" runat="server" /></td>
<td>Last name</td><td><asp:TextBox id="txtLastName" runat="server" /></td></tr>
<tr><td>Known as</td><td><asp:TextBox id="txtKnownAs" runat="server" /></td>
<td>Job title</td><td><asp:TextBox id="txtJobTitle" runat="server" /></td></tr>
<tr><td>Company</td><td><asp:TextBox id="txtCompany" runat="server" /></td>
<td colspan="2"><input type="button" value="Organisation..." onclick="cmdCompanyInfo();" /></td></tr>
<tr><th colspan="2">Business</th><th colspan="2">Home</th></tr>
<tr><td>Street</td><td><asp:TextBox id="txtStreet" runat="server" /></td><td>Street</td><td><asp:TextBox id="txtHomeStreet" runat="server" /></td></tr>
<tr><td>City</td><td><asp:TextBox id="txtCity" runat="server" /></td><td>City</td><td><asp:TextBox id="txtHomeCity" runat="server" /></td></tr>
<tr><td>State</td><td><asp:TextBox id="txtState" runat="server" /></td><td>State</td><td><asp:TextBox id="txtHomeState" runat="server" /></td></tr>
<tr><td>Zip</td><td><asp:TextBox id="txtZip" runat="server" /></td><td>Zip</td><td><asp:TextBox id="txtHomeZip" runat="server" /></td></tr>
<tr><td>Country</td><td><asp:TextBox id="txtCountry" runat="server" /></td><td>Country</td><td><asp:TextBox id="txtHomeCountry" runat="server" /></td></tr>
<tr><td>Phone</td><td><asp:TextBox id="txtPhone" runat="server" /></td><td>Phone</td><td><asp:TextBox id="txtHomePhone" runat="server" /></td></tr>
<tr><td>Fax</td><td><asp:TextBox id="txtFax" runat="server" /></td><td>Fax</td><td><asp:TextBox id="txtHomeFax" runat="server" /></td></tr>
<tr><td>Mobile</td><td><asp:TextBox id="txtMobile" runat="server" /></td><td>Mobile</td><td><asp:TextBox id="txtHomeMobile" runat="server" /></td></tr>
<tr><td>Email</td><td><asp:TextBox id="txtEmail" runat="server" /></td><td>Email</td><td><asp:TextBox id="txtHomeEmail" runat="server" /></td></tr>
<tr><td>Signature</td><td><div id="divSignature" runat="server" contenteditable="true" style="border:1px solid #999;min-height:60px"></div></td>
<td>Signature</td><td><div id="divHomeSignature" runat="server" contenteditable="true" style="border:1px solid #999;min-height:60px"></div></td></tr>
<tr><td>Notes</td><td colspan="3"><asp:TextBox id="txtNotes" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
</table>
<input type="button" id="Button1" runat="server" value="Save" onclick="cmdSave();" />
<input type="button" id="Button2" runat="server" value="Cancel" onclick="window.close();" />
</form>
</body></html>
