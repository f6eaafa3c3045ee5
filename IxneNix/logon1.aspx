<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.Logon1" %>
<html>
<head><title>IxneNix - Sign on</title>
<script type="text/javascript">
function cmdSubmit() { document.getElementById('Form1').submit(); }
function Check_Keys() {
    if (window.event && window.event.keyCode == 13) { cmdSubmit(); return false; }
    return true;
}
</script>
</head>
<body id="pgBody" runat="server">
<form id="Form1" method="post" runat="server">
<h3>IxneNix</h3>
<table>
<tr id="trSite" runat="server"><td>Site</td><td><asp:Label id="lblSiteName" runat="server" /></td></tr>
<tr><td>Username</td><td><asp:TextBox id="txtUsername" runat="server" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="txtPassword" TextMode="Password" runat="server" /></td></tr>
<tr><td></td><td><input type="submit" id="btnLogon" value="Sign on" runat="server" /></td></tr>
</table>
<input type="hidden" id="hdnPassword" runat="server" />
<p><asp:Label id="lblLabel1" runat="server" /></p>
<table id="tbSites" runat="server">
<tr><td>Sites</td></tr>
<tr><td><asp:ListBox id="lstSites" Rows="5" runat="server" /></td></tr>
<tr><td><input type="submit" id="btnSet" value="Set site" runat="server" /></td></tr>
</table>
</form>
</body>
</html>
