<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.manage_hazard" ValidateRequest="false" %>
<html><head><title>Hazard</title>
<script type="text/javascript" src="record.js"></script>
<script type="text/javascript">
var intRecordTypeID = 1, strRecordField = 'hdnHazardID', arrRichFields = ['hdnDetails', 'hdnSuggestion', 'hdnNotes'];
var arrContactTargets = { 5: ['txtReportedBy', 'hdnReportedByID'], 6: ['txtOwner', 'hdnOwnerID'] };
function cmdHazardInit() { cmdInit(); cmdLevelOfRisk(false); }
function cmdPrint() { cmdOpen('printhazard.aspx?hazardid=' + recordID(), 'print'); }
// Consequence x likelihood gives the level of risk; a change also ticks each contact slot's
// new/closed notification as the risk's slot settings say.
function cmdLevelOfRisk(blnSetSlots) {
    cmdService('LevelOfRiskWS_vb.asmx/GetLevelOfRiskData?intRecordTypeID=1&intConsequenceID=' + f('lstConsequence').value + '&intLikelihoodID=' + f('lstLikelihood').value,
        function (oXml) {
            f('hdnRiskID').value = xmlValue(oXml, 'riskid');
            f('spnRisk').innerHTML = xmlValue(oXml, 'shortdescription') + ' ' + xmlValue(oXml, 'description');
            if (!blnSetSlots) return;
            for (var i = 1; i <= 10; i++) {
                f('ucContact' + i + '_cboxNewNotification').checked = xmlValue(oXml, 'contactopen' + i) == 'true';
                f('ucContact' + i + '_cboxClosedNotification').checked = xmlValue(oXml, 'contactclosed' + i) == 'true';
            }
        });
}
</script>
</head>
<body onload="cmdHazardInit();">
<form id="Form1" runat="server">
<input type="hidden" id="hdnHazardID" runat="server" /><input type="hidden" id="hdnSignOff" runat="server" />
<input type="hidden" id="hdnSaveMode" runat="server" value="0" /><input type="hidden" id="hdnNew" runat="server" value="0" />
<input type="hidden" id="hdnMemlist" runat="server" /><input type="hidden" id="hdnUpdateGUID" runat="server" />
<input type="hidden" id="hdnRecordLogDate" runat="server" /><input type="hidden" id="hdnDetails" runat="server" />
<input type="hidden" id="hdnNotes" runat="server" /><input type="hidden" id="hdnSuggestion" runat="server" />
<input type="hidden" id="hdnReportedBy" runat="server" /><input type="hidden" id="hdnReportedByID" runat="server" />
<input type="hidden" id="hdnOwnerID" runat="server" /><input type="hidden" id="hdnRiskID" runat="server" />
<input type="hidden" id="txtCompanyID" runat="server" /><input type="hidden" id="txtContactID" runat="server" />
<h3><asp:Literal id="LiteralTitle" runat="server" /></h3>
<input type="button" value="Save" onclick="cmdSave(0);" /> <input type="button" value="Save and close" onclick="cmdSave(2);" />
<input type="button" value="Print" onclick="cmdPrint();" /> <input type="button" value="Sign off" onclick="cmdSignOff();" />
<input type="button" value="Log" onclick="cmdActionLog();" />
<img id="imgAttachment" runat="server" src="images/attachments.gif" width="16" height="16" alt="Attach a file" onclick="cmdAttachment();" style="cursor:pointer" />
<img id="imgAttachmentSpacer" runat="server" src="images/blank.gif" width="8" height="16" alt="" />
<img id="imgUpdateRecord" runat="server" src="images/update.gif" width="16" height="16" alt="Attachments" onclick="cmdUpdateRecord();" style="cursor:pointer" />
<span id="spnNumTabs1" style="display:none"><asp:Literal id="ltNumTabs1" runat="server" /></span>
<table cellspacing="4" style="cursor:pointer"><tr><asp:Literal id="ltTab1" runat="server" /><asp:Literal id="ltTab2" runat="server" /><asp:Literal id="ltTab3" runat="server" /><asp:Literal id="ltTab4" runat="server" /><asp:Literal id="ltTab5" runat="server" /><asp:Literal id="ltTab6" runat="server" /><asp:Literal id="ltTab7" runat="server" /></tr></table>

