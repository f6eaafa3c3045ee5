<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.asset_search" %>
<html><head><title>Asset search</title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
function cmdSubmit() { document.forms[0].submit(); }
function cmdSearch() { f('txtPageNum').value = '1'; f('txtDir').value = '0'; cmdSubmit(); }
function cmdSort(intOrderBy) { f('txtOrderByID').value = intOrderBy; cmdSubmit(); }
function cmdPrev() { f('txtDir').value = '-1'; cmdSubmit(); }
function cmdNext() { f('txtDir').value = '1'; cmdSubmit(); }
function ontabChange1(strTab) { }
function cmdRecordClick(oRow, intAssetID) {
    var colRows = oRow.parentNode.rows;
    for (var i = 0; i < colRows.length; i++) colRows[i].style.outline = '';
    oRow.style.outline = '2px solid #3366cc';
}
function cmdRecordDblClick(oRow, intAssetID) {
    window.open('manage_asset.aspx?assetid=' + intAssetID, 'asset' + intAssetID, 'width=900,height=650,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<table><tr><asp:Literal id="ltSearchTab" runat="server" /></tr></table>
<input type="hidden" id="txtOrderByID" runat="server" /><input type="hidden" id="txtMaxPages" runat="server" />
<input type="hidden" id="txtDir" runat="server" value="0" />
<input type="hidden" id="startDate" runat="server" /><input type="hidden" id="endDate" runat="server" />
<table>
<tr><td>Keywords</td><td><asp:TextBox id="txtKeywords" runat="server" Columns="40" /></td></tr>
<tr><td>Search using</td><td><asp:DropDownList id="lstSearchUsing" runat="server" /></td></tr>
<tr><td>Search within</td><td><asp:DropDownList id="lstSearchWithin" runat="server" /></td></tr>
<tr><td>Status</td><td><asp:DropDownList id="lstStatus" runat="server" /></td></tr>
<tr><td></td><td><input type="button" value="Search" onclick="cmdSearch();" /></td></tr>
</table>
<div style="display:none"><asp:DropDownList id="lstDateField" runat="server" /><asp:Label id="lblTemp" runat="server" />
<select id="field2" runat="server"></select><select id="field3" runat="server"></select><select id="field4" runat="server"></select>
<select id="field5" runat="server"></select><select id="field6" runat="server"></select><select id="field7" runat="server"></select></div>
<table id="tblPager" runat="server"><tr><td>
<input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="cmdPrev();" />
Page <input type="text" id="txtPageNum" runat="server" size="3" onchange="f('txtDir').value = '0'; cmdSubmit();" /> (<asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" />)
<input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="cmdNext();" />
<asp:Label id="lblNumRecords" runat="server" /> records</td></tr></table>
<asp:Literal id="ltSysMsg" runat="server" />
<asp:DataGrid id="dgAssets" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckAsset" CellPadding="2" BorderWidth="1" style="cursor:pointer">
<HeaderStyle Font-Bold="True" BackColor="#DDDDDD" />
<Columns>
<asp:BoundColumn DataField="RowNum" />
<asp:BoundColumn DataField="AssetDisplayID" />
<asp:BoundColumn DataField="AssetType" />
<asp:BoundColumn DataField="Model" />
<asp:BoundColumn DataField="ComputerName" />
<asp:BoundColumn DataField="SerialNumber" />
<asp:BoundColumn DataField="AssignedTo" />
<asp:BoundColumn DataField="Division" />
<asp:BoundColumn DataField="BDepartment" />
<asp:BoundColumn DataField="Location" />
<asp:BoundColumn DataField="AssetStatus" />
</Columns>
</asp:DataGrid>
</form>
</body></html>
