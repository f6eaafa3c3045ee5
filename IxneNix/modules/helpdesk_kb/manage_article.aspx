<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.manage_article" ValidateRequest="false" %>
<html>
<head><title>Manage Article</title>
<script type="text/javascript">
function cmdMove(strFrom, strTo) {
    var oFrom = document.getElementById(strFrom), oTo = document.getElementById(strTo);
    for (var i = oFrom.options.length - 1; i >= 0; i--)
        if (oFrom.options[i].selected) { var o = oFrom.options[i]; oFrom.remove(i); o.selected = false; oTo.add(o); }
}
function cmdOK() {
    var oCurrent = document.getElementById('lstCurrent'), arrIDs = [];
    for (var i = 0; i < oCurrent.options.length; i++) { arrIDs.push(oCurrent.options[i].value); oCurrent.options[i].selected = false; }
    document.getElementById('hdnMemlist').value = arrIDs.join(',');
    document.getElementById('Form1').submit();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<h3><asp:Literal id="LiteralTitle" runat="server" /></h3>
<input type="hidden" id="txtArticleID" runat="server" /><input type="hidden" id="hdnMemlist" runat="server" />
<table>
<tr><td>Title</td><td><asp:TextBox id="txtTitle" runat="server" Columns="60" /></td></tr>
<tr><td>Applies to</td><td><asp:TextBox id="txtAppliesTo1" runat="server" /> <asp:TextBox id="txtAppliesTo2" runat="server" /> <asp:TextBox id="txtAppliesTo3" runat="server" /><br>
<asp:TextBox id="txtAppliesTo4" runat="server" /> <asp:TextBox id="txtAppliesTo5" runat="server" /></td></tr>
<tr><td>Category</td><td><select id="lstCategory" runat="server"></select></td></tr>
<tr><td><asp:Label id="lblCustLabel3" runat="server" /></td><td><select id="lstOwner" runat="server"></select></td></tr>
<tr><td>Date entered</td><td><asp:TextBox id="txtDateEntered" runat="server" /> Last updated <asp:TextBox id="txtLastUpdated" runat="server" /></td></tr>
<tr><td><asp:Label id="lblSection1" runat="server" /></td><td><asp:TextBox id="txtSection1" runat="server" TextMode="MultiLine" Rows="4" Columns="70" /></td></tr>
<tr><td><asp:Label id="lblSection2" runat="server" /></td><td><asp:TextBox id="txtSection2" runat="server" TextMode="MultiLine" Rows="4" Columns="70" /></td></tr>
<tr><td><asp:Label id="lblSection3" runat="server" /></td><td><asp:TextBox id="txtSection3" runat="server" TextMode="MultiLine" Rows="4" Columns="70" /></td></tr>
<tr><td><asp:Label id="lblSection4" runat="server" /></td><td><asp:TextBox id="txtSection4" runat="server" TextMode="MultiLine" Rows="4" Columns="70" /></td></tr>
<tr><td><asp:Label id="lblSection5" runat="server" /></td><td><asp:TextBox id="txtSection5" runat="server" TextMode="MultiLine" Rows="4" Columns="70" /></td></tr>
<tr><td><asp:Label id="lblSection6" runat="server" /></td><td><asp:TextBox id="txtSection6" runat="server" TextMode="MultiLine" Rows="4" Columns="70" /></td></tr>
<tr><td><asp:Label id="lblSection7" runat="server" /></td><td><asp:TextBox id="txtSection7" runat="server" TextMode="MultiLine" Rows="4" Columns="70" /></td></tr>
<tr><td></td><td><table><tr><td>Available <asp:Label id="lblCustLabel1" runat="server" /><br><select id="lstAvailable" runat="server" multiple size="6"></select></td>
<td><input type="button" value="&gt;&gt;" onclick="cmdMove('lstAvailable', 'lstCurrent');"><br><input type="button" value="&lt;&lt;" onclick="cmdMove('lstCurrent', 'lstAvailable');"></td>
<td>Current <asp:Label id="lblCustLabel2" runat="server" /><br><select id="lstCurrent" runat="server" multiple size="6"></select></td></tr></table></td></tr>
<tr><td></td><td><input type="button" id="btnOK" value="OK" runat="server" onclick="cmdOK();"> <input type="button" id="btnCancel" value="Cancel" runat="server" onclick="top.window.close();"></td></tr>
</table>
</form>
</body>
</html>
