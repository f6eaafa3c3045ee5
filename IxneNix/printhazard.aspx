<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.printhazard" %>
<html>
<head><title>Print</title></head>
<body onload="window.print();">
<form id="Form1" method="post" runat="server">
<table width="100%"><tr><td><h3><asp:Literal id="LiteralTitle" runat="server" /></h3></td><td align="right"><asp:Image id="imgCorporateLogo1" runat="server" /></td></tr></table>
<h4><asp:Label id="lblLabel1" Text="Hazard details" runat="server" /></h4>
<table>
<tr><td valign="top"><b>Reference No.</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.ReferenceNum) %></td></tr>
<tr><td valign="top"><b>Hazard type</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.HazardType) %></td></tr>
<tr><td valign="top"><b>Location</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.Location) %></td></tr>
<tr><td valign="top"><b>Status</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.Status) %></td></tr>
<tr><td valign="top"><b>Date of hazard</b></td><td><%# HazardDate %></td></tr>
<tr><td valign="top"><b>Logged</b></td><td><%# DateEntered %></td></tr>
<tr><td valign="top"><b>Last updated</b></td><td><%# LastUpdated %></td></tr>
<tr><td valign="top"><b>Due</b></td><td><%# DueDate %></td></tr>
<tr><td valign="top"><b>Logged by</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.LoggedBy) %></td></tr>
<tr><td valign="top"><b>Reported by</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.ReportedBy) %></td></tr>
<tr><td valign="top"><b>Received by</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.ReceivedBy) %></td></tr>
<tr><td valign="top"><b>Owner</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.Owner) %></td></tr>
<tr><td valign="top"><b>Description</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.Description) %></td></tr>
<tr><td valign="top"><b>Details</b></td><td><%# oHazardDetails.Details %></td></tr>
<tr><td valign="top"><b>Suggestion</b></td><td><%# oHazardDetails.Suggestion %></td></tr>
<tr><td valign="top"><b>Notes</b></td><td><%# oHazardDetails.Notes %></td></tr>
</table>
<h4><asp:Label id="lblLabel2" Text="Risk assessment" runat="server" /></h4>
<table>
<tr><td valign="top"><b>Consequence</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.Consequence) %></td></tr>
<tr><td valign="top"><b>Likelihood</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.Likelihood) %></td></tr>
<tr><td valign="top"><b>Level of risk</b></td><td><%# HttpUtility.HtmlEncode(oHazardDetails.LevelOfRisk) %> <%# HttpUtility.HtmlEncode(oHazardDetails.ImmediateControls) %></td></tr>
<tr><td valign="top"><b>Controls required</b></td><td><%# oHazardDetails.ControlsRequired %></td></tr>
<tr><td valign="top"><b>Elimination</b></td><td><%# oHazardDetails.Elimination %></td></tr>
<tr><td valign="top"><b>Substitution</b></td><td><%# oHazardDetails.Substitution %></td></tr>
<tr><td valign="top"><b>Engineering</b></td><td><%# oHazardDetails.Engineering %></td></tr>
<tr><td valign="top"><b>Administrative</b></td><td><%# oHazardDetails.Administrative %></td></tr>
<tr><td valign="top"><b>Personal protective equipment</b></td><td><%# oHazardDetails.PersonalProtectiveEquipment %></td></tr>
</table>
</form>
</body>
</html>
