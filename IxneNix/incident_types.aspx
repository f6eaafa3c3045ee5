<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.incident_types" %>
<html>
<head><title>Incident types</title>
<script type="text/javascript">
var arrPages = ['', 'IncidentType_NearMiss.aspx', 'IncidentType_InjuryIllness.aspx', 'incidenttype_equipmentdamage.aspx', 'IncidentType_PropertyDamage.aspx', 'incidenttype_environmentaldamage.aspx'];
function cmdOpen(intTypeID, intIncidentTypeID) {
    var strURL = 'modules/incidenttypes/' + arrPages[intTypeID] + '?incidentid=' + document.getElementById('txtIncidentID').value;
    if (intIncidentTypeID) strURL += '&incidenttypeid=' + intIncidentTypeID;
    window.open(strURL, '_blank', 'width=640,height=480,resizable=yes,scrollbars=yes');
}
function cmdRecordClick(objRow, intIncidentTypeID, intTypeID) {
    var rows = objRow.parentNode.rows;
    for (var i = 0; i < rows.length; i++) rows[i].style.backgroundColor = '';
    objRow.style.backgroundColor = '#ccddff';
}
function cmdRecordDblClick(objRow, intIncidentTypeID, intTypeID) { cmdOpen(intTypeID, intIncidentTypeID); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<table id="tblHeader" runat="server">
<tr><td>Add:
<input type="button" value="Near Miss" onclick="cmdOpen(1);" />
<input type="button" value="Injury Illness" onclick="cmdOpen(2);" />
<input type="button" value="Equipment Damage" onclick="cmdOpen(3);" />
<input type="button" value="Property Damage" onclick="cmdOpen(4);" />
<input type="button" value="Environmental Damage" onclick="cmdOpen(5);" />
<input type="button" value="Refresh" onclick="location.reload();" /></td></tr>
</table>
<asp:DataGrid id="dgIncidentTypes" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckIncidentType" CellPadding="2">
<Columns>
<asp:BoundColumn DataField="IncidentTypeID" HeaderText="No." />
<asp:BoundColumn DataField="IncidentType" HeaderText="Type" />
<asp:TemplateColumn HeaderText="Entered"><ItemTemplate><asp:Label id="dateentered" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Updated"><ItemTemplate><asp:Label id="dateupdated" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<input type="hidden" id="txtIncidentID" runat="server" />
</form>
</body>
</html>
