<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.IxvadorCalendar" %>
<%@ Register TagPrefix="ixn" TagName="CalendarModule" Src="controls/CalendarModule.ascx" %>
<html>
<head><title>Calendar</title></head>
<body>
<form id="Form1" runat="server">
<ixn:CalendarModule id="CalendarModule1" runat="server" ApplicationID="1" ShowTitle="True" NewLine="True" ShowGrid="True"
 CanRecordEvents="True" CellSize="90" RecordsPerPage="10" TableSize="700" FullMonthName="True" FullDayName="False"
 HeaderColour="#000000" HeaderBColour="#CCCCCC" WeekDaysColour="#000000" WeekDaysBColour="#DDDDDD"
 DaysColour="#000000" DaysBColour="#FFFFFF" SelectedCellColour="#2FA7DF" />
</form>
</body>
</html>
