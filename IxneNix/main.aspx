<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.main" %>
<html><head><title><asp:Literal id="ltPageTitle" runat="server" /></title>
<script type="text/javascript">
var intRecordType = 1, intStatusID = 100, intPreviewPane = 2;
function soapCall(strService, strMethod, strBody, fnDone) {
    var objRequest = new XMLHttpRequest();
    objRequest.open('POST', strService, true);
    objRequest.setRequestHeader('Content-Type', 'text/xml; charset=utf-8');
    objRequest.setRequestHeader('SOAPAction', '"http://tempuri.org/' + strMethod + '"');
    objRequest.onreadystatechange = function () { if (objRequest.readyState == 4 && fnDone) fnDone(objRequest.responseXML); };
    objRequest.send('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body><' + strMethod + ' xmlns="http://tempuri.org/">' + strBody + '</' + strMethod + '></soap:Body></soap:Envelope>');
}
function initGotoMailService() { window.strGotoMailService = 'GotoMailWS_vb.asmx'; }
function initGotoHazardService() { window.strGotoHazardService = 'GotoHazardWS_vb.asmx'; }
function initGotoIncidentService() { window.strGotoIncidentService = 'GotoIncidentWS_vb.asmx'; }
function cmdGotoRecord() {
    var intID = parseInt(document.getElementById('txtGotoID').value, 10);
    if (isNaN(intID)) return;
    window.open(intRecordType == 1 ? 'manage_hazard.aspx?hazardid=' + intID : 'manage_incident.aspx?incidentid=' + intID);
}
function cmdChangeRecordType(intType) { intRecordType = intType; cmdUpdateScreen(); }
function cmdChangeStatus(intStatus) { intStatusID = intStatus; cmdUpdateScreen(); }
function cmdPreviewPane(intMode) { intPreviewPane = intMode; document.getElementById('previewPane').style.display = intMode == 3 ? 'none' : ''; }
function cmdUpdateScreen() {
    var strUserID = document.getElementById('txtUserID').value;
    document.getElementById('listPane').src = intRecordType == 1
        ? 'hazards.aspx?userid=' + strUserID + '&hazardstatusid=' + intStatusID
        : 'incidents.aspx?userid=' + strUserID + '&incidentstatusid=' + intStatusID;
}
function cmdBrowseTo(strURL) { document.getElementById('listPane').src = strURL; }
function simpleClock() { document.getElementById('clock').innerHTML = new Date().toLocaleString(); setTimeout(simpleClock, 1000); }
function buttonClick(objButton, strMenu) { var objMenu = document.getElementById(strMenu); objMenu.style.display = objMenu.style.display == 'block' ? 'none' : 'block'; return false; }
function buttonMouseover(objButton, strMenu) { }
</script></head>
<body id="pgBody" runat="server">
<form id="Form1" runat="server">
<input type="hidden" id="txtUserID" runat="server" />
<table width="100%"><tr>
<td><b><asp:Literal id="Literal3" runat="server" /></b> <asp:Label id="lblUserFullName" runat="server" /> <span id="clock"></span></td>
<td align="right">
<img id="imgButton1" runat="server" /> <img id="imgButton2" runat="server" /> <img id="imgButton3" runat="server" />
<a href="javascript:cmdChangeRecordType(1);">Hazards</a> | <a href="javascript:cmdChangeRecordType(2);">Incidents</a> |
<a href="javascript:cmdBrowseTo('search.aspx');">Search</a> |
<input type="text" id="txtGotoID" size="5"><input type="button" value="Go" onclick="cmdGotoRecord();"> |
<asp:Literal id="Literal2" runat="server" /> <a href="about.aspx" target="_blank">About</a> | <a href="CheckForUpdates.aspx" target="_blank">Updates</a> | <a href="logon1.aspx">Sign off</a>
<div id="adminMenu" style="display:none">
<a href="javascript:cmdBrowseTo('recordtypemain.aspx');">Record types</a> | <a href="javascript:cmdBrowseTo('reports_frame.aspx');">Reports</a> |
<a href="javascript:cmdBrowseTo('modules/helpdesk_kb/articlesmain.aspx');">Articles</a> | <a href="javascript:cmdBrowseTo('modules/hotnews/hotnewsmain.aspx');">News</a> |
<a href="javascript:cmdBrowseTo('modules/events/eventsmain.aspx');">Events</a> | <a href="javascript:cmdBrowseTo('updatetemplatemain.aspx');">Templates</a> |
<a href="javascript:cmdBrowseTo('assetmain.aspx');">Assets</a></div>
</td></tr>
<tr><td colspan="2">Status:
<a href="javascript:cmdChangeStatus(100);">All</a> |
<a href="javascript:cmdChangeStatus(1);"><asp:Label id="lblStatus1" runat="server" /></a> |
<a href="javascript:cmdChangeStatus(2);"><asp:Label id="lblStatus2" runat="server" /></a> |
<a href="javascript:cmdChangeStatus(3);"><asp:Label id="lblStatus3" runat="server" /></a> |
<a href="javascript:cmdChangeStatus(4);"><asp:Label id="lblStatus4" runat="server" /></a> |
<a href="javascript:cmdChangeStatus(5);"><asp:Label id="lblStatus5" runat="server" /></a> |
<a href="javascript:cmdChangeStatus(6);"><asp:Label id="lblStatus6" runat="server" /></a>
<asp:Literal id="Literal4" runat="server" /><asp:Literal id="Literal5" runat="server" /></td></tr>
</table>
<table width="100%" height="85%"><tr>
<td width="15%" valign="top"><iframe src="navbar.aspx" width="100%" height="100%" frameborder="0"></iframe></td>
<td valign="top"><iframe id="listPane" name="listPane" width="100%" height="60%" frameborder="0"></iframe>
<iframe id="previewPane" name="previewPane" width="100%" height="40%" frameborder="0"></iframe></td>
</tr></table>
</form>
</body></html>
