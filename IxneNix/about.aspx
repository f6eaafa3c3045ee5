<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.about" %>
<html><head><title>About <%# Product %></title></head>
<body>
<form id="Form1" runat="server">
<h3><%# Title %></h3>
<table>
<tr><td>Product</td><td><%# Product %></td></tr>
<tr><td>Version</td><td><%# Version %></td></tr>
<tr><td>Description</td><td><%# Description %></td></tr>
<tr><td>Company</td><td><%# Company %></td></tr>
<tr><td>Copyright</td><td><%# Copyright %></td></tr>
<tr><td>Assembly</td><td><%# AsmName %></td></tr>
<tr><td>Full name</td><td><%# AsmFQName %></td></tr>
<tr><td>Code base</td><td><%# CodeBase %></td></tr>
</table>
<input type="button" value="Close" onclick="window.close();">
</form>
</body></html>
