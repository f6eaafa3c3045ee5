<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.incidents" %>
<html><head><title>Incidents</title>
<script type="text/javascript">
function f(strID) { return document.getElementById(strID); }
function cmdSubmit() { document.forms[0].submit(); }
function cmdSort(intOrderBy) { f('txtOrderByID').value = intOrderBy; f('txtPageNum').value = '1'; cmdSubmit(); }
function cmdPrev() { f('txtDir').value = '-1'; cmdSubmit(); }
function cmdNext() { f('txtDir').value = '1'; cmdSubmit(); }
function cmdOpenIncident(intIncidentID) {
    window.open('manage_incident.aspx?incidentid=' + intIncidentID, 'incident' + intIncidentID, 'width=900,height=700,resizable=yes,scrollbars=yes');
}
function cmdRecordClick(oRow, intIncidentID) {
    var colRows = oRow.parentNode.rows;
    for (var i = 0; i < colRows.length; i++) colRows[i].style.outline = '';
    oRow.style.outline = '2px solid #3366cc';
    cmdOpenIncident(intIncidentID);
}
function cmdRecordDblClick(oRow, intIncidentID) { cmdOpenIncident(intIncidentID); }
function cmdUnlockIncident(intIncidentID) {
    if (window.event) window.event.cancelBubble = true;
    if (confirm('Release your lock on incident ' + intIncidentID + '?')) { f('txtUnlockIncidentID').value = intIncidentID; cmdSubmit(); }
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="txtUserID" runat="server" /><input type="hidden" id="txtKey1ID" runat="server" />
<input type="hidden" id="txtKey2ID" runat="server" /><input type="hidden" id="txtKey3ID" runat="server" />
<input type="hidden" id="txtIncidentStatusID" runat="server" /><input type="hidden" id="txtOrderByID" runat="server" />
<input type="hidden" id="txtUnlockIncidentID" runat="server" /><input type="hidden" id="txtMaxPages" runat="server" />
<input type="hidden" id="txtDir" runat="server" />
<a href="javascript:cmdOpenIncident(0);">New incident</a>
<table id="tblPager" runat="server"><tr><td>
<input type="button" id="btnPrev" runat="server" value="&lt; Prev" onclick="cmdPrev();" />
Page <input type="text" id="txtPageNum" runat="server" size="3" onchange="cmdSubmit();" /> (<asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" />)
<input type="button" id="btnNext" runat="server" value="Next &gt;" onclick="cmdNext();" />
<asp:Label id="lblNumRecords" runat="server" /> records</td></tr></table>
<asp:Literal id="ltSysMsg" runat="server" />
<asp:DataGrid id="dgIncidents" runat="server" AutoGenerateColumns="False" OnItemDataBound="CheckIncident" CellPadding="2" BorderWidth="1" style="cursor:pointer">
<HeaderStyle Font-Bold="True" BackColor="#DDDDDD" />
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgLocked" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgSignOff" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgEmailUpdate" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgActions" runat="server" Width="16" Height="16" /><asp:Image id="imgAttachment" runat="server" Width="16" Height="16" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="IncidentID" />
<asp:BoundColumn DataField="ReferenceNum" />
<asp:TemplateColumn><ItemTemplate><asp:Label id="alert" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label id="IncidentStatus" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Description" />
<asp:TemplateColumn><ItemTemplate><asp:Label id="dateIncident" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label id="Owner" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label id="dateEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body></html>
