<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.HazardLinkMgr" %>
<html>
<head><title>Link hazards</title>
<script type="text/javascript">
function cmdAdd() {
    var strHazardID = document.getElementById('txtHazardID').value;
    if (!/^[0-9]+$/.test(strHazardID)) { alert('Enter a hazard number.'); return; }
    window.frames['frmHazards'].cmdAddHazardLink(document.getElementById('hdnIncidentID').value, strHazardID);
}
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<h3>Hazards linked to incident <%# hdnIncidentID.Value %></h3>
<p>Hazard No. <input type="text" id="txtHazardID" size="8" />
<input type="button" value="Link" onclick="cmdAdd();" />
<input type="button" value="Close" onclick="window.close();" />
<input type="file" id="txtFilename" style="display:none" runat="server" /></p>
<iframe id="frmHazards" name="frmHazards" width="100%" height="300" src="Incident_Hazards.aspx?incidentid=<%# hdnIncidentID.Value %>"></iframe>
<input type="hidden" id="hdnIncidentID" runat="server" />
</form>
</body>
</html>
