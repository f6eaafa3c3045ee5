<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.IncidentType_NearMiss" %>
<html>
<head><title>Incident type</title>
<script type="text/javascript">
function cmdOK() { document.getElementById('Form1').submit(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3><asp:Literal id="LiteralTitle" runat="server" /></h3>
<table>
<tr><td>Notes</td><td><asp:TextBox id="txtNotes" TextMode="MultiLine" Rows="5" Columns="60" runat="server" /></td></tr>
</table>
<input type="hidden" id="hdnIncidentID" runat="server" />
<input type="hidden" id="hdnIncidentTypeID" runat="server" />
<p><input type="button" id="btnOK" value="OK" onclick="cmdOK();" runat="server" />
<input type="button" id="btnCancel" value="Cancel" onclick="window.close();" runat="server" /></p>
</form>
</body>
</html>
