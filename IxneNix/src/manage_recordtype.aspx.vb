' Edits one record type in an admin pop-up, backed by the RecordTypeDetails and
' DefaultContactSlotSettings business objects. Page_Load runs in two phases: the first request
' loads the record and fills the form, and the postback copies the form back and saves it. The
' hidden field hdnRecordTypeID carries the record ID between the two phases. Numbered rows of
' controls (alerts 1 to 5, due dates 1 to 10, contact slots 1 to 10 by columns 1 to 5) are found
' by FindControl with built names and bound to properties through late-bound CallByName.
' Set_ContactSlot and Set_SlotBox work in both directions, chosen by a flag.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Partial Public Class manage_recordtype
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Control Declarations "


    'NOTE: The following placeholder declarations are required by the Web Form Designer.
    'Do not delete or move it.

    Protected WithEvents cboxNew6_2 As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Many controls below are reached only by names built at run time, such as "lstAlert" &amp; n,
    ''' "txtNumMins" &amp; n and "cboxNew" &amp; slot &amp; "_" &amp; column. Renaming one or
    ''' changing its number suffix compiles cleanly but makes FindControl return Nothing for it.
    ''' </summary>
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtAlert1Colour As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstEndMin As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstEndHour As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstStartMin As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtAlert3Colour As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstStartHour As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstDDAlert As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstAlert5 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstAlert4 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstAlert3 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstAlert2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstAlert1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtAENMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtAENSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtANMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtANSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRIWMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAlert4Colour As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRIWSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRWMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRWSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtEMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtESubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label
    Protected WithEvents txtRIAAMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAlert5Colour As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRIAASubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDDAMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDDASubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSignature As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSignOffMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSignOffSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtClosedMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtClosedSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRecordType As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblUnit1 As System.Web.UI.WebControls.Label
    Protected WithEvents cboxOnlyWeekdays As System.Web.UI.WebControls.CheckBox
    Protected WithEvents hdnRecordTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cboxOpenConfirmationOnAutoLog As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtSecondaryAdd As System.Web.UI.WebControls.TextBox
    Protected WithEvents ltPageTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents txtPrimaryDisplayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrimaryAdd As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRecordDesc As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSignOffHeading5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSignOffHeading4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSignOffHeading3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblUnit2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSignOffHeading2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSignOffHeading1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblSignOffSettings As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The cboxAbsolute, txtNumMins and txtDisplayLabel fields form due-date rows 1 to 10, indexed
    ''' by PriorityID when loading and by loop counter when saving.
    ''' </summary>
    Protected WithEvents cboxAbsolute10 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute9 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute8 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute7 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute6 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute5 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute4 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute3 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents cboxAbsolute2 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents lblUnit3 As System.Web.UI.WebControls.Label
    Protected WithEvents txtContactDefault4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxAbsolute1 As System.Web.UI.HtmlControls.HtmlInputCheckBox
    Protected WithEvents txtNumMins10 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins9 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins8 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins7 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins6 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins5 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins4 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins3 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins2 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtNumMins1 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtContactDefault3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDisplayLabel10 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lblUnit4 As System.Web.UI.WebControls.Label
    Protected WithEvents txtDisplayLabel9 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel8 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel7 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel6 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel5 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel4 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel3 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel2 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDisplayLabel1 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtContactDefault2 As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The cBoxClosed{slot}_{column} boxes are bound by Set_ContactSlot to the {A-E}Notification2
    ''' properties of the matching slot.
    ''' </summary>
    Protected WithEvents cBoxClosed10_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed9_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed8_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblUnit5 As System.Web.UI.WebControls.Label
    Protected WithEvents cBoxClosed7_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed6_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed5_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactDefault1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cBoxClosed4_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed3_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed2_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel10 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cBoxClosed1_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed10_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed9_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed8_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed7_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel9 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtContactLabel8 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtContactLabel7 As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The cboxNew{slot}_{column} boxes are bound to the {A-E}Notification1 properties. Slot 6,
    ''' column 2 is cboxNew6_2 and its property is BNotification1.
    ''' </summary>
    Protected WithEvents cboxNew5_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew6_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew7_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel6 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxNew8_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew9_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew10_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew1_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew2_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew3_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew4_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew5_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtAlert2Colour As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxNew7_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lstPriority As System.Web.UI.WebControls.ListBox
    Protected WithEvents cboxNew8_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxNew9_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew10_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew1_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew2_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew3_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew4_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew5_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew6_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew7_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew8_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew9_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew10_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxNew1_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew2_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew3_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew4_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew5_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew6_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew7_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew8_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew9_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew10_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew1_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew2_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboxNew3_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew4_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew5_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew6_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew7_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew8_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew9_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cboxNew10_5 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed1_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed2_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed3_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed4_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cBoxClosed5_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed6_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed7_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed8_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed9_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed10_1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed1_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed2_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed3_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed4_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed5_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed6_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtContactLabel1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cBoxClosed7_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed8_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed9_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed6_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtPDisplayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents cBoxClosed5_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed4_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed10_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed1_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed2_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed3_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed4_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblCustLabel4 As System.Web.UI.WebControls.Label
    Protected WithEvents cBoxClosed5_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed6_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed7_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed8_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed9_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed10_3 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed1_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed2_4 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cBoxClosed3_4 As System.Web.UI.WebControls.CheckBox

#End Region

    ''' <summary>
    ''' Holds the query text built by Set_SignOffHeadings, which then runs it.
    ''' </summary>
    Dim strSQL As String
    ''' <summary>
    ''' The "DSN" app setting, read on every request. It is handed to the business objects and used
    ''' directly by SqlHelper in Set_SignOffHeadings.
    ''' </summary>
    Dim strConnect As String
    ''' <summary>
    ''' A value of 1 switches the alert lists to percentage steps. Any other value, including 0 from
    ''' a missing setting, uses day steps.
    ''' </summary>
    Dim intAlertUnits As Integer
    ''' <summary>
    ''' Set on the contact slot object just before SetContactSlots. A missing "SiteID" setting gives
    ''' CInt(Nothing) = 0.
    ''' </summary>
    Dim intSiteID As Integer
    Dim oSecurityCheck As SecurityCheck
    ''' <summary>
    ''' Loaded on the first request. On postback it is filled from the form alone, without calling
    ''' GetRecordTypeDetails first.
    ''' </summary>
    Dim oRecordTypeDetails As RecordTypeDetails
    ''' <summary>
    ''' Serves two roles: it is the loader of the slot list, and each item in its ContactSlots
    ''' collection is itself a DefaultContactSlotSettings.
    ''' </summary>
    Dim oContactSlotSettings As DefaultContactSlotSettings
    Dim oSystemTools As SystemTools
    Dim hshSystemLabels As Hashtable

    ''' <summary>
    ''' On a first request this fills the form from the record type named by ?recordtypeid= (missing,
    ''' 0 or unknown gives a new record type). On a postback it saves the form through
    ''' RecordTypeDetails and, for hazards (1) and incidents (2), DefaultContactSlotSettings, then
    ''' closes the window. Administrators only.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stays 0 unless the query string holds a number that is also found by
        ' GetRecordTypeDetails.
        Dim intRecordTypeID As Integer = 0
        Dim intLoop As Integer

        ' A missing key gives Nothing. CInt(Nothing) is 0, so missing SiteID or AlertUnits
        ' settings do not throw here.
        strConnect = System.Configuration.ConfigurationSettings.AppSettings("DSN")
        intSiteID = CInt(System.Configuration.ConfigurationSettings.AppSettings("SiteID"))
        intAlertUnits = CInt(System.Configuration.ConfigurationSettings.AppSettings("AlertUnits"))
        hshSystemLabels = Application("OHS_LABELS")
        oSecurityCheck = New SecurityCheck
        oRecordTypeDetails = New RecordTypeDetails
        oContactSlotSettings = New DefaultContactSlotSettings
        oSystemTools = New SystemTools
        ' The three connection strings are shared by every instance of their class.
        oRecordTypeDetails.ConnectionString = strConnect
        oContactSlotSettings.ConnectionString = strConnect
        oSystemTools.ConnectionString = strConnect

        ' Both checks must pass: RunCheck must succeed and the user must be an administrator.
        ' Response.Redirect(url) ends the current response, so nothing below runs for other users.
        If Not (oSecurityCheck.RunCheck AndAlso oSecurityCheck.IsAdministrator) Then
            Response.Redirect("denied.aspx")
        End If

        ' The first request only fills the form. Everything is saved in the Else branch when the
        ' form posts back.
        If Not Page.IsPostBack Then
            ltPageTitle.Text = "Manage Record Type"
            ' IsNumeric guards CInt. A value such as "3.7" passes and CInt rounds it to 4, while
            ' text such as "abc" leaves the ID at 0.
            If IsNumeric(Request.QueryString("recordtypeid")) Then intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
            oRecordTypeDetails.RecordTypeID = intRecordTypeID
            ' A failed load resets the ID to 0. The form is still filled from whatever the object
            ' holds, and the hidden field stores 0.
            If Not oRecordTypeDetails.GetRecordTypeDetails() Then intRecordTypeID = 0
            ' The postback branch reads the ID only from this hidden field, not from the query
            ' string. The value written here therefore decides which record the save targets.
            hdnRecordTypeID.Value = intRecordTypeID.ToString

            txtRecordType.Text = oRecordTypeDetails.RecordType
            txtRecordDesc.Text = oRecordTypeDetails.RecordDescription
            txtPrimaryDisplayName.Text = oRecordTypeDetails.PrimaryDisplayName
            txtPrimaryAdd.Text = oRecordTypeDetails.PrimaryAddress
            txtPDisplayName.Text = oRecordTypeDetails.SecondaryDisplayName
            txtSecondaryAdd.Text = oRecordTypeDetails.SecondaryAddress
            txtSignature.Text = oRecordTypeDetails.Signature
            cboxStatus.Checked = oRecordTypeDetails.Status
            cboxOpenConfirmationOnAutoLog.Checked = oRecordTypeDetails.OpenConfirmationOnAutoLog
            cboxOnlyWeekdays.Checked = oRecordTypeDetails.OnlyWeekdays
            txtNewSubject.Text = oRecordTypeDetails.NewSubject
            txtNewMessage.Text = oRecordTypeDetails.NewMessage
            txtClosedSubject.Text = oRecordTypeDetails.ClosedSubject
            txtClosedMessage.Text = oRecordTypeDetails.ClosedMessage
            txtSignOffSubject.Text = oRecordTypeDetails.SignOffSubject
            txtSignOffMessage.Text = oRecordTypeDetails.SignOffMessage
            txtRWSubject.Text = oRecordTypeDetails.RWSubject
            txtRWMessage.Text = oRecordTypeDetails.RWMessage
            txtRIWSubject.Text = oRecordTypeDetails.RIWSubject
            txtRIWMessage.Text = oRecordTypeDetails.RIWMessage
            txtDDASubject.Text = oRecordTypeDetails.DDSubject
            txtDDAMessage.Text = oRecordTypeDetails.DDMessage
            txtRIAASubject.Text = oRecordTypeDetails.RIAASubject
            txtRIAAMessage.Text = oRecordTypeDetails.RIAAMessage
            txtESubject.Text = oRecordTypeDetails.ESubject
            txtEMessage.Text = oRecordTypeDetails.EMessage
            txtANSubject.Text = oRecordTypeDetails.ANSubject
            txtANMessage.Text = oRecordTypeDetails.ANMessage
            txtAENSubject.Text = oRecordTypeDetails.AENSubject
            txtAENMessage.Text = oRecordTypeDetails.AENMessage

            ' Alert thresholds are percentages of the time to the due date (AlertUnits 1) or days
            ' (AlertUnits 0), as hazards.aspx and incidents.aspx read them.
            For intLoop = 1 To 5
                ' With percentages the list holds 0, 5, ... 100 (21 items). With days it holds 0
                ' to 30 (31 items). A stored alert of 37 with percentages is appended as an extra
                ' "37" item so it still shows as selected.
                If intAlertUnits = 1 Then
                    ' CallByName reads Alert1 to Alert5 by name at run time, so those property
                    ' names must stay in step with the "Alert" & intLoop pattern.
                    Set_NumberList(FindControl("lstAlert" & intLoop), 0, 100, 5, CallByName(oRecordTypeDetails, "Alert" & intLoop, CallType.Get))
                    CType(FindControl("lblUnit" & intLoop), System.Web.UI.WebControls.Label).Text = "% of the time to the due date"
                Else
                    Set_NumberList(FindControl("lstAlert" & intLoop), 0, 30, 1, CallByName(oRecordTypeDetails, "Alert" & intLoop, CallType.Get))
                    CType(FindControl("lblUnit" & intLoop), System.Web.UI.WebControls.Label).Text = "days before the due date"
                End If
                ' Each colour is kept as hex digits without a leading "#". Text "FF0000" gives the
                ' box a background of "#FF0000", and empty text leaves the style unset.
                Dim txtColour As System.Web.UI.WebControls.TextBox = FindControl("txtAlert" & intLoop & "Colour")
                txtColour.Text = CallByName(oRecordTypeDetails, "Alert" & intLoop & "Colour", CallType.Get)
                If txtColour.Text <> "" Then txtColour.Style("background-color") = "#" & txtColour.Text
            Next
            ' The lists used below hold these items: minutes 0 to 2880 in steps of 60 (49 items),
            ' hours 0 to 23, and minutes 0 to 55 in steps of 5 (12 items). Off-step stored values
            ' are appended by Set_NumberList.
            Set_NumberList(lstDDAlert, 0, 2880, 60, oRecordTypeDetails.DDAlert)
            Set_NumberList(lstStartHour, 0, 23, 1, oRecordTypeDetails.StartHour)
            Set_NumberList(lstStartMin, 0, 55, 5, oRecordTypeDetails.StartMin)
            Set_NumberList(lstEndHour, 0, 23, 1, oRecordTypeDetails.EndHour)
            Set_NumberList(lstEndMin, 0, 55, 5, oRecordTypeDetails.EndMin)
            ' The priority list comes from tbl_Priority and is passed PriorityStart. On save its
            ' value is read through Val, so an empty selection gives 0 rather than throwing.
            oSystemTools.Set_ListBox(lstPriority, "SELECT PriorityID, PriorityDesc FROM tbl_Priority ORDER BY PriorityID", "PriorityID", "PriorityDesc", True, oRecordTypeDetails.PriorityStart)

            ' A new or unknown record (ID 0) leaves all ten due-date rows blank.
            If intRecordTypeID <> 0 Then
                For Each oDueDate As RecordTypeDetails.DueDateSettings In oRecordTypeDetails.DueDates
                    ' Only PriorityIDs 1 to 10 have a row of controls. Due dates with other IDs
                    ' are skipped here and are not in the collection rebuilt on save.
                    If oDueDate.PriorityID >= 1 And oDueDate.PriorityID <= 10 Then
                        ' The PriorityID selects the row directly, so a due date with PriorityID 3
                        ' fills txtDisplayLabel3, txtNumMins3 and cboxAbsolute3.
                        CType(FindControl("txtDisplayLabel" & oDueDate.PriorityID), System.Web.UI.HtmlControls.HtmlInputText).Value = oDueDate.DisplayLabel
                        CType(FindControl("txtNumMins" & oDueDate.PriorityID), System.Web.UI.HtmlControls.HtmlInputText).Value = oDueDate.NumMins.ToString
                        CType(FindControl("cboxAbsolute" & oDueDate.PriorityID), System.Web.UI.HtmlControls.HtmlInputCheckBox).Checked = oDueDate.AbsoluteMins
                    End If
                Next
            End If

            ' Only hazards (1) and incidents (2) have default contact slots.
            If oContactSlotSettings.GetContactSlots(intRecordTypeID) Then
                ' Each slot fills its own row, keyed by ContactSlotID.
                For Each oSlot As DefaultContactSlotSettings In oContactSlotSettings.ContactSlots
                    Set_ContactSlot(oSlot, True)
                Next
                ' Headings are set only when slots were found, so record types without slots keep
                ' the labels' markup text.
                Set_SignOffHeadings(intRecordTypeID)
            End If
        Else
            ' Read back from the hidden field written on the first request. CInt of a non-numeric
            ' value would throw, so the field must always hold a number.
            intRecordTypeID = CInt(hdnRecordTypeID.Value)
            oRecordTypeDetails.RecordTypeID = intRecordTypeID
            oRecordTypeDetails.RecordType = txtRecordType.Text
            oRecordTypeDetails.RecordDescription = txtRecordDesc.Text
            oRecordTypeDetails.PrimaryDisplayName = txtPrimaryDisplayName.Text
            oRecordTypeDetails.PrimaryAddress = txtPrimaryAdd.Text
            oRecordTypeDetails.SecondaryDisplayName = txtPDisplayName.Text
            oRecordTypeDetails.SecondaryAddress = txtSecondaryAdd.Text
            oRecordTypeDetails.Signature = txtSignature.Text
            oRecordTypeDetails.Status = cboxStatus.Checked
            oRecordTypeDetails.OpenConfirmationOnAutoLog = cboxOpenConfirmationOnAutoLog.Checked
            oRecordTypeDetails.OnlyWeekdays = cboxOnlyWeekdays.Checked
            oRecordTypeDetails.NewSubject = txtNewSubject.Text
            oRecordTypeDetails.NewMessage = txtNewMessage.Text
            oRecordTypeDetails.ClosedSubject = txtClosedSubject.Text
            oRecordTypeDetails.ClosedMessage = txtClosedMessage.Text
            oRecordTypeDetails.SignOffSubject = txtSignOffSubject.Text
            oRecordTypeDetails.SignOffMessage = txtSignOffMessage.Text
            oRecordTypeDetails.RWSubject = txtRWSubject.Text
            oRecordTypeDetails.RWMessage = txtRWMessage.Text
            oRecordTypeDetails.RIWSubject = txtRIWSubject.Text
            oRecordTypeDetails.RIWMessage = txtRIWMessage.Text
            oRecordTypeDetails.DDSubject = txtDDASubject.Text
            oRecordTypeDetails.DDMessage = txtDDAMessage.Text
            oRecordTypeDetails.RIAASubject = txtRIAASubject.Text
            oRecordTypeDetails.RIAAMessage = txtRIAAMessage.Text
            oRecordTypeDetails.ESubject = txtESubject.Text
            oRecordTypeDetails.EMessage = txtEMessage.Text
            oRecordTypeDetails.ANSubject = txtANSubject.Text
            oRecordTypeDetails.ANMessage = txtANMessage.Text
            oRecordTypeDetails.AENSubject = txtAENSubject.Text
            oRecordTypeDetails.AENMessage = txtAENMessage.Text
            For intLoop = 1 To 5
                ' The alert properties are written by name, in the same pattern used for reading
                ' on the first request. SelectedValue is always one of the items that
                ' Set_NumberList added, so CInt gets a number.
                CallByName(oRecordTypeDetails, "Alert" & intLoop, CallType.Let, CInt(CType(FindControl("lstAlert" & intLoop), System.Web.UI.WebControls.ListControl).SelectedValue))
                ' The colour text is saved as typed, without checking that it is valid hex.
                CallByName(oRecordTypeDetails, "Alert" & intLoop & "Colour", CallType.Let, CType(FindControl("txtAlert" & intLoop & "Colour"), System.Web.UI.WebControls.TextBox).Text)
            Next
            oRecordTypeDetails.DDAlert = CInt(lstDDAlert.SelectedValue)
            oRecordTypeDetails.StartHour = CInt(lstStartHour.SelectedValue)
            oRecordTypeDetails.StartMin = CInt(lstStartMin.SelectedValue)
            oRecordTypeDetails.EndHour = CInt(lstEndHour.SelectedValue)
            oRecordTypeDetails.EndMin = CInt(lstEndMin.SelectedValue)
            ' Val("") is 0, so a list with nothing selected saves PriorityStart as 0.
            oRecordTypeDetails.PriorityStart = CInt(Val(lstPriority.SelectedValue))

            ' A priority is saved when its label or its minutes are filled in.
            Dim colDueDates As New Collection
            ' The row number becomes the PriorityID, so row 4 is saved as priority 4.
            For intLoop = 1 To 10
                ' Trim makes a box holding only spaces count as empty.
                Dim strLabel As String = Trim(CType(FindControl("txtDisplayLabel" & intLoop), System.Web.UI.HtmlControls.HtmlInputText).Value)
                Dim strMins As String = Trim(CType(FindControl("txtNumMins" & intLoop), System.Web.UI.HtmlControls.HtmlInputText).Value)
                ' A row with both boxes empty is dropped. Because DueDates is replaced by this
                ' collection, clearing a row removes that priority on save.
                If strLabel <> "" Or strMins <> "" Then
                    Dim oDueDate As New RecordTypeDetails.DueDateSettings
                    oDueDate.PriorityID = intLoop
                    oDueDate.DisplayLabel = strLabel
                    ' A non-numeric minutes value such as "abc" still saves the row with its
                    ' label, but NumMins is not assigned and keeps whatever a new DueDateSettings
                    ' holds.
                    If IsNumeric(strMins) Then oDueDate.NumMins = CInt(strMins)
                    oDueDate.AbsoluteMins = CType(FindControl("cboxAbsolute" & intLoop), System.Web.UI.HtmlControls.HtmlInputCheckBox).Checked
                    colDueDates.Add(oDueDate)
                End If
            Next
            oRecordTypeDetails.DueDates = colDueDates
            ' The ID returned by this save is used for the contact slots below. A new record type
            ' therefore gets its slots under the ID it has just received.
            intRecordTypeID = oRecordTypeDetails.SetRecordTypeDetails()

            ' The slots are reloaded from storage and then overwritten from the form. A slot whose
            ' ContactSlotID falls outside 1 to 10 is left as loaded, because Set_ContactSlot exits
            ' early for it.
            If oContactSlotSettings.GetContactSlots(intRecordTypeID) Then
                For Each oSlot As DefaultContactSlotSettings In oContactSlotSettings.ContactSlots
                    Set_ContactSlot(oSlot, False)
                Next
                ' SiteID must be set before SetContactSlots, which is the only call shown after
                ' it.
                oContactSlotSettings.SiteID = intSiteID
                oContactSlotSettings.SetContactSlots(intRecordTypeID)
            End If

            ' Closing the window happens only after both saves return. An exception in either save
            ' stops the request before this point, leaving the window open.
            Dim oClientUtils As New ClientUtils
            oClientUtils.CloseThisWindow(Me)
        End If
    End Sub

    ''' <summary>
    ''' Copies one contact slot (ContactSlotID 1 to 10) into its row of controls (blnLoad True) or
    ''' back from them: label, default contact, and the New (Notification1), Closed (Notification2)
    ''' and SignOff boxes of columns A to E (1 to 5).
    ''' </summary>
    Private Sub Set_ContactSlot(ByVal oSlot As DefaultContactSlotSettings, ByVal blnLoad As Boolean)
        ' ContactSlotID picks the row, so slot 4 uses txtContactLabel4, hdnContactID4,
        ' txtContactDefault4 and the boxes ending in 4_1 to 4_5.
        Dim intSlot As Integer = oSlot.ContactSlotID
        Dim intColumn As Integer
        Dim strColumn As String
        ' IDs outside 1 to 10 have no row of controls, so the slot is left unchanged in both
        ' directions.
        If intSlot < 1 Or intSlot > 10 Then Exit Sub
        Dim txtLabel As System.Web.UI.WebControls.TextBox = FindControl("txtContactLabel" & intSlot)
        Dim hdnContact As System.Web.UI.HtmlControls.HtmlInputHidden = FindControl("hdnContactID" & intSlot)
        If blnLoad Then
            txtLabel.Text = oSlot.SystemLabel
            ' The hidden field holds the contact's RecNum. Only this number is written back on
            ' save, not the display text.
            hdnContact.Value = oSlot.RecNum.ToString
            ' The default contact text is only shown. The save branch does not copy it back, so
            ' edits to this box are not saved.
            CType(FindControl("txtContactDefault" & intSlot), System.Web.UI.WebControls.TextBox).Text = oSlot.DefaultContact
        Else
            oSlot.SystemLabel = txtLabel.Text
            ' Val tolerates an empty or partly numeric field: "" gives 0 and "12abc" gives 12.
            oSlot.RecNum = CInt(Val(hdnContact.Value))
        End If
        For intColumn = 1 To 5
            ' Maps column 1 to 5 onto letters A to E. Column 3 gives "C", so the properties used
            ' are CNotification1, CNotification2 and CSignOff.
            strColumn = Mid("ABCDE", intColumn, 1)
            ' For slot 4, column 3 this binds cboxNew4_3 to CNotification1. Closed and SignOff
            ' boxes follow the same slot_column naming.
            Set_SlotBox(oSlot, strColumn & "Notification1", FindControl("cboxNew" & intSlot & "_" & intColumn), blnLoad)
            Set_SlotBox(oSlot, strColumn & "Notification2", FindControl("cBoxClosed" & intSlot & "_" & intColumn), blnLoad)
            Set_SlotBox(oSlot, strColumn & "SignOff", FindControl("cboxSignOff" & intSlot & "_" & intColumn), blnLoad)
        Next
    End Sub

    ''' <summary>
    ''' Moves one Boolean between a checkbox and a slot property named at run time. Loading reads
    ''' the property into Checked, and saving writes Checked into the property. A property name that
    ''' does not exist fails only when the call is made.
    ''' </summary>
    Private Sub Set_SlotBox(ByVal oSlot As DefaultContactSlotSettings, ByVal strProperty As String, ByVal cboxBox As System.Web.UI.WebControls.CheckBox, ByVal blnLoad As Boolean)
        If blnLoad Then
            cboxBox.Checked = CallByName(oSlot, strProperty, CallType.Get)
        Else
            CallByName(oSlot, strProperty, CallType.Let, cboxBox.Checked)
        End If
    End Sub

    ''' <summary>
    ''' Headings of the slot columns A to E: hazards use them by level of risk (RiskID 1 to 4) and
    ''' incidents by consequence (ConsequenceID 5 down to 1), as SystemTools reads them.
    ''' </summary>
    Private Sub Set_SignOffHeadings(ByVal intRecordTypeID As Integer)
        ' Record type 1 takes the level-of-risk headings. Any other ID takes the consequence
        ' branch, and this method is only reached when the type has contact slots.
        If intRecordTypeID = 1 Then
            lblSignOffSettings.Text = "Columns by level of risk"
            ' RiskID is used as the column number directly, so RiskID 2 sets lblSignOffHeading2.
            strSQL = "SELECT RiskID AS ColumnID, Description AS Heading FROM tbl_LevelOfRisk WHERE RiskID BETWEEN 1 AND 5"
        Else
            lblSignOffSettings.Text = "Columns by consequence"
            ' 6 - ConsequenceID reverses the order: ConsequenceID 5 goes to column 1 and
            ' ConsequenceID 1 to column 5. Consequence 2, for example, sets lblSignOffHeading4.
            strSQL = "SELECT 6 - ConsequenceID AS ColumnID, ConsequenceDescriptor AS Heading FROM tbl_Consequence WHERE ConsequenceID BETWEEN 1 AND 5"
        End If
        ' Each row names its target label by ColumnID, so a ColumnID outside 1 to 5 would find no
        ' label.
        For Each drRow As DataRow In SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL).Tables(0).Rows
            ' Prefixing "" turns a null Heading into an empty string in VB concatenation.
            CType(FindControl("lblSignOffHeading" & drRow("ColumnID")), System.Web.UI.WebControls.Label).Text = "" & drRow("Heading")
        Next
    End Sub

    ''' <summary>
    ''' Fills a list with intFrom to intTo in steps of intStep, adds intValue when it is not one of
    ''' them, and selects it.
    ''' </summary>
    Private Sub Set_NumberList(ByVal oList As System.Web.UI.WebControls.ListControl, ByVal intFrom As Integer, ByVal intTo As Integer, ByVal intStep As Integer, ByVal intValue As Integer)
        Dim intLoop As Integer
        ' The list is cleared first, so calling this again rebuilds it instead of adding duplicate
        ' items.
        oList.Items.Clear()
        ' The range includes intTo only when it falls on a step. 0 to 55 in steps of 5 ends at 55,
        ' while 0 to 100 in steps of 5 ends at 100.
        For intLoop = intFrom To intTo Step intStep
            oList.Items.Add(intLoop.ToString)
        Next
        ' The stored value is appended after the range, not sorted into it. This keeps
        ' SelectedValue from throwing when a stored value is off-step or outside the range.
        If oList.Items.FindByValue(intValue.ToString) Is Nothing Then oList.Items.Add(intValue.ToString)
        oList.SelectedValue = intValue.ToString
    End Sub

End Class
