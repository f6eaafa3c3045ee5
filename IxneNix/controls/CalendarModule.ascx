<%@ Control Language="C#" AutoEventWireup="false" Inherits="IxneNix.CalendarModule" %>
<script type="text/javascript">
function cmdMonth(intDir) { document.getElementById('hdnMonthDir').value = intDir; document.forms[0].submit(); }
function cmdViewEvent(intEventID) { window.open('modules/events/printevent.aspx?eventid=' + intEventID, 'printevent', 'width=700,height=600,resizable=yes,scrollbars=yes'); }
function CmdRecordEvent() { window.open('modules/events/manage_events.aspx', 'manage_events', 'width=760,height=640,resizable=yes,scrollbars=yes'); }
var oSelectedRow = null;
function CmdRecordClick(oRow) {
    if (oSelectedRow) oSelectedRow.style.backgroundColor = '';
    oRow.style.backgroundColor = '#CCCCFF'; oSelectedRow = oRow;
}
function CmdSortValue(strValue, strField) { document.getElementsByName(strField)[0].value = strValue; document.forms[0].submit(); }
</script>
<input type="hidden" id="hdnMonthDir" name="hdnMonthDir" value="">
<input type="hidden" id="hdnMonth" runat="server" /><input type="hidden" id="hdnYear" runat="server" />
<input type="hidden" id="hdnDay" runat="server" /><input type="hidden" id="hdnCal" runat="server" />
<asp:PlaceHolder id="hldCSortVal" runat="server" />
<table id="tblTemp" runat="server">
<tr><td><asp:Label id="lblTitle" runat="server" Text="Events" Font-Bold="true" /><asp:Label id="lblNewLine" runat="server" /></td></tr>
<tr><td>
<table id="tblMainCalendar" runat="server" border="1" cellspacing="0">
<tr id="trHeader" runat="server"><td onclick="cmdMonth(-1);"><asp:Label id="lblPrev" runat="server" /></td>
<td align="center"><asp:PlaceHolder id="hldMonthYear" runat="server" EnableViewState="false" /></td>
<td align="right" onclick="cmdMonth(1);"><asp:Label id="lblNext" runat="server" /></td></tr>
<tr><td id="tdCalendar" runat="server" colspan="3"><table id="tblCalendar" runat="server" width="100%" cellspacing="1"></table></td></tr>
</table>
</td></tr>
<tr><td>
<table id="tblSearch" runat="server">
<tr><td>Search <asp:TextBox id="txtKeyWords" runat="server" Columns="40" />
<select id="lstUsing" runat="server"><option value="1" selected>Any of the words</option><option value="2">Exact phrase</option></select>
<asp:Button id="btnSearch" runat="server" Text="Search" /> <asp:Button id="btnSelectAll" runat="server" Text="Select all" /> <asp:Button id="btnClearAll" runat="server" Text="Clear all" /></td></tr>
<tr><td><asp:PlaceHolder id="plcCategories" runat="server" /></td></tr>
</table>
<table id="Table1" runat="server" width="100%"><tr><td>
<table id="tblPager" runat="server"><tr><td>Page <asp:Label id="lblPageNum" runat="server" /> of <asp:Label id="lblNumPages" runat="server" />
(<asp:Label id="lblNumRecords" runat="server" /> events)
<asp:Button id="btnPrev" runat="server" Text="&lt; Previous" /> <input type="text" id="txtPageNum" runat="server" size="3" /> <asp:Button id="btnNext" runat="server" Text="Next &gt;" />
<input type="hidden" id="hdnMaxPages" runat="server" /><input type="hidden" id="hdnSortBy" runat="server" /></td></tr></table>
<asp:DataGrid id="dgEventCalendar" runat="server" AutoGenerateColumns="false" OnItemDataBound="Check_Events" Width="100%" CellPadding="3">
<Columns>
<asp:BoundColumn DataField="EventTitle" />
<asp:BoundColumn DataField="CategoryTitle" />
<asp:BoundColumn DataField="EventStartDate" DataFormatString="{0:d}" />
<asp:BoundColumn DataField="EventEndDate" DataFormatString="{0:d}" />
</Columns>
</asp:DataGrid>
</td></tr></table>
</td></tr>
</table>
