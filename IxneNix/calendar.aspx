<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.calendar" %>
<html>
<head><title>Calendar</title>
<script type="text/javascript">
var strField = '<asp:Literal id="Literal1" runat="server" />';<asp:Literal id="Literal2" runat="server" />
var intDay = <asp:Literal id="Literal3" runat="server" />, intMonth = <asp:Literal id="Literal4" runat="server" />, intYear = <asp:Literal id="Literal5" runat="server" />;
var intHour = <asp:Literal id="Literal6" runat="server" />, intMins = <asp:Literal id="Literal7" runat="server" />, intPM = <asp:Literal id="Literal8" runat="server" />;
var intRegion = <%# oDateFormat.Region %>, strCalMode = '<asp:Literal id="Literal9" runat="server" />';
</script>
<script type="text/javascript">
function pad(n) { return (n < 10 ? '0' : '') + n; }
function cmdShow() {
    var intFirst = (new Date(intYear, intMonth - 1, 1).getDay() + 6) % 7, intLast = new Date(intYear, intMonth, 0).getDate();
    var s = '<table border="1" cellspacing="0"><tr><td><a href="javascript:cmdMove(-1);">&lt;&lt;</a></td><td colspan="5" align="center">' + pad(intMonth) + '/' + intYear +
            '</td><td><a href="javascript:cmdMove(1);">&gt;&gt;</a></td></tr><tr><td>Mo</td><td>Tu</td><td>We</td><td>Th</td><td>Fr</td><td>Sa</td><td>Su</td></tr><tr>';
    for (var i = 0; i < intFirst; i++) s += '<td></td>';
    for (var d = 1; d <= intLast; d++) {
        s += '<td' + (d == intDay ? ' bgcolor="#2FA7DF"' : '') + '><a href="javascript:cmdDay(' + d + ');">' + d + '</a></td>';
        if ((intFirst + d) % 7 == 0) s += '</tr><tr>';
    }
    document.getElementById('divMonth').innerHTML = s + '</tr></table>';
}
function cmdMove(n) { intMonth += n; if (intMonth < 1) { intMonth = 12; intYear--; } if (intMonth > 12) { intMonth = 1; intYear++; } cmdShow(); }
function cmdDay(d) { intDay = d; cmdShow(); if (strCalMode == '1') cmdOK(); }
// Writes the date (and time) in the region's format into the opener's field and closes
function cmdOK() {
    var s = (intRegion == 2) ? pad(intDay) + '/' + pad(intMonth) + '/' + intYear : pad(intMonth) + '/' + pad(intDay) + '/' + intYear;
    if (strCalMode != '1') s += ' ' + document.getElementById('lstHour').value + ':' + document.getElementById('lstMins').value + ' ' + document.getElementById('lstAMPM').value;
    var o = window.opener.document.getElementsByName(strField)[0] || window.opener.document.getElementById(strField);
    o.value = s;
    window.close();
}
function cmdInit() {
    var h = '', m = '';
    for (var i = 1; i <= 12; i++) h += '<option' + (i == intHour ? ' selected' : '') + '>' + i + '</option>';
    for (var i = 0; i < 60; i += 5) m += '<option' + (i == intMins - intMins % 5 ? ' selected' : '') + '>' + pad(i) + '</option>';
    if (document.getElementById('spanTime')) document.getElementById('spanTime').innerHTML = '<select id="lstHour">' + h + '</select>:<select id="lstMins">' + m +
        '</select> <select id="lstAMPM"><option' + (intPM ? '' : ' selected') + '>AM</option><option' + (intPM ? ' selected' : '') + '>PM</option></select>';
    cmdShow();
}
</script>
</head>
<body onload="cmdInit();">
<form id="Form1" runat="server">
<div id="divMonth"></div>
<asp:Panel id="settime" runat="server">Time <span id="spanTime"></span></asp:Panel>
<input type="button" value="OK" onclick="cmdOK();"> <input type="button" value="Cancel" onclick="window.close();">
</form>
</body>
</html>
