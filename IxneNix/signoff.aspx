<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.signoff" %>
<html>
<head><title>Sign Off</title>
<script type="text/javascript">
function cmdSubmit() { document.getElementById('Form1').submit(); }
function cmdUnsign() {
    if (confirm('Remove every signature from this record?')) { document.getElementById('hdnUnsign').value = '1'; cmdSubmit(); }
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3><asp:Literal id="ltPageTitle" runat="server" /></h3>
<p><asp:Label id="lblSysMessage" runat="server" /></p>
<table border="1" cellspacing="0" cellpadding="2">
<tr><th>Contact slot</th><th>Contact</th><th>Signed</th><th>Comments</th><th></th></tr>
<tr><td><asp:Label id="lblContactSlot1" runat="server" /></td><td><asp:TextBox id="txtContact1" runat="server" /></td><td><asp:TextBox id="txtDate1" runat="server" /></td><td><asp:TextBox id="txtComments1" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig1" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot2" runat="server" /></td><td><asp:TextBox id="txtContact2" runat="server" /></td><td><asp:TextBox id="txtDate2" runat="server" /></td><td><asp:TextBox id="txtComments2" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig2" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot3" runat="server" /></td><td><asp:TextBox id="txtContact3" runat="server" /></td><td><asp:TextBox id="txtDate3" runat="server" /></td><td><asp:TextBox id="txtComments3" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig3" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot4" runat="server" /></td><td><asp:TextBox id="txtContact4" runat="server" /></td><td><asp:TextBox id="txtDate4" runat="server" /></td><td><asp:TextBox id="txtComments4" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig4" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot5" runat="server" /></td><td><asp:TextBox id="txtContact5" runat="server" /></td><td><asp:TextBox id="txtDate5" runat="server" /></td><td><asp:TextBox id="txtComments5" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig5" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot6" runat="server" /></td><td><asp:TextBox id="txtContact6" runat="server" /></td><td><asp:TextBox id="txtDate6" runat="server" /></td><td><asp:TextBox id="txtComments6" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig6" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot7" runat="server" /></td><td><asp:TextBox id="txtContact7" runat="server" /></td><td><asp:TextBox id="txtDate7" runat="server" /></td><td><asp:TextBox id="txtComments7" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig7" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot8" runat="server" /></td><td><asp:TextBox id="txtContact8" runat="server" /></td><td><asp:TextBox id="txtDate8" runat="server" /></td><td><asp:TextBox id="txtComments8" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig8" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot9" runat="server" /></td><td><asp:TextBox id="txtContact9" runat="server" /></td><td><asp:TextBox id="txtDate9" runat="server" /></td><td><asp:TextBox id="txtComments9" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig9" value="Sign" runat="server" /></td></tr>
<tr><td><asp:Label id="lblContactSlot10" runat="server" /></td><td><asp:TextBox id="txtContact10" runat="server" /></td><td><asp:TextBox id="txtDate10" runat="server" /></td><td><asp:TextBox id="txtComments10" TextMode="MultiLine" Rows="2" Columns="40" runat="server" /></td><td><input type="button" id="btnSig10" value="Sign" runat="server" /></td></tr>
</table>
<input type="hidden" id="hdnRecordID" runat="server" />
<input type="hidden" id="hdnRecordTypeID" runat="server" />
<input type="hidden" id="hdnContactSlotID" runat="server" />
<input type="hidden" id="hdnUnsign" runat="server" />
<p><input type="button" id="btnUnsign" value="Unsign all" onclick="cmdUnsign();" runat="server" />
<input type="button" id="btnCancel" value="Close" onclick="window.close();" runat="server" /></p>
</form>
</body>
</html>
