<%@ Control Language="C#" AutoEventWireup="false" Inherits="IxneNix.contact" %>
<fieldset>
<legend><asp:Label id="lblContactName" runat="server" /> <asp:Image id="imgContact" runat="server" ImageUrl="~/images/contact.gif" AlternateText="Find contact" Width="16" Height="16" style="cursor:pointer" /></legend>
<input type="hidden" id="hdnCompanyID" runat="server" /><input type="hidden" id="hdnContactID" runat="server" />
<table>
<tr><td>Title</td><td><asp:TextBox id="txtTitle" runat="server" Columns="6" /></td>
<td>First name</td><td><asp:TextBox id="txtFirstName" runat="server" /></td>
<td>Middle name</td><td><asp:TextBox id="txtMiddleName" runat="server" /></td>
<td>Last name</td><td><asp:TextBox id="txtLastName" runat="server" /></td></tr>
<tr><td>Known as</td><td><asp:TextBox id="txtKnownAs" runat="server" Columns="6" /></td>
<td>Company</td><td><asp:TextBox id="txtCompany" runat="server" /></td>
<td>Position</td><td><asp:TextBox id="txtPosition" runat="server" /></td>
<td>Employee ID</td><td><asp:TextBox id="txtEmployeeID" runat="server" /></td></tr>
<tr><td>Org 1</td><td><asp:TextBox id="txtOrg1" runat="server" Columns="6" /></td>
<td>Org 2</td><td><asp:TextBox id="txtOrg2" runat="server" /></td>
<td>Org 3</td><td><asp:TextBox id="txtOrg3" runat="server" /></td>
<td>Email</td><td><asp:TextBox id="txtEmail" runat="server" /></td></tr>
<tr><td>Phone</td><td><asp:TextBox id="txtPhone" runat="server" Columns="6" /></td>
<td>Fax</td><td><asp:TextBox id="txtFax" runat="server" /></td>
<td>Mobile</td><td><asp:TextBox id="txtMobile" runat="server" /></td>
<td colspan="2"><asp:CheckBox id="cboxNewNotification" runat="server" Text="Mail when new" /> <asp:CheckBox id="cboxClosedNotification" runat="server" Text="Mail when closed" /></td></tr>
</table>
</fieldset>
