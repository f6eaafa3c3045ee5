<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.news_list" %>
<html>
<head><title>Hot News</title>
<script type="text/javascript">
var oSelectedRow = null;
function cmdSelect(oRow, strID, strTitle) {
    if (oSelectedRow) oSelectedRow.style.backgroundColor = '';
    oRow.style.backgroundColor = '#CCCCFF'; oSelectedRow = oRow;
    parent.strSelectedID = strID; parent.strSelectedTitle = strTitle;
}
function cmdAlpha(n) {
    var q = location.search.match(/recordtypeid=(\d*)/);
    location.href = 'news_list.aspx?alpha=' + n + (q ? '&recordtypeid=' + q[1] : '');
}
</script>
</head>
<body>
<p><script type="text/javascript">
for (var i = 1; i <= 26; i++) document.write('<a href="javascript:cmdAlpha(' + i + ');">' + String.fromCharCode(64 + i) + '</a> ');
</script><a href="javascript:cmdAlpha(27);">All</a></p>
<asp:DataGrid id="dgNews" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckNews" Width="100%" CellPadding="3">
<Columns>
<asp:BoundColumn DataField="NewsTitle" HeaderText="Title" />
<asp:BoundColumn DataField="RecordType" HeaderText="Record type" />
<asp:TemplateColumn HeaderText="Start"><ItemTemplate><asp:Label id="startdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="End"><ItemTemplate><asp:Label id="enddate" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</body>
</html>
