<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.Incident_Hazards" %>
<html>
<head><title>Linked hazards</title>
<script type="text/javascript">
function cmdPost(intMode, intIncidentID, intHazardID) {
    document.getElementById('hdnMode').value = intMode;
    document.getElementById('hdnIncidentID').value = intIncidentID;
    document.getElementById('hdnHazardID').value = intHazardID;
    document.getElementById('frmLinks').submit();
}
function cmdAddHazardLink(intIncidentID, intHazardID) { cmdPost(1, intIncidentID, intHazardID); }
function cmdDelHazardLink(intIncidentID, intHazardID) {
    if (confirm('Remove the link to hazard ' + intHazardID + '?')) cmdPost(0, intIncidentID, intHazardID);
}
function cmdRecordClick(objRow) {
    var rows = objRow.parentNode.rows;
    for (var i = 0; i < rows.length; i++) rows[i].style.backgroundColor = '';
    objRow.style.backgroundColor = '#ccddff';
}
function cmdRecordDblClick(objRow) {
    window.open('manage_hazard.aspx?hazardid=' + objRow.cells[0].innerText, '_blank', 'width=800,height=600,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body>
<form id="frmLinks" method="post" action="Incident_Hazards.aspx">
<input type="hidden" id="hdnMode" name="hdnMode" value="1" />
<input type="hidden" id="hdnIncidentID" name="hdnIncidentID" />
<input type="hidden" id="hdnHazardID" name="hdnHazardID" />
</form>
<asp:DataGrid id="dgHazards" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckHazard" CellPadding="2">
<Columns>
<asp:BoundColumn DataField="HazardID" HeaderText="Hazard No." />
<asp:TemplateColumn HeaderText="Entered"><ItemTemplate><asp:Label id="dateEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><input type="button" id="btnDelete" value="Remove" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</body>
</html>
