<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.assetmain" %>
<html><head><title>Assets</title>
<script type="text/javascript">
var intAlpha = 1, intAssetID = 0, strAssetDisplayID = '';
function f(strID) { return document.getElementById(strID); }
function cmdList(strExtra) {
    intAssetID = 0;
    frames['frmAssets'].location.href = 'asset_list.aspx?alpha=' + intAlpha + '&filter=' + f('lstFilter').value + (strExtra || '');
}
function cmdAlpha(intNewAlpha) { intAlpha = intNewAlpha; cmdList(); }
function cmdRecordClick(intID, strDisplayID) { intAssetID = intID; strAssetDisplayID = strDisplayID; }
function cmdRecordDblClick(intID) { intAssetID = intID; if (f('btnApply')) cmdApply(); else cmdEdit(); }
function cmdOpen(intID) { window.open('manage_asset.aspx?assetid=' + intID, 'asset' + intID, 'width=900,height=650,resizable=yes,scrollbars=yes'); }
function cmdAdd() { cmdOpen(0); }
function cmdEdit() { if (intAssetID == 0) alert('Select an asset first'); else cmdOpen(intAssetID); }
function cmdRemove() {
    if (intAssetID == 0) { alert('Select an asset first'); return; }
    if (confirm('Delete asset ' + strAssetDisplayID + '?')) cmdList('&del=1&assetid=' + intAssetID);
}
function cmdRefresh() { cmdList(); }
function cmdApply() {
    if (intAssetID == 0) { alert('Select an asset first'); return; }
    if (window.opener && window.opener.cmdSetAsset) window.opener.cmdSetAsset(intAssetID, strAssetDisplayID);
    window.close();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<table width="100%">
<tr><td colspan="2">Filter by <select id="lstFilter" runat="server" onchange="cmdList();">
<option value="1">Asset ID</option><option value="2">Surname</option><option value="3">First name</option></select>
<script type="text/javascript">
for (var i = 1; i <= 26; i++) document.write('<a href="javascript:cmdAlpha(' + i + ');">' + String.fromCharCode(64 + i) + '</a> ');
</script><a href="javascript:cmdAlpha(27);">All</a></td></tr>
<tr><td id="cellButtons" runat="server" valign="top" width="90">
<input type="button" id="btnAdd" runat="server" value="Add" onclick="cmdAdd();" /><br />
<input type="button" id="btnEdit" runat="server" value="Edit" onclick="cmdEdit();" /><br />
<input type="button" id="btnRemove" runat="server" value="Remove" onclick="cmdRemove();" /><br />
<input type="button" id="btnRefresh" runat="server" value="Refresh" onclick="cmdRefresh();" /></td>
<td id="cellIFRAME" runat="server"><iframe name="frmAssets" src="asset_list.aspx" width="100%" height="450"></iframe></td></tr>
<tr><td colspan="2"><input type="button" id="btnApply" runat="server" value="Apply" onclick="cmdApply();" /></td></tr>
</table>
</form>
</body></html>
