#Region "Imports"
Imports System.Configuration
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpRequest
Imports System.Web.HttpServerUtility
Imports System.Data.SqlClient
Imports System.Collections
#End Region

Public Class manage_incident
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents ltNumTabs1 As System.Web.UI.WebControls.Literal
    Protected WithEvents hdnSignOff As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSaveMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnNew As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnMemlist As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnUpdateGUID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnRecordLogDate As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents IframeRichText As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hdnDetails As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnWitness As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnLocation As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReferenceNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtIncidentDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportedDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtReportedBy As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnReportedBy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cboxCustom1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxActionNotification As System.Web.UI.WebControls.CheckBox
    Protected WithEvents pnlActionLayer As System.Web.UI.WebControls.Panel
    Protected WithEvents lstChangePanel As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents imgSLALookup1 As System.Web.UI.WebControls.Image
    Protected WithEvents btnRefresh As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtCompanyID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtContactID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel15 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel16 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel17 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel18 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel19 As System.Web.UI.WebControls.Label
    Protected WithEvents lblLoggedBy As System.Web.UI.WebControls.Label
    Protected WithEvents ltTab1 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltTab2 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltTab3 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltTab4 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltTab5 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltTab6 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltTab7 As System.Web.UI.WebControls.Literal
    Protected WithEvents ltNotesTab As System.Web.UI.WebControls.Literal
    Protected WithEvents Literal1 As System.Web.UI.WebControls.Literal
    Protected WithEvents lstReceivedBy As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstConsequence As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstStatus As System.Web.UI.WebControls.ListBox
    Protected WithEvents hdnIncidentID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnReportedByID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents divContacts As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rdInvestigation1a As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdInvestigation1b As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtResponse1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtResponse2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents rdInvestigation3a As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdInvestigation3b As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtResponse3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents rdInvestigation4a As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdInvestigation4b As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtResponse4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents rdInvestigation5a As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rdInvestigation5b As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtResponse5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtResponse6 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxRisk1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxRisk2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxRisk3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lstRisk1 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lstRisk2 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lstRisk3 As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lstAvailable As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents lstCurrent As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents imgAttachment As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgAttachmentSpacer As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents imgUpdateRecord As System.Web.UI.HtmlControls.HtmlImage
    Protected WithEvents cboxIncidentOutcome1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxIncidentOutcome2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxIncidentOutcome3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxIncidentOutcome4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxIncidentOutcome5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNotifiable As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lstPriority As System.Web.UI.WebControls.ListBox
    Protected WithEvents txtDueDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtOwner As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnOwnerID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtInvestigationDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrimaryInvestigator As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnPrimaryInvestigatorID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtSecondaryInvestigators As System.Web.UI.WebControls.TextBox
    Protected WithEvents hdnSecondaryInvestigatorID1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigatorID2 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigatorID3 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigatorID4 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigatorID5 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigator1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigator2 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigator3 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigator4 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnSecondaryInvestigator5 As System.Web.UI.HtmlControls.HtmlInputHidden

