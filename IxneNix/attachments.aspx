<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.attachments" %>
<html><head><title>Attachments</title>
<script>
function cmdRecordClick(oRow) { }
function cmdRecordDblClick(oRow) { var a = oRow.getElementsByTagName('a'); if (a.length > 0 && a[0].href) window.open(a[0].href, '_blank'); }
function cmdDelAttachment(strActionCount, strSeqNum, strFileName) {
  if (!confirm('Delete the attachment ' + strFileName + '?')) return;
  document.getElementById('actioncount').value = strActionCount;
  document.getElementById('seqnum').value = strSeqNum;
  document.getElementById('Form1').submit();
}
</script></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="updateguid" name="updateguid" value="<%# UpdateGUID %>">
<input type="hidden" id="recordid" name="recordid" value="<%# RecordID %>">
<input type="hidden" id="recordtypeid" name="recordtypeid" value="<%# RecordTypeID %>">
<input type="hidden" id="actioncount" name="actioncount" value=""><input type="hidden" id="seqnum" name="seqnum" value="">
<asp:Label id="test" runat="server" />
<asp:DataGrid id="dgAttachments" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckAttachment" Width="100%">
<Columns>
<asp:TemplateColumn HeaderText="Date"><ItemTemplate><asp:Label id="dateEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="ActionCount" HeaderText="Entry" />
<asp:BoundColumn DataField="SeqNum" HeaderText="#" />
<asp:TemplateColumn HeaderText="File"><ItemTemplate><a id="attLink" runat="server" target="_blank"><%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "FileName", "{0}")) %></a>
 (<%# DataBinder.Eval(Container.DataItem, "FileSize") %> bytes)</ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><input type="button" id="btnDelete" runat="server" value="Delete"></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
