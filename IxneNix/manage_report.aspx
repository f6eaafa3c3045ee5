<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.manage_report" ValidateRequest="false" %>
<html>
<head><title>Manage Report</title></head>
<body>
<form id="Form1" runat="server">
<h3><asp:Literal id="LiteralTitle" runat="server" /></h3>
<input type="hidden" id="txtReportID" runat="server" />
<table>
<tr><td>Name</td><td><asp:TextBox id="txtReportName" runat="server" Columns="60" /></td></tr>
<tr><td>Description</td><td><asp:TextBox id="txtDescription" runat="server" TextMode="MultiLine" Rows="3" Columns="70" /></td></tr>
<tr><td>Security</td><td><select id="lstType" runat="server"></select> <input type="checkbox" id="cboxStatus" runat="server" /> Active</td></tr>
<tr><td>Date entered</td><td><asp:TextBox id="txtDateEntered" runat="server" /> Last updated <asp:TextBox id="txtLastUpdated" runat="server" /></td></tr>
<tr><td valign="top">Template (XML)</td><td><asp:TextBox id="txtReport" runat="server" TextMode="MultiLine" Rows="22" Columns="90" /></td></tr>
</table>
<input type="button" id="btnOK" runat="server" value="OK" onclick="document.getElementById('Form1').submit();" />
<input type="button" id="btnCancel" runat="server" value="Cancel" onclick="top.window.close();" />
</form>
</body>
</html>
