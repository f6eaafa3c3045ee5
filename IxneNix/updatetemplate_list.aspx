<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.updatetemplate_list" %>
<html>
<head><title>Update templates</title>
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
<p><script type="text/javascript">
for (var i = 1; i <= 26; i++) document.write('<a href="updatetemplate_list.aspx?alpha=' + i + '">' + String.fromCharCode(64 + i) + '</a> ');
</script><a href="updatetemplate_list.aspx?alpha=27">All</a></p>
<asp:DataGrid id="dgTemplates" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckTemplate" Width="100%" CellPadding="3">
<Columns>
<asp:BoundColumn DataField="TemplateName" HeaderText="Template" />
<asp:TemplateColumn HeaderText="Last update"><ItemTemplate><asp:Label id="lastdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</body>
</html>
