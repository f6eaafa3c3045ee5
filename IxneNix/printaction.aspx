<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.printaction" %>
<html>
<head><title>Print</title></head>
<body onload="window.print();">
<form id="Form1" method="post" runat="server">
<table width="100%"><tr><td><h3><asp:Literal id="LiteralTitle" runat="server" /></h3></td><td align="right"><asp:Image id="imgCorporateLogo1" runat="server" /></td></tr></table>
<input type="hidden" id="txtParentID" value="<%# oRecordActionDetails.ParentID %>" runat="server" />
<h4><asp:Label id="lblLabel1" Text="Action details" runat="server" /></h4>
<table>
<tr><td valign="top"><b>Title</b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.ActionTitle) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel1" Text="Action type" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.ActionType) %></td></tr>
<tr><td valign="top"><b>Status</b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.ActionStatus) %></td></tr>
<tr><td valign="top"><b>Risk</b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.Risk) %></td></tr>
<tr><td valign="top"><b>% complete</b></td><td><%# oRecordActionDetails.PercentComplete %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel2" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.ActionCustom1) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel3" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.ActionCustom2) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel4" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.ActionCustom3) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel5" runat="server" /></b></td><td><%# oRecordActionDetails.ActionCheck1 %></td></tr>
<tr><td valign="top"><b>Logged</b></td><td><%# DateEntered %></td></tr>
<tr><td valign="top"><b>Last updated</b></td><td><%# LastUpdated %></td></tr>
<tr><td valign="top"><b>Started</b></td><td><%# DateStarted %></td></tr>
<tr><td valign="top"><b>Due</b></td><td><%# DueDate %></td></tr>
<tr><td valign="top"><b>Completed</b></td><td><%# DateCompleted %></td></tr>
<tr><td valign="top"><b>Details</b></td><td><%# oRecordActionDetails.ActionDescription %></td></tr>
<tr><td valign="top"><b>Notes</b></td><td><%# oRecordActionDetails.Notes %></td></tr>
<tr><td valign="top"><b>Resolution</b></td><td><%# oRecordActionDetails.Resolution %></td></tr>
</table>
<h4><asp:Label id="lblLabel2" Text="Assigned to" runat="server" /></h4>
<table>
<tr><td valign="top"><b>Name</b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToFirstName + " " + oRecordActionDetails.AssignedToLastName) %></td></tr>
<tr><td valign="top"><b>Company</b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToCompanyName) %></td></tr>
<tr><td valign="top"><b>Email</b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToEmail) %></td></tr>
<tr><td valign="top"><b>Phone</b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToPhone) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel15" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToDivision) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel16" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToDepartment) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel17" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToLocation) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel18" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToComputer) %></td></tr>
<tr><td valign="top"><b><asp:Label id="lblCustLabel19" runat="server" /></b></td><td><%# HttpUtility.HtmlEncode(oRecordActionDetails.AssignedToUsername) %></td></tr>
<tr><td valign="top"><b>Escalation 1</b></td><td><%# Trigger1 %> <%# HttpUtility.HtmlEncode(oRecordActionDetails.Recipients1) %></td></tr>
<tr><td valign="top"><b>Escalation 2</b></td><td><%# Trigger2 %> <%# HttpUtility.HtmlEncode(oRecordActionDetails.Recipients2) %></td></tr>
<tr><td valign="top"><b>Escalation 3</b></td><td><%# Trigger3 %> <%# HttpUtility.HtmlEncode(oRecordActionDetails.Recipients3) %></td></tr>
<tr><td valign="top"><b>Escalation 4</b></td><td><%# Trigger4 %> <%# HttpUtility.HtmlEncode(oRecordActionDetails.Recipients4) %></td></tr>
<tr><td valign="top"><b>Escalation 5</b></td><td><%# Trigger5 %> <%# HttpUtility.HtmlEncode(oRecordActionDetails.Recipients5) %></td></tr>
</table>
</form>
</body>
</html>
