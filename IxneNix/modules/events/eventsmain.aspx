<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.eventsmain" %>
<html>
<head><title>Events</title>
<script type="text/javascript">
var strSelectedID = '', strSelectedTitle = '';
function cmdOpen(strURL) {
    var w = window.open(strURL, 'manage_events', 'width=760,height=640,resizable=yes,scrollbars=yes');
    var t = setInterval(function () { if (w.closed) { clearInterval(t); cmdRefresh(); } }, 500);
}
function cmdAdd() { cmdOpen('manage_events.aspx'); }
function cmdEdit() { if (strSelectedID != '') cmdOpen('manage_events.aspx?eventid=' + strSelectedID); }
function cmdRemove() {
    if (strSelectedID == '' || !confirm('Remove ' + strSelectedTitle + '?')) return;
    var oList = document.getElementById('frmList').contentWindow.location;
    oList.href = oList.href.replace(/&(del|eventid)=[^&]*/g, '') + '&del=1&eventid=' + strSelectedID; strSelectedID = '';
}
function cmdRefresh() { document.getElementById('frmList').contentWindow.location.reload(); }
function cmdApply() { top.returnValue = strSelectedID + ',' + strSelectedTitle; top.close(); }
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="hdnQueueID" runat="server" />
<table width="100%">
<tr><td id="cellIFRAME" runat="server"><iframe id="frmList" name="frmList" width="100%" height="480" frameborder="0" src="events_list.aspx?recordtypeid=<%# hdnQueueID.Value %>"></iframe></td>
<td id="cellButtons" runat="server" valign="top">
<input type="button" id="btnAdd" value="Add" runat="server" onclick="cmdAdd();"><br>
<input type="button" id="btnEdit" value="Edit" runat="server" onclick="cmdEdit();"><br>
<input type="button" id="btnRemove" value="Remove" runat="server" onclick="cmdRemove();"><br>
<input type="button" id="btnRefresh" value="Refresh" runat="server" onclick="cmdRefresh();"></td></tr>
<tr><td colspan="2"><input type="button" id="btnApply" value="Apply" runat="server" onclick="cmdApply();"></td></tr>
</table>
</form>
</body>
</html>
