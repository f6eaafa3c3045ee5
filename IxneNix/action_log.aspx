<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.action_log" %>
<html><head><title>Audit Log</title>
<script>
function cmdRecordClick(oRow, strActionCount) {
  window.open('audit_details.aspx?actioncount=' + strActionCount, 'audit' + strActionCount, 'width=700,height=500,resizable=yes,scrollbars=yes');
}
function cmdRecordDblClick(oRow, strActionCount) { cmdRecordClick(oRow, strActionCount); }
</script></head>
<body>
<form id="Form1" runat="server">
<asp:DataGrid id="dgAuditLog" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckAuditLog" Width="100%">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgEmailUpdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Date"><ItemTemplate><asp:Label id="lblActionDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ActionName" HeaderText="Action" />
<asp:TemplateColumn HeaderText="Details"><ItemTemplate><asp:Label id="lblDetails" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Logged By"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "ABFN") %> <%# DataBinder.Eval(Container.DataItem, "ABLN") %></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
