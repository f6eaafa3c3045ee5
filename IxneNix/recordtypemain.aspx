<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.recordtypemain" %>
<html>
<head><title><asp:Literal id="LiteralTitle" runat="server" /></title>
<script type="text/javascript">
var strSelectedID = '', strSelectedTitle = '';
function cmdList() { return document.getElementById('frmList').contentWindow.location; }
function cmdOpen(strURL) {
    var w = window.open(strURL, 'manage_recordtype', 'width=900,height=700,resizable=yes,scrollbars=yes');
    var t = setInterval(function () { if (w.closed) { clearInterval(t); cmdRefresh(); } }, 500);
}
function cmdAdd() { cmdOpen('manage_recordtype.aspx?recordtypeid=0'); }
function cmdEdit() { if (strSelectedID != '') cmdOpen('manage_recordtype.aspx?recordtypeid=' + strSelectedID); }
function cmdRemove() {
    if (strSelectedID == '' || !confirm('Remove ' + strSelectedTitle + '?')) return;
    cmdList().href = 'recordtype_list.aspx?del=1&recordtypeid=' + strSelectedID; strSelectedID = '';
}
function cmdRefresh() { cmdList().href = 'recordtype_list.aspx'; }
</script>
</head>
<body>
<table cellspacing="0"><tr><asp:Literal id="ltTab1" runat="server" /></tr></table>
<table width="100%">
<tr><td><iframe id="frmList" name="frmList" width="100%" height="480" frameborder="0" src="recordtype_list.aspx"></iframe></td>
<td valign="top">
<input type="button" value="Add" onclick="cmdAdd();"><br>
<input type="button" value="Edit" onclick="cmdEdit();"><br>
<input type="button" value="Remove" onclick="cmdRemove();"><br>
<input type="button" value="Refresh" onclick="cmdRefresh();"></td></tr>
</table>
</body>
</html>
