<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.navbar" %>
<html><head><title>Navigation</title>
<script type="text/javascript">
function cmdNavigate(strURL) { top.cmdBrowseTo ? top.cmdBrowseTo(strURL) : (top.location.href = strURL); }
</script></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="txtDisplayMode" runat="server" />
<ul>
<li><a href="javascript:cmdNavigate('hazards.aspx');">Hazards</a></li>
<li><a href="javascript:cmdNavigate('incidents.aspx');">Incidents</a></li>
<li><a href="javascript:cmdNavigate('search.aspx');">Search</a></li>
<li><a href="javascript:cmdNavigate('kb_main.aspx');">Knowledge base</a></li>
<li><a href="javascript:cmdNavigate('IxvadorCalendar.aspx?recordtypeid=0');">Calendar</a></li>
<li><a href="javascript:cmdNavigate('assetmain.aspx');">Assets</a></li>
<li><a href="javascript:cmdNavigate('reports_frame.aspx');">Reports</a></li>
</ul>
</form>
</body></html>
