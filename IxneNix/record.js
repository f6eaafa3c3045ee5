// Client script shared by manage_hazard.aspx and manage_incident.aspx. Each page sets
// intRecordTypeID (1 hazard, 2 incident), strRecordField (its hidden record id field) and
// arrRichFields (the hidden fields edited in IframeRichText, in lstChangePanel order).
var intRichField = 0;

function f(strID) { return document.getElementById(strID); }
function recordID() { return f(strRecordField).value; }
function cmdOpen(strURL, strName, intWidth, intHeight) {
    return window.open(strURL, strName, 'width=' + (intWidth || 800) + ',height=' + (intHeight || 600) + ',resizable=yes,scrollbars=yes');
}

function cmdInit() {
    var strQuery = 'recordid=' + recordID() + '&recordtypeid=' + intRecordTypeID;
    f('frmActions').src = 'actions.aspx?parentid=' + recordID() + '&parenttypeid=' + intRecordTypeID;
    f('frmAssets').src = 'record_assets.aspx?' + strQuery;
    f('frmAttachments').src = 'attachments.aspx?' + strQuery + '&updateguid=' + f('hdnUpdateGUID').value;
    rtLoad();
    ontabChange1('1');
}

// Tabs: the tab cells tab1_N come from the ltTabN literals, the panels are panel1_N.
function ontabChange1(strTab) {
    var intNumTabs = parseInt(f('spnNumTabs1').innerHTML, 10);
    for (var i = 1; i <= intNumTabs; i++) {
        f('tab1_' + i).className = (i == strTab) ? 'tabselected' : 'tabsunselected';
        f('tab1_' + i).style.fontWeight = (i == strTab) ? 'bold' : 'normal';
        f('panel1_' + i).style.display = (i == strTab) ? '' : 'none';
    }
}

// Rich text: IframeRichText edits the hidden field chosen in lstChangePanel.
function rtDoc() { var oFrame = f('IframeRichText'); return oFrame.contentDocument || oFrame.contentWindow.document; }
function rtLoad() {
    intRichField = f('lstChangePanel').selectedIndex;
    var oDoc = rtDoc();
    oDoc.open(); oDoc.write('<html><body>' + f(arrRichFields[intRichField]).value + '</body></html>'); oDoc.close();
    oDoc.designMode = 'on';
}
function rtStore() { if (rtDoc().body) f(arrRichFields[intRichField]).value = rtDoc().body.innerHTML; }
function cmdChangePanel() { rtStore(); rtLoad(); }

// Access list
function cmdMoveUsers(strFrom, strTo) {
    var oFrom = f(strFrom), oTo = f(strTo);
    for (var i = oFrom.options.length - 1; i >= 0; i--) {
        if (oFrom.options[i].selected) { oFrom.options[i].selected = false; oTo.appendChild(oFrom.options[i]); }
    }
}

function cmdSave(intSaveMode) {
    rtStore();
    var arrIDs = [], oCurrent = f('lstCurrent'), oAvailable = f('lstAvailable');
    for (var i = 0; i < oCurrent.options.length; i++) { arrIDs.push(oCurrent.options[i].value); oCurrent.options[i].selected = false; }
    for (i = 0; i < oAvailable.options.length; i++) oAvailable.options[i].selected = false;
    f('hdnMemlist').value = arrIDs.join(',');
    f('hdnSaveMode').value = intSaveMode;
    document.forms[0].submit();
}

// Web services, called by HTTP GET; fnDone receives the answer's XML document
function cmdService(strURL, fnDone) {
    var oRequest = new XMLHttpRequest();
    oRequest.onreadystatechange = function () { if (oRequest.readyState == 4 && oRequest.status == 200) fnDone(oRequest.responseXML); };
    oRequest.open('GET', strURL, true);
    oRequest.send();
}
function xmlValue(oXml, strTag) { var colNodes = oXml.getElementsByTagName(strTag); return colNodes.length ? colNodes[0].textContent : ''; }

// Due date from the chosen priority and the record's logged date
function cmdChangePriority() {
    cmdService('priority.asmx/Priority?intReqPriority=' + f('lstPriority').value + '&intRecordTypeID=' + intRecordTypeID +
        '&strLoggedDate=' + encodeURIComponent(f('hdnRecordLogDate').value),
        function (oXml) { var strDue = xmlValue(oXml, 'duedate'); if (strDue != '') f('txtDueDate').value = strDue; });
}

// Contacts: the contact search (modules/CRM_Contacts) hands the chosen contact back through
// cmdAddContact(mode, slot, contact); mode 1 fills the slot whose Add button was pressed.
function cmdContacts(intMode, intSlot) {
    cmdOpen('modules/CRM_Contacts/CRM_Search_Panels.aspx?mode=' + intMode + '&rec=0', 'contacts', 800, 600);
}
var arrContactFields = [['hdnContactID', 'ID'], ['txtTitle', 'Title'], ['txtFirstName', 'FirstName'], ['txtMiddleName', 'MiddleName'],
    ['txtLastName', 'Surname'], ['txtKnownAs', 'KnownAs'], ['txtCompany', 'Company'], ['txtPosition', 'JobTitle'], ['txtOrg1', 'Org1'],
    ['txtOrg2', 'Org2'], ['txtOrg3', 'Org3'], ['txtEmployeeID', 'EmployeeNumber'], ['txtPhone', 'Phone'], ['txtFax', 'Fax'],
    ['txtMobile', 'Mobile'], ['txtEmail', 'Email']];
// oContact holds the contact's fields by the names above (ID, Title, FirstName ...).
function cmdAddContact(intMode, intSlot, oContact) {
    if (intMode == 1) {
        for (var i = 0; i < arrContactFields.length; i++) {
            var oField = f('ucContact' + intSlot + '_' + arrContactFields[i][0]);
            if (oField) oField.value = oContact[arrContactFields[i][1]] || '';
        }
        return;
    }
    var arrTarget = arrContactTargets[intMode];
    if (arrTarget) { f(arrTarget[0]).value = ((oContact.KnownAs || oContact.FirstName || '') + ' ' + (oContact.Surname || '')).replace(/^ /, ''); f(arrTarget[1]).value = oContact.ID; }
}
function cmdResetReportedBy() { f('hdnReportedByID').value = '0'; }
function cmdClearOwner() { f('txtOwner').value = ''; f('hdnOwnerID').value = '0'; }

function cmdAttachment() { cmdOpen('AttachmentMgr.aspx?recordid=' + recordID() + '&recordtypeid=' + intRecordTypeID + '&UpdateGuid=' + f('hdnUpdateGUID').value, 'attach', 500, 300); }
function cmdUpdateRecord() { cmdOpen('attachments.aspx?recordid=' + recordID() + '&recordtypeid=' + intRecordTypeID, 'attach', 500, 300); }
function cmdRefreshAttachments() { f('frmAttachments').src = f('frmAttachments').src; }
function cmdNewAction() { cmdOpen('manage_action_rich.aspx?parentid=' + recordID() + '&parenttypeid=' + intRecordTypeID + '&recordactionid=0', 'action', 900, 700); }
function cmdActionLog() { cmdOpen('action_log.aspx?parentid=' + recordID() + '&parenttypeid=' + intRecordTypeID, 'actionlog'); }
function cmdSignOff() { cmdOpen('signoff.aspx?recordid=' + recordID() + '&recordtypeid=' + intRecordTypeID, 'signoff', 900, 700); }
