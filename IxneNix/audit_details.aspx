<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.audit_details" %>
<html><head><title><asp:Literal id="LiteralTitle" runat="server" /></title>
<script>function cmdLoad() { document.getElementById('divMessage').innerHTML = document.getElementById('hdnMessage').value; }</script></head>
<body onload="cmdLoad();">
<form id="Form1" runat="server">
<input type="hidden" id="hdnMessage" runat="server">
<table>
<tr><td><asp:Label id="lblCustLabel1" runat="server" /></td><td><%# oAuditDetails1.ParentID %></td></tr>
<tr><td>Action</td><td><%# Server.HtmlEncode(oAuditDetails1.ActionName) %></td></tr>
<tr><td>Date</td><td><%# oAuditDetails1.ActionDate %></td></tr>
<tr><td>Logged by</td><td><%# Server.HtmlEncode(oAuditDetails1.LoggedByFirstName + " " + oAuditDetails1.LoggedByLastName) %></td></tr>
<tr><td>Description</td><td><div id="divDescription" runat="server"></div></td></tr>
<tr><td>From</td><td><asp:TextBox id="txtFrom" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>To</td><td><asp:TextBox id="txtTo" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>Cc</td><td><asp:TextBox id="txtCc" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>Bcc</td><td><asp:TextBox id="txtBcc" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>Subject</td><td><%# Server.HtmlEncode(oAuditDetails1.Subject) %></td></tr>
<tr><td>Message</td><td><div id="divMessage" runat="server"></div></td></tr>
</table>
<input type="button" value="Close" onclick="window.close();">
</form>
</body></html>
