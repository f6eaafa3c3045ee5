<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.asset_list" %>
<html><head><title>Asset list</title>
<script type="text/javascript">
function cmdSort(intOrderBy) {
    var strQuery = location.search.replace(/^\?/, '').replace(/(^|&)(orderbyid|del|assetid)=[^&]*/g, '');
    location.href = 'asset_list.aspx?' + strQuery.replace(/^&/, '') + '&orderbyid=' + intOrderBy;
}
function cmdRecordClick(oRow, intAssetID, strAssetDisplayID) {
    var colRows = oRow.parentNode.rows;
    for (var i = 0; i < colRows.length; i++) colRows[i].style.outline = '';
    oRow.style.outline = '2px solid #3366cc';
    if (parent != window && parent.cmdRecordClick) parent.cmdRecordClick(intAssetID, strAssetDisplayID);
}
function cmdRecordDblClick(oRow, intAssetID) {
    if (parent != window && parent.cmdRecordDblClick) parent.cmdRecordDblClick(intAssetID);
    else window.open('manage_asset.aspx?assetid=' + intAssetID, 'asset' + intAssetID, 'width=900,height=650,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<asp:DataGrid id="dgAssets" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckAsset" CellPadding="2" BorderWidth="1" style="cursor:pointer">
<HeaderStyle Font-Bold="True" BackColor="#DDDDDD" />
<Columns>
<asp:BoundColumn DataField="AssetDisplayID" />
<asp:BoundColumn DataField="AssetType" />
<asp:BoundColumn DataField="Model" />
<asp:BoundColumn DataField="SerialNumber" />
<asp:BoundColumn DataField="AssignedTo" />
<asp:BoundColumn DataField="BDepartment" />
<asp:BoundColumn DataField="Location" />
<asp:BoundColumn DataField="AssetStatus" />
<asp:TemplateColumn><ItemTemplate><asp:Label id="lastdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
