<%@ Page Language="C#" AutoEventWireup="false" Inherits="IxneNix.manage_incident" ValidateRequest="false" %>
<html><head><title>Incident</title>
<script type="text/javascript" src="record.js"></script>
<script type="text/javascript">
var intRecordTypeID = 2, strRecordField = 'hdnIncidentID', arrRichFields = ['hdnDetails', 'hdnLocation', 'hdnWitness'];
var arrContactTargets = { 5: ['txtReportedBy', 'hdnReportedByID'], 6: ['txtOwner', 'hdnOwnerID'], 7: ['txtPrimaryInvestigator', 'hdnPrimaryInvestigatorID'] };
function cmdIncidentInit() { cmdInit(); f('frmIncidentTypes').src = 'incident_types.aspx?incidentid=' + recordID(); }
function cmdPrint() { cmdOpen('printincident.aspx?incidentid=' + recordID(), 'print'); }
function cmdLinkedHazards() { cmdOpen('HazardLinkMgr.aspx?incidentid=' + recordID(), 'linkedhazards'); }
function cmdResetPrimaryInvestigator() { f('hdnPrimaryInvestigatorID').value = '0'; }
function cmdSecondaryInvestigators() { cmdOpen('Secondary_Investigators.aspx', 'secondary', 420, 320); }
</script>
</head>
<body onload="cmdIncidentInit();">
<form id="Form1" runat="server">
<input type="hidden" id="hdnIncidentID" runat="server" /><input type="hidden" id="hdnSignOff" runat="server" />
<input type="hidden" id="hdnSaveMode" runat="server" value="0" /><input type="hidden" id="hdnNew" runat="server" value="0" />
<input type="hidden" id="hdnMemlist" runat="server" /><input type="hidden" id="hdnUpdateGUID" runat="server" />
<input type="hidden" id="hdnRecordLogDate" runat="server" /><input type="hidden" id="hdnDetails" runat="server" />
<input type="hidden" id="hdnWitness" runat="server" /><input type="hidden" id="hdnLocation" runat="server" />
<input type="hidden" id="hdnReportedBy" runat="server" /><input type="hidden" id="hdnReportedByID" runat="server" />
<input type="hidden" id="hdnOwnerID" runat="server" /><input type="hidden" id="hdnPrimaryInvestigatorID" runat="server" />
<input type="hidden" id="hdnSecondaryInvestigatorID1" runat="server" /><input type="hidden" id="hdnSecondaryInvestigator1" runat="server" />
<input type="hidden" id="hdnSecondaryInvestigatorID2" runat="server" /><input type="hidden" id="hdnSecondaryInvestigator2" runat="server" />
<input type="hidden" id="hdnSecondaryInvestigatorID3" runat="server" /><input type="hidden" id="hdnSecondaryInvestigator3" runat="server" />
<input type="hidden" id="hdnSecondaryInvestigatorID4" runat="server" /><input type="hidden" id="hdnSecondaryInvestigator4" runat="server" />
<input type="hidden" id="hdnSecondaryInvestigatorID5" runat="server" /><input type="hidden" id="hdnSecondaryInvestigator5" runat="server" />
<input type="hidden" id="txtCompanyID" runat="server" /><input type="hidden" id="txtContactID" runat="server" />
<h3><asp:Literal id="LiteralTitle" runat="server" /></h3>
<input type="button" value="Save" onclick="cmdSave(0);" /> <input type="button" value="Save and close" onclick="cmdSave(2);" />
<input type="button" value="Print" onclick="cmdPrint();" /> <input type="button" value="Sign off" onclick="cmdSignOff();" />
<input type="button" value="Log" onclick="cmdActionLog();" /> <input type="button" value="Linked hazards" onclick="cmdLinkedHazards();" />
<img id="imgAttachment" runat="server" src="images/attachments.gif" width="16" height="16" alt="Attach a file" onclick="cmdAttachment();" style="cursor:pointer" />
<img id="imgAttachmentSpacer" runat="server" src="images/blank.gif" width="8" height="16" alt="" />
<img id="imgUpdateRecord" runat="server" src="images/update.gif" width="16" height="16" alt="Attachments" onclick="cmdUpdateRecord();" style="cursor:pointer" />
<span id="spnNumTabs1" style="display:none"><asp:Literal id="ltNumTabs1" runat="server" /></span>
<table cellspacing="4" style="cursor:pointer"><tr><asp:Literal id="ltTab1" runat="server" /><asp:Literal id="ltTab2" runat="server" /><asp:Literal id="ltTab3" runat="server" /><asp:Literal id="ltTab4" runat="server" /><asp:Literal id="ltTab5" runat="server" /><asp:Literal id="ltTab6" runat="server" /><asp:Literal id="ltTab7" runat="server" /></tr></table>

