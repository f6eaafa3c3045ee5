<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.recordtype_list" %>
<html>
<head><title>Record types</title>
<script type="text/javascript">
var oSelectedRow = null;
function cmdSelect(oRow, strID, strTitle) {
    if (oSelectedRow) oSelectedRow.style.backgroundColor = '';
    oRow.style.backgroundColor = '#CCCCFF'; oSelectedRow = oRow;
    parent.strSelectedID = strID; parent.strSelectedTitle = strTitle;
}
</script>
</head>
<body>
<asp:DataGrid id="dgRecordTypes" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckRecordType" Width="100%" CellPadding="3">
<Columns>
<asp:BoundColumn DataField="RecordTypeID" HeaderText="ID" />
<asp:TemplateColumn HeaderText="Record type"><ItemTemplate><asp:Label id="lblRecordType" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</body>
</html>
