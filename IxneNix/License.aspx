<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.License" %>
<html><head><title>Licence</title></head>
<body>
<h3>Licence</h3>
<p><asp:Label id="lblSysMessage" runat="server" /></p>
<p>Please contact your system administrator: <asp:HyperLink id="hlkAdminEmail" runat="server" /></p>
</body></html>
