<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.search" %>
<html>
<head><title>Record search</title>
<script type="text/javascript">
function el(strID) { return document.getElementById(strID); }
function cmdSetDates() {
    el('startDate').value = el('field4').value + '-' + ('0' + el('field3').value).slice(-2) + '-' + ('0' + el('field2').value).slice(-2) + ' 00:00:00';
    el('endDate').value = el('field7').value + '-' + ('0' + el('field6').value).slice(-2) + '-' + ('0' + el('field5').value).slice(-2) + ' 23:59:59';
}
function cmdSearch() { el('txtPageNum').value = '1'; el('txtDir').value = '0'; cmdSetDates(); el('Form1').submit(); }
function cmdPage(intDir) { el('txtDir').value = intDir; cmdSetDates(); el('Form1').submit(); }
function cmdSort(intOrderBy) { el('txtOrderByID').value = intOrderBy; cmdPage(0); }
function cmdChangeRecordType() { el('hdnChangeRecordType').value = el('lstRecordType').value; el('Form1').submit(); }
function ontabChange1(strTab) { }
function cmdRecordClick(objRow, strID) {
    var rows = objRow.parentNode.rows;
    for (var i = 0; i < rows.length; i++) rows[i].style.backgroundColor = '';
    objRow.style.backgroundColor = '#ccddff';
}
function cmdRecordDblClick(objRow, strID) {
    var strURL = el('lstRecordType').value == '2' ? 'manage_incident.aspx?incidentid=' : 'manage_hazard.aspx?hazardid=';
    window.open(strURL + strID, '_blank', 'width=800,height=600,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<table cellspacing="0"><tr><asp:Literal id="ltSearchTab" runat="server" /></tr></table>
<table>
<tr><td>Search in</td><td><asp:DropDownList id="lstRecordType" runat="server" /></td></tr>
<tr><td>Keywords</td><td><asp:TextBox id="txtKeywords" Columns="40" runat="server" /> <asp:DropDownList id="lstSearchUsing" runat="server" /></td></tr>
<tr><td><asp:Label id="lblCustLabel1" Text="Field" runat="server" /></td><td><asp:DropDownList id="lstSearchWithin" runat="server" /></td></tr>
<tr><td>Status</td><td><asp:DropDownList id="lstStatus" runat="server" /></td></tr>
<tr><td>Date</td><td><asp:DropDownList id="lstDateField" runat="server" />
 from <select id="field2" runat="server" /><select id="field3" runat="server" /><select id="field4" runat="server" />
 to <select id="field5" runat="server" /><select id="field6" runat="server" /><select id="field7" runat="server" /></td></tr>
<tr><td></td><td><input type="button" value="Search" onclick="cmdSearch();" /></td></tr>
</table>
<asp:Label id="lblTemp" runat="server" />
<asp:Literal id="ltSysMsg" runat="server" />
<table id="tblPager" runat="server"><tr><td>
<input type="button" id="btnPrev" value="&lt; Previous" onclick="cmdPage(-1);" runat="server" />
Page <asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" />
(<asp:Label id="lblNumRecords" runat="server" /> records)
<input type="button" id="btnNext" value="Next &gt;" onclick="cmdPage(1);" runat="server" />
</td></tr></table>
Go to page <input type="text" id="txtPageNum" size="3" runat="server" /><input type="button" value="Go" onclick="cmdPage(0);" />
<asp:DataGrid id="dgHazards" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckHazard" CellPadding="2">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgHazardLocked" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgHazardSignOff" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgHazardEmailUpdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgHazardActions" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgHazardAttachment" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="HazardID" HeaderText="No." />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:TemplateColumn HeaderText="Logged"><ItemTemplate><asp:Label id="dateHazardEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Date of hazard"><ItemTemplate><asp:Label id="dateHazard" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Due"><ItemTemplate><asp:Label id="HazardAlert" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Status"><ItemTemplate><asp:Label id="hazardStatus" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<asp:DataGrid id="dgIncidents" runat="server" AutoGenerateColumns="false" OnItemDataBound="CheckIncident" CellPadding="2">
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgIncidentLocked" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgIncidentSignOff" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgIncidentEmailUpdate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgIncidentActions" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Image id="imgIncidentAttachment" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="IncidentID" HeaderText="No." />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:TemplateColumn HeaderText="Logged"><ItemTemplate><asp:Label id="dateIncidentEntered" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Date of incident"><ItemTemplate><asp:Label id="dateIncident" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Due"><ItemTemplate><asp:Label id="IncidentAlert" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Status"><ItemTemplate><asp:Label id="IncidentStatus" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<input type="hidden" id="hdnChangeRecordType" runat="server" />
<input type="hidden" id="txtOrderByID" runat="server" />
<input type="hidden" id="startDate" runat="server" />
<input type="hidden" id="endDate" runat="server" />
<input type="hidden" id="txtMaxPages" runat="server" />
<input type="hidden" id="txtDir" runat="server" />
</form>
</body>
</html>
