<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.CRM_Search_Panel1" %>
<html><head><title>Contacts</title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
function cmdSelect(oRow, strContact, strRecNum) {
    var colRows = oRow.parentNode.rows;
    for (var i = 0; i < colRows.length; i++) colRows[i].style.outline = '';
    oRow.style.outline = '2px solid #3366cc';
    window.open('CRM_Search_Panel2.aspx?mode=' + f('txtMode').value + '&rec=' + f('txtRec').value + '&contactid=' + strRecNum, 'frmPanel2');
}
</script>
</head>
<body>
<form id="Form1" runat="server" onsubmit="return false;">
<input type="hidden" id="txtMode" runat="server" /><input type="hidden" id="txtRec" runat="server" />
<b><asp:Label id="txtHeader" runat="server" /></b>
<asp:DataGrid id="dgContacts" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckContact" ShowHeader="False" CellPadding="2" style="cursor:pointer">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Label id="lblContact" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
