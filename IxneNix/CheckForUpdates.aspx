<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.CheckForUpdates" %>
<html><head><title>Check for updates</title></head>
<body>
<h3>Check for updates</h3>
<p><asp:Label id="lblSysMessage" runat="server" /></p>
<input type="button" value="Close" onclick="window.close();">
</body></html>
