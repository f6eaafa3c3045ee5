<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.reportsmain" %>
<html>
<head><title>Reports</title>
<script type="text/javascript">
var strSelectedID = '', strSelectedTitle = '';
function cmdList() { return document.getElementById('SysReportFrame').contentWindow.location; }
function cmdOpen(strURL) {
    var w = window.open(strURL, 'manage_report', 'width=760,height=640,resizable=yes,scrollbars=yes');
    var t = setInterval(function () { if (w.closed) { clearInterval(t); cmdRefresh(); } }, 500);
}
function cmdAdd() { cmdOpen('manage_report.aspx'); }
function cmdEdit() { if (strSelectedID != '') cmdOpen('manage_report.aspx?reportid=' + strSelectedID); }
function cmdRemove() {
    if (strSelectedID == '' || !confirm('Remove ' + strSelectedTitle + '?')) return;
    var oList = cmdList();
    oList.href = oList.href.replace(/&(del|reportid)=[^&]*/g, '') + '&del=1&reportid=' + strSelectedID; strSelectedID = '';
}
function cmdRefresh() { cmdList().href = cmdList().href.replace(/&(del|reportid)=[^&]*/g, ''); }
function cmdApply() {
    if (strSelectedID == '') return;
    if (top.opener && top.opener.cmdSetReport) top.opener.cmdSetReport(strSelectedID, strSelectedTitle);
    top.returnValue = strSelectedID + ',' + strSelectedTitle; top.close();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="txtDMode" runat="server" />
<table width="100%">
<tr><td id="cellIFRAME" runat="server"><iframe id="SysReportFrame" runat="server" width="100%" height="480" frameborder="0"></iframe></td>
<td id="cellButtons" runat="server" valign="top">
<input type="button" id="btnAdd" value="Add" runat="server" onclick="cmdAdd();"><br>
<input type="button" id="btnEdit" value="Edit" runat="server" onclick="cmdEdit();"><br>
<input type="button" id="btnRemove" value="Remove" runat="server" onclick="cmdRemove();"><br>
<input type="button" id="btnRefresh" value="Refresh" runat="server" onclick="cmdRefresh();"><br>
<input type="button" value="Run" onclick="window.open('reporting-dashboard.aspx', 'dashboard', 'width=900,height=700,resizable=yes,scrollbars=yes');"></td></tr>
<tr><td colspan="2"><input type="button" id="btnApply" value="Apply" runat="server" onclick="cmdApply();"></td></tr>
</table>
</form>
</body>
</html>
