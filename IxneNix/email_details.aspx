<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.email_details" %>
<html><head><title><asp:Literal id="LiteralTitle" runat="server" /></title>
<script>function cmdLoad() { document.getElementById('divMessage').innerHTML = document.getElementById('hdnMessage').value; }</script></head>
<body onload="cmdLoad();">
<form id="Form1" runat="server">
<input type="hidden" id="hdnMessage" runat="server">
<table>
<tr><td><asp:Label id="lblCustLabel1" runat="server" /></td><td><%# oMailDetails1.MailID %></td></tr>
<tr><td>Received</td><td><%# oMailDetails1.DisplayDateEntered %></td></tr>
<tr><td>Description</td><td><div id="divDescription" runat="server"></div></td></tr>
<tr><td>From</td><td><asp:TextBox id="txtFrom" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>To</td><td><asp:TextBox id="txtTo" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>Cc</td><td><asp:TextBox id="txtCc" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>Bcc</td><td><asp:TextBox id="txtBcc" runat="server" ReadOnly="true" Columns="60" /></td></tr>
<tr><td>Subject</td><td><%# Server.HtmlEncode(oMailDetails1.Subject) %></td></tr>
<tr><td>Message</td><td><div id="divMessage" runat="server"></div></td></tr>
<tr><td>Attachments</td><td><div id="divAttachments" runat="server"></div></td></tr>
</table>
<input type="button" value="Close" onclick="window.close();">
</form>
</body></html>
