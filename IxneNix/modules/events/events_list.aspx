<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.events_list" %>
<html>
<head><title>Events</title>
<script type="text/javascript">
var oSelectedRow = null;
function cmdSelect(oRow, strID, strTitle) {
    if (oSelectedRow) oSelectedRow.style.backgroundColor = '';
    oRow.style.backgroundColor = '#CCCCFF'; oSelectedRow = oRow;
    parent.strSelectedID = strID; parent.strSelectedTitle = strTitle;
}
function cmdAlpha(n) {
    var q = location.search.match(/recordtypeid=(\d*)/);
    location.href = 'events_list.aspx?alpha=' + n + (q ? '&recordtypeid=' + q[1] : '');
}
</script>
</head>
<body>
<p><script type="text/javascript">
for (var i = 1; i <= 26; i++) document.write('<a href="javascript:cmdAlpha(' + i + ');">' + String.fromCharCode(64 + i) + '</a> ');
</script><a href="javascript:cmdAlpha(27);">All</a></p>
<asp:DataGrid id="dgEvents" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckEvents" Width="100%" CellPadding="3">
<Columns>
<asp:BoundColumn DataField="EventTitle" HeaderText="Title" />
<asp:BoundColumn DataField="RecordType" HeaderText="Record type" />
<asp:TemplateColumn HeaderText="Start"><ItemTemplate><asp:Label id="startdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="End"><ItemTemplate><asp:Label id="enddate" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</body>
</html>
