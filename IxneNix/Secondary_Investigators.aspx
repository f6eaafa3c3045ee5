<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.Secondary_Investigators" %>
<html><head><title>Secondary investigators</title>
<script type="text/javascript">
// Reads and writes the incident page's hdnSecondaryInvestigatorN / hdnSecondaryInvestigatorIDN
// fields; a name typed here is free text, so its contact ID is reset to 0.
var arrIDs = [];
function f(strID) { return document.getElementById(strID); }
function cmdLoad() {
    for (var i = 1; i <= 5; i++) {
        f('txtSecondaryInvestigator' + i).value = window.opener.f('hdnSecondaryInvestigator' + i).value;
        arrIDs[i] = window.opener.f('hdnSecondaryInvestigatorID' + i).value || '0';
    }
}
function cmdResetInvestigator(intSlot) { arrIDs[intSlot] = '0'; }
function cmdOK() {
    var arrNames = [];
    for (var i = 1; i <= 5; i++) {
        var strName = f('txtSecondaryInvestigator' + i).value;
        window.opener.f('hdnSecondaryInvestigator' + i).value = strName;
        window.opener.f('hdnSecondaryInvestigatorID' + i).value = strName == '' ? '0' : arrIDs[i];
        if (strName != '') arrNames.push(strName + '; ');
    }
    window.opener.f('txtSecondaryInvestigators').value = arrNames.join('');
    window.close();
}
</script></head>
<body onload="cmdLoad();">
<form id="Form1" runat="server">
<table>
<tr><td>1</td><td><input type="text" id="txtSecondaryInvestigator1" runat="server" size="40" /></td></tr>
<tr><td>2</td><td><input type="text" id="txtSecondaryInvestigator2" runat="server" size="40" /></td></tr>
<tr><td>3</td><td><input type="text" id="txtSecondaryInvestigator3" runat="server" size="40" /></td></tr>
<tr><td>4</td><td><input type="text" id="txtSecondaryInvestigator4" runat="server" size="40" /></td></tr>
<tr><td>5</td><td><input type="text" id="txtSecondaryInvestigator5" runat="server" size="40" /></td></tr>
</table>
<input type="button" id="btnOK" runat="server" value="OK" onclick="cmdOK();" /> <input type="button" id="btnCancel" runat="server" value="Cancel" onclick="window.close();" />
</form>
</body></html>
