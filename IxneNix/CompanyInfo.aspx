<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.CompanyInfo" %>
<html><head><title>Organisation</title>
<script type="text/javascript">
// Pairs of this dialog's fields and the hidden fields of manage_user_details that opened it
var arrFields = [['txtOrgLevel1', 'hdnOrgLevel1'], ['txtOrgLevel2', 'hdnOrgLevel2'], ['txtOrgLevel3', 'hdnOrgLevel3'], ['txtOrgLevel4', 'hdnOrgLevel4'],
    ['txtEmployeeNumber', 'hdnEmployeeNumber'], ['txtSite', 'hdnSite'], ['txtCostCentre', 'hdnCostCentre']];
function cmdLoad() {
    if (!window.opener) return;
    for (var i = 0; i < arrFields.length; i++) document.getElementById(arrFields[i][0]).value = window.opener.document.getElementById(arrFields[i][1]).value;
}
function cmdOK() {
    if (window.opener) for (var i = 0; i < arrFields.length; i++) window.opener.document.getElementById(arrFields[i][1]).value = document.getElementById(arrFields[i][0]).value;
    window.close();
}
</script>
</head>
<body onload="cmdLoad();">
<form id="Form1" runat="server">
<table>
<tr><td>Org level 1</td><td><input type="text" id="txtOrgLevel1" runat="server" /></td></tr>
<tr><td>Org level 2</td><td><input type="text" id="txtOrgLevel2" runat="server" /></td></tr>
<tr><td>Org level 3</td><td><input type="text" id="txtOrgLevel3" runat="server" /></td></tr>
<tr><td>Org level 4</td><td><input type="text" id="txtOrgLevel4" runat="server" /></td></tr>
<tr><td>Employee number</td><td><input type="text" id="txtEmployeeNumber" runat="server" /></td></tr>
<tr><td>Site</td><td><input type="text" id="txtSite" runat="server" /></td></tr>
<tr><td>Cost centre</td><td><input type="text" id="txtCostCentre" runat="server" /></td></tr>
</table>
<input type="button" id="btnOK" runat="server" value="OK" onclick="cmdOK();" />
<input type="button" id="btnCancel" runat="server" value="Cancel" onclick="window.close();" />
</form>
</body></html>
