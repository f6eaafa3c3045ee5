<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.printincident" %>
<html>
<head><title>Print</title></head>
<body onload="window.print();">
<form id="Form1" method="post" runat="server">
<table width="100%"><tr><td><h3><asp:Literal id="LiteralTitle" runat="server" /></h3></td><td align="right"><asp:Image id="imgCorporateLogo1" runat="server" /></td></tr></table>
<h4><asp:Label id="lblLabel1" Text="Incident details" runat="server" /></h4>
<table>
<tr><td valign="top"><b>Reference No.</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.ReferenceNum) %></td></tr>
<tr><td valign="top"><b>Location</b></td><td><%# oIncidentDetails.Location %></td></tr>
<tr><td valign="top"><b>Status</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Status) %></td></tr>
<tr><td valign="top"><b>Date of incident</b></td><td><%# IncidentDate %></td></tr>
<tr><td valign="top"><b>Logged</b></td><td><%# DateEntered %></td></tr>
<tr><td valign="top"><b>Last updated</b></td><td><%# LastUpdated %></td></tr>
<tr><td valign="top"><b>Due</b></td><td><%# DueDate %></td></tr>
<tr><td valign="top"><b>Logged by</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.LoggedBy) %></td></tr>
<tr><td valign="top"><b>Reported by</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.ReportedBy) %></td></tr>
<tr><td valign="top"><b>Received by</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.ReceivedBy) %></td></tr>
<tr><td valign="top"><b>Owner</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Owner) %></td></tr>
<tr><td valign="top"><b>Description</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Description) %></td></tr>
<tr><td valign="top"><b>Details</b></td><td><%# oIncidentDetails.Details %></td></tr>
<tr><td valign="top"><b>Witness</b></td><td><%# oIncidentDetails.Witness %></td></tr>
</table>
<h4><asp:Label id="lblLabel2" Text="Outcome and investigation" runat="server" /></h4>
<table>
<tr><td valign="top"><b>Consequence</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Consequence) %></td></tr>
<tr><td valign="top"><b>Primary investigator</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.PrimaryInvestigator) %></td></tr>
<tr><td valign="top"><b>Question 1</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Question1Response) %></td></tr>
<tr><td valign="top"><b>Question 2</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Question2Response) %></td></tr>
<tr><td valign="top"><b>Question 3</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Question3Response) %></td></tr>
<tr><td valign="top"><b>Question 4</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Question4Response) %></td></tr>
<tr><td valign="top"><b>Question 5</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Question5Response) %></td></tr>
<tr><td valign="top"><b>Question 6</b></td><td><%# HttpUtility.HtmlEncode(oIncidentDetails.Question6Response) %></td></tr>
</table>
</form>
</body>
</html>
