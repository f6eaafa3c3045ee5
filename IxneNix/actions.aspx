<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.Actions" %>
<html><head><title>Actions</title>
<script>
function cmdOpenAction(strActionID) {
  window.open('manage_action_rich.aspx?parentid=' + document.getElementById('hdnParentID').value + '&parenttypeid=' +
    document.getElementById('hdnParentTypeID').value + '&recordactionid=' + strActionID, 'action' + strActionID, 'width=800,height=600,resizable=yes,scrollbars=yes');
}
function cmdRecordClick(oRow, strActionID) { document.getElementById('txtActionID').value = strActionID; cmdOpenAction(strActionID); }
function cmdRecordDblClick(oRow, strActionID) { cmdRecordClick(oRow, strActionID); }
</script></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="txtActionID" runat="server"><input type="hidden" id="hdnParentID" runat="server"><input type="hidden" id="hdnParentTypeID" runat="server">
<table id="tblActionHeader" runat="server"><tr><td><input type="button" value="New action" onclick="cmdOpenAction('0');">
<input type="button" value="Refresh" onclick="window.location.reload();"></td></tr></table>
<asp:DataGrid id="dgActions" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckAction" Width="100%">
<Columns>
<asp:BoundColumn DataField="RecordActionID" HeaderText="Action #" />
<asp:BoundColumn DataField="ActionTitle" HeaderText="Title" />
<asp:BoundColumn DataField="ActionStatus" HeaderText="Status" />
<asp:BoundColumn DataField="PercentComplete" HeaderText="% Complete" />
<asp:BoundColumn DataField="AssignedTo" HeaderText="Assigned To" />
<asp:BoundColumn DataField="Risk" HeaderText="Risk" />
<asp:TemplateColumn HeaderText="Entered"><ItemTemplate><asp:Label id="dateentered" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Due"><ItemTemplate><asp:Label id="datedue" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
