<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.reporting_dashboard" ValidateRequest="false" %>
<html>
<head><title>Reporting dashboard</title>
<script type="text/javascript">
var strReportService = '', oSelectedRow = null;
function f(strID) { return document.getElementById(strID); }
function initReportService() { strReportService = 'report1.asmx'; }
function cmdSetDefaultTab(strTab) {
    for (var i = 1; i <= 2; i++) f('divTab' + i).style.display = (strTab == i) ? '' : 'none';
}
// Disables parameter list n (-1: every list that has no choices)
function disableControls(n) {
    for (var i = 1; i <= 7; i++) { var o = f('lstParam' + i); if (o && (n == -1 ? o.options.length == 0 : n == i)) o.disabled = true; }
}
// Reads the template in the form: shows its title and enables the parameter lists it uses
function loadXMLFromForm() {
    var strXML = f('txtReport').value, oDoc = null;
    f('spanTitle').innerHTML = '';
    if (strXML == '') return;
    try { oDoc = new DOMParser().parseFromString(strXML, 'text/xml'); } catch (e) { }
    if (!oDoc || oDoc.getElementsByTagName('parsererror').length) { f('spanTitle').innerHTML = 'The template is not valid XML'; return; }
    var oTitle = oDoc.getElementsByTagName('ReportTitle')[0];
    if (oTitle) f('spanTitle').innerHTML = oTitle.textContent;
    for (var i = 1; i <= 7; i++) { var o = f('lstParam' + i); if (o && o.options.length && strXML.indexOf('[PARAM' + i + ']') != -1) o.disabled = false; }
}
function cmdUpdateScreen() {
    var o = f('divResults'); if (o) o.style.height = Math.max(200, (window.innerHeight || document.body.clientHeight) - o.offsetTop - 20) + 'px';
}
function cmdSelect(oRow) {
    if (oSelectedRow) oSelectedRow.style.fontWeight = '';
    oRow.style.fontWeight = 'bold'; oSelectedRow = oRow;
}
function cmdChooseReport() { window.open('reports_frame.aspx?dmode=1', 'reports', 'width=640,height=560,resizable=yes'); }
// Called by the report picker: loads the chosen template through report1.asmx
function cmdSetReport(strID, strName) {
    var oRequest = new XMLHttpRequest();
    oRequest.open('POST', strReportService + '/GetReportByID', true);
    oRequest.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded');
    oRequest.onreadystatechange = function () {
        if (oRequest.readyState != 4) return;
        var oReport = oRequest.responseXML ? oRequest.responseXML.getElementsByTagName('Report')[0] : null;
        if (!oReport) { alert('The report could not be loaded'); return; }
        f('txtReport').value = oReport.textContent; f('spanName').innerHTML = strName;
        loadXMLFromForm();
    };
    oRequest.send('intReportID=' + encodeURIComponent(strID));
}
function cmdDate(strDay, strMonth, strYear) {
    var y = f(strYear).value, m = f(strMonth).value, d = Math.min(parseInt(f(strDay).value, 10), new Date(y, parseInt(m, 10), 0).getDate());
    return y + '-' + m + '-' + (d < 10 ? '0' : '') + d;
}
function cmdSubmit(strPrint, strTarget) {
    if (f('txtReport').value == '') { alert('Choose a report first'); return; }
    f('startDate').value = cmdDate('field2', 'field3', 'field4') + ' 00:00:00';
    f('endDate').value = cmdDate('field5', 'field6', 'field7') + ' 23:59:59';
    var oForm = document.forms[0];
    f('txtPrint').value = strPrint; oForm.target = strTarget; oForm.submit();
    f('txtPrint').value = '0'; oForm.target = '';
}
function cmdRun() { cmdSubmit('0', ''); }
function cmdPrint() { cmdSubmit('1', '_blank'); }
</script>
</head>
<body id="pgBody" runat="server">
<form id="Form1" runat="server">
<input type="hidden" id="txtPrint" runat="server" value="0" /><input type="hidden" id="startDate" runat="server" /><input type="hidden" id="endDate" runat="server" />
<asp:Panel id="pnlSection1" runat="server">
<p><a href="javascript:cmdSetDefaultTab('1');">Report</a> | <a href="javascript:cmdSetDefaultTab('2');">Template</a>
 &nbsp; <b><span id="spanName"></span></b> <span id="spanTitle"></span> <asp:Literal id="ltSysMsg" runat="server" /><asp:Literal id="ltDebug" runat="server" /></p>
<div id="divTab1">
<table>
<tr><td>From</td><td><select id="field2" runat="server"></select> / <select id="field3" runat="server"></select> / <select id="field4" runat="server"></select></td>
<td>To</td><td><select id="field5" runat="server"></select> / <select id="field6" runat="server"></select> / <select id="field7" runat="server"></select></td></tr>
<tr><td><asp:Label id="lblCustLabel1" runat="server" Text="Parameter 1" /></td><td><asp:DropDownList id="lstParam1" runat="server" /></td>
<td><asp:Label id="lblCustLabel2" runat="server" Text="Parameter 2" /></td><td><asp:DropDownList id="lstParam2" runat="server" /></td></tr>
<tr><td><asp:Label id="lblCustLabel3" runat="server" Text="Parameter 3" /></td><td><asp:DropDownList id="lstParam3" runat="server" /></td>
<td><asp:Label id="lblCustLabel4" runat="server" Text="Parameter 4" /></td><td><asp:DropDownList id="lstParam4" runat="server" /></td></tr>
<tr><td><asp:Label id="lblCustLabel5" runat="server" Text="Parameter 5" /></td><td><asp:DropDownList id="lstParam5" runat="server" /></td>
<td>Parameter 6</td><td><asp:DropDownList id="lstParam6" runat="server" /> Parameter 7 <asp:DropDownList id="lstParam7" runat="server" /></td></tr>
<tr><td colspan="4"><input type="button" value="Choose report" onclick="cmdChooseReport();" /> <input type="button" value="Run" onclick="cmdRun();" /> &nbsp;
<input type="radio" id="rbExport1" name="rbExport" runat="server" checked /> Print
<input type="radio" id="rbExport2" name="rbExport" runat="server" /> Word
<input type="radio" id="rbExport3" name="rbExport" runat="server" /> Excel
<input type="button" value="Print / Export" onclick="cmdPrint();" /></td></tr>
</table>
<div id="divResults" style="overflow:auto"><asp:PlaceHolder id="plcReport1" runat="server" /></div>
</div>
<div id="divTab2" style="display:none"><textarea id="txtReport" runat="server" rows="30" cols="110" onchange="loadXMLFromForm();"></textarea></div>
</asp:Panel>
<asp:PlaceHolder id="plcReport2" runat="server" />
</form>
</body>
</html>
