<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.asset_attachments" %>
<html><head><title>Attachments</title>
<script type="text/javascript">
function cmdDelete(intActionCount, intSeqNum) {
    if (!confirm('Delete this attachment?')) return;
    var oForm = document.forms[0];
    oForm.actioncount.value = intActionCount; oForm.seqnum.value = intSeqNum; oForm.submit();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" name="updateguid" value="<%# UpdateGUID %>" /><input type="hidden" name="callid" value="<%# CallID %>" />
<input type="hidden" name="actioncount" value="0" /><input type="hidden" name="seqnum" value="0" />
<asp:Label id="test" runat="server" />
<asp:DataGrid id="dgAttachments" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckAttachment" CellPadding="2" BorderWidth="1">
<HeaderStyle Font-Bold="True" BackColor="#DDDDDD" />
<Columns>
<asp:BoundColumn DataField="ActionCount" HeaderText="Update" />
<asp:TemplateColumn><ItemTemplate><input type="button" value="Delete" onclick="cmdDelete('<%# DataBinder.Eval(Container.DataItem, "ActionCount") %>', '<%# DataBinder.Eval(Container.DataItem, "SeqNum") %>');" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="FileName" HeaderText="File" />
<asp:BoundColumn DataField="FileSize" HeaderText="Size" />
<asp:TemplateColumn HeaderText="Date"><ItemTemplate><asp:Label id="dateEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