<div id="panel1_1">
<table>
<tr><td>Description</td><td colspan="3"><asp:TextBox id="txtDescription" runat="server" Columns="80" /></td></tr>
<tr><td>Reference No.</td><td><asp:TextBox id="txtReferenceNum" runat="server" /></td><td>Logged by</td><td><asp:Label id="lblLoggedBy" runat="server" /></td></tr>
<tr><td>Date of incident</td><td><asp:TextBox id="txtIncidentDate" runat="server" /></td><td>Reported date</td><td><asp:TextBox id="txtReportedDate" runat="server" /></td></tr>
<tr><td>Reported by</td><td><asp:TextBox id="txtReportedBy" runat="server" /> <a href="javascript:cmdContacts(5, 0);">Find</a></td><td>Received by</td><td><asp:ListBox id="lstReceivedBy" runat="server" Rows="1" /></td></tr>
<tr><td>Consequence</td><td><asp:ListBox id="lstConsequence" runat="server" Rows="1" /></td><td>Status</td><td><asp:ListBox id="lstStatus" runat="server" Rows="1" /></td></tr>
<tr><td>Priority</td><td><asp:ListBox id="lstPriority" runat="server" Rows="1" /></td><td>Due date</td><td><asp:TextBox id="txtDueDate" runat="server" /></td></tr>
<tr><td>Owner</td><td colspan="3"><asp:TextBox id="txtOwner" runat="server" /> <a href="javascript:cmdContacts(6, 0);">Find</a> <a href="javascript:cmdClearOwner();">Clear</a></td></tr>
</table>
<select id="lstChangePanel" runat="server" onchange="cmdChangePanel();"></select><br />
<iframe id="IframeRichText" runat="server" src="about:blank" style="width:100%;height:180px;border:1px solid #999"></iframe>
<p>Attachments <a href="javascript:cmdRefreshAttachments();">Refresh</a><br /><iframe id="frmAttachments" src="about:blank" style="width:100%;height:100px;border:1px solid #999"></iframe></p>
</div>

<div id="panel1_2" style="display:none">
<asp:CheckBox id="cboxIncidentOutcome1" runat="server" Text="Near miss" /><br />
<asp:CheckBox id="cboxIncidentOutcome2" runat="server" Text="Injury / illness" /><br />
<asp:CheckBox id="cboxIncidentOutcome3" runat="server" Text="Equipment damage" /><br />
<asp:CheckBox id="cboxIncidentOutcome4" runat="server" Text="Property damage" /><br />
<asp:CheckBox id="cboxIncidentOutcome5" runat="server" Text="Environmental damage" /><br />
<asp:CheckBox id="cboxNotifiable" runat="server" Text="Notifiable" />
<p>Outcome details<br /><iframe id="frmIncidentTypes" src="about:blank" style="width:100%;height:250px;border:1px solid #999"></iframe></p>
</div>

<div id="panel1_3" style="display:none">
<table>
<tr><td>Date of investigation</td><td colspan="2"><asp:TextBox id="txtInvestigationDate" runat="server" /></td></tr>
<tr><td>Primary investigator</td><td colspan="2"><asp:TextBox id="txtPrimaryInvestigator" runat="server" /> <a href="javascript:cmdContacts(7, 0);">Find</a></td></tr>
<tr><td>Secondary investigators</td><td colspan="2"><asp:TextBox id="txtSecondaryInvestigators" runat="server" Columns="60" /></td></tr>
<tr><td>1. Reported to management</td><td><asp:RadioButton id="rdInvestigation1a" runat="server" GroupName="Investigation1" Text="Yes" /> <asp:RadioButton id="rdInvestigation1b" runat="server" GroupName="Investigation1" Text="No" /></td><td><asp:TextBox id="txtResponse1" runat="server" Columns="50" /></td></tr>
<tr><td>2. Lodgement</td><td></td><td><asp:TextBox id="txtResponse2" runat="server" Columns="50" /></td></tr>
<tr><td>3. Question 3</td><td><asp:RadioButton id="rdInvestigation3a" runat="server" GroupName="Investigation3" Text="Yes" /> <asp:RadioButton id="rdInvestigation3b" runat="server" GroupName="Investigation3" Text="No" /></td><td><asp:TextBox id="txtResponse3" runat="server" Columns="50" /></td></tr>
<tr><td>4. Question 4</td><td><asp:RadioButton id="rdInvestigation4a" runat="server" GroupName="Investigation4" Text="Yes" /> <asp:RadioButton id="rdInvestigation4b" runat="server" GroupName="Investigation4" Text="No" /></td><td><asp:TextBox id="txtResponse4" runat="server" Columns="50" /></td></tr>
<tr><td>5. Question 5</td><td><asp:RadioButton id="rdInvestigation5a" runat="server" GroupName="Investigation5" Text="Yes" /> <asp:RadioButton id="rdInvestigation5b" runat="server" GroupName="Investigation5" Text="No" /></td><td><asp:TextBox id="txtResponse5" runat="server" Columns="50" /></td></tr>
<tr><td>6. Question 6</td><td></td><td><asp:TextBox id="txtResponse6" runat="server" Columns="50" /></td></tr>
<tr><td>7. Risk factors</td><td><asp:CheckBox id="cboxRisk1" runat="server" /></td><td><select id="lstRisk1" runat="server"></select></td></tr>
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
