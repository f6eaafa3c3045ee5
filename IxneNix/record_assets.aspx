<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.record_assets" %>
<html><head><title>Assets</title>
<script type="text/javascript">
var intSelectedID = 0;
function f(strID) { return document.getElementById(strID); }
function cmdPost(intAssetID, strRemove) { f('hdnAssetID').value = intAssetID; f('hdnRemove').value = strRemove; document.forms[0].submit(); }
function cmdAddByHandle() { if (f('txtAssetHandle').value != '') cmdPost(-99, ''); }
function cmdFindAsset() { window.open('assetmain.aspx?dmode=1', 'assetpicker', 'width=900,height=600,resizable=yes,scrollbars=yes'); }
// Called by assetmain.aspx?dmode=1 (Apply) with the picked asset
function cmdSetAsset(intAssetID, strAssetDisplayID) { cmdPost(intAssetID, ''); }
function cmdRemove() {
    if (intSelectedID == 0) { alert('Select an asset first'); return; }
    if (confirm('Remove the selected asset from this record?')) cmdPost(intSelectedID, '1');
}
function cmdRecordClick(oRow, intAssetID, strDisplayID) {
    var colRows = oRow.parentNode.rows;
    for (var i = 0; i < colRows.length; i++) colRows[i].style.outline = '';
    oRow.style.outline = '2px solid #3366cc';
    intSelectedID = intAssetID;
}
function cmdRecordDblClick(oRow, intAssetID, strDisplayID) {
    window.open('manage_asset.aspx?assetid=' + intAssetID, 'asset' + intAssetID, 'width=900,height=650,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="hdnRecordID" runat="server" /><input type="hidden" id="hdnRecordTypeID" runat="server" />
<input type="hidden" id="hdnAssetID" runat="server" /><input type="hidden" id="hdnRemove" runat="server" />
<table id="tblAssetHeader" runat="server"><tr><td>
<select id="lstAssetHandle" runat="server"><option value="1">Asset ID</option><option value="2">Computer name</option>
<option value="3">Asset tag</option><option value="4">Serial No.</option></select>
<input type="text" id="txtAssetHandle" runat="server" />
<input type="button" value="Add" onclick="cmdAddByHandle();" />
<input type="button" value="Find..." onclick="cmdFindAsset();" />
<input type="button" value="Remove" onclick="cmdRemove();" /></td></tr></table>
<asp:DataGrid id="dgAssets" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckAsset" CellPadding="2" BorderWidth="1" style="cursor:pointer">
<HeaderStyle Font-Bold="True" BackColor="#DDDDDD" />
<Columns>
<asp:BoundColumn DataField="AssetDisplayID" HeaderText="Asset ID" />
<asp:TemplateColumn HeaderText="Last updated"><ItemTemplate><asp:Label id="lastdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<asp:DataGrid id="dgData" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckData" CellPadding="2" BorderWidth="1">
<HeaderStyle Font-Bold="True" BackColor="#DDDDDD" />
<Columns>
<asp:BoundColumn DataField="RecordType" HeaderText="Record" />
<asp:BoundColumn DataField="RecordID" HeaderText="ID" />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:TemplateColumn HeaderText="Entered"><ItemTemplate><asp:Label id="dateEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
