<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.report_list" %>
<html>
<head><title>Reports</title>
<script type="text/javascript">
var oSelectedRow = null;
function cmdSelect(oRow, strID, strTitle) {
    if (oSelectedRow) oSelectedRow.style.backgroundColor = '';
    oRow.style.backgroundColor = '#CCCCFF'; oSelectedRow = oRow;
    parent.strSelectedID = strID; parent.strSelectedTitle = strTitle;
}
function cmdAlpha(n) {
    var q = location.search.match(/dmode=(\d*)/);
    location.href = 'report_list.aspx?alpha=' + n + (q ? '&dmode=' + q[1] : '');
}
</script>
</head>
<body>
<p><script type="text/javascript">
for (var i = 1; i <= 26; i++) document.write('<a href="javascript:cmdAlpha(' + i + ');">' + String.fromCharCode(64 + i) + '</a> ');
</script><a href="javascript:cmdAlpha(27);">All</a></p>
<asp:DataGrid id="dgReports" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckReport" Width="100%" CellPadding="3">
<Columns>
<asp:BoundColumn DataField="ReportName" HeaderText="Report" />
<asp:TemplateColumn HeaderText="Type"><ItemTemplate><asp:Label id="lblType" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Last update"><ItemTemplate><asp:Label id="lastdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</body>
</html>
