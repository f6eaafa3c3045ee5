<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.Confirm" %>
<html><head><title>Confirm</title>
<script type="text/javascript">
function cmdAnswer(blnYes) { window.returnValue = blnYes; window.close(); }
</script></head>
<body>
<p><%# strMessage %></p>
<input type="button" value="Yes" onclick="cmdAnswer(true);"> <input type="button" value="No" onclick="cmdAnswer(false);">
</body></html>
