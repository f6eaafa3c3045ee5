<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.manage_news" ValidateRequest="false" %>
<html>
<head><title>Manage News Item</title>
<script type="text/javascript">
function cmdMove(strFrom, strTo) {
    var oFrom = document.getElementById(strFrom), oTo = document.getElementById(strTo);
    for (var i = oFrom.options.length - 1; i >= 0; i--)
        if (oFrom.options[i].selected) { var o = oFrom.options[i]; oFrom.remove(i); o.selected = false; oTo.add(o); }
}
function cmdValue(strID) { return document.getElementById(strID).value; }
// Fills the hidden start and end dates (yyyy-MM-dd) and the record type list (comma IDs), then saves
function cmdOK() {
    var oCurrent = document.getElementById('lstCurrent'), arrIDs = [];
    for (var i = 0; i < oCurrent.options.length; i++) { arrIDs.push(oCurrent.options[i].value); oCurrent.options[i].selected = false; }
    document.getElementById('hdnMemlist').value = arrIDs.join(',');
    document.getElementById('startDate').value = cmdValue('field4') + '-' + cmdValue('field3') + '-' + cmdValue('field2');
    document.getElementById('endDate').value = cmdValue('field7') + '-' + cmdValue('field6') + '-' + cmdValue('field5');
    document.getElementById('Form1').submit();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<h3><asp:Literal id="LiteralTitle" runat="server" /></h3>
<input type="hidden" id="txtNewsID" runat="server" /><input type="hidden" id="hdnMemlist" runat="server" />
<input type="hidden" id="startDate" runat="server" /><input type="hidden" id="endDate" runat="server" />
<table>
<tr><td>Title</td><td><asp:TextBox id="txtTitle" runat="server" Columns="60" /></td></tr>
<tr><td>Category</td><td><select id="lstCategory" runat="server"></select></td></tr>
<tr><td><asp:Label id="lblCustLabel3" runat="server" /></td><td><select id="lstOwner" runat="server"></select></td></tr>
<tr><td>Start (day/month/year)</td><td><select id="field2" runat="server"></select> <select id="field3" runat="server"></select> <select id="field4" runat="server"></select></td></tr>
<tr><td>End (day/month/year)</td><td><select id="field5" runat="server"></select> <select id="field6" runat="server"></select> <select id="field7" runat="server"></select></td></tr>
<tr><td>Publish</td><td><asp:CheckBox id="cboxPublish" runat="server" /></td></tr>
<tr><td>Date entered</td><td><asp:TextBox id="txtDateEntered" runat="server" /> Last updated <asp:TextBox id="txtLastUpdated" runat="server" /></td></tr>
<tr><td>Text</td><td><asp:TextBox id="txtNewsItem" runat="server" TextMode="MultiLine" Rows="8" Columns="70" /></td></tr>
<tr><td>Published to</td><td><table><tr><td>Available <asp:Label id="lblCustLabel1" runat="server" /><br><select id="lstAvailable" runat="server" multiple size="6"></select></td>
<td><input type="button" value="&gt;&gt;" onclick="cmdMove('lstAvailable', 'lstCurrent');"><br><input type="button" value="&lt;&lt;" onclick="cmdMove('lstCurrent', 'lstAvailable');"></td>
<td>Current <asp:Label id="lblCustLabel2" runat="server" /><br><select id="lstCurrent" runat="server" multiple size="6"></select></td></tr></table></td></tr>
<tr><td></td><td><input type="button" id="btnOK" value="OK" runat="server" onclick="cmdOK();"> <input type="button" id="btnCancel" value="Cancel" runat="server" onclick="top.window.close();"></td></tr>
</table>
</form>
</body>
</html>
