<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="IxneNix.manage_action_rich" %>
<html><head><title><asp:Literal id="LiteralTitle" runat="server" /></title>
<style>.tabselected{font-weight:bold;border:1px solid #000;cursor:pointer}.tabsunselected{border:1px solid #ccc;cursor:pointer}</style>
<script>
var intPanel = 1;
function richField(n) { return document.getElementById(n == 1 ? 'txtDetails' : (n == 2 ? 'txtNotes' : 'txtResolution')); }
function ontabChange1(n) {
  var intTabs = parseInt(document.getElementById('numTabs1').innerHTML);
  for (var i = 1; i <= intTabs; i++) {
    document.getElementById('tab1_' + i).className = (i == n) ? 'tabselected' : 'tabsunselected';
    document.getElementById('page1_' + i).style.display = (i == n) ? '' : 'none';
  }
}
function cmdChangePanel() {
  richField(intPanel).value = document.getElementById('IframeRichText').innerHTML;
  intPanel = parseInt(document.getElementById('lstChangePanel').value);
  document.getElementById('IframeRichText').innerHTML = richField(intPanel).value;
}
function cmdCheckEmail(oField) {
  var arrAddr = oField.value.split(/[;,]/);
  for (var i = 0; i < arrAddr.length; i++) {
    var s = arrAddr[i].replace(/^\s+|\s+$/g, '');
    if (s != '' && !/^[^@\s]+@[^@\s]+$/.test(s)) { alert('Invalid e-mail address: ' + s); oField.focus(); return false; }
  }
  return true;
}
function cmdSave(intMode) {
  richField(intPanel).value = document.getElementById('IframeRichText').innerHTML;
  document.getElementById('hdnSaveMode').value = intMode;
  document.getElementById('Form1').submit();
}
function cmdRefreshLog() {
  document.getElementById('frmActionLog').src = 'action_log.aspx?parentid=' + document.getElementById('txtParentID').value +
    '&parenttypeid=' + document.getElementById('txtParentTypeID').value + '&linkid=' + document.getElementById('txtRecordActionID').value;
}
function cmdLoad() {
  intPanel = parseInt(document.getElementById('lstChangePanel').value);
  document.getElementById('IframeRichText').innerHTML = richField(intPanel).value;
  ontabChange1(1);
  if (document.getElementById('hdnNew').value != '1') cmdRefreshLog();
}
</script></head>
<body onload="cmdLoad();">
<form id="Form1" runat="server">
<input type="hidden" id="hdnSaveMode" runat="server"><input type="hidden" id="hdnNew" runat="server">
<input type="hidden" id="txtParentID" runat="server"><input type="hidden" id="txtParentTypeID" runat="server">
<input type="hidden" id="txtRecordActionID" runat="server"><input type="hidden" id="txtCompanyID" runat="server">
<input type="hidden" id="txtContactID" runat="server">
<input type="hidden" id="txtDetails" runat="server"><input type="hidden" id="txtNotes" runat="server">
<input type="hidden" id="txtResolution" runat="server">
<span id="numTabs1" style="display:none"><asp:Literal id="ltNumTabs1" runat="server" /></span>
<asp:Literal id="Literal1" runat="server" />
<table><tr><asp:Literal id="ltActionDetailsTab" runat="server" /><asp:Literal id="ltAssignedToDetailsTab" runat="server" /><asp:Literal id="ltEscalationsTab" runat="server" /><asp:Literal id="ltNotesTab" runat="server" /></tr></table>
<asp:Panel id="pnlActionLayer" runat="server">
<div id="page1_1">
<table>
<tr><td>Logged by</td><td><asp:Label id="lblLoggedBy" runat="server" /></td></tr>
<tr><td>Title</td><td><asp:TextBox id="txtTitle" runat="server" Columns="60" /></td></tr>
<tr><td>Type</td><td><asp:ListBox id="lstActionType" runat="server" Rows="1" /></td></tr>
<tr><td><asp:Label id="lblCustLabel1" runat="server" /></td><td><asp:ListBox id="lstActionCustom1" runat="server" Rows="1" /></td></tr>
<tr><td><asp:Label id="lblCustLabel2" runat="server" /></td><td><asp:ListBox id="lstActionCustom2" runat="server" Rows="1" /></td></tr>
<tr><td><asp:Label id="lblCustLabel3" runat="server" /></td><td><asp:ListBox id="lstActionCustom3" runat="server" Rows="1" /></td></tr>
<tr><td></td><td><asp:CheckBox id="cboxCustom1" runat="server" /></td></tr>
<tr><td>Status</td><td><asp:ListBox id="lstStatus" runat="server" Rows="1" /></td></tr>
<tr><td>% complete</td><td><asp:ListBox id="lstPercentComplete" runat="server" Rows="1" /></td></tr>
<tr><td>Risk</td><td><asp:ListBox id="lstRisk" runat="server" Rows="1" /></td></tr>
<tr><td>Due date</td><td><asp:TextBox id="txtDueDate" runat="server" /></td></tr>
<tr><td><select id="lstChangePanel" runat="server" onchange="cmdChangePanel();"></select></td>
<td><div id="IframeRichText" runat="server" contenteditable="true" style="border:1px solid #999;width:500px;height:150px;overflow:auto"></div></td></tr>
</table>
</div>
<div id="page1_2" style="display:none">
<table>
<tr><td><asp:Label id="lblCustLabel15" runat="server" Text="Company" /></td><td><asp:TextBox id="txtCompanyName" runat="server" /></td></tr>
<tr><td>First name</td><td><asp:TextBox id="txtFirstName" runat="server" /></td></tr>
<tr><td>Last name</td><td><asp:TextBox id="txtLastName" runat="server" /></td></tr>
<tr><td>E-mail</td><td><asp:TextBox id="txtEmail" runat="server" /></td></tr>
<tr><td>Phone</td><td><asp:TextBox id="txtPhone" runat="server" /></td></tr>
<tr><td><asp:Label id="lblCustLabel16" runat="server" Text="Division" /></td><td><asp:TextBox id="txtDivision" runat="server" /></td></tr>
<tr><td><asp:Label id="lblCustLabel17" runat="server" Text="Department" /></td><td><asp:TextBox id="txtDepartment" runat="server" /></td></tr>
<tr><td><asp:Label id="lblCustLabel18" runat="server" Text="Location" /></td><td><asp:TextBox id="txtLocation" runat="server" /></td></tr>
<tr><td><asp:Label id="lblCustLabel19" runat="server" Text="Computer" /></td><td><asp:TextBox id="txtComputer" runat="server" /></td></tr>
<tr><td>Username</td><td><asp:TextBox id="txtUsername" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox id="cboxActionNotification" runat="server" Text="Send action notification to the assignee on save" /></td></tr>
</table>
</div>
<div id="page1_3" style="display:none">
<table>
<tr><th></th><th>Date</th><th>Recipients</th></tr>
<tr><td>Trigger 1</td><td><input type="text" id="txtTrigger1" runat="server"></td><td><asp:TextBox id="txtRecipients1" runat="server" Columns="50" /></td></tr>
<tr><td>Trigger 2</td><td><input type="text" id="txtTrigger2" runat="server"></td><td><asp:TextBox id="txtRecipients2" runat="server" Columns="50" /></td></tr>
<tr><td>Trigger 3</td><td><input type="text" id="txtTrigger3" runat="server"></td><td><asp:TextBox id="txtRecipients3" runat="server" Columns="50" /></td></tr>
<tr><td>Trigger 4</td><td><input type="text" id="txtTrigger4" runat="server"></td><td><asp:TextBox id="txtRecipients4" runat="server" Columns="50" /></td></tr>
<tr><td>Trigger 5</td><td><input type="text" id="txtTrigger5" runat="server"></td><td><asp:TextBox id="txtRecipients5" runat="server" Columns="50" /></td></tr>
</table>
</div>
</asp:Panel>
<input type="button" value="Save" onclick="cmdSave(1);"> <input type="button" value="Save and close" onclick="cmdSave(2);">
<input type="button" value="Print" onclick="window.open('printaction.aspx?recordactionid=' + document.getElementById('txtRecordActionID').value, 'print');">
<input type="button" value="Close" onclick="top.window.close();">
<input type="button" id="btnRefresh" runat="server" value="Refresh log" onclick="cmdRefreshLog();">
<br><iframe id="frmActionLog" width="100%" height="200" frameborder="0"></iframe>
</form>
</body></html>