#End Region

    Dim strSQL As String
    Dim objDataSet As New DataSet

    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Dim intRegionID As Integer = ConfigurationSettings.AppSettings("Region")
    Dim intSiteID As Integer = ConfigurationSettings.AppSettings("SiteID")

    Dim intListValue As Integer
    Dim datDateEntered As Date

    Dim intOHSUserID As Integer
    Dim strOHSUserFullName As String

    Dim blnDueDateChange As Boolean
    Dim blnEstSolDateChange As Boolean

    Public oUserDetails As New UserDetails
    Public _strDefaultTab As String

    Public oDateFormat As New DateFormat
    Public oUtils1 As New utils1
    Public oSystemTools As New SystemTools
    Dim oSecurityCheck As New SecurityCheck
    Dim oIncidentDetails1 As New IncidentDetails
    Dim oIncidentDetails2 As New IncidentDetails
    Dim hshSystemLabels As New System.Collections.Hashtable
    Dim hshIncidentContactLabels As New System.Collections.Hashtable

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        'Initiliase Incident Details Object
        oIncidentDetails1.ConnectionString = strConnect

        'Initialise System Tools
        oSystemTools.ConnectionString = strConnect

        'Get system labels
        hshIncidentContactLabels = oSystemTools.GetIncidentContactLabels

        Dim intSlot As Integer
        For intSlot = 1 To 10
            AddContactSlot(intSlot)
        Next

    End Sub

    Public Function AddContactSlot(ByVal intContactSlot As Integer)

        Dim ucContact As UserControl
        ucContact = LoadControl("controls\contact.ascx")
        ucContact.ID = "ucContact" & intContactSlot.ToString

        Dim imgContactIcon As New Image
        imgContactIcon = CType(ucContact.FindControl("imgContact"), Image)
        imgContactIcon.Attributes.Add("onclick", "cmdContacts(1, " & intContactSlot.ToString & ");")

        Dim lblSlotName As New Label
        lblSlotName = CType(ucContact.FindControl("lblContactName"), Label)
        lblSlotName.Text = hshIncidentContactLabels.Item(intContactSlot.ToString)

        divContacts.Controls.Add(ucContact)

    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        'Get User Details
        If oSecurityCheck.RunCheck() Then
            intOHSUserID = oSecurityCheck.UserID
        Else
            'Shouldn't get in here, but included for mere completion
            DenyUser()
        End If

        'Get the Template Date Format
        oDateFormat.Region = intRegionID

        'Get system labels
        hshSystemLabels = Application("OHS_LABELS")

        'Get the OHS Incident number (if it exists...)
        Dim blnNewIncident As Boolean
        Dim intIncidentID As Integer
        Dim intNoOfTabs As Integer = 7
        Dim intSaveMode As Integer

        If Not Page.IsPostBack Then

            'Initialise Variables
            intIncidentID = 0

            'Get the Incident ID if it exists, otherwise create a new one
            If IsNumeric(Request.QueryString("incidentid")) Then
                intIncidentID = CType(Request.QueryString("incidentid"), Integer)
            Else
                'Shouldn't get in here, but included for mere completion as the denied.aspx page should be displayed by the security check ActiveX object
                DenyUser()
            End If

            'If Incident exists, get details from DB
            If intIncidentID <> 0 Then
                'Get details
                oIncidentDetails1.IncidentID = intIncidentID
                If oIncidentDetails1.GetIncidentDetails Then

                    If oSecurityCheck.CheckIncident(intIncidentID, intOHSUserID) = 0 Then
                        DenyUser()
                    End If

                    'Lock Incident to prevent other users updating at the same time
                    oSystemTools.Lock_Unlock_Incident(intIncidentID, intOHSUserID)
                Else
                    'may have been deleted
                    oIncidentDetails1.Clear()
                    intIncidentID = 0
                End If
            End If

            'If Incident doesn't exist, create new ID
            If intIncidentID = 0 Then
                blnNewIncident = True
                intIncidentID = oSystemTools.Get_NewIncident

                'Create GUID for storing Audit Logs (for update purposes)
                hdnUpdateGUID.Value = oUtils1.GUIDGen
            End If

            'Tabs
            ltTab1.Text = Replace("<TD class=tabselected id=`tab1_1` title=`Details` onclick=`ontabChange1('1');` noWrap>Details</TD>", "`", Chr(34))
            ltTab2.Text = Replace("<TD class=tabsunselected id=`tab1_2` title=`Outcomes` onclick=`ontabChange1('2');` noWrap>Outcomes</TD>", "`", Chr(34))
            ltTab3.Text = Replace("<TD class=tabsunselected id=`tab1_3` title=`Investigation` onclick=`ontabChange1('3');` noWrap>Investigation</TD>", "`", Chr(34))
            ltTab4.Text = Replace("<TD class=tabsunselected id=`tab1_4` title=`Contacts` onclick=`ontabChange1('4');` noWrap>Contacts</TD>", "`", Chr(34))
            ltTab5.Text = Replace("<TD class=tabsunselected id=`tab1_5` title=`Actions` onclick=`ontabChange1('5');` noWrap>Actions</TD>", "`", Chr(34))
            ltTab6.Text = Replace("<TD class=tabsunselected id=`tab1_6` title=`Assets` onclick=`ontabChange1('6');` noWrap>Assets</TD>", "`", Chr(34))
            ltTab7.Text = Replace("<TD class=tabsunselected id=`tab1_7` title=`Access` onclick=`ontabChange1('7');` noWrap>Access</TD>", "`", Chr(34))
            ltNumTabs1.Text = intNoOfTabs.ToString

            'Create main panel options
            Set_PanelOptions(1)

            'Create the controls
            Page.DataBind()

            'Get the default contacts if a new incident. If an existing incident, then any incident contacts would be bound automatically during the Previous Databind...
            If blnNewIncident Then
                GetDefaultContacts()
                hdnNew.Value = "1"
                imgUpdateRecord.Visible = False
            End If

            'Populate Controls
            Set_Form(intIncidentID, blnNewIncident)

            'Display the Incident number on the title...
            LiteralTitle.Text = "Incident Details [ Incident No. " & intIncidentID.ToString & " ]"

        Else

            'Get user hidden variables
            If IsNumeric(hdnSaveMode.value) Then
                intSaveMode = CType(hdnSaveMode.value, Integer)
            End If

            'Get data from page
            Call Get_Form()

            'Initialiase Module Class
            oIncidentDetails2.ConnectionString = strConnect

            'Check what record is currently on the DB for this incident and store it in oIncidentDetails2. Check whether this incident exists to compare the audit logs. If it is ) then the objects have not been initialised...
            oIncidentDetails2.IncidentID = oIncidentDetails1.IncidentID
            blnNewIncident = True
            If oIncidentDetails2.GetIncidentDetails Then
                blnNewIncident = False

                If oSecurityCheck.CheckIncident(oIncidentDetails2.IncidentID, intOHSUserID) = 0 Then
                    DenyUser()
                End If
            End If

            'Create Audit Logs
            Call Set_AuditLog(blnNewIncident, hdnUpdateGUID.Value)

            'Update the Database with the new values from the page
            oIncidentDetails1.ConnectionString = strConnect
            oIncidentDetails1.SetIncidentDetails()

            'MAIL Code - for NEW incidents
            '--------------------------------
            Dim intResult As Integer
            Dim strAction As String
            Dim strRecipient As String
            Dim strSubject As String
            Dim strMessage As String

            'Create new audit log System Object
            Dim audit As New AuditLog
            audit.ConnectionString = strConnect

            'Create new record type object
            Dim oRecordType As New RecordTypeDetails
            oRecordType.RecordTypeID = 2
            oRecordType.ConnectionString = strConnect

            If oRecordType.GetRecordTypeDetails() Then

                'Create Incident (mail purposes only)
                Dim oIncident As New IncidentDetails
                oIncident.ConnectionString = strConnect
                oIncident.IncidentID = oIncidentDetails1.IncidentID
                Dim oMailUtil As New MailUtil

                If oIncident.GetIncidentDetails Then
                    Dim intLoop As Integer
                    Dim oIncidentContact As IncidentDetails.IncidentContactDetails
                    '--------------------------------
                    'mail notification code
                    '--------------------------------
                    'New incident..
                    For intLoop = 1 To oIncidentDetails1.IncidentContacts.Count
                        oIncidentContact = oIncidentDetails1.IncidentContacts.Item(intLoop)
                        'send mail for new notifications (only if 'new incident' alert has been selected for this contact)
                        If oIncidentContact.NewNotification Then
                            If (oIncidentContact.Email <> "") And (oRecordType.NewSubject <> "") And (oRecordType.NewMessage <> "") And (oRecordType.PrimaryAddress <> "") Then
                                strAction = "Incident - New Notification"
                                strRecipient = oIncidentContact.Email
                                strSubject = oRecordType.NewSubject
                                strMessage = oRecordType.NewMessage

                                strSubject = oMailUtil.ParseIncidentMailText(oIncident, intLoop, strSubject, intRegionID)
                                strMessage = oMailUtil.ParseIncidentMailText(oIncident, intLoop, strMessage, intRegionID)

                                intResult = audit.Update_AuditLog(oIncident.IncidentID, 2, 0, intSiteID, 240, intOHSUserID, strAction, oRecordType.PrimaryAddress, strRecipient, "", "", strSubject, strMessage, "", 0, 0, 1, 1)

                            End If

                        End If

                        'If incident "closed" notification
                        If (oIncidentContact.ClosedNotification) And (oIncidentDetails1.StatusID = 3) And (blnNewIncident OrElse oIncidentDetails2.StatusID <> 3) Then ' status(3)
                            'send mail for closed notifications (only if 'closed incident' alert has been selected for this contact)

                            If (oIncidentContact.Email <> "") And (oRecordType.ClosedSubject <> "") And (oRecordType.ClosedMessage <> "") And (oRecordType.PrimaryAddress <> "") Then

                                strAction = "Incident - Closed Notification"
                                strRecipient = oIncidentContact.Email
                                strSubject = oRecordType.ClosedSubject
                                strMessage = oRecordType.ClosedMessage

                                strSubject = oMailUtil.ParseIncidentMailText(oIncident, intLoop, strSubject, intRegionID)
                                strMessage = oMailUtil.ParseIncidentMailText(oIncident, intLoop, strMessage, intRegionID)
                                intResult = audit.Update_AuditLog(oIncidentDetails1.IncidentID, 2, 0, intSiteID, 241, intOHSUserID, strAction, oRecordType.PrimaryAddress, strRecipient, "", "", strSubject, strMessage, "", 0, 0, 1, 1)
                            End If
                        End If

                    Next

                End If


                'just update listbox if not saving/closing record
                If intSaveMode <> 2 Then
                    'Retrieve current users since last refresh
                    Call DisplayCurrentUsers(oIncident)
                End If


                oMailUtil = Nothing
                oIncident = Nothing

            End If
            oRecordType = Nothing
            audit = Nothing
            'mail code - end

            'Close the window IF saving or closing...
            If (intSaveMode = 2) Then
                Dim objClientUtils As New ClientUtils
                objClientUtils.CloseThisWindow(Me)
            Else

                'UnLock Incident to allow other users to update
                oSystemTools.Lock_Unlock_Incident(oIncidentDetails1.IncidentID, intOHSUserID)

                'Set variable labels. blnnewIncident is always set to FALSE except when a NEW incident is created (through cmdTabChangeNew) which re-posts the page
                'and is the only thing differnet from a new page with posted data...
                hdnNew.Value = "0"

                'Hide attachment image
                Call HideAttachmentIcon()
                imgUpdateRecord.Visible = True

                'Update ststus if it was new
                If oIncidentDetails1.StatusID = 1 Then 'Status = New
                    oIncidentDetails1.StatusID = 2 'Status = Open
                End If

                'Update mode
                hdnSaveMode.value = "0"

                'Remove all check marks from notifications once page is saved
                Call UncheckNewNotification()

                'Display status as it may have changed with autocreated incidents
                Call oSystemTools.Set_ListBox(lstStatus, "SELECT StatusID, Status FROM tbl_Status WHERE StatusID <> 1 ORDER BY Status", "StatusID", "Status", False, oIncidentDetails1.StatusID)

            End If
        End If

    End Sub

    Public Function Get_Form()

        'Get form values from page and store in objects

        'Get id and set to 0 if no number
        oIncidentDetails1.IncidentID = hdnIncidentID.value
        oIncidentDetails1.SiteID = intSiteID

        'Get Logged by
        intOHSUserID = oSecurityCheck.UserID
        oIncidentDetails1.LoggedByID = intOHSUserID

        'Updated By
        oIncidentDetails1.UpdatedByID = intOHSUserID

        'Date Entered and updated
        oIncidentDetails1.DateEntered = Now()
        oIncidentDetails1.LastUpdated = Now()

        'Incident Date
        Dim strFormattedDate As String
        strFormattedDate = oDateFormat.CorrectFormat(Trim(txtIncidentDate.Text))
        If IsDate(strFormattedDate) Then
            oIncidentDetails1.IncidentDate = CType(strFormattedDate, Date)
        End If

        'Reported Date
        strFormattedDate = oDateFormat.CorrectFormat(Trim(txtReportedDate.Text))
        If IsDate(strFormattedDate) Then
            oIncidentDetails1.ReportedDate = CType(strFormattedDate, Date)
        End If

        'Description
        oIncidentDetails1.Description = txtDescription.Text

        'Details
        oIncidentDetails1.Details = hdnDetails.value

        'Witness
        oIncidentDetails1.Witness = hdnWitness.value

        'Location
        oIncidentDetails1.Location = hdnLocation.value

        'Reference Number
        oIncidentDetails1.ReferenceNum = txtReferenceNum.Text

        'Reported By
        oIncidentDetails1.ReportedByID = CType(hdnReportedByID.value, Integer)
        oIncidentDetails1.ReportedBy = txtReportedBy.Text


        'Received By
        oIncidentDetails1.ReceivedByID = CType(lstReceivedBy.SelectedItem.Value, Integer)

        'Consequence
        oIncidentDetails1.ConsequenceID = CType(lstConsequence.SelectedItem.Value, Integer)

        'Status..
        oIncidentDetails1.StatusID = CType(lstStatus.SelectedItem.Value, Integer)

        'Priority...
        oIncidentDetails1.PriorityID = CType(lstPriority.SelectedItem.Value, Integer)

        'Owner..
        If IsNumeric(hdnOwnerID.value) Then
            oIncidentDetails1.OwnerID = CType(hdnOwnerID.value, Integer)
        Else
            oIncidentDetails1.OwnerID = 0
        End If


        'Due Date
        strFormattedDate = oDateFormat.CorrectFormat(Trim(txtDueDate.Text))
        If IsDate(strFormattedDate) Then
            oIncidentDetails1.DueDate = CType(strFormattedDate, Date)
        End If

        'The Incident was reported to Management (Q1)
        oIncidentDetails1.Outcome1 = cboxIncidentOutcome1.Checked

        'Lodgement was completed (Q2)
        oIncidentDetails1.Outcome2 = cboxIncidentOutcome2.Checked

        'Was required (part1 of Q3)
        oIncidentDetails1.Outcome3 = cboxIncidentOutcome3.Checked

        'Was lodged (part2 of Q2)
        oIncidentDetails1.Outcome4 = cboxIncidentOutcome4.Checked

        'Is notifiable (part3 of Q3)
        oIncidentDetails1.Outcome5 = cboxIncidentOutcome5.Checked

        'Notifiable (Q4)
        oIncidentDetails1.Notifiable = cboxNotifiable.Checked

        'Investigation Date
        strFormattedDate = oDateFormat.CorrectFormat(Trim(txtInvestigationDate.Text))
        If IsDate(strFormattedDate) Then
            oIncidentDetails1.InvestigationDate = CType(strFormattedDate, Date)
        End If

        'Primary Investigator
        oIncidentDetails1.PrimaryInvestigatorID = CType(hdnPrimaryInvestigatorID.value, Integer)
        oIncidentDetails1.PrimaryInvestigator = txtPrimaryInvestigator.Text

        'Secondary Investigator
        oIncidentDetails1.SecondaryInvestigatorID1 = CType(hdnSecondaryInvestigatorID1.value, Integer)
        oIncidentDetails1.SecondaryInvestigatorID2 = CType(hdnSecondaryInvestigatorID2.value, Integer)
        oIncidentDetails1.SecondaryInvestigatorID3 = CType(hdnSecondaryInvestigatorID3.value, Integer)
        oIncidentDetails1.SecondaryInvestigatorID4 = CType(hdnSecondaryInvestigatorID4.value, Integer)
        oIncidentDetails1.SecondaryInvestigatorID5 = CType(hdnSecondaryInvestigatorID5.value, Integer)
        oIncidentDetails1.SecondaryInvestigator1 = hdnSecondaryInvestigator1.value
        oIncidentDetails1.SecondaryInvestigator2 = hdnSecondaryInvestigator2.value
        oIncidentDetails1.SecondaryInvestigator3 = hdnSecondaryInvestigator3.value
        oIncidentDetails1.SecondaryInvestigator4 = hdnSecondaryInvestigator4.value
        oIncidentDetails1.SecondaryInvestigator5 = hdnSecondaryInvestigator5.value

        'Incident Response
        oIncidentDetails1.Question1Response = txtResponse1.Text
        oIncidentDetails1.Question2Response = txtResponse2.Text
        oIncidentDetails1.Question3Response = txtResponse3.Text
        oIncidentDetails1.Question4Response = txtResponse4.Text
        oIncidentDetails1.Question5Response = txtResponse5.Text
        oIncidentDetails1.Question6Response = txtResponse6.Text

        'Save radiobutton as boolean in the database..
        If rdInvestigation1a.Checked Then
            oIncidentDetails1.Question1 = True
        Else
            oIncidentDetails1.Question1 = False
        End If

        If rdInvestigation3a.Checked Then
            oIncidentDetails1.Question3 = True
        Else
            oIncidentDetails1.Question3 = False
        End If

        If rdInvestigation4a.Checked Then
            oIncidentDetails1.Question4 = True
        Else
            oIncidentDetails1.Question4 = False
        End If

        If rdInvestigation5a.Checked Then
            oIncidentDetails1.Question5 = True
        Else
            oIncidentDetails1.Question5 = False
        End If

        'Risk Factors 
        oIncidentDetails1.Question7Cbox1 = cboxRisk1.Checked
        oIncidentDetails1.Question7Cbox2 = cboxRisk2.Checked
        oIncidentDetails1.Question7Cbox3 = cboxRisk3.Checked
        oIncidentDetails1.Question7List1 = lstRisk1.Value
        oIncidentDetails1.Question7List2 = lstRisk2.Value
        oIncidentDetails1.Question7List3 = lstRisk3.Value

        'Get contacts collection
        Dim colIncidentContacts As New Collection
        Dim intSlot As Integer
        For intSlot = 1 To 10

            Dim oIncidentContact As New IncidentDetails.IncidentContactDetails

            'Find the component you require on the page
            Dim ucContact As UserControl, txtControlText As TextBox, cboxControlCheckBox As CheckBox, hdnControlValue As HtmlInputHidden
            ucContact = CType(divContacts.FindControl("ucContact" & intSlot.ToString), UserControl)

            'Company ID
            txtControlText = New TextBox
            cboxControlCheckBox = New CheckBox
            hdnControlValue = New HtmlInputHidden
            hdnControlValue = CType(ucContact.FindControl("hdnCompanyID"), HtmlInputHidden)
            If IsNumeric(hdnControlValue.Value) Then
                oIncidentContact.CompanyID = CType(hdnControlValue.Value, Integer)
            Else
                oIncidentContact.CompanyID = 0
            End If

            'Contact ID
            hdnControlValue = CType(ucContact.FindControl("hdnContactID"), HtmlInputHidden)
            If IsNumeric(hdnControlValue.Value) Then
                oIncidentContact.ContactID = CType(hdnControlValue.Value, Integer)
            Else
                oIncidentContact.ContactID = 0
            End If

            'slot id
            oIncidentContact.ContactSlotID = intSlot

            'Title
            txtControlText = CType(ucContact.FindControl("txtTitle"), TextBox)
            oIncidentContact.Title = txtControlText.Text

            'FirstName
            txtControlText = CType(ucContact.FindControl("txtFirstName"), TextBox)
            oIncidentContact.FirstName = txtControlText.Text

            'MiddleName
            txtControlText = CType(ucContact.FindControl("txtMiddleName"), TextBox)
            oIncidentContact.MiddleName = txtControlText.Text

            'Surname
            txtControlText = CType(ucContact.FindControl("txtLastName"), TextBox)
            oIncidentContact.Surname = txtControlText.Text

            'KnownAs
            txtControlText = CType(ucContact.FindControl("txtKnownAs"), TextBox)
            oIncidentContact.KnownAs = txtControlText.Text

            'Company
            txtControlText = CType(ucContact.FindControl("txtCompany"), TextBox)
            oIncidentContact.Company = txtControlText.Text


            'JobTitle
            txtControlText = CType(ucContact.FindControl("txtPosition"), TextBox)
            oIncidentContact.JobTitle = txtControlText.Text

            'Org1
            txtControlText = CType(ucContact.FindControl("txtOrg1"), TextBox)
            oIncidentContact.Org1 = txtControlText.Text

            'Org2
            txtControlText = CType(ucContact.FindControl("txtOrg2"), TextBox)
            oIncidentContact.Org2 = txtControlText.Text

            'Org3
            txtControlText = CType(ucContact.FindControl("txtOrg3"), TextBox)
            oIncidentContact.Org3 = txtControlText.Text

            'EmployeeNumber
            txtControlText = CType(ucContact.FindControl("txtEmployeeID"), TextBox)
            oIncidentContact.EmployeeNumber = txtControlText.Text

            'Phone
            txtControlText = CType(ucContact.FindControl("txtPhone"), TextBox)
            oIncidentContact.Phone = txtControlText.Text

            'Fax
            txtControlText = CType(ucContact.FindControl("txtFax"), TextBox)
            oIncidentContact.Fax = txtControlText.Text

            'Mobile
            txtControlText = CType(ucContact.FindControl("txtMobile"), TextBox)
            oIncidentContact.Mobile = txtControlText.Text

            'Email
            txtControlText = CType(ucContact.FindControl("txtEmail"), TextBox)
            oIncidentContact.Email = txtControlText.Text

            'New Notification
            cboxControlCheckBox = CType(ucContact.FindControl("cboxNewNotification"), CheckBox)
            oIncidentContact.NewNotification = cboxControlCheckBox.Checked

            'Closed Notification
            cboxControlCheckBox = CType(ucContact.FindControl("cboxClosedNotification"), CheckBox)
            oIncidentContact.ClosedNotification = cboxControlCheckBox.Checked

            colIncidentContacts.Add(oIncidentContact)

        Next

        oIncidentDetails1.IncidentContacts = colIncidentContacts

        'Access
        oIncidentDetails1.ACLList = hdnMemlist.value

    End Function

    Public Function HideAttachmentIcon() As Boolean
        'Hide Bug Sheet Attachment Icon
        imgAttachment.Visible = False
        imgAttachmentSpacer.Visible = False
        Return True
    End Function

    Public Function Set_Form(ByVal intIncidentID As Integer, ByVal blnNewIncident As Boolean) As Boolean

        'Get values from objects and set in page, ready to display to user

        'Set the Incident number on the page
        hdnIncidentID.Value = intIncidentID.ToString

        'if LoggedBY is empty, then get it from the OHS user Control object, 
        If oIncidentDetails1.LoggedByID = 0 Then
            oUserDetails.UserID = oSecurityCheck.UserID
            If oUserDetails.SetUserDetails Then
                lblLoggedBy.Text = oUserDetails.UserFirstName & " " & oUserDetails.UserLastName
            End If

            'New incident so uodate the status label witht he current Status...
            oIncidentDetails1.StatusID = 1
        Else
            'Display logged by from details object...
            lblLoggedBy.Text = oIncidentDetails1.LoggedBy
        End If

        'If this is a new record, we need to update the record created date such that it has a true date registered prior to posting the data collected
        If blnNewIncident Then
            hdnRecordLogDate.Value = Format(Now, "yyyy-MM-dd HH:mm:ss")
        Else 'else just update the record created date incase a user has changed his system date since the date was last recorded on the form...
            hdnRecordLogDate.Value = Format(oIncidentDetails1.DateEntered, "yyyy-MM-dd HH:mm:ss")
        End If

        'Description
        txtDescription.Text = oIncidentDetails1.Description

        'Details
        hdnDetails.Value = oIncidentDetails1.Details

        'Witness
        hdnWitness.Value = oIncidentDetails1.Witness

        'Location
        hdnLocation.Value = oIncidentDetails1.Location

        'Reference Number
        txtReferenceNum.Text = oIncidentDetails1.ReferenceNum

        'Incident Date
        If oDateFormat.DisplayFormat(oIncidentDetails1.IncidentDate) <> "01/01/0001 12:00:00 AM" Then
            txtIncidentDate.Text = oDateFormat.DisplayFormat(oIncidentDetails1.IncidentDate)
        End If


        'Reported Date
        If oDateFormat.DisplayFormat(oIncidentDetails1.ReportedDate) <> "01/01/0001 12:00:00 AM" Then
            txtReportedDate.Text = oDateFormat.DisplayFormat(oIncidentDetails1.ReportedDate)
        End If

        'Due Date
        If oDateFormat.DisplayFormat(oIncidentDetails1.DueDate) <> "01/01/0001 12:00:00 AM" Then
            txtDueDate.Text = oDateFormat.DisplayFormat(oIncidentDetails1.DueDate)
        End If

        'Reported By
        txtReportedBy.Text = oIncidentDetails1.ReportedBy
        txtReportedBy.Attributes.Add("onkeydown", "cmdResetReportedBy()")
        hdnReportedByID.value = oIncidentDetails1.ReportedByID

        'Status
        If blnNewIncident = False Then
            If oIncidentDetails1.StatusID = 1 Then
                oIncidentDetails1.StatusID = 2 'Status = Open
            End If
            Call oSystemTools.Set_ListBox(lstStatus, "SELECT StatusID, Status FROM tbl_Status WHERE StatusID <> 1 ORDER BY Status", "StatusID", "Status", False, oIncidentDetails1.StatusID)
        Else

            'New Record. Set the default Status to the first status in the list
            Call oSystemTools.Set_ListBox(lstStatus, "SELECT StatusID, Status FROM tbl_Status ORDER BY Status", "StatusID", "Status", False, oIncidentDetails1.StatusID)

            'Populate the rich text area
            Call SetDefaultRichText()

            'Set Reported Date to todays date as default
            txtReportedDate.Text = oDateFormat.DisplayFormat(Now())

        End If

        'Received By
        Call oSystemTools.Set_ListBox(lstReceivedBy, "SELECT ReceivedByID, ReceivedBy FROM tbl_ReceivedBy ORDER BY ReceivedBy", "ReceivedByID", "ReceivedBy", True, oIncidentDetails1.ReceivedByID)

        'Consequence
        Call oSystemTools.Set_ListBox(lstConsequence, "SELECT ConsequenceID, ConsequenceDescriptor FROM tbl_Consequence ORDER BY ConsequenceID", "ConsequenceID", "ConsequenceDescriptor", True, oIncidentDetails1.ConsequenceID)


        'Set Owner Name and Hidden Field Values..
        hdnOwnerID.Value = oIncidentDetails1.OwnerID
        txtOwner.Text = oIncidentDetails1.Owner

        'Priority
        'As you cannot pass a default parameter into the set-listbox function, it is easier to just alter the object before its sent to the listbox... saves changing the interface..
        If blnNewIncident Then

            'Create new record type object
            Dim oRecordType As New RecordTypeDetails
            oRecordType.ConnectionString = strConnect
            oRecordType.RecordTypeID = 2

            If oRecordType.GetRecordTypeDetails Then
                'Set object value to record type object
                oIncidentDetails1.PriorityID = oRecordType.PriorityStart
            Else
                'Set object value to actions default
                oIncidentDetails1.PriorityID = 1
            End If

            oRecordType = Nothing
        End If
        Call oSystemTools.Set_ListBox(lstPriority, "SELECT PriorityID, (CAST(PriorityID AS varchar) + ' ' + DisplayLabel) AS Label FROM tbl_RecordTypeDueDates WHERE RecordTypeID = 2 ORDER BY PriorityID", "PriorityID", "Label", False, oIncidentDetails1.PriorityID)

        'Set onchange event clientside code...
        lstPriority.Attributes.Add("onchange", "cmdChangePriority();")

        'The Incident was reported to Management (Q1)
        cboxIncidentOutcome1.Checked = oIncidentDetails1.Outcome1

        'Lodgement was completed (Q2)
        cboxIncidentOutcome2.Checked = oIncidentDetails1.Outcome2

        'Was required (part1 of Q3)
        cboxIncidentOutcome3.Checked = oIncidentDetails1.Outcome3

        'Was lodged (part2 of Q2)
        cboxIncidentOutcome4.Checked = oIncidentDetails1.Outcome4

        'Is notifiable (part3 of Q3)
        cboxIncidentOutcome5.Checked = oIncidentDetails1.Outcome5

        'Notifiable (Q4)
        cboxNotifiable.Checked = oIncidentDetails1.Notifiable

        'Investigation Date
        If oDateFormat.DisplayFormat(oIncidentDetails1.InvestigationDate) <> "01/01/0001 12:00:00 AM" Then
            txtInvestigationDate.Text = oDateFormat.DisplayFormat(oIncidentDetails1.InvestigationDate)
        End If

        'Primary Investigator
        txtPrimaryInvestigator.Text = oIncidentDetails1.PrimaryInvestigator
        hdnPrimaryInvestigatorID.Value = oIncidentDetails1.PrimaryInvestigatorID
        txtPrimaryInvestigator.Attributes.Add("onkeydown", "cmdResetPrimaryInvestigator()")

        'Secondary Investigator
        hdnSecondaryInvestigatorID1.Value = oIncidentDetails1.SecondaryInvestigatorID1
        hdnSecondaryInvestigator1.Value = oIncidentDetails1.SecondaryInvestigator1
        hdnSecondaryInvestigatorID2.Value = oIncidentDetails1.SecondaryInvestigatorID2
        hdnSecondaryInvestigator2.Value = oIncidentDetails1.SecondaryInvestigator2
        hdnSecondaryInvestigatorID3.Value = oIncidentDetails1.SecondaryInvestigatorID3
        hdnSecondaryInvestigator3.Value = oIncidentDetails1.SecondaryInvestigator3
        hdnSecondaryInvestigatorID4.Value = oIncidentDetails1.SecondaryInvestigatorID4
        hdnSecondaryInvestigator4.Value = oIncidentDetails1.SecondaryInvestigator4
        hdnSecondaryInvestigatorID5.Value = oIncidentDetails1.SecondaryInvestigatorID5
        hdnSecondaryInvestigator5.Value = oIncidentDetails1.SecondaryInvestigator5

        Dim strSecondaryInvestigatorList As String

        strSecondaryInvestigatorList = ""
        If oIncidentDetails1.SecondaryInvestigator1 <> "" Then
            strSecondaryInvestigatorList = strSecondaryInvestigatorList & oIncidentDetails1.SecondaryInvestigator1 & "; "
        End If

        If oIncidentDetails1.SecondaryInvestigator2 <> "" Then
            strSecondaryInvestigatorList = strSecondaryInvestigatorList & oIncidentDetails1.SecondaryInvestigator2 & "; "
        End If

        If oIncidentDetails1.SecondaryInvestigator3 <> "" Then
            strSecondaryInvestigatorList = strSecondaryInvestigatorList & oIncidentDetails1.SecondaryInvestigator3 & "; "
        End If

        If oIncidentDetails1.SecondaryInvestigator4 <> "" Then
            strSecondaryInvestigatorList = strSecondaryInvestigatorList & oIncidentDetails1.SecondaryInvestigator4 & "; "
        End If

        If oIncidentDetails1.SecondaryInvestigator5 <> "" Then
            strSecondaryInvestigatorList = strSecondaryInvestigatorList & oIncidentDetails1.SecondaryInvestigator5 & "; "
        End If

        txtSecondaryInvestigators.Text = strSecondaryInvestigatorList
        txtSecondaryInvestigators.Attributes.Add("onclick", "cmdSecondaryInvestigators()")
        txtSecondaryInvestigators.ReadOnly = True

        'Incident Response
        txtResponse1.Text = oIncidentDetails1.Question1Response
        txtResponse2.Text = oIncidentDetails1.Question2Response
        txtResponse3.Text = oIncidentDetails1.Question3Response
        txtResponse4.Text = oIncidentDetails1.Question4Response
        txtResponse5.Text = oIncidentDetails1.Question5Response
        txtResponse6.Text = oIncidentDetails1.Question6Response

        If oIncidentDetails1.Question1 Then
            rdInvestigation1a.Checked = True
        Else
            rdInvestigation1b.Checked = True
        End If

        If oIncidentDetails1.Question3 Then
            rdInvestigation3a.Checked = True
        Else
            rdInvestigation3b.Checked = True
        End If

        If oIncidentDetails1.Question4 Then
            rdInvestigation4a.Checked = True
        Else
            rdInvestigation4b.Checked = True
        End If

        If oIncidentDetails1.Question5 Then
            rdInvestigation5a.Checked = True
        Else
            rdInvestigation5b.Checked = True
        End If

        'Risk Factors
        If oIncidentDetails1.Question7Cbox1 Then
            cboxRisk1.Checked = True
        End If

        If oIncidentDetails1.Question7Cbox2 Then
            cboxRisk2.Checked = True
        End If

        If oIncidentDetails1.Question7Cbox3 Then
            cboxRisk3.Checked = True
        End If

        Call oSystemTools.Set_HTMLListBox(lstRisk1, "SELECT List1ID, List1Value FROM tbl_IncidentInvestigationList1 ORDER BY List1Value", "List1ID", "List1Value", True, oIncidentDetails1.Question7List1)
        Call oSystemTools.Set_HTMLListBox(lstRisk2, "SELECT List2ID, List2Value FROM tbl_IncidentInvestigationList2 ORDER BY List2Value", "List2ID", "List2Value", True, oIncidentDetails1.Question7List2)
        Call oSystemTools.Set_HTMLListBox(lstRisk3, "SELECT List3ID, List3Value FROM tbl_IncidentInvestigationList3 ORDER BY List3Value", "List3ID", "List3Value", True, oIncidentDetails1.Question7List3)

        Dim intLoop As Integer
        For intLoop = 1 To oIncidentDetails1.IncidentContacts.Count
            Dim oIncidentContact As New IncidentDetails.IncidentContactDetails
            oIncidentContact = CType(oIncidentDetails1.IncidentContacts.Item(intLoop), IncidentDetails.IncidentContactDetails)

            Dim intID As Integer
            intID = oIncidentContact.ContactSlotID

            'Find the component you require on the page
            Dim ucContact As UserControl, txtControlText As TextBox, cboxControlCheckBox As CheckBox, hdnControlValue As HtmlInputHidden
            ucContact = CType(divContacts.FindControl("ucContact" & intID.ToString), UserControl)

            'Company ID
            txtControlText = New TextBox
            hdnControlValue = New HtmlInputHidden
            cboxControlCheckBox = New CheckBox
            hdnControlValue = CType(ucContact.FindControl("hdnCompanyID"), HtmlInputHidden)
            hdnControlValue.Value = 0

            'Contact ID
            hdnControlValue = CType(ucContact.FindControl("hdnContactID"), HtmlInputHidden)
            If IsNumeric(oIncidentContact.ContactID) Then
                hdnControlValue.Value = CInt(oIncidentContact.ContactID)
            Else
                hdnControlValue.Value = 0
            End If

            'Title
            txtControlText = CType(ucContact.FindControl("txtTitle"), TextBox)
            txtControlText.text = oIncidentContact.Title

            'FirstName
            txtControlText = CType(ucContact.FindControl("txtFirstName"), TextBox)
            txtControlText.text = oIncidentContact.FirstName

            'MiddleName
            txtControlText = CType(ucContact.FindControl("txtMiddleName"), TextBox)
            txtControlText.text = oIncidentContact.MiddleName

            'Surname
            txtControlText = CType(ucContact.FindControl("txtLastName"), TextBox)
            txtControlText.text = oIncidentContact.Surname

            'KnownAs
            txtControlText = CType(ucContact.FindControl("txtKnownAs"), TextBox)
            txtControlText.text = oIncidentContact.KnownAs

            'Company
            txtControlText = CType(ucContact.FindControl("txtCompany"), TextBox)
            txtControlText.text = oIncidentContact.Company

            'JobTitle
            txtControlText = CType(ucContact.FindControl("txtPosition"), TextBox)
            txtControlText.text = oIncidentContact.JobTitle

            'Org1
            txtControlText = CType(ucContact.FindControl("txtOrg1"), TextBox)
            txtControlText.text = oIncidentContact.Org1

            'Org2
            txtControlText = CType(ucContact.FindControl("txtOrg2"), TextBox)
            txtControlText.text = oIncidentContact.Org2

            'Org3
            txtControlText = CType(ucContact.FindControl("txtOrg3"), TextBox)
            txtControlText.text = oIncidentContact.Org3

            'EmployeeNumber
            txtControlText = CType(ucContact.FindControl("txtEmployeeID"), TextBox)
            txtControlText.text = oIncidentContact.EmployeeNumber

            'Phone
            txtControlText = CType(ucContact.FindControl("txtPhone"), TextBox)
            txtControlText.text = oIncidentContact.Phone

            'Fax
            txtControlText = CType(ucContact.FindControl("txtFax"), TextBox)
            txtControlText.text = oIncidentContact.Fax

            'Mobile
            txtControlText = CType(ucContact.FindControl("txtMobile"), TextBox)
            txtControlText.text = oIncidentContact.Mobile

            'Email
            txtControlText = CType(ucContact.FindControl("txtEmail"), TextBox)
            txtControlText.text = oIncidentContact.Email

            'New Notification
            cboxControlCheckBox = CType(ucContact.FindControl("cboxNewNotification"), CheckBox)
            cboxControlCheckBox.Checked = False

            'Closed Notification
            cboxControlCheckBox = CType(ucContact.FindControl("cboxClosedNotification"), CheckBox)
            cboxControlCheckBox.Checked = oIncidentContact.ClosedNotification

        Next

        'Populate available users list
        Call oSystemTools.Set_HTMLListBox(lstAvailable, "SELECT RecNum, (KnownAs + ' ' + Surname) AS FullName FROM tbl_Contacts WHERE IsUser = 1 ORDER BY Surname", "RecNum", "FullName", False, 0)

        'Populate current users list, (if an incident which has been edited) as long as incident is not new
        If blnNewIncident <> True Then
            Call DisplayCurrentUsers(oIncidentDetails1)
        End If

        'Check for any printable attachments...
        If blnNewIncident <> True Then
            Call HideAttachmentIcon()
        End If

        'Get and set sign off (if it exists) in hidden control (hdnSignOff)
        'If oIncidentDetails1.SignOff = 0 then no other user could have the sign off - but if signoff=-1 then another user may possibly have the sign off... This value is checked in GetSignOff.. better check though.. then it false...
        If oIncidentDetails1.SignOff = -1 Then
            hdnSignOff.Value = -1
        ElseIf oIncidentDetails1.SignOff <> 0 Then
            hdnSignOff.Value = 1
        Else
            hdnSignOff.Value = 0
        End If

        Return True

    End Function

    Public Function UncheckNewNotification() As Boolean

        Dim intLoop As Integer, intID As Integer
        For intLoop = 1 To oIncidentDetails1.IncidentContacts.Count
            Dim oIncidentContact As New IncidentDetails.IncidentContactDetails
            oIncidentContact = CType(oIncidentDetails1.IncidentContacts.Item(intLoop), IncidentDetails.IncidentContactDetails)
            intID = oIncidentContact.ContactSlotID

            'Find the component you require on the page
            Dim ucContact As UserControl, cboxControlCheckBox As CheckBox
            ucContact = CType(divContacts.FindControl("ucContact" & intID.ToString), UserControl)

            'New Notification
            cboxControlCheckBox = New CheckBox
            cboxControlCheckBox = CType(ucContact.FindControl("cboxNewNotification"), CheckBox)
            cboxControlCheckBox.Checked = False

        Next

        Return True

    End Function

    Public Function DisplayCurrentUsers(ByVal oIncidentDetails As IncidentDetails)

        Dim intLoop As Integer

        lstCurrent.Items.Clear()

        For intLoop = 1 To oIncidentDetails.IncidentACL.Count

            Dim oIncidentACL As New IncidentDetails.IncidentACLDetails
            oIncidentACL = CType(oIncidentDetails.IncidentACL.Item(intLoop), IncidentDetails.IncidentACLDetails)
            lstCurrent.Items.Add(New ListItem(oIncidentACL.FullName, oIncidentACL.ContactID))

        Next

    End Function

    Public Function Set_AuditLog(ByVal blnNewIncident As Boolean, ByVal strUpdateGUID As String)

        Dim intResult As Integer
        Dim strNewRecord As String

        'Create new audit log System Object
        Dim audit As New AuditLog
        audit.ConnectionString = strConnect

        'Compare old (oIncidentDetails2) with new (oIncidentDetails1) incident objects and if changes have been made, then create relative audit logs
        If Not blnNewIncident Then

            'Set Audit Log for each incident object field... ignoring unchanged fields in function
            Call oIncidentDetails1.GenerateAuditLogs(oIncidentDetails2, oIncidentDetails1, audit, hshSystemLabels)

        Else

            'This is a new incident so create a default new audit log record (unless a new record i.e. Incident, Exposure)
            strNewRecord = ""
            intResult = audit.Update_AuditLog(oIncidentDetails1.IncidentID, 2, 0, intSiteID, 200, oIncidentDetails1.LoggedByID, strNewRecord, "", "", "", "", "", "", "", 0, 0, 1, 1)

            'strUpdateGUID - code to allow for updating of audit logs (as well as inserting new records). The function below 'UpdateCommitAttachments' changes any loghold attachments to the new logID number. By default attachments are changed to a log id number of zero (0)
            audit.CommitAttachments(strUpdateGUID, intResult)

        End If

        audit = Nothing

    End Function

    Public Function Set_PanelOptions(ByVal intListValue As Integer)

        'Details Panel
        lstChangePanel.Items.Add(New ListItem("Details", "1"))

        'Location Panel
        lstChangePanel.Items.Add(New ListItem("Location", "2"))

        'Witness Panel
        lstChangePanel.Items.Add(New ListItem("Witness", "3"))

        'Bind the combo box
        lstChangePanel.DataBind()

        'Set the current combobox display
        Dim intItemIndex As Integer
        If intListValue <> 0 Then
            intItemIndex = lstChangePanel.Items.IndexOf(lstChangePanel.Items.FindByValue(intListValue.ToString))
            If intItemIndex <> -1 Then
                lstChangePanel.SelectedIndex = intItemIndex
            End If
        End If

    End Function

    Public Function GetDefaultContacts()

        Dim colIncidentContacts As New Collection
        Dim dsTemp As New DataSet
        Dim intCounter As Integer

        Dim oContact As New OHSContacts

        'Get details of default contacts
        dsTemp = oSystemTools.GetIncidentContactSettings()
        For intCounter = 0 To dsTemp.Tables(0).Rows.Count - 1

            Dim oIncidentContact As New IncidentDetails.IncidentContactDetails

            'Get slot ID
            oIncidentContact.ContactSlotID = dsTemp.Tables(0).Rows(intCounter).Item("ContactSlotID")

            If Not IsDBNull(dsTemp.Tables(0).Rows(intCounter).Item("RecNum")) Then
                'Get Primary Contact Details
                oContact.ID = CType(dsTemp.Tables(0).Rows(intCounter).Item("RecNum"), Integer)
                If oContact.Get_ContactDetails Then

                    oIncidentContact.ContactID = oContact.ID
                    oIncidentContact.CompanyID = 0
                    oIncidentContact.Title = oContact.Title
                    oIncidentContact.FirstName = oContact.FirstName
                    oIncidentContact.MiddleName = oContact.MiddleName
                    oIncidentContact.Surname = oContact.Surname
                    oIncidentContact.KnownAs = oContact.KnownAs
                    oIncidentContact.Company = oContact.Company
                    oIncidentContact.JobTitle = oContact.JobTitle
                    oIncidentContact.Org1 = oContact.Org1
                    oIncidentContact.Org2 = oContact.Org2
                    oIncidentContact.Org3 = oContact.Org3
                    oIncidentContact.EmployeeNumber = oContact.EmployeeNumber
                    oIncidentContact.Phone = oContact.Phone
                    oIncidentContact.Fax = oContact.Fax
                    oIncidentContact.Mobile = oContact.Mobile
                    oIncidentContact.Email = oContact.Email
                    oIncidentContact.NewNotification = False
                    oIncidentContact.ClosedNotification = False

                End If

            End If

            colIncidentContacts.Add(oIncidentContact)

            oIncidentContact = Nothing

        Next

        oIncidentDetails1.IncidentContacts = colIncidentContacts

        dsTemp.Dispose()
        dsTemp = Nothing
        oContact = Nothing
        colIncidentContacts = Nothing

    End Function

    Public Function SetDefaultRichText()
        hdnDetails.value = Chr(60) & "FONT face=Arial size=2" & Chr(62) & Chr(60) & "/FONT" & Chr(62)
        hdnWitness.value = Chr(60) & "FONT face=Arial size=2" & Chr(62) & Chr(60) & "/FONT" & Chr(62)
        hdnLocation.value = Chr(60) & "FONT face=Arial size=2" & Chr(62) & Chr(60) & "/FONT" & Chr(62)
    End Function

    Public Function ActionLog_Buttons(ByVal intMode As Integer)
        If intMode = 0 Then
            btnRefresh.Disabled = True
        Else
            btnRefresh.Disabled = False
        End If
    End Function

    Public Function DenyUser()
        Response.Redirect("denied.aspx")
    End Function

    Public Property DefaultTab() As String
        Get
            Return _strDefaultTab
        End Get
        Set(ByVal Value As String)
            _strDefaultTab = Value
        End Set
    End Property


End Class
