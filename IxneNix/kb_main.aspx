<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.kb_main" %>
<html>
<head><title><asp:Literal id="ltPageTitle" runat="server" /></title>
<script type="text/javascript">
var intKBMode = '<asp:Literal id="ltKBMode" runat="server" Text="0" />';
function cmdSearch() {
    var f = document.forms['frmSearch'], strCats = '';
    for (var i = 1; i <= 6; i++) {
        var c = document.getElementById('cboxCat' + i);
        if (c && c.checked) strCats += (strCats == '' ? '' : ',') + document.getElementById('txtCategoryID' + i).value;
    }
    f.txtFRM2KBMode.value = intKBMode;
    f.txtFRM2KeyWords.value = document.getElementById('txtKeyWords').value;
    f.txtFRM2SearchCats.value = strCats;
    f.txtFRM2SearchUsing.value = document.getElementById('lstUsing').value;
    f.submit();
}
function Check_Key() {
    if (window.event && window.event.keyCode == 13) { cmdSearch(); return false; }
    return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server" onsubmit="cmdSearch(); return false;">
<h3>Knowledge Base</h3>
<table>
<tr><td>Keywords</td><td><asp:TextBox id="txtKeyWords" runat="server" Columns="50" />
<select id="lstUsing" runat="server"><option value="1" selected>Any of the words</option><option value="2">Exact phrase</option></select></td></tr>
<tr><td>Categories</td><td><table>
<tr><td><asp:CheckBox id="cboxCat1" runat="server" /><input type="hidden" id="txtCategoryID1" runat="server" /></td><td><asp:Label id="lblCatTitle1" runat="server" /><br><asp:Label id="lblCatDesc1" runat="server" /></td>
<td><asp:CheckBox id="cboxCat2" runat="server" /><input type="hidden" id="txtCategoryID2" runat="server" /></td><td><asp:Label id="lblCatTitle2" runat="server" /><br><asp:Label id="lblCatDesc2" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="cboxCat3" runat="server" /><input type="hidden" id="txtCategoryID3" runat="server" /></td><td><asp:Label id="lblCatTitle3" runat="server" /><br><asp:Label id="lblCatDesc3" runat="server" /></td>
<td><asp:CheckBox id="cboxCat4" runat="server" /><input type="hidden" id="txtCategoryID4" runat="server" /></td><td><asp:Label id="lblCatTitle4" runat="server" /><br><asp:Label id="lblCatDesc4" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="cboxCat5" runat="server" /><input type="hidden" id="txtCategoryID5" runat="server" /></td><td><asp:Label id="lblCatTitle5" runat="server" /><br><asp:Label id="lblCatDesc5" runat="server" /></td>
<td><asp:CheckBox id="cboxCat6" runat="server" /><input type="hidden" id="txtCategoryID6" runat="server" /></td><td><asp:Label id="lblCatTitle6" runat="server" /><br><asp:Label id="lblCatDesc6" runat="server" /></td></tr>
</table></td></tr>
<tr><td></td><td><input type="button" value="Search" onclick="cmdSearch();"> <input type="button" id="btnCancel" value="Close" runat="server" onclick="window.close();"></td></tr>
</table>
</form>
<form id="frmSearch" name="frmSearch" method="post" action="kb_search.aspx" target="kbresults">
<input type="hidden" name="txtFRM2KBMode"><input type="hidden" name="txtFRM2KeyWords">
<input type="hidden" name="txtFRM2SearchCats"><input type="hidden" name="txtFRM2SearchUsing">
</form>
<iframe name="kbresults" width="100%" height="400" frameborder="0"></iframe>
</body>
</html>
