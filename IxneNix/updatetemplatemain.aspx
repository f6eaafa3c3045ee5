<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.updatetemplatemain" %>
<html>
<head><title>Update templates</title>
<script type="text/javascript">
var strSelectedID = '', strSelectedTitle = '';
function cmdList() { return document.getElementById('frmList').contentWindow.location; }
function cmdEdit() { if (strSelectedID != '') window.open('updatetemplate.asmx/UpdateTemplate?intTemplateID=' + strSelectedID, 'template', 'width=640,height=480,resizable=yes,scrollbars=yes'); }
function cmdRemove() {
    if (strSelectedID == '' || !confirm('Remove ' + strSelectedTitle + '?')) return;
    var s = cmdList().search.replace(/[?&](del|templateid)=[^&]*/g, '').replace(/^&/, '?');
    cmdList().href = 'updatetemplate_list.aspx' + (s ? s + '&' : '?') + 'del=1&templateid=' + strSelectedID;
    strSelectedID = '';
}
function cmdRefresh() { cmdList().reload(); }
function cmdApply() {
    if (strSelectedID == '') return;
    if (top.opener && top.opener.cmdSetTemplate) top.opener.cmdSetTemplate(strSelectedID, strSelectedTitle);
    top.returnValue = strSelectedID + ',' + strSelectedTitle; top.close();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<table width="100%">
<tr><td id="cellIFRAME" runat="server"><iframe id="frmList" name="frmList" width="100%" height="480" frameborder="0" src="updatetemplate_list.aspx"></iframe></td>
<td id="cellButtons" runat="server" valign="top">
<input type="button" id="btnAdd" value="Add" runat="server" disabled="disabled" title="No template editor"><br>
<input type="button" id="btnEdit" value="View" runat="server" onclick="cmdEdit();"><br>
<input type="button" id="btnRemove" value="Remove" runat="server" onclick="cmdRemove();"><br>
<input type="button" id="btnRefresh" value="Refresh" runat="server" onclick="cmdRefresh();"></td></tr>
<tr><td colspan="2"><input type="button" id="btnApply" value="Apply" runat="server" onclick="cmdApply();"></td></tr>
</table>
</form>
</body>
</html>
