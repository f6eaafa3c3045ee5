<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.AttachmentMgr" %>
<html><head><title>Attachments</title>
<script>
function cmdAttach() {
  var blnTrim = document.getElementById('chkTrimRef').checked;
  if (blnTrim ? document.getElementById('txtTrimRef').value == '' : document.getElementById('txtFilename').value == '') {
    alert(blnTrim ? 'Enter a TRIM reference.' : 'Choose a file to attach.'); return;
  }
  document.getElementById('Form1').submit();
}
</script></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<input type="hidden" id="hdnRecordID" runat="server"><input type="hidden" id="hdnRecordTypeID" runat="server"><input type="hidden" id="hdnUpdateGuid" runat="server">
<table>
<tr><td>File</td><td><input type="file" id="txtFilename" runat="server" size="50"></td></tr>
<tr><td><input type="checkbox" id="chkTrimRef" runat="server"> TRIM reference</td><td><input type="text" id="txtTrimRef" runat="server" size="50"></td></tr>
<tr><td></td><td><input type="button" value="Attach" onclick="cmdAttach();"> <input type="button" value="Close" onclick="window.close();"></td></tr>
</table>
<iframe id="frmAttachments" width="100%" height="250" frameborder="0"
 src="attachments.aspx?updateguid=<%# UpdateGUID %>&amp;recordid=<%# RecordID %>&amp;recordtypeid=<%# RecordTypeID %>"></iframe>
</form>
</body></html>