<div id="panel1_1">
<table>
<tr><td>Description</td><td colspan="3"><asp:TextBox id="txtDescription" runat="server" Columns="80" /></td></tr>
<tr><td>Reference No.</td><td><asp:TextBox id="txtReferenceNum" runat="server" /></td><td>Logged by</td><td><asp:Label id="lblLoggedBy" runat="server" /></td></tr>
<tr><td>Date of hazard</td><td><asp:TextBox id="txtHazardDate" runat="server" /></td><td>Reported date</td><td><asp:TextBox id="txtReportedDate" runat="server" /></td></tr>
<tr><td>Reported by</td><td><asp:TextBox id="txtReportedBy" runat="server" /> <a href="javascript:cmdContacts(5, 0);">Find</a></td><td>Received by</td><td><asp:ListBox id="lstReceivedBy" runat="server" Rows="1" /></td></tr>
<tr><td>Hazard type</td><td><asp:ListBox id="lstHazardType" runat="server" Rows="1" /></td><td>Location</td><td><asp:ListBox id="lstLocation" runat="server" Rows="1" /></td></tr>
<tr><td>Status</td><td><asp:ListBox id="lstStatus" runat="server" Rows="1" /></td><td>Priority</td><td><asp:ListBox id="lstPriority" runat="server" Rows="1" /></td></tr>
<tr><td>Due date</td><td><asp:TextBox id="txtDueDate" runat="server" /></td><td>Owner</td><td><asp:TextBox id="txtOwner" runat="server" /> <a href="javascript:cmdContacts(6, 0);">Find</a> <a href="javascript:cmdClearOwner();">Clear</a></td></tr>
</table>
<select id="lstChangePanel" runat="server" onchange="cmdChangePanel();"></select><br />
<iframe id="IframeRichText" runat="server" src="about:blank" style="width:100%;height:180px;border:1px solid #999"></iframe>
<p>Attachments <a href="javascript:cmdRefreshAttachments();">Refresh</a><br /><iframe id="frmAttachments" src="about:blank" style="width:100%;height:100px;border:1px solid #999"></iframe></p>
</div>

<div id="panel1_2" style="display:none">
<table>
<tr><td>Consequence</td><td><select id="lstConsequence" runat="server" onchange="cmdLevelOfRisk(true);"></select></td>
<td>Likelihood</td><td><select id="lstLikelihood" runat="server" onchange="cmdLevelOfRisk(true);"></select></td>
<td>Level of risk: <b><span id="spnRisk"></span></b> <a href="javascript:cmdOpen('Risk_Assessment_Help.aspx', 'riskhelp', 600, 500);">Help</a></td></tr>
</table>
<table>
<tr><td>Controls required</td><td><asp:TextBox id="txtControlsRequired" runat="server" TextMode="MultiLine" Columns="70" Rows="3" /></td></tr>
<tr><td>Elimination</td><td><asp:TextBox id="txtElimination" runat="server" TextMode="MultiLine" Columns="70" Rows="2" /></td></tr>
<tr><td>Substitution</td><td><asp:TextBox id="txtSubstitution" runat="server" TextMode="MultiLine" Columns="70" Rows="2" /></td></tr>
<tr><td>Engineering</td><td><asp:TextBox id="txtEngineering" runat="server" TextMode="MultiLine" Columns="70" Rows="2" /></td></tr>
<tr><td>Administrative</td><td><asp:TextBox id="txtAdministrative" runat="server" TextMode="MultiLine" Columns="70" Rows="2" /></td></tr>
<tr><td>Personal protective equipment</td><td><asp:TextBox id="txtPersonalProtectiveEquipment" runat="server" TextMode="MultiLine" Columns="70" Rows="2" /></td></tr>
</table>
</div>

