' Shows and saves one hazard record on a tabbed web form with ten contact slots. On the first
' request Page_Load reads "hazardid" from the query string and loads that record, or allocates a
' new number when the id is 0 or not found. It then builds the tabs and lists, and Set_Form copies
' oHazardDetails1 into the controls. On a postback Get_Form copies every control back into
' oHazardDetails1, and oHazardDetails2 is read from the store as the previous state for audit
' entries and the closed-status test. The record is then saved, notification entries are queued
' through AuditLog, and the page either closes its window or redisplays the form.
Imports System
Imports system.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SQLClient
Imports System.Configuration
Imports System.Web.UI.HtmlControls
Imports System.Web.Mail

''' <summary>
''' Page_Init must run before Page_Load here: the contact user controls it creates are what Get_Form
''' and Set_Form look up by ID.
''' </summary>
Public Class manage_hazard
    Inherits System.Web.UI.Page
    Protected WithEvents Form1 As HtmlForm
    Protected WithEvents LiteralTitle As Literal
    Protected WithEvents ltNumTabs1 As Literal
    ''' <summary>
    ''' Carries the sign-off state to the browser as "-1", "1" or "0"; see the end of Set_Form.
    ''' </summary>
    Protected WithEvents hdnSignOff As HtmlInputHidden
    ''' <summary>
    ''' Posted save mode: "2" means close the window after saving; any other number, or a
    ''' non-numeric value (read as 0), redisplays the form.
    ''' </summary>
    Protected WithEvents hdnSaveMode As HtmlInputHidden
    ''' <summary>
    ''' "1" while the hazard has not yet been saved, "0" after the first save.
    ''' </summary>
    Protected WithEvents hdnNew As HtmlInputHidden
    ''' <summary>
    ''' Raw text posted into oHazardDetails1.ACLList by Get_Form.
    ''' </summary>
    Protected WithEvents hdnMemlist As HtmlInputHidden
    ''' <summary>
    ''' GUID made on the first request for a new hazard; it round-trips in the page and is handed to
    ''' CommitAttachments on the first save.
    ''' </summary>
    Protected WithEvents hdnUpdateGUID As HtmlInputHidden
    Protected WithEvents hdnRecordLogDate As HTMLInputHidden
    Protected WithEvents IframeRichText As HtmlGenericControl
    ''' <summary>
    ''' The three hidden fields hold the rich-text HTML for Details, Notes and Suggestion, both on
    ''' display and when posted.
    ''' </summary>
    Protected WithEvents hdnDetails As HtmlInputHidden
    Protected WithEvents hdnNotes As HtmlInputHidden
    Protected WithEvents hdnSuggestion As HtmlInputHidden
    Protected WithEvents txtDescription As TextBox
    Protected WithEvents txtReferenceNum As TextBox
    Protected WithEvents txtHazardDate As TextBox
    Protected WithEvents txtReportedDate As TextBox
    Protected WithEvents txtReportedBy As TextBox
    Protected WithEvents hdnReportedBy As HtmlInputHidden
    Protected WithEvents cboxCustom1 As CheckBox
    Protected WithEvents cboxActionNotification As CheckBox
    Protected WithEvents pnlActionLayer As Panel
    Protected WithEvents lstChangePanel As HtmlSelect
    Protected WithEvents imgSLALookup1 As Image
    Protected WithEvents btnRefresh As HtmlInputButton
    Protected WithEvents txtCompanyID As HtmlInputHidden
    Protected WithEvents txtContactID As HtmlInputHidden
    Protected WithEvents lblCustLabel1 As Label
    Protected WithEvents lblCustLabel2 As Label
    Protected WithEvents lblCustLabel3 As Label
    Protected WithEvents lblCustLabel15 As Label
    Protected WithEvents lblCustLabel16 As Label
    Protected WithEvents lblCustLabel17 As Label
    Protected WithEvents lblCustLabel18 As Label
    Protected WithEvents lblCustLabel19 As Label
    Protected WithEvents lblLoggedBy As Label
    Protected WithEvents ltTab1 As Literal
    Protected WithEvents ltTab2 As Literal
    Protected WithEvents ltTab3 As Literal
    Protected WithEvents ltTab4 As Literal
    Protected WithEvents ltTab5 As Literal
    Protected WithEvents ltTab6 As Literal
    Protected WithEvents ltTab7 As Literal
    Protected WithEvents ltNotesTab As Literal
    Protected WithEvents Literal1 As Literal
    Protected WithEvents lstHazardType As ListBox
    Protected WithEvents lstReceivedBy As ListBox
    Protected WithEvents lstLocation As ListBox
    Protected WithEvents lstStatus As ListBox
    Protected WithEvents lstPriority As ListBox
    Protected WithEvents txtDueDate As TextBox
    Protected WithEvents txtOwner As TextBox
    Protected WithEvents hdnOwnerID As HtmlInputHidden
    Protected WithEvents hdnHazardID As HtmlInputHidden
    Protected WithEvents hdnReportedByID As HtmlInputHidden
    Protected WithEvents hdnRiskID As HtmlInputHidden
    ''' <summary>
    ''' Container for the ten contact user controls "ucContact1" to "ucContact10" added in
    ''' Page_Init.
    ''' </summary>
    Protected WithEvents divContacts As HtmlGenericControl
    Protected WithEvents txtControlsRequired As TextBox
    Protected WithEvents txtElimination As TextBox
    Protected WithEvents txtSubstitution As TextBox
    Protected WithEvents txtEngineering As TextBox
    Protected WithEvents txtAdministrative As TextBox
    Protected WithEvents txtPersonalProtectiveEquipment As TextBox
    Protected WithEvents rdRisk1a As RadioButton
    Protected WithEvents rdRisk1b As RadioButton
    Protected WithEvents txtResponse1 As TextBox
    Protected WithEvents rdRisk2a As RadioButton
    Protected WithEvents rdRisk2b As RadioButton
    Protected WithEvents txtResponse2 As TextBox
    Protected WithEvents rdRisk3a As RadioButton
    Protected WithEvents rdRisk3b As RadioButton
    Protected WithEvents txtResponse3 As TextBox
    Protected WithEvents txtResponse4 As TextBox
    Protected WithEvents cboxRisk1 As CheckBox
    Protected WithEvents cboxRisk2 As CheckBox
    Protected WithEvents cboxRisk3 As CheckBox
    Protected WithEvents lstConsequence As HtmlSelect
    Protected WithEvents lstLikelihood As HtmlSelect
    Protected WithEvents lstRisk1 As HtmlSelect
    Protected WithEvents lstRisk2 As HtmlSelect
    Protected WithEvents lstRisk3 As HtmlSelect
    Protected WithEvents lstAvailable As HtmlSelect
    ''' <summary>
    ''' Filled by DisplayCurrentUsers from a record's HazardACL, with one item per entry.
    ''' </summary>
    Protected WithEvents lstCurrent As HtmlSelect
    Protected WithEvents imgAttachment As HtmlImage
    Protected WithEvents imgAttachmentSpacer As HtmlImage
    ''' <summary>
    ''' Hidden while the hazard is new and shown once it has been saved.
    ''' </summary>
    Protected WithEvents imgUpdateRecord As HtmlImage

    Private strSQL As String
    Private objDataSet As New DataSet
    ''' <summary>
    ''' The page object is created again on each request, so these settings are read on every
    ''' request.
    ''' </summary>
    Private strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Private intRegionID As Integer = CInt(ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' Stored as the hazard's SiteID and passed to every Update_AuditLog call on this page.
    ''' </summary>
    Private intSiteID As Integer = CInt(ConfigurationSettings.AppSettings("SiteID"))
    Private intListValue As Integer
    Private datDateEntered As DateTime
    Private intOHSUserID As Integer
    Private strOHSUserFullName As String
    Private blnDueDateChange As Boolean
    Private blnEstSolDateChange As Boolean
    Public oUserDetails As New UserDetails
    Public _strDefaultTab As String
    Public oDateFormat As New DateFormat
    Public oUtils1 As New utils1
    Public oSystemTools As New SystemTools
    Private oSecurityCheck As New SecurityCheck
    ''' <summary>
    ''' Working copy of the record: loaded on the first request, refilled from the posted form by
    ''' Get_Form, then saved and redisplayed.
    ''' </summary>
    Private oHazardDetails1 As New HazardDetails
    ''' <summary>
    ''' Only used on postback, holding the stored record as it was before this save, for comparison.
    ''' </summary>
    Private oHazardDetails2 As New HazardDetails
    ''' <summary>
    ''' Taken from application state in Page_Load and passed to GenerateAuditLogs.
    ''' </summary>
    Private hshSystemLabels As New Hashtable
    ''' <summary>
    ''' Keyed by slot number as a string ("1" to "10"); it must be filled before AddContactSlot
    ''' reads it.
    ''' </summary>
    Private hshHazardContactLabels As New Hashtable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Recreates the dynamic contact controls on every request, before posted values and view state
    ''' are applied, so each slot keeps the same ID from one request to the next.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' Set here because the first-request branch of Page_Load calls GetHazardDetails before any
        ' other assignment.
        oHazardDetails1.ConnectionString = strConnect
        oSystemTools.ConnectionString = strConnect

        'Add references to the custom labels:
        hshHazardContactLabels = oSystemTools.GetHazardContactLabels

        Dim intTemp As Integer
        ' Slots are numbered 1 to 10. Get_Form reads exactly these IDs, and Set_Form and
        ' UncheckNewNotification find a contact's control by its ContactSlotID, so stored slot
        ' numbers are meant to stay in this range.
        For intTemp = 1 To 10
            AddContactSlot(intTemp)
        Next

    End Sub

    ''' <summary>
    ''' Loads one contact.ascx instance, names it after the slot, wires its image to the client
    ''' function cmdContacts, and captions it from the slot label table. For slot 3 the ID becomes
    ''' "ucContact3", the onclick becomes "cmdContacts(1, 3);" and the caption is
    ''' hshHazardContactLabels("3").
    ''' </summary>
    Public Function AddContactSlot(ByVal intContactSlot As Integer)
        Dim oUserControl As UserControl
        oUserControl = LoadControl("controls\contact.ascx")
        oUserControl.ID = "ucContact" & intContactSlot.ToString
        Dim imgContact As New Image
        imgContact = oUserControl.FindControl("imgContact")
        imgContact.Attributes.Add("onclick", "cmdContacts(1, " & intContactSlot.ToString() & ");")
        Dim lblContactName As New Label
        lblContactName = oUserControl.FindControl("lblContactName")
        ' A missing key returns Nothing from the Hashtable, which leaves the caption empty.
        lblContactName.Text = hshHazardContactLabels.Item(intContactSlot.ToString)

        ' The control is added to divContacts so FindControl on that container can reach it later.
        divContacts.Controls.Add(oUserControl)

    End Function

    ''' <summary>
    ''' Runs after Page_Init. It checks access, then either loads and displays the record (first
    ''' request) or saves the posted form (postback).
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If oSecurityCheck.RunCheck = True Then

            intOHSUserID = oSecurityCheck.UserID

        Else
            ' Response.Redirect with one argument ends the request, so no code after a DenyUser
            ' call runs.
            DenyUser()

        End If

        'This is done to set the default Region for formatting Dates
        oDateFormat.Region = intRegionID
        hshSystemLabels = Application("OHS_LABELS")

        Dim intQActionID As Integer
        Dim blnNewHazard As Boolean
        Dim intCount As Integer
        Dim intHazardID As Integer = 0
        ' Matches the seven tab literals built below; it is written to ltNumTabs1 for the page's
        ' client script.
        Dim intMaxPreviousTabs As Integer = 7
        Dim intSaveMode As Integer
        Dim UpdateGUID As String

        If Not Page.IsPostBack Then

            ' A missing or non-numeric "hazardid" is refused, while "hazardid=0" asks for a new
            ' hazard.
            If IsNumeric(Request.QueryString("hazardid")) Then
                intHazardID = CInt(Request.QueryString("hazardid"))
            Else
                DenyUser()
            End If

            If Not intHazardID = 0 Then
                oHazardDetails1.HazardID = intHazardID
                ' If the record exists, the user must also pass CheckHazard (a result of 0
                ' denies). If it does not exist, the object is cleared and the request falls
                ' through to the new-hazard path. For example, "hazardid=999" with no such record
                ' gets a fresh number instead.
                If oHazardDetails1.GetHazardDetails Then
                    If oSecurityCheck.CheckHazard(intHazardID, intOHSUserID) = 0 Then
                        DenyUser()
                    End If
                    oSystemTools.Lock_Unlock_Hazard(intHazardID, intOHSUserID)
                Else
                    oHazardDetails1.Clear()
                    intHazardID = 0
                End If
            End If

            'If Hazard record does not exist then:
            If intHazardID = 0 Then
                blnNewHazard = True
                ' The new record number comes from Get_NewHazard. It is stored in hdnHazardID by
                ' Set_Form, and every later postback saves under that number.
                intHazardID = oSystemTools.Get_NewHazard()
                hdnUpdateGUID.Value = oUtils1.GUIDGen()
            End If

            'Set Tabs
            ltTab1.Text = Replace("<TD class=tabselected id=`tab1_1` title=`Details` onclick=`ontabChange1('1');` noWrap>Details</TD>", "`", "" & chr(34) & "")
            ltTab2.Text = Replace("<TD class=tabsunselected id=`tab1_2` title=`Risk Assessment` onclick=`ontabChange1('2');` noWrap>Risk Assessment</TD>", "`", "" & chr(34) & "")
            ltTab3.Text = Replace("<TD class=tabsunselected id=`tab1_3` title=`Investigation` onclick=`ontabChange1('3');` noWrap>Investigation</TD>", "`", "" & chr(34) & "")
            ltTab4.Text = Replace("<TD class=tabsunselected id=`tab1_4` title=`Contacts` onclick=`ontabChange1('4');` noWrap>Contacts</TD>", "`", "" & chr(34) & "")
            ltTab5.Text = Replace("<TD class=tabsunselected id=`tab1_5` title=`Actions` onclick=`ontabChange1('5');` noWrap>Actions</TD>", "`", "" & chr(34) & "")
            ltTab6.Text = Replace("<TD class=tabsunselected id=`tab1_6` title=`Assets` onclick=`ontabChange1('6');` noWrap>Assets</TD>", "`", "" & chr(34) & "")
            ltTab7.Text = Replace("<TD class=tabsunselected id=`tab1_7` title=`Access` onclick=`ontabChange1('7');` noWrap>Access</TD>", "`", "" & chr(34) & "")

            ltNumTabs1.Text = intMaxPreviousTabs.ToString

            'Set Panel List
            Set_PanelOptions(1)

            ' Binds the whole page before GetDefaultContacts and Set_Form assign the control
            ' values.
            Page.DataBind()

            If blnNewHazard Then
                ' Fills oHazardDetails1.HazardContacts from the default contact settings, so
                ' Set_Form shows them in their slots.
                GetDefaultContacts()
                hdnNew.Value = "1"
                imgUpdateRecord.Visible = False
            End If

            Set_Form(intHazardID, blnNewHazard)

            LiteralTitle.Text = "Hazard Details [ Hazard No. " & intHazardID.ToString & " ]"

        Else

            ' A non-numeric save mode leaves intSaveMode at 0, which takes the redisplay path.
            If IsNumeric(hdnSaveMode.Value) Then
                intSaveMode = CInt(hdnSaveMode.Value)
            End If

            ' Must run first. It sets oHazardDetails1.HazardID from the hidden field, and the
            ' steps below depend on that.
            Get_Form()

            oHazardDetails2.ConnectionString = strConnect
            oHazardDetails2.HazardID = oHazardDetails1.HazardID
            blnNewHazard = True
            ' Here "new" means no stored record exists yet under this number, whatever hdnNew
            ' says. The first save of a new hazard takes the new path, and every later save takes
            ' the update path with an access check.
            If oHazardDetails2.GetHazardDetails Then
                blnNewHazard = False
                If oSecurityCheck.CheckHazard(oHazardDetails1.HazardID, intOHSUserID) = 0 Then
                    DenyUser()
                End If
            End If

            UpdateGUID = hdnUpdateGUID.Value
            ' Writes the audit entries before the save. For an existing hazard they come from
            ' comparing oHazardDetails2 (stored) with oHazardDetails1 (posted).
            Set_AuditLog(blnNewHazard, UpdateGUID)
            oHazardDetails1.ConnectionString = strConnect
            oHazardDetails1.SetHazardDetails()

            Dim oAuditLog As New AuditLog
            Dim intResult As Integer
            oAuditLog.ConnectionString = strConnect
            '--------------------------------------------------------------------------------------------
            Dim oRecordTypeDetails As New RecordTypeDetails
            ' Record type 1 is the same one Set_Form uses for the priority list. Its subject,
            ' message and primary-address settings drive the notifications below.
            oRecordTypeDetails.RecordTypeID = 1
            oRecordTypeDetails.ConnectionString = strConnect
            If oRecordTypeDetails.GetRecordTypeDetails Then

                ' A third copy is read back after the save, so mail text is built from the stored
                ' values. The loop walks the posted contacts and passes each position as the
                ' contact index, so both collections are expected to be in the same slot order.
                Dim oHazardDetails As HazardDetails
                oHazardDetails = New HazardDetails
                oHazardDetails.ConnectionString = strConnect
                oHazardDetails.HazardID = oHazardDetails1.HazardID
                Dim oMailUtil As New MailUtil
                Dim strEnotifyType As String
                Dim strEnotifyReceipient As String
                Dim strEnotifySubject As String
                Dim strEnotifyMessage As String
                If oHazardDetails.GetHazardDetails Then
                    Dim oHazardContact As HazardDetails.HazardContactDetails
                    For intCount = 1 To oHazardDetails1.HazardContacts.Count

                        oHazardContact = oHazardDetails1.HazardContacts(intCount)
                        ' Only ticked boxes queue a new-notification. Every send also needs a
                        ' non-empty contact email and a non-empty subject, message and primary
                        ' address on the record type; if any is empty, nothing is queued.
                        If oHazardContact.NewNotification = True Then
                            If oHazardContact.Email <> "" And oRecordTypeDetails.NewSubject <> "" And oRecordTypeDetails.NewMessage <> "" And oRecordTypeDetails.PrimaryAddress <> "" Then
                                strEnotifyType = "Hazard - New Notification"
                                strEnotifyReceipient = oHazardContact.Email
                                strEnotifySubject = oRecordTypeDetails.NewSubject
                                strEnotifyMessage = oRecordTypeDetails.NewMessage

                                ' The subject and message templates are each run through
                                ' ParseHazardMailText for this contact before being stored.
                                strEnotifySubject = oMailUtil.ParseHazardMailText(oHazardDetails, intCount, strEnotifySubject, intRegionID)
                                strEnotifyMessage = oMailUtil.ParseHazardMailText(oHazardDetails, intCount, strEnotifyMessage, intRegionID)

                                ' The notification is recorded as an audit entry that carries the
                                ' type text, the primary address, the recipient, the subject and
                                ' the message.
                                intResult = oAuditLog.Update_AuditLog(oHazardDetails.HazardID, 1, 0, intSiteID, 115, intOHSUserID, strEnotifyType, oRecordTypeDetails.PrimaryAddress, strEnotifyReceipient, "", "", strEnotifySubject, strEnotifyMessage, "", 0, 0, 1, 1)

                            End If
                        End If

                        ' A closed-notification goes out on the save that sets the status to 3,
                        ' when the box is ticked.
                        If oHazardContact.ClosedNotification = True And oHazardDetails1.StatusID = 3 And (blnNewHazard OrElse oHazardDetails2.StatusID <> 3) Then
                            ' The closed test also needs oHazardDetails2's status to differ from
                            ' 3. A stored status of 2 posted as 3 queues the mail; a stored 3
                            ' posted as 3 again does not.
                            If oHazardContact.Email <> "" And oRecordTypeDetails.ClosedSubject <> "" And oRecordTypeDetails.ClosedMessage <> "" And oRecordTypeDetails.PrimaryAddress <> "" Then
                                strEnotifyType = "Hazard - Closed Notification"
                                strEnotifyReceipient = oHazardContact.Email
                                strEnotifySubject = oRecordTypeDetails.ClosedSubject
                                strEnotifyMessage = oRecordTypeDetails.ClosedMessage

                                strEnotifySubject = oMailUtil.ParseHazardMailText(oHazardDetails, intCount, strEnotifySubject, intRegionID)
                                strEnotifyMessage = oMailUtil.ParseHazardMailText(oHazardDetails, intCount, strEnotifyMessage, intRegionID)

                                intResult = oAuditLog.Update_AuditLog(oHazardDetails1.HazardID, 1, 0, intSiteID, 116, intOHSUserID, strEnotifyType, oRecordTypeDetails.PrimaryAddress, strEnotifyReceipient, "", "", strEnotifySubject, strEnotifyMessage, "", 0, 0, 1, 1)
                            End If
                        End If

                    Next
                End If
                ' When the window is about to close there is nothing to redisplay, so the access
                ' list is refreshed from the reread record only in the other save modes.
                If intSaveMode <> 2 Then
                    DisplayCurrentUsers(oHazardDetails)
                End If
                oMailUtil = Nothing
                oHazardDetails = Nothing
            End If
            oRecordTypeDetails = Nothing
            '--------------------------------------------------------------------------------------------


            oAuditLog = Nothing

            Dim oClientUtils As ClientUtils
            If intSaveMode = 2 Then

                oClientUtils = New ClientUtils
                ' Save mode 2 ends the request's work here and closes the browser window through
                ' ClientUtils.
                oClientUtils.CloseThisWindow(Me)
            Else
                oSystemTools.Lock_Unlock_Hazard(oHazardDetails1.HazardID, intOHSUserID)
                ' The record now exists, so the client sees it as no longer new, and the
                ' attachment icons and update image switch to the saved-record layout.
                hdnNew.Value = "0"
                Me.HideAttachmentIcon()
                imgUpdateRecord.Visible = True

                ' This change is made after SetHazardDetails, so it only affects the display. A
                ' record saved with status 1 stays 1 in the store until the next save, while the
                ' rebuilt list (which has no 1) shows 2 selected.
                If oHazardDetails1.StatusID = 1 Then oHazardDetails1.StatusID = 2

                hdnSaveMode.Value = "0"
                ' Posted checkboxes keep their state, so clearing them stops a later save from
                ' queuing the same new-notification unless it is ticked again.
                UncheckNewNotification()

                'Re-build the status listbox to remove the Unassigned option:
                oSystemTools.Set_ListBox(lstStatus, "SELECT StatusID, Status FROM tbl_Status WHERE StatusID <> 1 ORDER BY Status", "StatusID", "Status", False, oHazardDetails1.StatusID)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies every posted control into oHazardDetails1. Values read with CInt and no check
    ''' (hdnHazardID, hdnReportedByID, the selected items of the five list boxes, and the
    ''' consequence, likelihood and three risk lists) must post numbers. The owner, risk and contact
    ''' IDs fall back to 0 instead.
    ''' </summary>
    Public Function Get_Form()
        Dim strTempDate As String
        Dim intTempDays As Integer
        Dim intErrNumber As Integer
        Dim colHazardContacts As Collection

        oHazardDetails1.HazardID = CInt(hdnHazardID.Value)
        oHazardDetails1.SiteID = intSiteID

        ' The current user is set as both logger and updater on every save, and both timestamps
        ' are set to now.
        intOHSUserID = oSecurityCheck.UserID
        oHazardDetails1.LoggedByID = intOHSUserID
        oHazardDetails1.UpdatedByID = intOHSUserID

        oHazardDetails1.DateEntered = Now()
        oHazardDetails1.LastUpdated = Now()

        'Page 1 (Details)
        strTempDate = oDateFormat.CorrectFormat(Trim(txtHazardDate.Text))
        ' A blank or unparsable date leaves the property as the fresh object holds it, because the
        ' page and oHazardDetails1 are new on each request.
        If IsDate(strTempDate) Then oHazardDetails1.HazardDate = CDate(strTempDate)
        strTempDate = oDateFormat.CorrectFormat(Trim(txtReportedDate.Text))
        If IsDate(strTempDate) Then oHazardDetails1.ReportedDate = CDate(strTempDate)

        oHazardDetails1.Description = txtDescription.Text
        ' The rich-text bodies are taken from the hidden fields, not from any visible control.
        oHazardDetails1.Details = hdnDetails.Value
        oHazardDetails1.Notes = hdnNotes.Value
        oHazardDetails1.Suggestion = hdnSuggestion.Value

        oHazardDetails1.ReferenceNum = txtReferenceNum.Text
        oHazardDetails1.ReportedByID = CInt(hdnReportedByID.Value)
        oHazardDetails1.ReportedBy = txtReportedBy.Text

        ' SelectedItem must not be Nothing, so each of these lists needs a selection when the form
        ' is posted.
        oHazardDetails1.HazardTypeID = CInt(lstHazardType.SelectedItem.Value)
        oHazardDetails1.ReceivedByID = CInt(lstReceivedBy.SelectedItem.Value)
        oHazardDetails1.LocationID = CInt(lstLocation.SelectedItem.Value)
        oHazardDetails1.StatusID = CInt(lstStatus.SelectedItem.Value)
        oHazardDetails1.PriorityID = CInt(lstPriority.SelectedItem.Value)

        If IsNumeric(hdnOwnerID.Value) Then
            oHazardDetails1.OwnerID = CInt(hdnOwnerID.Value)
        Else
            oHazardDetails1.OwnerID = 0
        End If

        strTempDate = oDateFormat.CorrectFormat(Trim(txtDueDate.Text))
        If IsDate(strTempDate) Then oHazardDetails1.DueDate = CDate(strTempDate)

        If IsNumeric(hdnRiskID.Value) Then
            oHazardDetails1.RiskID = CInt(hdnRiskID.Value)
        Else
            oHazardDetails1.RiskID = 0
        End If
        ' HtmlSelect.Value is the value of the selected option.
        oHazardDetails1.ConsequenceID = CInt(lstConsequence.Value)
        oHazardDetails1.LikelihoodID = CInt(lstLikelihood.Value)

        oHazardDetails1.ControlsRequired = txtControlsRequired.Text
        oHazardDetails1.Elimination = txtElimination.Text
        oHazardDetails1.Substitution = txtSubstitution.Text
        oHazardDetails1.Engineering = txtEngineering.Text
        oHazardDetails1.Administrative = txtAdministrative.Text
        oHazardDetails1.PersonalProtectiveEquipment = txtPersonalProtectiveEquipment.Text

        oHazardDetails1.Question1Response = txtResponse1.Text
        oHazardDetails1.Question2Response = txtResponse2.Text
        oHazardDetails1.Question3Response = txtResponse3.Text
        oHazardDetails1.Question4Response = txtResponse4.Text

        ' Only the "a" button gives True; "b" or no choice gives False.
        If rdRisk1a.Checked Then oHazardDetails1.Question1 = True Else oHazardDetails1.Question1 = False
        If rdRisk2a.Checked Then oHazardDetails1.Question2 = True Else oHazardDetails1.Question2 = False
        If rdRisk3a.Checked Then oHazardDetails1.Question3 = True Else oHazardDetails1.Question3 = False

        oHazardDetails1.Question5Cbox1 = cboxRisk1.Checked
        oHazardDetails1.Question5Cbox2 = cboxRisk2.Checked
        oHazardDetails1.Question5Cbox3 = cboxRisk3.Checked

        oHazardDetails1.Question5List1 = CInt(lstRisk1.Value)
        oHazardDetails1.Question5List2 = CInt(lstRisk2.Value)
        oHazardDetails1.Question5List3 = CInt(lstRisk3.Value)

        colHazardContacts = New Collection

        ' The loop counter doubles as the slot number, so the collection always holds ten contacts
        ' in slot order 1 to 10, even when a slot is empty.
        For intErrNumber = 1 To 10
            Dim ctlContact As UserControl
            ctlContact = divContacts.FindControl("ucContact" & intErrNumber.ToString)

            Dim txtTemp As New TextBox
            Dim cboxTemp As New CheckBox
            Dim hdnTemp As New HtmlInputHidden

            Dim oHazardContactDetails As New HazardDetails.HazardContactDetails
            ' A blank or non-numeric company or contact ID becomes 0.
            hdnTemp = ctlContact.FindControl("hdnCompanyID")
            If IsNumeric(hdnTemp.Value) Then
                oHazardContactDetails.CompanyID = CInt(hdnTemp.Value)
            Else
                oHazardContactDetails.CompanyID = 0
            End If

            hdnTemp = ctlContact.FindControl("hdnContactID")
            If IsNumeric(hdnTemp.Value) Then
                oHazardContactDetails.ContactID = CInt(hdnTemp.Value)
            Else
                oHazardContactDetails.ContactID = 0
            End If

            oHazardContactDetails.ContactSlotID = intErrNumber

            txtTemp = ctlContact.FindControl("txtTitle")
            oHazardContactDetails.Title = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtFirstName")
            oHazardContactDetails.FirstName = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtMiddleName")
            oHazardContactDetails.MiddleName = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtLastName")
            oHazardContactDetails.Surname = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtKnownAs")
            oHazardContactDetails.KnownAs = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtCompany")
            oHazardContactDetails.Company = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtPosition")
            oHazardContactDetails.JobTitle = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtOrg1")
            oHazardContactDetails.Org1 = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtOrg2")
            oHazardContactDetails.Org2 = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtOrg3")
            oHazardContactDetails.Org3 = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtEmployeeID")
            oHazardContactDetails.EmployeeNumber = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtPhone")
            oHazardContactDetails.Phone = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtFax")
            oHazardContactDetails.Fax = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtMobile")
            oHazardContactDetails.Mobile = txtTemp.Text
            txtTemp = ctlContact.FindControl("txtEmail")
            oHazardContactDetails.Email = txtTemp.Text
            cboxTemp = ctlContact.FindControl("cboxNewNotification")
            oHazardContactDetails.NewNotification = cboxTemp.Checked
            cboxTemp = ctlContact.FindControl("cboxClosedNotification")
            oHazardContactDetails.ClosedNotification = cboxTemp.Checked

            colHazardContacts.Add(oHazardContactDetails)
        Next

        ' Replaces any contacts loaded earlier with the ten posted ones.
        oHazardDetails1.HazardContacts = colHazardContacts

        oHazardDetails1.ACLList = hdnMemlist.Value

    End Function

    ''' <summary>
    ''' Hides the attachment image and its spacer; it always returns True.
    ''' </summary>
    Public Function HideAttachmentIcon() As Boolean
        imgAttachment.Visible = False
        imgAttachmentSpacer.Visible = False
        Return True
    End Function

    ''' <summary>
    ''' Copies oHazardDetails1 into the controls and fills every lookup list with the record's
    ''' current value selected. It must run after the record or the default contacts have been
    ''' loaded into oHazardDetails1.
    ''' </summary>
    Public Overloads Function Set_Form(ByVal intHazardID As Integer, ByVal blnNewHazard As Boolean) As Boolean

        Dim intCount As Integer

        ' This hidden field is how a postback knows which record number to save under, including a
        ' number just allocated by Get_NewHazard.
        hdnHazardID.Value = intHazardID.ToString
        ' A LoggedByID of 0 means nobody has logged the record yet. The current user's name is
        ' shown instead, and the status starts at 1.
        If oHazardDetails1.LoggedByID = 0 Then
            oUserDetails.UserID = oSecurityCheck.UserID
            If oUserDetails.SetUserDetails Then
                lblLoggedBy.Text = oUserDetails.UserFirstName & " " & oUserDetails.UserLastName
            End If
            oHazardDetails1.StatusID = 1
        Else
            lblLoggedBy.Text = oHazardDetails1.LoggedBy
        End If
        If blnNewHazard Then
            ' HH is a 24-hour clock; for example, 14:05:09 is written as 14:05:09.
            hdnRecordLogDate.Value = Format(Now(), "yyyy-MM-dd HH:mm:ss")
        Else
            hdnRecordLogDate.Value = Format(oHazardDetails1.DateEntered, "yyyy-MM-dd HH:mm:ss")
        End If
        'Page 1 (Details)
        txtDescription.Text = oHazardDetails1.Description
        hdnDetails.Value = oHazardDetails1.Details
        hdnNotes.Value = oHazardDetails1.Notes
        hdnSuggestion.Value = oHazardDetails1.Suggestion
        txtReferenceNum.Text = oHazardDetails1.ReferenceNum
        ' An unset date is skipped when DisplayFormat renders it as the minimum DateTime text, so
        ' the box stays empty instead of showing year 0001.
        If Not oDateFormat.DisplayFormat(oHazardDetails1.HazardDate) = "01/01/0001 12:00:00 AM" Then
            txtHazardDate.Text = oDateFormat.DisplayFormat(oHazardDetails1.HazardDate)
        End If
        If Not oDateFormat.DisplayFormat(oHazardDetails1.ReportedDate) = "01/01/0001 12:00:00 AM" Then
            txtReportedDate.Text = oDateFormat.DisplayFormat(oHazardDetails1.ReportedDate)
        End If
        If Not oDateFormat.DisplayFormat(oHazardDetails1.DueDate) = "01/01/0001 12:00:00 AM" Then
            txtDueDate.Text = oDateFormat.DisplayFormat(oHazardDetails1.DueDate)
        End If
        txtReportedBy.Text = oHazardDetails1.ReportedBy
        ' Typing in the box calls the client function cmdResetReportedBy.
        txtReportedBy.Attributes.Add("onkeydown", "cmdResetReportedBy()")
        hdnReportedByID.Value = oHazardDetails1.ReportedByID
        ' A stored record never shows status 1: it is displayed as 2, and that option is left out
        ' of the list. A new record keeps the full list with 1 selected.
        If Not blnNewHazard Then
            If oHazardDetails1.StatusID = 1 Then
                oHazardDetails1.StatusID = 2
            End If
            oSystemTools.Set_ListBox(lstStatus, "SELECT StatusID, Status FROM tbl_Status WHERE StatusID <> 1 ORDER BY Status", "StatusID", "Status", False, oHazardDetails1.StatusID)
        Else
            oSystemTools.Set_ListBox(lstStatus, "SELECT StatusID, Status FROM tbl_Status ORDER BY Status", "StatusID", "Status", False, oHazardDetails1.StatusID)
            ' New records also get the empty rich-text defaults and today's date as the reported
            ' date.
            Me.SetDefaultRichText()
            txtReportedDate.Text = oDateFormat.DisplayFormat(Date.Now)
        End If

        hdnOwnerID.Value = oHazardDetails1.OwnerID
        txtOwner.Text = oHazardDetails1.Owner

        ' A new hazard's priority comes from the record type's PriorityStart, or 1 if record type
        ' 1 cannot be read.
        If blnNewHazard Then
            Dim oRecordTypeDetails As New RecordTypeDetails
            oRecordTypeDetails.ConnectionString = strConnect
            oRecordTypeDetails.RecordTypeID = 1
            If oRecordTypeDetails.GetRecordTypeDetails Then
                oHazardDetails1.PriorityID = oRecordTypeDetails.PriorityStart
            Else
                oHazardDetails1.PriorityID = 1
            End If
            oRecordTypeDetails = Nothing
        End If
        ' Each option reads as its ID, a space, then DisplayLabel. For example, ID 2 with label
        ' "High" shows "2 High".
        oSystemTools.Set_ListBox(lstPriority, "SELECT PriorityID, (CAST(PriorityID AS varchar) + ' ' + DisplayLabel) AS Label FROM tbl_RecordTypeDueDates WHERE RecordTypeID = 1 ORDER BY PriorityID", "PriorityID", "Label", False, oHazardDetails1.PriorityID)
        ' Changing the priority calls the client function cmdChangePriority.
        lstPriority.Attributes.Add("onchange", "cmdChangePriority();")
        oSystemTools.Set_ListBox(lstHazardType, "SELECT HazardTypeID, HazardType FROM tbl_HazardType ORDER BY HazardType", "HazardTypeID", "HazardType", True, oHazardDetails1.HazardTypeID)
        oSystemTools.Set_ListBox(lstReceivedBy, "SELECT ReceivedByID, ReceivedBy FROM tbl_ReceivedBy ORDER BY ReceivedBy", "ReceivedByID", "ReceivedBy", True, oHazardDetails1.ReceivedByID)
        oSystemTools.Set_ListBox(lstLocation, "SELECT LocationID, Location FROM tbl_Location ORDER BY Location", "LocationID", "Location", True, oHazardDetails1.LocationID)

        'Page 2 (Investigation)
        txtControlsRequired.Text = oHazardDetails1.ControlsRequired
        txtElimination.Text = oHazardDetails1.Elimination
        txtSubstitution.Text = oHazardDetails1.Substitution
        txtEngineering.Text = oHazardDetails1.Engineering
        txtAdministrative.Text = oHazardDetails1.Administrative
        txtPersonalProtectiveEquipment.Text = oHazardDetails1.PersonalProtectiveEquipment

        ' Consequence and likelihood are ordered by their level columns, not alphabetically.
        oSystemTools.Set_HTMLListBox(lstConsequence, "SELECT ConsequenceID, ConsequenceDescriptor FROM tbl_Consequence ORDER BY ConsequenceLevel", "ConsequenceID", "ConsequenceDescriptor", True, oHazardDetails1.ConsequenceID)
        oSystemTools.Set_HTMLListBox(lstLikelihood, "SELECT LikelihoodID, LikelihoodDescriptor FROM tbl_Likelihood ORDER BY LikelihoodLevel", "LikelihoodID", "LikelihoodDescriptor", True, oHazardDetails1.LikelihoodID)

        txtResponse1.Text = oHazardDetails1.Question1Response
        txtResponse2.Text = oHazardDetails1.Question2Response
        txtResponse3.Text = oHazardDetails1.Question3Response
        txtResponse4.Text = oHazardDetails1.Question4Response

        ' Exactly one button of each pair is checked: "a" when the answer is True, "b" otherwise.
        If oHazardDetails1.Question1 Then rdRisk1a.Checked = True Else rdRisk1b.Checked = True
        If oHazardDetails1.Question2 Then rdRisk2a.Checked = True Else rdRisk2b.Checked = True
        If oHazardDetails1.Question3 Then rdRisk3a.Checked = True Else rdRisk3b.Checked = True

        ' These boxes are only ever ticked here; on the first request they start unticked.
        If oHazardDetails1.Question5Cbox1 Then cboxRisk1.Checked = True
        If oHazardDetails1.Question5Cbox2 Then cboxRisk2.Checked = True
        If oHazardDetails1.Question5Cbox3 Then cboxRisk3.Checked = True

        oSystemTools.Set_HTMLListBox(lstRisk1, "SELECT List1ID, List1Value FROM tbl_HazardInvestigationList1 ORDER BY List1Value", "List1ID", "List1Value", True, oHazardDetails1.Question5List1)
        oSystemTools.Set_HTMLListBox(lstRisk2, "SELECT List2ID, List2Value FROM tbl_HazardInvestigationList2 ORDER BY List2Value", "List2ID", "List2Value", True, oHazardDetails1.Question5List2)
        oSystemTools.Set_HTMLListBox(lstRisk3, "SELECT List3ID, List3Value FROM tbl_HazardInvestigationList3 ORDER BY List3Value", "List3ID", "List3Value", True, oHazardDetails1.Question5List3)

        Dim ctlContact As UserControl
        Dim txtTemp As New TextBox
        Dim hdnTemp As New HtmlInputHidden
        Dim cboxTemp As New CheckBox
        Dim oHazardContactDetails As New HazardDetails.HazardContactDetails

        Dim intContactSlotID As Integer
        ' Each contact goes to the control named after its own ContactSlotID, not after its
        ' position in the collection.
        For intCount = 1 To oHazardDetails1.HazardContacts.Count

            oHazardContactDetails = New HazardDetails.HazardContactDetails
            oHazardContactDetails = oHazardDetails1.HazardContacts(intCount)

            intContactSlotID = oHazardContactDetails.ContactSlotID
            ctlContact = divContacts.FindControl("ucContact" & intContactSlotID.ToString)

            hdnTemp = ctlContact.FindControl("hdnCompanyID")
            ' CInt(Nothing) is 0, so the company ID always displays as "0", and a contact ID that
            ' fails IsNumeric does too.
            hdnTemp.Value = CInt(Nothing)
            hdnTemp = ctlContact.FindControl("hdnContactID")
            If IsNumeric(oHazardContactDetails.ContactID) Then
                hdnTemp.Value = CInt(oHazardContactDetails.ContactID)
            Else
                hdnTemp.Value = CInt(Nothing)
            End If

            txtTemp = ctlContact.FindControl("txtTitle")
            txtTemp.Text = oHazardContactDetails.Title
            txtTemp = ctlContact.FindControl("txtFirstName")
            txtTemp.Text = oHazardContactDetails.FirstName
            txtTemp = ctlContact.FindControl("txtMiddleName")
            txtTemp.Text = oHazardContactDetails.MiddleName
            txtTemp = ctlContact.FindControl("txtLastName")
            txtTemp.Text = oHazardContactDetails.Surname
            txtTemp = ctlContact.FindControl("txtKnownAs")
            txtTemp.Text = oHazardContactDetails.KnownAs
            txtTemp = ctlContact.FindControl("txtCompany")
            txtTemp.Text = oHazardContactDetails.Company
            txtTemp = ctlContact.FindControl("txtPosition")
            txtTemp.Text = oHazardContactDetails.JobTitle
            txtTemp = ctlContact.FindControl("txtOrg1")
            txtTemp.Text = oHazardContactDetails.Org1
            txtTemp = ctlContact.FindControl("txtOrg2")
            txtTemp.Text = oHazardContactDetails.Org2
            txtTemp = ctlContact.FindControl("txtOrg3")
            txtTemp.Text = oHazardContactDetails.Org3
            txtTemp = ctlContact.FindControl("txtEmployeeID")
            txtTemp.Text = oHazardContactDetails.EmployeeNumber
            txtTemp = ctlContact.FindControl("txtPhone")
            txtTemp.Text = oHazardContactDetails.Phone
            txtTemp = ctlContact.FindControl("txtFax")
            txtTemp.Text = oHazardContactDetails.Fax
            txtTemp = ctlContact.FindControl("txtMobile")
            txtTemp.Text = oHazardContactDetails.Mobile
            txtTemp = ctlContact.FindControl("txtEmail")
            txtTemp.Text = oHazardContactDetails.Email

            cboxTemp = ctlContact.FindControl("cboxNewNotification")
            ' New-notification boxes always start unticked on display, while closed-notification
            ' boxes show the stored setting.
            cboxTemp.Checked = False
            cboxTemp = ctlContact.FindControl("cboxClosedNotification")
            cboxTemp.Checked = oHazardContactDetails.ClosedNotification

        Next

        ' Offers every contact flagged IsUser, shown as KnownAs and Surname separated by a space,
        ' with the value RecNum.
        oSystemTools.Set_HTMLListBox(lstAvailable, "SELECT RecNum, (KnownAs + ' ' + Surname) AS FullName FROM tbl_Contacts WHERE IsUser = 1 ORDER BY Surname", "RecNum", "FullName", False, 0)
        ' Only a stored record has an access list to show and has its attachment icons hidden; a
        ' new record keeps both icons visible.
        If Not blnNewHazard Then
            DisplayCurrentUsers(oHazardDetails1)
        End If
        If Not blnNewHazard Then
            HideAttachmentIcon()
        End If

        ' A value equal to -1 is written as "-1", any other value that converts to True as "1",
        ' and the rest as "0". If SignOff is Boolean, True equals -1 in Visual Basic and takes the
        ' first branch.
        If oHazardDetails1.SignOff = -1 Then
            hdnSignOff.Value = CInt(-1)
        ElseIf oHazardDetails1.SignOff Then
            hdnSignOff.Value = CInt(1)
        Else
            hdnSignOff.Value = CInt(0)
        End If

        Return True

    End Function
    ''' <summary>
    ''' Clears the new-notification box in the control for each contact in oHazardDetails1, found by
    ''' ContactSlotID. It is called after a save and always returns True.
    ''' </summary>
    Public Function UncheckNewNotification() As Boolean

        Dim oHazardContact As New HazardDetails.HazardContactDetails
        Dim intCount, intContactSlotID As Integer
        Dim ctlContact As UserControl
        Dim cboxTemp As New CheckBox

        For intCount = 1 To oHazardDetails1.HazardContacts.Count
            oHazardContact = New HazardDetails.HazardContactDetails
            oHazardContact = oHazardDetails1.HazardContacts(intCount)

            intContactSlotID = oHazardContact.ContactSlotID
            ctlContact = divContacts.FindControl("ucContact" & intContactSlotID.ToString)

            cboxTemp = New CheckBox
            cboxTemp = ctlContact.FindControl("cboxNewNotification")
            cboxTemp.Checked = False

        Next
        Return True

    End Function
    ''' <summary>
    ''' Rebuilds lstCurrent from the given record's HazardACL, using the FullName as text and the
    ''' ContactID as value. The VB Collection is indexed from 1, so the loop runs from 1 to Count.
    ''' </summary>
    Public Function DisplayCurrentUsers(ByVal oHazardDetails As HazardDetails)
        lstCurrent.Items.Clear()
        Dim intCount As Integer
        Dim oHazardACLDetails As New HazardDetails.HazardACLDetails
        For intCount = 1 To oHazardDetails.HazardACL.Count
            oHazardACLDetails = New HazardDetails.HazardACLDetails
            oHazardACLDetails = oHazardDetails.HazardACL(intCount)
            lstCurrent.Items.Add(New ListItem(oHazardACLDetails.FullName, CInt(oHazardACLDetails.ContactID)))
        Next
    End Function

    ''' <summary>
    ''' For a stored record, GenerateAuditLogs compares the old state (oHazardDetails2) with the new
    ''' one (oHazardDetails1). For a first save, a single entry is written for the logger, and its
    ''' result is passed with the page's update GUID to CommitAttachments.
    ''' </summary>
    Public Function Set_AuditLog(ByVal blnNewHazard As Boolean, ByVal strUpdateGUID As String)

        Dim oAuditLog As New AuditLog
        Dim strActionLabel As String
        Dim intResult As Integer
        oAuditLog.ConnectionString = strConnect

        If Not blnNewHazard Then

            oHazardDetails1.GenerateAuditLogs(oHazardDetails2, oHazardDetails1, oAuditLog, hshSystemLabels)

        Else

            strActionLabel = ""
            intResult = oAuditLog.Update_AuditLog(oHazardDetails1.HazardID, 1, 0, intSiteID, 78, oHazardDetails1.LoggedByID, strActionLabel, "", "", "", "", "", "", "", 0, 0, 1, 1)
            oAuditLog.CommitAttachments(strUpdateGUID, intResult)

        End If

        oAuditLog = Nothing

    End Function

    ''' <summary>
    ''' Adds the three panel choices and selects the one whose value matches. For an Integer, "=
    ''' Nothing" means 0, so passing 0 leaves the default selection; passing 1 selects "Details".
    ''' </summary>
    Public Function Set_PanelOptions(ByVal intListValue As Integer)

        lstChangePanel.Items.Add(New ListItem("Details", "1"))
        lstChangePanel.Items.Add(New ListItem("Suggestion", "2"))
        lstChangePanel.Items.Add(New ListItem("Notes", "3"))
        lstChangePanel.DataBind()

        If Not intListValue = Nothing Then
            Dim intCount As Integer
            intCount = lstChangePanel.Items.IndexOf(lstChangePanel.Items.FindByValue(intListValue.ToString))
            If Not intCount = -1 Then
                lstChangePanel.SelectedIndex = intCount
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds one contact per row of the default contact settings, keeping each row's
    ''' ContactSlotID. A row with a null RecNum, or whose contact cannot be read, still adds a
    ''' contact holding only its slot number.
    ''' </summary>
    Public Function GetDefaultContacts()

        Dim colHazardContacts As Collection
        Dim intCount As Integer
        colHazardContacts = New Collection

        Dim dataSetDefaultCons As New DataSet
        Dim oContacts As New OHSContacts
        dataSetDefaultCons = oSystemTools.GetHazardContactSettings

        For intCount = 0 To dataSetDefaultCons.Tables(0).Rows.Count - 1
            Dim oHazardContactDetails As New HazardDetails.HazardContactDetails
            oHazardContactDetails.ContactSlotID = CInt(dataSetDefaultCons.Tables(0).Rows(intCount).Item("ContactSlotID"))

            If Not IsDBNull(dataSetDefaultCons.Tables(0).Rows(intCount).Item("RecNum")) Then
                ' The same OHSContacts object is reused for every row; ID is set before each
                ' Get_ContactDetails call.
                oContacts.ID = CInt(dataSetDefaultCons.Tables(0).Rows(intCount).Item("RecNum"))
                If oContacts.Get_ContactDetails = True Then
                    oHazardContactDetails.ContactID = oContacts.ID
                    oHazardContactDetails.CompanyID = Nothing
                    oHazardContactDetails.Title = oContacts.Title
                    oHazardContactDetails.FirstName = oContacts.FirstName
                    oHazardContactDetails.MiddleName = oContacts.MiddleName
                    oHazardContactDetails.Surname = oContacts.Surname
                    oHazardContactDetails.KnownAs = oContacts.KnownAs
                    oHazardContactDetails.Company = oContacts.Company
                    oHazardContactDetails.JobTitle = oContacts.JobTitle
                    oHazardContactDetails.Org1 = oContacts.Org1
                    oHazardContactDetails.Org2 = oContacts.Org2
                    oHazardContactDetails.Org3 = oContacts.Org3
                    oHazardContactDetails.EmployeeNumber = oContacts.EmployeeNumber
                    oHazardContactDetails.Phone = oContacts.Phone
                    oHazardContactDetails.Fax = oContacts.Fax
                    oHazardContactDetails.Mobile = oContacts.Mobile
                    oHazardContactDetails.Email = oContacts.Email
                    ' Default contacts start with both notification flags off.
                    oHazardContactDetails.NewNotification = False
                    oHazardContactDetails.ClosedNotification = False
                End If
            End If
            colHazardContacts.Add(oHazardContactDetails)

            oHazardContactDetails = Nothing

        Next

        ' Replaces oHazardDetails1's contact collection, which Set_Form then displays.
        oHazardDetails1.HazardContacts = colHazardContacts

        dataSetDefaultCons.Dispose()
        dataSetDefaultCons = Nothing
        oContacts = Nothing
        colHazardContacts = Nothing

    End Function

    ''' <summary>
    ''' Puts the same empty Arial markup into all three rich-text hidden fields for a new hazard.
    ''' </summary>
    Public Function SetDefaultRichText()

        hdnDetails.Value = "<FONT face=Arial size=2></FONT>"
        hdnNotes.Value = "<FONT face=Arial size=2></FONT>"
        hdnSuggestion.Value = "<FONT face=Arial size=2></FONT>"
        hdnDetails.DataBind()

    End Function
    ''' <summary>
    ''' Mode 0 disables btnRefresh; any other value enables it.
    ''' </summary>
    Public Function ActionLog_Buttons(ByVal intMode As Integer)
        If intMode = 0 Then
            btnRefresh.Disabled = True
        Else
            btnRefresh.Disabled = False
        End If

    End Function
    ''' <summary>
    ''' Sends the browser to denied.aspx and ends the request.
    ''' </summary>
    Public Function DenyUser()
        Response.Redirect("denied.aspx")
    End Function

    ''' <summary>
    ''' Plain get and set over the public field _strDefaultTab.
    ''' </summary>
    Public Property DefaultTab() As String

        Get
            Return _strDefaultTab
        End Get

        Set(ByVal Value As String)
            _strDefaultTab = Value
        End Set

    End Property

End Class
