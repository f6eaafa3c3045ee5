<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.CRM_Contact" %>
<html><head><title>Contact</title></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="txtContactID" runat="server" /><input type="hidden" id="txtCompanyID" runat="server" />
<input type="hidden" id="txtRecNum" runat="server" />
<table>
<tr><td>Title</td><td><asp:DropDownList id="lstTitle" runat="server" /></td></tr>
<tr><td>First name</td><td><asp:TextBox id="txtFirst" runat="server" /></td></tr>
<tr><td>Middle name</td><td><asp:TextBox id="txtMiddle" runat="server" /></td></tr>
<tr><td>Last name</td><td><asp:TextBox id="txtLast" runat="server" /></td></tr>
<tr><td>Known as</td><td><asp:TextBox id="txtKnownAs" runat="server" /></td></tr>
<tr><td>Company</td><td><asp:TextBox id="txtCompany" runat="server" /></td></tr>
<tr><td>Position</td><td><asp:TextBox id="txtPosition" runat="server" /></td></tr>
<tr><td>Division</td><td><asp:TextBox id="txtDivision" runat="server" /></td></tr>
<tr><td>Department</td><td><asp:TextBox id="txtDepartment" runat="server" /></td></tr>
<tr><td>Phone</td><td><asp:TextBox id="txtPhone" runat="server" /></td></tr>
<tr><td>Fax</td><td><asp:TextBox id="txtFax" runat="server" /></td></tr>
<tr><td>Mobile</td><td><asp:TextBox id="txtMobile" runat="server" /></td></tr>
<tr><td>Email</td><td><asp:TextBox id="txtEmail" runat="server" /></td></tr>
<tr><td>Custom</td><td><asp:DropDownList id="lstTCustom1" runat="server"><asp:ListItem Value="">{ Select Below }</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>Notes</td><td><asp:TextBox id="txtNotes" runat="server" TextMode="MultiLine" Rows="3" Columns="40" /></td></tr>
</table>
<input type="button" id="btnUpdate" runat="server" value="Save" onclick="document.forms[0].submit();" />
<input type="button" id="btnCancel" runat="server" value="Cancel" onclick="window.close();" />
</form>
</body></html>
