<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.Asset_AttachmentMgr" %>
<html><head><title>Attach a file</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<input type="hidden" name="callid" value="<%# CallID %>" /><input type="hidden" name="updateguid" value="<%# UpdateGUID %>" />
File <input type="file" id="txtFilename" runat="server" />
<input type="submit" value="Attach" /> <input type="button" value="Close" onclick="window.close();" />
</form>
</body></html>
