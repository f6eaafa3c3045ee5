<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.IncidentType_InjuryIllness" %>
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
<tr><td>Medical attention</td><td><asp:ListBox id="lstMedicalAttention" Rows="1" runat="server" /></td></tr>
<tr><td>Nature of injury or disease</td><td><asp:ListBox id="lstNatureOfInjuryDisease" Rows="1" runat="server" /></td></tr>
<tr><td>Bodily location</td><td><asp:ListBox id="lstBodilyLocation" Rows="1" runat="server" /></td></tr>
<tr><td>Agency of injury or disease</td><td><asp:ListBox id="lstAgencyOfInjuryDisease" Rows="1" runat="server" /></td></tr>
<tr><td>Mechanism of injury or disease</td><td><asp:ListBox id="lstMechanismOfInjuryDisease" Rows="1" runat="server" /></td></tr>
<tr><td>Additional notes</td><td><asp:TextBox id="txtAdditionalNotes" TextMode="MultiLine" Rows="5" Columns="60" runat="server" /></td></tr>
</table>
<input type="hidden" id="hdnIncidentID" runat="server" />
<input type="hidden" id="hdnIncidentTypeID" runat="server" />
<p><input type="button" id="btnOK" value="OK" onclick="cmdOK();" runat="server" />
<input type="button" id="btnCancel" value="Cancel" onclick="window.close();" runat="server" /></p>
</form>
</body>
</html>
