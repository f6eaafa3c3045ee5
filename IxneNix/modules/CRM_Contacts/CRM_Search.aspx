<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.CRM_Search" %>
<html><head><title>Contact search</title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
function cmdAlpha(strAlpha) {
    window.open('Dialog_Panel1.aspx?alpha=' + strAlpha + '&mode=' + f('txtMode').value + '&rec=' + f('txtRec').value, 'frmPanel1');
}
function cmdSearch() {
    var strAreas = '';
    for (var i = 1; i <= 9; i++) if (f('cboxArea' + i) && f('cboxArea' + i).checked) strAreas += (strAreas == '' ? '' : ',') + i;
    if (strAreas == '') { alert('Tick at least one area to search'); return; }
    var oForm = document.forms['FRM2'];
    oForm.txtFRM2Mode.value = f('txtMode').value; oForm.txtFRM2Rec.value = f('txtRec').value;
    oForm.txtFRM2KeyWords.value = f('txtKeyWords').value; oForm.txtFRM2SearchAreas.value = strAreas;
    oForm.txtFRM2SearchUsing.value = f('lstSearchUsing').value;
    oForm.submit();
}
function cmdAdd() { window.open('CRM_Contact.aspx?recnum=0', 'contact0', 'width=600,height=500,resizable=yes'); }
function Check_Keys() { if (window.event && window.event.keyCode == 13) { cmdSearch(); return false; } return true; }
</script>
</head>
<body>
<form id="Form1" runat="server" onsubmit="return false;">
<input type="hidden" id="txtMode" runat="server" /><input type="hidden" id="txtRec" runat="server" />
Keywords <input type="text" id="txtKeyWords" runat="server" size="30" onkeypress="return Check_Keys();" />
<select id="lstSearchUsing"><option value="1">Any words</option><option value="2">Exact phrase</option></select>
<input type="button" id="btnSearch" runat="server" value="Search" onclick="cmdSearch();" />
<input type="button" id="btnAdd" runat="server" value="Add contact" onclick="cmdAdd();" />
<input type="button" id="btnClose" runat="server" value="Close" onclick="top.close();" />
<table><tr>
<td><input type="checkbox" id="cboxArea1" runat="server" /><asp:Label id="lblArea1" runat="server" /></td>
<td><input type="checkbox" id="cboxArea2" runat="server" /><asp:Label id="lblArea2" runat="server" /></td>
<td><input type="checkbox" id="cboxArea3" runat="server" /><asp:Label id="lblArea3" runat="server" /></td></tr><tr>
<td><input type="checkbox" id="cboxArea4" runat="server" /><asp:Label id="lblArea4" runat="server" /></td>
<td><input type="checkbox" id="cboxArea5" runat="server" /><asp:Label id="lblArea5" runat="server" /></td>
<td><input type="checkbox" id="cboxArea6" runat="server" /><asp:Label id="lblArea6" runat="server" /></td></tr><tr>
<td><input type="checkbox" id="cboxArea7" runat="server" /><asp:Label id="lblArea7" runat="server" /></td>
<td><input type="checkbox" id="cboxArea8" runat="server" /><asp:Label id="lblArea8" runat="server" /></td>
<td><input type="checkbox" id="cboxArea9" runat="server" /><asp:Label id="lblArea9" runat="server" /></td></tr></table>
<script type="text/javascript">
for (var i = 65; i <= 90; i++) document.write('<a href="javascript:cmdAlpha(\'' + String.fromCharCode(i) + '\');">' + String.fromCharCode(i) + '</a> ');
</script>
</form>
<form name="FRM2" method="post" action="Dialog_Panel1.aspx" target="frmPanel1">
<input type="hidden" name="txtFRM2Mode" /><input type="hidden" name="txtFRM2Rec" /><input type="hidden" name="txtFRM2KeyWords" />
<input type="hidden" name="txtFRM2SearchAreas" /><input type="hidden" name="txtFRM2SearchUsing" />
</form>
</body></html>
