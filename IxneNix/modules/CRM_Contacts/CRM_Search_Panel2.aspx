<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.CRM_Search_Panel2" %>
<html><head><title>Contact</title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
// The chosen contact, as the page that opened the contact search receives it
function Contact() {
    var c = {}, colFields = f('divContact').getElementsByTagName('input');
    for (var i = 0; i < colFields.length; i++) c[colFields[i].name] = colFields[i].value;
    return c;
}
// Hands the contact to the opener's cmdAddContact(mode, slot, contact): slot 1-10, to, cc, bcc or 0
function cmdAdd(strMode, strSlot) {
    var c = Contact(), oOpener = top.opener;
    if (c.ID == '0') { alert('Choose a contact first'); return; }
    if (!oOpener || oOpener.closed || !oOpener.cmdAddContact) { alert('The page that opened this search is closed'); return; }
    oOpener.cmdAddContact(parseInt(strMode, 10), isNaN(strSlot) ? strSlot : parseInt(strSlot, 10), c);
}
function cmdAddTo(strSlot) { cmdAdd(f('txtMode').value, strSlot); }
function cmdEdit() { window.open('CRM_Contact.aspx?recnum=' + Contact().ID, 'contact', 'width=600,height=500,resizable=yes'); }
</script>
</head>
<body>
<form id="Form1" runat="server" onsubmit="return false;">
<input type="hidden" id="txtMode" value="<%# Server.HtmlEncode(Request.QueryString.Get("mode") + "") %>" />
<asp:Panel id="pnlContact1" runat="server">
<div id="divContact">
<input type="hidden" name="ID" value="<%# oOHSContacts.ID %>" /><input type="hidden" name="CID" value="<%# oOHSContacts.CID %>" />
<input type="hidden" name="Title" value="<%# Server.HtmlEncode(oOHSContacts.Title + "") %>" />
<input type="hidden" name="FirstName" value="<%# Server.HtmlEncode(oOHSContacts.FirstName + "") %>" />
<input type="hidden" name="MiddleName" value="<%# Server.HtmlEncode(oOHSContacts.MiddleName + "") %>" />
<input type="hidden" name="Surname" value="<%# Server.HtmlEncode(oOHSContacts.Surname + "") %>" />
<input type="hidden" name="KnownAs" value="<%# Server.HtmlEncode(oOHSContacts.KnownAs + "") %>" />
<input type="hidden" name="Company" value="<%# Server.HtmlEncode(oOHSContacts.Company + "") %>" />
<input type="hidden" name="JobTitle" value="<%# Server.HtmlEncode(oOHSContacts.JobTitle + "") %>" />
<input type="hidden" name="EmployeeNumber" value="<%# Server.HtmlEncode(oOHSContacts.EmployeeNumber + "") %>" />
<input type="hidden" name="Org1" value="<%# Server.HtmlEncode(oOHSContacts.Org1 + "") %>" />
<input type="hidden" name="Org2" value="<%# Server.HtmlEncode(oOHSContacts.Org2 + "") %>" />
<input type="hidden" name="Org3" value="<%# Server.HtmlEncode(oOHSContacts.Org3 + "") %>" />
<input type="hidden" name="Phone" value="<%# Server.HtmlEncode(oOHSContacts.Phone + "") %>" />
<input type="hidden" name="Fax" value="<%# Server.HtmlEncode(oOHSContacts.Fax + "") %>" />
<input type="hidden" name="Mobile" value="<%# Server.HtmlEncode(oOHSContacts.Mobile + "") %>" />
<input type="hidden" name="Email" value="<%# Server.HtmlEncode(oOHSContacts.Email + "") %>" />
</div>
<table>
<tr><td>Name</td><td><%# Server.HtmlEncode(oOHSContacts.FullName + "") %></td></tr>
<tr><td>Company</td><td><%# Server.HtmlEncode(oOHSContacts.Company + "") %></td></tr>
<tr><td>Position</td><td><%# Server.HtmlEncode(oOHSContacts.JobTitle + "") %></td></tr>
<tr><td>Division</td><td><%# Server.HtmlEncode(oOHSContacts.Org1 + "") %></td></tr>
<tr><td>Department</td><td><%# Server.HtmlEncode(oOHSContacts.Org2 + "") %></td></tr>
<tr><td>Phone</td><td><%# Server.HtmlEncode(oOHSContacts.Phone + "") %></td></tr>
<tr><td>Fax</td><td><%# Server.HtmlEncode(oOHSContacts.Fax + "") %></td></tr>
<tr><td>Mobile</td><td><%# Server.HtmlEncode(oOHSContacts.Mobile + "") %></td></tr>
<tr><td>Email</td><td><%# Server.HtmlEncode(oOHSContacts.Email + "") %></td></tr>
</table>
<input type="button" id="btnEdit" runat="server" value="Edit" onclick="cmdEdit();" />
<input type="button" id="btnAdd1" runat="server" value="Add 1" onclick="cmdAddTo('1');" />
<input type="button" id="btnAdd2" runat="server" value="Add 2" onclick="cmdAddTo('2');" />
<input type="button" id="btnAdd3" runat="server" value="Add 3" onclick="cmdAddTo('3');" />
<input type="button" id="btnAdd4" runat="server" value="Add 4" onclick="cmdAddTo('4');" />
<input type="button" id="btnAdd5" runat="server" value="Add 5" onclick="cmdAddTo('5');" />
<input type="button" id="btnAdd6" runat="server" value="Add 6" onclick="cmdAddTo('6');" />
<input type="button" id="btnAdd7" runat="server" value="Add 7" onclick="cmdAddTo('7');" />
<input type="button" id="btnAdd8" runat="server" value="Add 8" onclick="cmdAddTo('8');" />
<input type="button" id="btnAdd9" runat="server" value="Add 9" onclick="cmdAddTo('9');" />
<input type="button" id="btnAdd10" runat="server" value="Add 10" onclick="cmdAddTo('10');" />
<input type="button" id="btnAddTo" runat="server" value="To" onclick="cmdAddTo('to');" />
<input type="button" id="btnAddCc" runat="server" value="Cc" onclick="cmdAddTo('cc');" />
<input type="button" id="btnAddBcc" runat="server" value="Bcc" onclick="cmdAddTo('bcc');" />
<input type="button" id="btnAddAsset" runat="server" value="Assign to asset" onclick="cmdAddTo('0');" />
<input type="button" id="btnAdd" runat="server" value="Add" />
</asp:Panel>
</form>
</body></html>
