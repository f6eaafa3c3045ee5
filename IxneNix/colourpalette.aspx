<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.colourpalette" %>
<html><head><title>Colour</title>
<script type="text/javascript">
var intAlertID = <%# intAlertID %>;
function cmdSelectColour(strColour) {
    var objField = window.opener ? window.opener.document.getElementById('txtAlert' + intAlertID + 'Colour') : null;
    if (objField) {
        objField.value = strColour;
        objField.style.backgroundColor = '#' + strColour;
    }
    window.returnValue = strColour;
    window.close();
}
</script></head>
<body>
<p>Current colour: <span style="background-color:#<%# strAlertColour %>">&nbsp;&nbsp;&nbsp;&nbsp;</span> <%# strAlertColour %></p>
<table cellspacing="2"><tr>
<td style="background-color:#FFFFFF" onclick="cmdSelectColour('FFFFFF')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
<td style="background-color:#FFFF99" onclick="cmdSelectColour('FFFF99')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
<td style="background-color:#FFCC66" onclick="cmdSelectColour('FFCC66')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
<td style="background-color:#FF9999" onclick="cmdSelectColour('FF9999')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
<td style="background-color:#FF6666" onclick="cmdSelectColour('FF6666')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
<td style="background-color:#99CCFF" onclick="cmdSelectColour('99CCFF')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
<td style="background-color:#99FF99" onclick="cmdSelectColour('99FF99')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
<td style="background-color:#CCCCCC" onclick="cmdSelectColour('CCCCCC')">&nbsp;&nbsp;&nbsp;&nbsp;</td>
</tr></table>
</body></html>
