<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.printevent" %>
<html>
<head><title>Event - <%# oEventDetails.EventTitle %></title></head>
<body onload="window.print();">
<form id="Form1" runat="server">
<asp:Image id="imgCorporateLogo1" runat="server" ImageUrl="~/images/logo.gif" />
<h3><%# oEventDetails.EventTitle %></h3>
<table>
<tr><td>Category</td><td><%# oEventDetails.Category %></td></tr>
<tr><td>Owner</td><td><%# oEventDetails.RecordType %></td></tr>
<tr><td>Start</td><td><%# StartDate %></td></tr>
<tr><td>End</td><td><%# EndDate %></td></tr>
<tr><td>Entered</td><td><%# DateEntered %></td></tr>
<tr><td>Last updated</td><td><%# LastUpdated %></td></tr>
</table>
<p><%# oEventDetails.EventItem %></p>
</form>
</body>
</html>