<div id="panel1_3" style="display:none">
<table>
<tr><td>1. Question 1</td><td><asp:RadioButton id="rdRisk1a" runat="server" GroupName="Risk1" Text="Yes" /> <asp:RadioButton id="rdRisk1b" runat="server" GroupName="Risk1" Text="No" /></td><td><asp:TextBox id="txtResponse1" runat="server" Columns="50" /></td></tr>
<tr><td>2. Question 2</td><td><asp:RadioButton id="rdRisk2a" runat="server" GroupName="Risk2" Text="Yes" /> <asp:RadioButton id="rdRisk2b" runat="server" GroupName="Risk2" Text="No" /></td><td><asp:TextBox id="txtResponse2" runat="server" Columns="50" /></td></tr>
<tr><td>3. Question 3</td><td><asp:RadioButton id="rdRisk3a" runat="server" GroupName="Risk3" Text="Yes" /> <asp:RadioButton id="rdRisk3b" runat="server" GroupName="Risk3" Text="No" /></td><td><asp:TextBox id="txtResponse3" runat="server" Columns="50" /></td></tr>
<tr><td>4. Question 4</td><td></td><td><asp:TextBox id="txtResponse4" runat="server" Columns="50" /></td></tr>
<tr><td>5. Risk factors</td><td><asp:CheckBox id="cboxRisk1" runat="server" /></td><td><select id="lstRisk1" runat="server"></select></td></tr>
<tr><td></td><td><asp:CheckBox id="cboxRisk2" runat="server" /></td><td><select id="lstRisk2" runat="server"></select></td></tr>
<tr><td></td><td><asp:CheckBox id="cboxRisk3" runat="server" /></td><td><select id="lstRisk3" runat="server"></select></td></tr>
</table>
</div>

<div id="panel1_4" style="display:none"><div id="divContacts" runat="server"></div></div>

<div id="panel1_5" style="display:none"><input type="button" value="New action" onclick="cmdNewAction();" /> <input type="button" value="Refresh" onclick="f('frmActions').src = f('frmActions').src;" /><br />
<iframe id="frmActions" src="about:blank" style="width:100%;height:400px;border:1px solid #999"></iframe></div>

<div id="panel1_6" style="display:none"><iframe id="frmAssets" src="about:blank" style="width:100%;height:400px;border:1px solid #999"></iframe></div>

<div id="panel1_7" style="display:none">
<table><tr><td>Available<br /><select id="lstAvailable" runat="server" multiple="true" size="12"></select></td>
<td><input type="button" value="Add &gt;" onclick="cmdMoveUsers('lstAvailable', 'lstCurrent');" /><br /><input type="button" value="&lt; Remove" onclick="cmdMoveUsers('lstCurrent', 'lstAvailable');" /></td>
<td>Access<br /><select id="lstCurrent" runat="server" multiple="true" size="12"></select></td></tr></table>
</div>

<div style="display:none"><asp:Literal id="ltNotesTab" runat="server" /><asp:Literal id="Literal1" runat="server" />
<asp:CheckBox id="cboxCustom1" runat="server" /><asp:CheckBox id="cboxActionNotification" runat="server" /><asp:Panel id="pnlActionLayer" runat="server" />
<asp:Image id="imgSLALookup1" runat="server" ImageUrl="images/blank.gif" /><input type="button" id="btnRefresh" runat="server" value="Refresh" />
<asp:Label id="lblCustLabel1" runat="server" /><asp:Label id="lblCustLabel2" runat="server" /><asp:Label id="lblCustLabel3" runat="server" />
<asp:Label id="lblCustLabel15" runat="server" /><asp:Label id="lblCustLabel16" runat="server" /><asp:Label id="lblCustLabel17" runat="server" />
<asp:Label id="lblCustLabel18" runat="server" /><asp:Label id="lblCustLabel19" runat="server" /></div>
</form>
</body></html>
