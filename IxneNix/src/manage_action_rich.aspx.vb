' Backs a page for creating or editing one action attached to a parent record: rich-text details,
' notes and resolution, assignment fields, five dated triggers with recipient lists, and lookup
' lists. On the first request Page_Load checks the user, validates the query string, and then
' either loads the action into oRecordActionDetails1 or reserves a new action number; Set_Form
' then copies those values into the controls and hidden fields. On postback Get_Form reads the
' controls back into oRecordActionDetails1, and oRecordActionDetails2 reloads the stored copy of
' the same action. Set_AuditLog then sends an optional notification and logs changes by comparing
' the two copies, and only after that are the details and escalations saved. The hidden parent,
' type and action id fields carry the action's identity from one request to the next.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Information
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class manage_action_rich
    Inherits System.Web.UI.Page

    Dim strSQL As String
    Dim objDataSet As New System.Data.DataSet
    ''' <summary>
    ''' Connection string from the DSN app setting, handed to each data object below before it
    ''' touches the database.
    ''' </summary>
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Read and converted when the page object is built, so CInt raises an error if the Region
    ''' setting is missing or not numeric; it drives date formatting and mail text parsing.
    ''' </summary>
    Dim intRegionID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' Site number stamped onto each saved action and each notification audit entry.
    ''' </summary>
    Dim intSiteID As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("SiteID"))
    Dim intListValue As Integer
    Dim datDateEntered As Date
    ''' <summary>
    ''' Set from the security check in Page_Load and used as the acting user in notification audit
    ''' entries.
    ''' </summary>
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
    ''' <summary>
    ''' Working copy of the action: values loaded for display on the first request, or values read
    ''' from the posted form on postback, which are then saved.
    ''' </summary>
    Dim oRecordActionDetails1 As New RecordActionDetails
    ''' <summary>
    ''' Used only on postback to reload the stored version of the same action, giving the
    ''' before-state for change auditing and the start and completion dates the form does not carry.
    ''' </summary>
    Dim oRecordActionDetails2 As New RecordActionDetails
    ''' <summary>
    ''' Replaced in Page_Load by the application-wide label table held in Application state.
    ''' </summary>
    Dim hshSystemLabels As New Hashtable

