<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.HotNews" %>
<html>
<head><title>Hot News</title>
<script type="text/javascript">
var oSelectedRow = null;
function cmdRecordClick(oRow) {
    if (oSelectedRow) oSelectedRow.style.backgroundColor = '';
    oRow.style.backgroundColor = '#CCCCFF'; oSelectedRow = oRow;
}
function cmdRecordDblClick(oRow) {
    var oCell = oRow.cells[oRow.cells.length - 1];
    oCell.style.display = (oCell.style.display == 'none') ? '' : 'none';
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<h3>Hot News</h3>
<asp:DataGrid id="dgHotNews" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckNews" Width="100%" CellPadding="3">
<Columns>
<asp:BoundColumn DataField="NewsTitle" HeaderText="Title" />
<asp:BoundColumn DataField="CategoryTitle" HeaderText="Category" />
<asp:TemplateColumn HeaderText="Date"><ItemTemplate><asp:Label id="daterange" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="NewsItem" HeaderText="News" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
