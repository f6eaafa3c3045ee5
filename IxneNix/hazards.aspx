<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.hazards" %>
<html><head><title>Hazards</title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
function cmdSubmit() { document.forms[0].submit(); }
function cmdSort(intOrderBy) { f('txtOrderByID').value = intOrderBy; f('txtPageNum').value = '1'; cmdSubmit(); }
function cmdPrev() { f('txtDir').value = '-1'; cmdSubmit(); }
function cmdNext() { f('txtDir').value = '1'; cmdSubmit(); }
function cmdOpenHazard(intHazardID) {
    window.open('manage_hazard.aspx?hazardid=' + intHazardID, 'hazard' + intHazardID, 'width=900,height=700,resizable=yes,scrollbars=yes');
}
function cmdRecordClick(oRow, intHazardID) {
    var colRows = oRow.parentNode.rows;
    for (var i = 0; i < colRows.length; i++) colRows[i].style.outline = '';
    oRow.style.outline = '2px solid #3366cc';
    cmdOpenHazard(intHazardID);
}
function cmdRecordDblClick(oRow, intHazardID) { cmdOpenHazard(intHazardID); }
function cmdUnlockHazard(intHazardID) {
    if (window.event) window.event.cancelBubble = true;
    if (confirm('Release your lock on hazard ' + intHazardID + '?')) { f('txtUnlockHazardID').value = intHazardID; cmdSubmit(); }
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="txtUserID" runat="server" /><input type="hidden" id="txtKey1ID" runat="server" />
<input type="hidden" id="txtKey2ID" runat="server" /><input type="hidden" id="txtKey3ID" runat="server" />
<input type="hidden" id="txtHazardStatusID" runat="server" /><input type="hidden" id="txtOrderByID" runat="server" />
<input type="hidden" id="txtUnlockHazardID" runat="server" /><input type="hidden" id="txtMaxPages" runat="server" />
<input type="hidden" id="txtDir" runat="server" />
<a href="javascript:cmdOpenHazard(0);">New hazard</a>
<table id="tblPager" runat="server"><tr><td>
<input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="cmdPrev();" />
Page <input type="text" id="txtPageNum" runat="server" size="3" onchange="cmdSubmit();" /> (<asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" />)
<input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="cmdNext();" />
<asp:Label id="lblNumRecords" runat="server" /> records</td></tr></table>
<asp:Literal id="ltSysMsg" runat="server" />
<asp:DataGrid id="dgHazards" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckHazard" CellPadding="2" BorderWidth="1" style="cursor:pointer">
<HeaderStyle Font-Bold="True" BackColor="#DDDDDD" />
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgLocked" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgSignOff" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgEmailUpdate" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgActions" runat="server" Width="16" Height="16" /><asp:Image id="imgAttachment" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="HazardID" />
<asp:BoundColumn DataField="ReferenceNum" />
<asp:TemplateColumn><ItemTemplate><asp:Label id="alert" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label id="hazardStatus" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Description" />
<asp:TemplateColumn><ItemTemplate><asp:Label id="dateHazard" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="HazardType" />
<asp:TemplateColumn><ItemTemplate><asp:Label id="Owner" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label id="dateEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