#Region " Web Form Designer Generated Code "

    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents ltNumTabs1 As System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' Posted save mode; a value of 2 closes the window after saving, any other value keeps the
    ''' form open.
    ''' </summary>
    Protected WithEvents hdnSaveMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnNew As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents IframeRichText As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' The three rich-text bodies travel as hidden inputs, filled from and read back into the
    ''' action's description, notes and resolution.
    ''' </summary>
    Protected WithEvents txtDetails As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtNotes As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtResolution As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtDueDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCompanyName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPhone As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDivision As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDepartment As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLocation As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComputer As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxCustom1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxActionNotification As System.Web.UI.WebControls.CheckBox
    Protected WithEvents pnlActionLayer As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Select offering Details, Notes and Resolution, filled by Set_PanelOptions.
    ''' </summary>
    Protected WithEvents lstChangePanel As System.Web.UI.HtmlControls.HtmlSelect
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
    Protected WithEvents ltActionDetailsTab As System.Web.UI.WebControls.Literal
    Protected WithEvents ltAssignedToDetailsTab As System.Web.UI.WebControls.Literal
    Protected WithEvents ltEscalationsTab As System.Web.UI.WebControls.Literal
    Protected WithEvents ltNotesTab As System.Web.UI.WebControls.Literal
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents Literal1 As System.Web.UI.WebControls.Literal
    Protected WithEvents lstActionType As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstActionCustom1 As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstActionCustom2 As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstActionCustom3 As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstStatus As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstPercentComplete As System.Web.UI.WebControls.ListBox
    Protected WithEvents lstRisk As System.Web.UI.WebControls.ListBox
    ''' <summary>
    ''' Hidden identity of the action between requests; Get_Form converts these with CInt, so they
    ''' must hold integers when the form posts.
    ''' </summary>
    Protected WithEvents txtParentID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtParentTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents txtRecordActionID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Five trigger dates, each paired with the recipients box of the same number.
    ''' </summary>
    Protected WithEvents txtTrigger1 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtTrigger2 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtTrigger3 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtTrigger4 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtTrigger5 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtRecipients1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRecipients2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRecipients3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRecipients4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRecipients5 As System.Web.UI.WebControls.TextBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs one of two paths: the first request builds the form, and a postback saves it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        'Check to make sure user has security to view this page
        If oSecurityCheck.RunCheck Then
            intOHSUserID = oSecurityCheck.UserID
        Else
            DenyUser()
        End If

        oRecordActionDetails1.ConnectionString = strConnect
        oSystemTools.ConnectionString = strConnect
        oDateFormat.Region = intRegionID
        hshSystemLabels = Application("OHS_LABELS")

        Dim blnNew As Boolean
        ' Number of tab cells written below, passed to the page as text.
        Dim intNumTabs As Integer = 3
        Dim intParentID As Integer = 0
        Dim intParentTypeID As Integer = 0
        Dim intRecordActionID As Integer = 0
        Dim intSaveMode As Integer
        Dim oClientUtils As ClientUtils

        If Not Page.IsPostBack Then
            ' A numeric parentid is required or the user is redirected away; parenttypeid falls
            ' back to 0, and recordactionid stays 0, meaning a new action.
            If IsNumeric(Request.QueryString("parentid")) Then
                intParentID = CInt(Request.QueryString("parentid"))
            Else
                DenyUser()
            End If
            If IsNumeric(Request.QueryString("parenttypeid")) Then
                intParentTypeID = CInt(Request.QueryString("parenttypeid"))
            Else
                intParentTypeID = 0
            End If
            If IsNumeric(Request.QueryString("recordactionid")) Then
                intRecordActionID = CInt(Request.QueryString("recordactionid"))
            End If
            ' An id from the query string is kept only if the action loads and belongs to the
            ' given parent; otherwise it is dropped and a new action is started. For example,
            ' parentid=12 with an action whose ParentID is 40 ends up as a new action on record
            ' 12.
            If intRecordActionID <> 0 Then
                ' Get record action details for design purposes
                oRecordActionDetails1.RecordActionID = intRecordActionID
                If oRecordActionDetails1.GetRecordActionDetails Then
                    ' For existing actions the stored type overrides any parenttypeid from the
                    ' query string.
                    intParentTypeID = oRecordActionDetails1.ParentTypeID
                    oRecordActionDetails1.GetRecordActionEscalations()
                    If oRecordActionDetails1.ParentID <> intParentID Then
                        ' The record action does not belong to this record
                        ' so it does not match so we need to clear the oRecordActionDetails class
                        oRecordActionDetails1.Clear()
                        intRecordActionID = 0
                    End If
                Else
                    ' Could not get any details for that record action.  Clear the class so we know
                    ' this is a new record action
                    oRecordActionDetails1.Clear()
                    intRecordActionID = 0
                End If
            End If

            If intRecordActionID = 0 Then
                ' Get a record action id before the user clicks save
                blnNew = True
                ' Reserving the number now lets the title and the hidden id field show it before
                ' the first save.
                intRecordActionID = oSystemTools.Get_NewRecordAction()
            End If

            ' Backticks stand in for double quotes in these literals and are swapped for Chr(34),
            ' so the markup needs no escaping; tab 1 starts selected.
            ltActionDetailsTab.Text = Replace("<TD class=tabselected id=`tab1_1` title=`Details` onclick=`ontabChange1('1');` noWrap>Details</TD>", "`", Chr(34))
            ltAssignedToDetailsTab.Text = Replace("<TD class=tabsunselected id=`tab1_2` title=`Assigned To` onclick=`ontabChange1('2');` noWrap>Assigned To</TD>", "`", Chr(34))
            ltEscalationsTab.Text = Replace("<TD class=tabsunselected id=`tab1_3` title=`Escalations` onclick=`ontabChange1('3');` noWrap>Escalations</TD>", "`", Chr(34))
            ltNumTabs1.Text = intNumTabs.ToString()

            ' Passing 1 preselects the Details entry of the panel list.
            Set_PanelOptions(1)       'Show default action type information panel
            Page.DataBind()

            ' Must follow the load above, because it reads from oRecordActionDetails1 and writes
            ' the three ids into the hidden fields the postback relies on.
            Set_Form(intParentID, intParentTypeID, intRecordActionID)

            If blnNew Then
                ' New actions get an empty Arial font wrapper in each rich-text field, replacing
                ' the values Set_Form just copied in.
                SetDefaultRichText()
                hdnNew.Value = "1"
            End If


            'Add custom labels
            lblCustLabel1.Text = CStr(hshSystemLabels.Item("SysLabel24"))
            lblCustLabel2.Text = CStr(hshSystemLabels.Item("SysLabel25"))
            lblCustLabel3.Text = CStr(hshSystemLabels.Item("SysLabel26"))
            cboxCustom1.Text = CStr(hshSystemLabels.Item("SysLabel27"))
            lblCustLabel15.Text = CStr(hshSystemLabels.Item("SysLabel15"))
            lblCustLabel16.Text = CStr(hshSystemLabels.Item("SysLabel16"))
            lblCustLabel17.Text = CStr(hshSystemLabels.Item("SysLabel17"))
            lblCustLabel18.Text = CStr(hshSystemLabels.Item("SysLabel18"))
            lblCustLabel19.Text = CStr(hshSystemLabels.Item("SysLabel19"))

            'Set the page title
            LiteralTitle.Text = "Action Details [ Record #  " & intParentID.ToString & " - Action Number " & intRecordActionID.ToString & " ]"
        Else

            ' Fills oRecordActionDetails1 from the posted controls first, since the ids used to
            ' load the stored copy come from it.
            Get_Form()

            oRecordActionDetails2.ConnectionString = strConnect
            oRecordActionDetails2.ParentID = oRecordActionDetails1.ParentID
            oRecordActionDetails2.RecordActionID = oRecordActionDetails1.RecordActionID
            ' The action is treated as new unless the stored copy loads; a found action whose
            ' parent differs from the posted parent sends the user away.
            blnNew = True
            If oRecordActionDetails2.GetRecordActionDetails Then
                blnNew = False
                If oRecordActionDetails2.ParentID <> oRecordActionDetails1.ParentID Then
                    ' The record action does not belong to this record
                    DenyUser()
                End If
            End If
            oRecordActionDetails2.GetRecordActionEscalations()
            ' These two dates are not read from the form, so the values saved are those of the
            ' stored copy.
            oRecordActionDetails1.DateStarted = oRecordActionDetails2.DateStarted
            oRecordActionDetails1.DateCompleted = oRecordActionDetails2.DateCompleted

            'Write to audit log
            Set_AuditLog(blnNew)

            oRecordActionDetails1.ConnectionString = strConnect
            oRecordActionDetails1.SetRecordActionDetails()
            oRecordActionDetails1.SetRecordActionEscalations()

            ' A missing or non-numeric save mode leaves intSaveMode at 0, which behaves like any
            ' save that does not close the window.
            If IsNumeric(hdnSaveMode.Value) Then
                intSaveMode = CInt(hdnSaveMode.Value)
            End If

            ' Mode 2 saves and then closes the browser window through ClientUtils.
            If intSaveMode = 2 Then 'close button click
                oClientUtils = New ClientUtils
                oClientUtils.CloseThisWindow(Me)
            Else
                ' With the notification box cleared, a later save on this still-open form sends no
                ' mail unless the user ticks it again; hdnNew is set to 0 and the save mode
                ' emptied.
                cboxActionNotification.Checked = False
                hdnSaveMode.Value = ""
                hdnNew.Value = "0"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies every posted control into oRecordActionDetails1. The CInt calls on the hidden ids and
    ''' list selections raise an error if a value is not an integer or no list item is selected.
    ''' </summary>
    Function Get_Form()
        oRecordActionDetails1.RecordActionID = CInt(Me.txtRecordActionID.Value)
        oRecordActionDetails1.ParentID = CInt(Me.txtParentID.Value)
        oRecordActionDetails1.ParentTypeID = CInt(Me.txtParentTypeID.Value)
        oRecordActionDetails1.SiteID = intSiteID
        oRecordActionDetails1.LoggedByID = oSecurityCheck.UserID
        oRecordActionDetails1.ActionTitle = txtTitle.Text
        oRecordActionDetails1.ActionDescription = txtDetails.Value
        oRecordActionDetails1.Notes = txtNotes.Value
        oRecordActionDetails1.Resolution = txtResolution.Value
        oRecordActionDetails1.ActionTypeID = CInt(lstActionType.SelectedItem.Value)
        oRecordActionDetails1.ActionType = lstActionType.SelectedItem.Text
        oRecordActionDetails1.ActionCustom1ID = CInt(lstActionCustom1.SelectedItem.Value)
        oRecordActionDetails1.ActionCustom1 = lstActionCustom1.SelectedItem.Text
        oRecordActionDetails1.ActionCustom2ID = CInt(lstActionCustom2.SelectedItem.Value)
        oRecordActionDetails1.ActionCustom2 = lstActionCustom2.SelectedItem.Text
        oRecordActionDetails1.ActionCustom3ID = CInt(lstActionCustom3.SelectedItem.Value)
        oRecordActionDetails1.ActionCustom3 = lstActionCustom3.SelectedItem.Text
        oRecordActionDetails1.ActionCheck1 = cboxCustom1.Checked
        oRecordActionDetails1.ActionStatusID = CInt(lstStatus.SelectedItem.Value)
        oRecordActionDetails1.ActionStatus = lstStatus.SelectedItem.Text
        oRecordActionDetails1.PercentComplete = CInt(lstPercentComplete.SelectedItem.Value)
        oRecordActionDetails1.RiskID = CInt(lstRisk.SelectedItem.Value)
        oRecordActionDetails1.Risk = lstRisk.SelectedItem.Text
        ' Both stamps are set to the current time on every save, existing actions included.
        oRecordActionDetails1.DateEntered = Now()
        oRecordActionDetails1.LastUpdated = Now()

        Dim strNewDate As String
        ' The due date is first normalised for the region; text that still fails IsDate leaves the
        ' DueDate property unchanged.
        strNewDate = oDateFormat.CorrectFormat(Trim(txtDueDate.Text))
        If IsDate(strNewDate) Then
            oRecordActionDetails1.DueDate = CDate(strNewDate)
        End If

        oRecordActionDetails1.AssignedToCompanyID = CInt(Me.txtCompanyID.Value)
        oRecordActionDetails1.AssignedToContactID = CInt(Me.txtContactID.Value)
        oRecordActionDetails1.AssignedToCompanyName = txtCompanyName.Text
        oRecordActionDetails1.AssignedToFirstName = txtFirstName.Text
        oRecordActionDetails1.AssignedToLastName = txtLastName.Text
        oRecordActionDetails1.AssignedToEmail = txtEmail.Text
        oRecordActionDetails1.AssignedToPhone = txtPhone.Text
        oRecordActionDetails1.AssignedToDivision = txtDivision.Text
        oRecordActionDetails1.AssignedToDepartment = txtDepartment.Text
        oRecordActionDetails1.AssignedToLocation = txtLocation.Text
        oRecordActionDetails1.AssignedToComputer = txtComputer.Text
        oRecordActionDetails1.AssignedToUsername = txtUsername.Text

        ' Each trigger status is -1 when its date is blank, unparseable, or now or earlier, and 0
        ' only when the date lies in the future. For example, a trigger one hour ahead gives a
        ' DateDiff of -3600 seconds and so status 0, while one a day back gives 86400 and so -1.
        strNewDate = oDateFormat.CorrectFormat(Trim(txtTrigger1.Value))
        If IsDate(strNewDate) Then
            oRecordActionDetails1.Trigger1 = CDate(strNewDate)
            If DateDiff(DateInterval.Second, oRecordActionDetails1.Trigger1, Now()) >= 0 Then
                oRecordActionDetails1.TriggerStatus1 = -1
            Else
                oRecordActionDetails1.TriggerStatus1 = 0
            End If
        Else
            oRecordActionDetails1.TriggerStatus1 = -1
        End If

        ' Same rule as trigger 1, applied to the second trigger.
        strNewDate = oDateFormat.CorrectFormat(Trim(txtTrigger2.Value))
        If IsDate(strNewDate) Then
            oRecordActionDetails1.Trigger2 = CDate(strNewDate)
            If DateDiff(DateInterval.Second, oRecordActionDetails1.Trigger2, Now()) >= 0 Then
                oRecordActionDetails1.TriggerStatus2 = -1
            Else
                oRecordActionDetails1.TriggerStatus2 = 0
            End If
        Else
            oRecordActionDetails1.TriggerStatus2 = -1
        End If

        ' Same rule as trigger 1, applied to the third trigger.
        strNewDate = oDateFormat.CorrectFormat(Trim(txtTrigger3.Value))
        If IsDate(strNewDate) Then
            oRecordActionDetails1.Trigger3 = CDate(strNewDate)
            If DateDiff(DateInterval.Second, oRecordActionDetails1.Trigger3, Now()) >= 0 Then
                oRecordActionDetails1.TriggerStatus3 = -1
            Else
                oRecordActionDetails1.TriggerStatus3 = 0
            End If
        Else
            oRecordActionDetails1.TriggerStatus3 = -1
        End If

        ' Same rule as trigger 1, applied to the fourth trigger.
        strNewDate = oDateFormat.CorrectFormat(Trim(txtTrigger4.Value))
        If IsDate(strNewDate) Then
            oRecordActionDetails1.Trigger4 = CDate(strNewDate)
            If DateDiff(DateInterval.Second, oRecordActionDetails1.Trigger4, Now()) >= 0 Then
                oRecordActionDetails1.TriggerStatus4 = -1
            Else
                oRecordActionDetails1.TriggerStatus4 = 0
            End If
        Else
            oRecordActionDetails1.TriggerStatus4 = -1
        End If

        ' Same rule as trigger 1, applied to the fifth trigger.
        strNewDate = oDateFormat.CorrectFormat(Trim(txtTrigger5.Value))
        If IsDate(strNewDate) Then
            oRecordActionDetails1.Trigger5 = CDate(strNewDate)
            If DateDiff(DateInterval.Second, oRecordActionDetails1.Trigger5, Now()) >= 0 Then
                oRecordActionDetails1.TriggerStatus5 = -1
            Else
                oRecordActionDetails1.TriggerStatus5 = 0
            End If
        Else
            oRecordActionDetails1.TriggerStatus5 = -1
        End If

        ' Recipient lists are stored as typed; addresses are checked only in the browser, through
        ' the onblur handler set in Set_Form.
        oRecordActionDetails1.Recipients1 = Me.txtRecipients1.Text
        oRecordActionDetails1.Recipients2 = Me.txtRecipients2.Text
        oRecordActionDetails1.Recipients3 = Me.txtRecipients3.Text
        oRecordActionDetails1.Recipients4 = Me.txtRecipients4.Text
        oRecordActionDetails1.Recipients5 = Me.txtRecipients5.Text

    End Function

    ''' <summary>
    ''' The reverse of Get_Form: pushes oRecordActionDetails1 into the controls and fills the lookup
    ''' lists, preselecting the stored ids.
    ''' </summary>
    Function Set_Form(ByVal intParentID As Integer, ByVal intParentTypeID As Integer, ByVal intRecordActionID As Integer)

        ' These hidden fields are what Get_Form reads on postback to know which action and parent
        ' are being saved.
        txtParentID.Value = intParentID.ToString
        txtParentTypeID.Value = intParentTypeID.ToString
        txtRecordActionID.Value = intRecordActionID.ToString

        ' When the loaded details carry no logger id (0), the current user's own name is shown as
        ' the logger.
        If oRecordActionDetails1.LoggedByID = 0 Then
            oUserDetails.UserID = oSecurityCheck.UserID
            If oUserDetails.SetUserDetails Then
                lblLoggedBy.Text = oUserDetails.UserFirstName & " " & oUserDetails.UserLastName
            End If
        Else
            lblLoggedBy.Text = oRecordActionDetails1.OHSUserFullName
        End If

        txtTitle.Text = oRecordActionDetails1.ActionTitle
        txtDetails.Value = oRecordActionDetails1.ActionDescription
        txtNotes.Value = oRecordActionDetails1.Notes
        txtResolution.Value = oRecordActionDetails1.Resolution

        txtCompanyID.Value = CStr(oRecordActionDetails1.AssignedToCompanyID)
        txtContactID.Value = CStr(oRecordActionDetails1.AssignedToContactID)
        txtCompanyName.Text = oRecordActionDetails1.AssignedToCompanyName
        txtFirstName.Text = oRecordActionDetails1.AssignedToFirstName
        txtLastName.Text = oRecordActionDetails1.AssignedToLastName
        txtEmail.Text = oRecordActionDetails1.AssignedToEmail
        txtPhone.Text = oRecordActionDetails1.AssignedToPhone
        txtDivision.Text = oRecordActionDetails1.AssignedToDivision
        txtDepartment.Text = oRecordActionDetails1.AssignedToDepartment
        txtLocation.Text = oRecordActionDetails1.AssignedToLocation
        txtComputer.Text = oRecordActionDetails1.AssignedToComputer
        txtUsername.Text = oRecordActionDetails1.AssignedToUsername

        cboxCustom1.Checked = oRecordActionDetails1.ActionCheck1

        ' A date is shown only when its formatted text differs from this fixed value, so a date
        ' left at the Date default stays blank whenever DisplayFormat renders it this way.
        If oDateFormat.DisplayFormat(oRecordActionDetails1.DueDate) <> "01/01/0001 12:00:00 AM" Then
            txtDueDate.Text = oDateFormat.DisplayFormat(oRecordActionDetails1.DueDate)
        End If

        If oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger1) <> "01/01/0001 12:00:00 AM" Then
            txtTrigger1.Value = oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger1)
        End If
        If oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger2) <> "01/01/0001 12:00:00 AM" Then
            txtTrigger2.Value = oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger2)
        End If
        If oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger3) <> "01/01/0001 12:00:00 AM" Then
            txtTrigger3.Value = oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger3)
        End If
        If oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger4) <> "01/01/0001 12:00:00 AM" Then
            txtTrigger4.Value = oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger4)
        End If
        If oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger5) <> "01/01/0001 12:00:00 AM" Then
            txtTrigger5.Value = oDateFormat.DisplayFormat(oRecordActionDetails1.Trigger5)
        End If

        txtRecipients1.Text = oRecordActionDetails1.Recipients1
        txtRecipients2.Text = oRecordActionDetails1.Recipients2
        txtRecipients3.Text = oRecordActionDetails1.Recipients3
        txtRecipients4.Text = oRecordActionDetails1.Recipients4
        txtRecipients5.Text = oRecordActionDetails1.Recipients5
        ' Each recipients box calls the page script cmdCheckEmail on itself when it loses focus.
        txtRecipients1.Attributes.Add("onblur", "cmdCheckEmail(this);")
        txtRecipients2.Attributes.Add("onblur", "cmdCheckEmail(this);")
        txtRecipients3.Attributes.Add("onblur", "cmdCheckEmail(this);")
        txtRecipients4.Attributes.Add("onblur", "cmdCheckEmail(this);")
        txtRecipients5.Attributes.Add("onblur", "cmdCheckEmail(this);")

        ' Each lookup list is filled from its table sorted by name, with the action's current id
        ' passed for preselection.
        oSystemTools.Set_ListBox(lstActionType, "Select ActionTypeID, ActionType From tbl_ActionTypes Order By ActionType", _
         "ActionTypeID", "ActionType", True, oRecordActionDetails1.ActionTypeID)

        oSystemTools.Set_ListBox(lstActionCustom1, "Select ActionCustom1ID, ActionCustom1 From tbl_ActionCustom1 Order By ActionCustom1", _
         "ActionCustom1ID", "ActionCustom1", True, oRecordActionDetails1.ActionCustom1ID)

        oSystemTools.Set_ListBox(lstActionCustom2, "Select ActionCustom2ID, ActionCustom2 From tbl_ActionCustom2 Order By ActionCustom2", _
         "ActionCustom2ID", "ActionCustom2", True, oRecordActionDetails1.ActionCustom2ID)

        oSystemTools.Set_ListBox(lstActionCustom3, "Select ActionCustom3ID, ActionCustom3 From tbl_ActionCustom3 Order By ActionCustom3", _
         "ActionCustom3ID", "ActionCustom3", True, oRecordActionDetails1.ActionCustom3ID)

        ' Builds the percentage list in steps of 5 and selects the stored value.
        Set_PercentComplete(oRecordActionDetails1.PercentComplete)

        oSystemTools.Set_ListBox(lstRisk, "Select RiskID, Risk From tbl_ActionRisk Order By Risk", _
         "RiskID", "Risk", True, oRecordActionDetails1.RiskID)

        oSystemTools.Set_ListBox(lstStatus, "Select ActionStatusID, ActionStatus From tbl_ActionStatus Order By ActionStatus", _
         "ActionStatusID", "ActionStatus", True, oRecordActionDetails1.ActionStatusID)
    End Function

    ''' <summary>
    ''' Writes at most one notification audit entry and, for existing actions only, the field change
    ''' entries.
    ''' </summary>
    Public Function Set_AuditLog(ByVal blnNewRecordAction As Boolean)
        Dim intAuditLogID As Integer
        Dim oAuditLog As New AuditLog
        Dim oRecordTypeDetails As New RecordTypeDetails
        Dim oMailUtil As New MailUtil
        Dim strChangeDescription As String
        Dim strMailTo As String
        Dim strMailSubject As String
        Dim strMailMessage As String

        oAuditLog.ConnectionString = strConnect


        ' Mail is built only when the notification box is ticked; the subject and message
        ' templates come from the parent's record type.
        If cboxActionNotification.Checked Then
            oRecordTypeDetails.ConnectionString = strConnect
            oRecordTypeDetails.RecordTypeID = oRecordActionDetails1.ParentTypeID
            oRecordTypeDetails.GetRecordTypeDetails()
            strChangeDescription = "Action Notification "
            strMailTo = oRecordActionDetails1.AssignedToEmail
            strMailSubject = oRecordTypeDetails.ANSubject
            strMailMessage = oRecordTypeDetails.ANMessage

            ' For hazards and incidents the ids are appended to the subject; for example, hazard
            ' 12 with action 34 adds " [Hazard #12] [Action #34]". Other record types keep the
            ' template subject.
            Select Case oRecordTypeDetails.RecordTypeID
                Case RecordTypeEnum.hazard
                    strMailSubject &= " [Hazard #" & oRecordActionDetails1.ParentID.ToString & "] " & _
                     "[Action #" & oRecordActionDetails1.RecordActionID.ToString & "]"
                Case RecordTypeEnum.incident
                    strMailSubject &= " [Incident #" & oRecordActionDetails1.ParentID.ToString & "] " & _
                     "[Action #" & oRecordActionDetails1.RecordActionID.ToString & "]"
            End Select

            ' Both subject and message pass through the mail text parser together with the action
            ' details and the region.
            strMailSubject = oMailUtil.ParseRecordActionMailText(oRecordActionDetails1, strMailSubject, intRegionID, 0)
            strMailMessage = oMailUtil.ParseRecordActionMailText(oRecordActionDetails1, strMailMessage, intRegionID, 0)

            ' The notification is stored as an audit entry of type ActionNotification, carrying
            ' the recipient address, subject and message.
            intAuditLogID = oAuditLog.Update_AuditLog(oRecordActionDetails1.ParentID, _
             oRecordActionDetails1.ParentTypeID, oRecordActionDetails1.RecordActionID, intSiteID, _
             AuditLogChangeType.ActionNotification, intOHSUserID, _
             strChangeDescription, "", strMailTo, "", "", strMailSubject, strMailMessage, "", 0, 0, 1, 1)
        End If

        ' A new action has no earlier state, so only existing ones get entries comparing
        ' oRecordActionDetails2 (stored) with oRecordActionDetails1 (posted), labelled from
        ' hshSystemLabels.
        If Not blnNewRecordAction Then
            oRecordActionDetails1.GenerateAuditLogs(oRecordActionDetails2, oRecordActionDetails1, oAuditLog, hshSystemLabels)
        End If

        oAuditLog = Nothing
        oRecordTypeDetails = Nothing
        oMailUtil = Nothing
    End Function

    ''' <summary>
    ''' The parameter shadows the class field of the same name; 0 or a value matching no item leaves
    ''' the list's default selection in place.
    ''' </summary>
    Public Function Set_PanelOptions(ByVal intListValue As Integer)
        Dim intSelectedIndex As Integer
        lstChangePanel.Items.Add(New ListItem("Details", "1"))
        lstChangePanel.Items.Add(New ListItem("Notes", "2"))
        lstChangePanel.Items.Add(New ListItem("Resolution", "3"))
        lstChangePanel.DataBind()
        'Find selected value
        If intListValue <> 0 Then
            ' FindByValue returns Nothing for an unknown value, and IndexOf then gives -1, which
            ' the check below skips.
            intSelectedIndex = lstChangePanel.Items.IndexOf(lstChangePanel.Items.FindByValue(intListValue.ToString))
            If intSelectedIndex <> -1 Then
                lstChangePanel.SelectedIndex = intSelectedIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds 21 items (0, 5, ... 100). A value of 0, or one that is not a multiple of 5 such as 33,
    ''' selects nothing here.
    ''' </summary>
    Public Function Set_PercentComplete(ByVal intListValue As Integer)
        Dim i As Integer
        Dim intSelectedIndex As Integer
        For i = 0 To 100 Step 5
            lstPercentComplete.Items.Add(New ListItem(i.ToString, i.ToString))
        Next

        'Find selected value
        If intListValue <> 0 Then
            ' Matching is on the value text, so 25 finds the item "25" at index 5.
            intSelectedIndex = lstPercentComplete.Items.IndexOf(lstPercentComplete.Items.FindByValue(intListValue.ToString))
            If intSelectedIndex <> -1 Then
                lstPercentComplete.SelectedIndex = intSelectedIndex
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives each rich-text field an empty Arial size 2 font wrapper as its starting content.
    ''' </summary>
    Function SetDefaultRichText()
        txtDetails.Value = "<FONT face=Arial size=2></FONT>"
        txtNotes.Value = "<FONT face=Arial size=2></FONT>"
        txtResolution.Value = "<FONT face=Arial size=2></FONT>"
    End Function

    ''' <summary>
    ''' Mode 0 disables the refresh button; any other mode enables it.
    ''' </summary>
    Public Function ActionLog_Buttons(ByVal intMode As Integer)
        If intMode = 0 Then
            btnRefresh.Disabled = True
        Else
            btnRefresh.Disabled = False
        End If
    End Function

    ''' <summary>
    ''' Redirecting ends the current response, so callers stop at this call.
    ''' </summary>
    Public Function DenyUser()
        Response.Redirect("denied.aspx")
    End Function

    ''' <summary>
    ''' Plain wrapper over the public field _strDefaultTab, with no checks on the value.
    ''' </summary>
    Property DefaultTab() As String
        Get
            Return _strDefaultTab
        End Get
        Set(ByVal Value As String)
            ' The DefaultTab property has changed...
            _strDefaultTab = Value
        End Set
    End Property


End Class
