' Lets the logged-in user sign off a hazard or incident record through up to ten numbered contact
' slots, taken in slot order. On the first request the page reads the record from the query string
' and checks that the record's prerequisite (a risk assessment or an incident consequence) exists.
' It then reads the sign-off requirements, fills every slot read-only through Set_Form, and
' reopens only the lowest unsigned required slot, and only if that slot belongs to the current
' user. On post-back it reads the hidden fields that Set_Form and EnableContactSlot wrote, then
' does one of two things. An administrator's unsign request clears the sign-offs; otherwise the
' page records the posted slot's sign-off and either logs a notification for the next required
' contact or closes the record and logs closed notifications. In every post-back case the window
' is then closed. The page-level helper objects get their connection string in Page_Load before
' any other method uses them.
Imports System
Imports System.Configuration
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Microsoft.ApplicationBlocks.Data

''' <summary>
''' The ten slots are matched to controls by number: FindControl builds names such as "txtComments"
''' plus the ContactSlotID, so slot numbers in the data must lie in 1 to 10 to find a control.
''' </summary>
Public Class signoff
    Inherits System.Web.UI.Page

    '***********************************************************************************************
    '**                                                                                            *
    '**  CLASS    : signoff                                                                        *
    '**                                                                                            *
    '**  FUNCTION : [modules/signoff.aspx.vb]                                                      *
    '**                                                                                            *
    '**  PURPOSE  : Record Sign Off utility for IxneNix application.                              *
    '**             This class consists of functions & subroutines to allow a user to sign off     *
    '**             on Hazards.                                                                    *
    '**                                                                                            *
    '**  INPUTS   : -                                                                              *
    '**                                                                                            *
    '**  OUTPUTS  : -                                                                              *
    '**                                                                                            *
    '**  CALLS    : ApplicationBlock, BusinessRules                                                *
    '**                                                                                            *
    '**  CALLED BY: html                                                                           *
    '**                                                                                            *
    '**  UPDATES  : -                                                                              *
    '**                                                                                            *
    '***********************************************************************************************

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Read once when the page instance is built, then handed to every helper object in Page_Load
    ''' and to each SqlHelper call, so all database work on the page uses this one setting.
    ''' </summary>
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")       ' Holds the connection string of the application in use.
    ''' <summary>
    ''' Shared by Page_Load and Set_Form for the SQL they build; UnsignRecord declares its own local
    ''' of the same name, which hides this field inside that routine.
    ''' </summary>
    Dim strSQL As String                                                      ' Holds the SQL query for this page

    ''' <summary>
    ''' The region is given to the date formatter for display dates and to the mail text parser for
    ''' every notification built on post-back.
    ''' </summary>
    Dim intRegionID As Integer = ConfigurationSettings.AppSettings("Region")
    ''' <summary>
    ''' Passed as the site argument of every audit log entry that this page writes.
    ''' </summary>
    Dim intSiteID As Integer = ConfigurationSettings.AppSettings("SiteID")

    ''' <summary>
    ''' RunCheck decides whether the request may continue, UserID supplies the signer, and
    ''' IsAdministrator gates both the unsign button and the unsign action on post-back.
    ''' </summary>
    Dim oSecurityCheck As New SecurityCheck                                   ' Declares object presence of 'SecurityCheck' Class
    Dim oSystemTools As New SystemTools                                       ' Declares object presence of 'SystemTools' Class
    Dim oDateFormat As New DateFormat                                         ' Declares object presence of 'DateFormat' Class
    Dim hshSystemLabels As New Hashtable                                      ' Declares object presence of 'Hashtable' Class

    ''' <summary>
    ''' These detail objects are loaded by GetHazardDetails or GetIncidentDetails, then read for
    ''' RiskID or ConsequenceID, status and contacts, and they are passed whole to the mail text
    ''' parser.
    ''' </summary>
    Dim oHazardDetails As New HazardDetails                                  ' Declares object presence of 'HazardDetails' Class
    Dim oIncidentDetails As New IncidentDetails                              ' Declares object presence of 'IncidentDetails' Class

    'Labels and Textboxes ... Base name: txt
    Protected WithEvents ltPageTitle As System.Web.UI.WebControls.Literal

    'Hidden Form Fields ... Base name: hdn
    Protected WithEvents hdnRecordID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set_Form writes the record ID and type into these fields so the post-back can recover which
    ''' record is being signed without the query string.
    ''' </summary>
    Protected WithEvents hdnRecordTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Only EnableContactSlot fills this, so it is empty, and the post-back records nothing, unless
    ''' a slot was opened for the current user.
    ''' </summary>
    Protected WithEvents hdnContactSlotID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Reset to "0" on every first load; a value of 1 on post-back asks for an unsign, which is
    ''' honoured only when the user is also an administrator at that time.
    ''' </summary>
    Protected WithEvents hdnUnsign As System.Web.UI.HtmlControls.HtmlInputHidden

    'Submit Buttons ... Base name: btn
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' Hidden on first load for anyone who is not an administrator.
    ''' </summary>
    Protected WithEvents btnUnsign As System.Web.UI.HtmlControls.HtmlInputButton

    ''' <summary>
    ''' Each slot has a contact name, sign-off date and comment box with the slot number as suffix;
    ''' Set_Form fills them read-only and EnableContactSlot reopens only the comment box of the
    ''' active slot.
    ''' </summary>
    Protected WithEvents txtContact1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments1 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments2 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments3 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments4 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate5 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments5 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact6 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate6 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments6 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact7 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate7 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments7 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact8 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate8 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments8 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact9 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate9 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments9 As System.Web.UI.WebControls.TextBox

    Protected WithEvents txtContact10 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDate10 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtComments10 As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' SetSignOffButtons makes a slot's button visible when that slot requires sign-off,
    ''' SetFormSignOff disables it, and EnableContactSlot re-enables the one active slot and wires
    ''' it to submit.
    ''' </summary>
    Protected WithEvents btnSig1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig2 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig3 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig4 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig5 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig6 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig7 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig8 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig9 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnSig10 As System.Web.UI.HtmlControls.HtmlInputButton

    'Contact Slot Labels ... Base name: lbl
    Protected WithEvents lblContactSlot1 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Set_Form fills these captions from a hashtable keyed by the strings "1" to "10"; a missing
    ''' key leaves the caption empty.
    ''' </summary>
    Protected WithEvents lblContactSlot2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot7 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot8 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot9 As System.Web.UI.WebControls.Label
    Protected WithEvents lblContactSlot10 As System.Web.UI.WebControls.Label

    Protected WithEvents lblSysMessage As System.Web.UI.WebControls.Label ' Defines the label to show system messages to the user

    ''' <summary>
    ''' First requests compute which slot, if any, the user may sign and render the form; post-backs
    ''' act on the hidden fields and then close the window, so a post-back never re-renders the
    ''' form.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim intRecordID As Integer ' Holds the ID number ... could be 'ObservationID', etc.
        Dim intRecordTypeID As Integer
        Dim intLoggedBy As Integer
        Dim intContactID As Integer
        Dim intContactSlotID As Integer
        Dim intNumContacts As Integer
        ' On the first request this is the row index of the requirements loop; on post-back it
        ' holds the slot number of the requirement row being examined.
        Dim intContactNumber As Integer
        ' Starts at the highest slot so that any unsigned required slot at or below it lowers it;
        ' the end value is the lowest required slot whose CurrentSignOff is false. If no row
        ' qualifies it stays 10 while blnCurrentContact stays False, so no slot is opened.
        Dim intCurrentSignOffContact As Integer = 10
        Dim blnSignOff As Boolean
        Dim blnCurrentSignOff As Boolean
        ' Tracks whether the contact of the slot now held in intCurrentSignOffContact is the
        ' logged-in user; each lower slot that qualifies overwrites it, so only the final lowest
        ' slot's contact counts.
        Dim blnCurrentContact As Boolean = False
        ' Result codes used below: 0 lets the form show normally, -1 means the record failed to
        ' load, -2 means the prerequisite is missing, and -4 means the user is not a required
        ' contact. Any non-zero value masks the comments and locks every slot.
        Dim intResult As Integer = 0
        Dim objContact As HazardDetails.HazardContactDetails
        Dim objIncidentContact As IncidentDetails.IncidentContactDetails

        hshSystemLabels = Application("OHS_LABELS") ' Retrieves OHS application labels

        ' %%% DATABASE OPERATION %%%
        oSystemTools.ConnectionString = strConnect

        ' %%% DATABASE OPERATION %%%
        oHazardDetails.ConnectionString = strConnect
        oIncidentDetails.ConnectionString = strConnect

        ' Server.Transfer ends processing of this request, so code below runs only for users that
        ' pass the check, with intLoggedBy holding their ID.
        If oSecurityCheck.RunCheck Then
            intLoggedBy = oSecurityCheck.UserID
        Else
            Server.Transfer("denied.aspx")
        End If

        ' Must be set before Set_Form, whose display dates are formatted through this object.
        oDateFormat.Region = intRegionID

        If Not (Page.IsPostBack) Then

            ' A missing or non-numeric value becomes 0; a record type of 0 matches no case below,
            ' so the page then shows an empty form with intResult still 0.
            If IsNumeric(Request.QueryString("recordid")) Then
                intRecordID = Request.QueryString("recordid") ' Holds the ID number ... could be 'ObservationID', etc.
            Else
                intRecordID = 0
            End If

            If IsNumeric(Request.QueryString("recordtypeid")) Then
                intRecordTypeID = Request.QueryString("recordtypeid")
            Else
                intRecordTypeID = 0
            End If

            ' Hiding the button is only the visible half; the post-back checks IsAdministrator
            ' again before it honours an unsign request.
            If oSecurityCheck.IsAdministrator = False Then
                btnUnsign.Visible = False
            End If

            hdnUnsign.Value = "0"


            ' Both record types follow the same steps: load the record, check its prerequisite,
            ' then scan the sign-off requirements to find the active slot and to decide whether
            ' the user may see the form.
            Select Case intRecordTypeID
                Case RecordTypeEnum.hazard

                    ' %%% DATABASE OPERATION %%%
                    oHazardDetails.HazardID = intRecordID
                    ' A failed load gives -1, and the requirements are not read.
                    If oHazardDetails.GetHazardDetails = False Then
                        intResult = -1
                    Else
                        If oHazardDetails.RiskID = 0 Then ' A risk assessment has not been performed on this hazard
                            intResult = -2
                            ' The message stays visible while the form below is shown masked and
                            ' locked, because -2 is non-zero.
                            lblSysMessage.Text = "Note: Sign Off cannot start until as Risk Assessment has been performed."
                        End If
                    End If
                    If intResult = 0 Then

                        ' Assume the user has no part in the sign-off until a required row names
                        ' them as its contact.
                        intResult = -4

                        Dim rstSignOff As New DataSet

                        ' %%% DATABASE OPERATION %%%
                        rstSignOff = oSystemTools.GetHazardContactSignOffRequirements(oHazardDetails.RiskID, oHazardDetails.HazardID)

                        For intContactNumber = 0 To rstSignOff.Tables(0).Rows.Count - 1

                            ' Rows without a slot number are skipped entirely, including button
                            ' visibility, since no control could be named from them.
                            If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactSlotID"))) Then

                                intContactSlotID = rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactSlotID")

                                ' A null SignOff counts as not required, a null ContactID as
                                ' contact 0, and a null CurrentSignOff as not yet signed.
                                If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("SignOff"))) Then
                                    blnSignOff = rstSignOff.Tables(0).Rows(intContactNumber).Item("SignOff")
                                Else
                                    blnSignOff = False
                                End If

                                If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactID"))) Then
                                    intContactID = rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactID")
                                Else
                                    intContactID = 0
                                End If

                                If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("CurrentSignOff"))) Then
                                    blnCurrentSignOff = rstSignOff.Tables(0).Rows(intContactNumber).Item("CurrentSignOff")
                                Else
                                    blnCurrentSignOff = False
                                End If

                                ' Runs for every row with a slot, so buttons of slots that do not
                                ' require sign-off are hidden; slots absent from the result keep
                                ' the visibility set in the markup.
                                SetSignOffButtons(intContactSlotID, blnSignOff)

                                If blnSignOff = True Then
                                    ' Example: required rows are slot 2 (CurrentSignOff true),
                                    ' slot 4 (false, contact 7) and slot 6 (false, contact 9), and
                                    ' user 7 is logged in. Slot 2 is skipped as already signed,
                                    ' slot 4 takes the value 4 with blnCurrentContact True, and
                                    ' slot 6 fails 6 <= 4, so slot 4 is opened.
                                    If intContactSlotID <= intCurrentSignOffContact And blnCurrentSignOff = False Then
                                        intCurrentSignOffContact = intContactSlotID
                                        If intLoggedBy = intContactID Then
                                            blnCurrentContact = True
                                        Else
                                            blnCurrentContact = False
                                        End If
                                    End If
                                    ' Being the contact on any required slot, signed or not and
                                    ' current or not, is enough to show the form unmasked; only
                                    ' the active slot is made editable.
                                    If intLoggedBy = intContactID Then
                                        intResult = 0
                                    End If
                                End If

                            End If

                        Next

                        ' Drops the reference to the DataSet once the scan is over.
                        rstSignOff = Nothing

                    End If

                ' Same scan as for hazards, with the incident consequence taking the place of the
                ' risk assessment as the prerequisite and as the key for the requirements query.
                Case RecordTypeEnum.incident

                    ' %%% DATABASE OPERATION %%%
                    oIncidentDetails.IncidentID = intRecordID
                    If oIncidentDetails.GetIncidentDetails = False Then
                        intResult = -1
                    Else
                        If oIncidentDetails.ConsequenceID = 0 Then ' An incident consequence has not been assigned to this incident
                            intResult = -2
                            lblSysMessage.Text = "Note: Sign Off cannot start until the Incident Consequence has been assigned."
                        End If
                    End If
                    If intResult = 0 Then

                        ' As for hazards, the user must match a required contact to clear this.
                        intResult = -4

                        Dim rstSignOff As New DataSet

                        ' %%% DATABASE OPERATION %%%
                        rstSignOff = oSystemTools.GetIncidentContactSignOffRequirements(oIncidentDetails.ConsequenceID, oIncidentDetails.IncidentID)

                        For intContactNumber = 0 To rstSignOff.Tables(0).Rows.Count - 1

                            If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactSlotID"))) Then

                                intContactSlotID = rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactSlotID")

                                If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("SignOff"))) Then
                                    blnSignOff = rstSignOff.Tables(0).Rows(intContactNumber).Item("SignOff")
                                Else
                                    blnSignOff = False
                                End If

                                If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactID"))) Then
                                    intContactID = rstSignOff.Tables(0).Rows(intContactNumber).Item("ContactID")
                                Else
                                    intContactID = 0
                                End If

                                If Not (IsDBNull(rstSignOff.Tables(0).Rows(intContactNumber).Item("CurrentSignOff"))) Then
                                    blnCurrentSignOff = rstSignOff.Tables(0).Rows(intContactNumber).Item("CurrentSignOff")
                                Else
                                    blnCurrentSignOff = False
                                End If

                                SetSignOffButtons(intContactSlotID, blnSignOff)

                                If blnSignOff = True Then
                                    If intContactSlotID <= intCurrentSignOffContact And blnCurrentSignOff = False Then
                                        intCurrentSignOffContact = intContactSlotID
                                        If intLoggedBy = intContactID Then
                                            blnCurrentContact = True
                                        Else
                                            blnCurrentContact = False
                                        End If
                                    End If
                                    If intLoggedBy = intContactID Then
                                        intResult = 0
                                    End If
                                End If

                            End If

                        Next

                        rstSignOff = Nothing

                    End If
            End Select

            Select Case intRecordTypeID
                Case RecordTypeEnum.hazard
                    ' The title shows the record number taken from the query string.
                    ltPageTitle.Text = "Hazard Sign Off [ Hazard No. " + intRecordID.ToString + " ]"
                Case RecordTypeEnum.incident
                    ltPageTitle.Text = "Incident Sign Off [ Incident No. " + intRecordID.ToString + " ]"
            End Select

            ' Runs on every first load with the record and the current user, whatever intResult
            ' turned out to be.
            Select Case intRecordTypeID
                Case RecordTypeEnum.hazard
                    oSystemTools.Lock_Unlock_Hazard(intRecordID, intLoggedBy)
                Case RecordTypeEnum.incident
                    oSystemTools.Lock_Unlock_Incident(intRecordID, intLoggedBy)
            End Select

            ' Set_Form locks every slot that has a contact row, so EnableContactSlot and the
            ' masking below must come after it: one reopens a slot, the other overwrites the
            ' comments it filled.
            Set_Form(intRecordID, intRecordTypeID)

            If intResult = 0 Then
                ' Only the user whose slot is the lowest unsigned required one gets an editable
                ' comment box and an active button; other required contacts see the form
                ' read-only.
                If intCurrentSignOffContact <> 0 And blnCurrentContact = True Then
                    EnableContactSlot(intCurrentSignOffContact)
                End If
            Else
                ' Replaces the comments Set_Form loaded and locks all thirty boxes and ten
                ' buttons, so a user who is not a required contact, or a record that failed its
                ' checks, shows no sign-off comments.
                txtComments1.Text = "CONFIDENTIAL"
                txtComments2.Text = "CONFIDENTIAL"
                txtComments3.Text = "CONFIDENTIAL"
                txtComments4.Text = "CONFIDENTIAL"
                txtComments5.Text = "CONFIDENTIAL"
                txtComments6.Text = "CONFIDENTIAL"
                txtComments7.Text = "CONFIDENTIAL"
                txtComments8.Text = "CONFIDENTIAL"
                txtComments9.Text = "CONFIDENTIAL"
                txtComments10.Text = "CONFIDENTIAL"

                btnSig1.Disabled = True
                btnSig2.Disabled = True
                btnSig3.Disabled = True
                btnSig4.Disabled = True
                btnSig5.Disabled = True
                btnSig6.Disabled = True
                btnSig7.Disabled = True
                btnSig8.Disabled = True
                btnSig9.Disabled = True
                btnSig10.Disabled = True

                txtContact1.ReadOnly = True
                txtContact2.ReadOnly = True
                txtContact3.ReadOnly = True
                txtContact4.ReadOnly = True
                txtContact5.ReadOnly = True
                txtContact6.ReadOnly = True
                txtContact7.ReadOnly = True
                txtContact8.ReadOnly = True
                txtContact9.ReadOnly = True
                txtContact10.ReadOnly = True

                txtDate1.ReadOnly = True
                txtDate2.ReadOnly = True
                txtDate3.ReadOnly = True
                txtDate4.ReadOnly = True
                txtDate5.ReadOnly = True
                txtDate6.ReadOnly = True
                txtDate7.ReadOnly = True
                txtDate8.ReadOnly = True
                txtDate9.ReadOnly = True
                txtDate10.ReadOnly = True

                txtComments1.ReadOnly = True
                txtComments2.ReadOnly = True
                txtComments3.ReadOnly = True
                txtComments4.ReadOnly = True
                txtComments5.ReadOnly = True
                txtComments6.ReadOnly = True
                txtComments7.ReadOnly = True
                txtComments8.ReadOnly = True
                txtComments9.ReadOnly = True
                txtComments10.ReadOnly = True
            End If

        Else

            ' On post-back the same page instance serves either an unsign or a sign-off, and both
            ' end by closing the browser window.
            Dim blnSendMail As Boolean = False
            Dim blnUnsign As Boolean
            Dim intCounter As Integer
            Dim objMail As New MailUtil
            Dim objRecordTypeDetails As New RecordTypeDetails
            ' strFrom carries the audit subject text rather than a sender address; the sender
            ' passed to the audit log is the record type's PrimaryAddress.
            Dim strSubject, strMailTo, strFrom, strMessage, strMessageHeading As String
            Dim Result, SignOffResult As Integer

            ' These hidden fields were set by Set_Form on the first request; a non-numeric value
            ' falls back to 0, which stops the sign-off path below.
            If IsNumeric(hdnRecordID.Value) Then
                intRecordID = hdnRecordID.Value ' Holds the ID number ... could be 'HazardID', etc.
            Else
                intRecordID = 0
            End If

            If IsNumeric(hdnRecordTypeID.Value) Then
                intRecordTypeID = hdnRecordTypeID.Value
            Else
                intRecordTypeID = 0
            End If

            blnUnsign = False

            ' The flag counts only when it equals 1 and the current user is an administrator; any
            ' other value or user falls through to the normal sign-off path.
            If IsNumeric(hdnUnsign.Value) Then
                If CDbl(hdnUnsign.Value) = 1 Then
                    If oSecurityCheck.IsAdministrator = True Then
                        blnUnsign = True
                    End If
                End If

            End If

            If blnUnsign = True Then

                ' The unsign path records no sign-off and sends no notice; the window is closed
                ' afterwards like any other post-back.
                UnsignRecord(intRecordID, intRecordTypeID, intLoggedBy)

            Else

                objRecordTypeDetails.ConnectionString = strConnect

                ' Empty unless EnableContactSlot opened a slot on the first request, so a user
                ' with no active slot posts 0 and nothing is written.
                If IsNumeric(hdnContactSlotID.Value) Then
                    intContactSlotID = hdnContactSlotID.Value
                Else
                    intContactSlotID = 0
                End If

                ' All three IDs must be non-zero before any sign-off is recorded.
                If (intContactSlotID <> 0) And (intRecordID <> 0) And (intRecordTypeID <> 0) Then

                    Select Case intRecordTypeID
                        Case RecordTypeEnum.hazard
                            ' The hazard record type's details supply the sign-off and closed
                            ' subject and message templates and the PrimaryAddress used below.
                            objRecordTypeDetails.RecordTypeID = 1
                            objRecordTypeDetails.GetRecordTypeDetails()

                            ' %%% DATABASE OPERATION %%%
                            oHazardDetails.HazardID = intRecordID
                            ' The hazard is reloaded here because the page instance is new on
                            ' post-back; RiskID, Status and HazardContacts all come from this
                            ' load.
                            If oHazardDetails.GetHazardDetails = True Then

                                Dim txtComments As New TextBox
                                ' The comment typed into the active slot's box is posted back and
                                ' stored as the sign-off comment; a slot number with no matching
                                ' box leaves FindControl returning Nothing.
                                txtComments = FindControl("txtComments" & intContactSlotID.ToString)
                                strMessageHeading = txtComments.Text

                                ' %%% DATABASE OPERATION %%%
                                oHazardDetails.SetSignOffDetails(intContactSlotID, intLoggedBy, strMessageHeading)

                                Dim rstSignOff As New DataSet

                                ' %%% DATABASE OPERATION %%%
                                rstSignOff = oSystemTools.GetHazardContactSignOffRequirements(oHazardDetails.RiskID, oHazardDetails.HazardID)

                                ' Looks for the next required slot above the one just signed that
                                ' has a contact. Example: slot 3 was signed and the required rows
                                ' are 1, 3, 5 (contact 0) and 7 (contact 12). Slot 5 is picked up
                                ' but does not set the flag, slot 7 sets it and ends the loop, and
                                ' the notice goes to slot 7's contact.
                                For intCounter = 0 To rstSignOff.Tables(0).Rows.Count - 1

                                    If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("ContactSlotID"))) Then

                                        intContactNumber = rstSignOff.Tables(0).Rows(intCounter).Item("ContactSlotID")

                                        If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("SignOff"))) Then
                                            blnSignOff = rstSignOff.Tables(0).Rows(intCounter).Item("SignOff")
                                        Else
                                            blnSignOff = False
                                        End If

                                        If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("ContactID"))) Then
                                            intContactID = rstSignOff.Tables(0).Rows(intCounter).Item("ContactID")
                                        Else
                                            intContactID = 0
                                        End If

                                        If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("CurrentSignOff"))) Then
                                            blnCurrentSignOff = rstSignOff.Tables(0).Rows(intCounter).Item("CurrentSignOff")
                                        Else
                                            blnCurrentSignOff = False
                                        End If

                                        ' objContact is replaced for each qualifying row, so when
                                        ' the loop exits it holds the row that set blnSendMail.
                                        If (blnSignOff = True) And (intContactNumber > intContactSlotID) Then

                                            ' The contact collection is indexed here with the slot
                                            ' number itself.
                                            objContact = oHazardDetails.HazardContacts.Item(intContactNumber)

                                            If intContactID <> 0 Then
                                                blnSendMail = True
                                            End If

                                        End If

                                    End If

                                    If blnSendMail = True Then
                                        Exit For
                                    End If

                                Next

                                If blnSendMail = True Then

                                    ' All four strings must be non-empty. If any is empty, no
                                    ' notice is logged, and the record is not closed either, since
                                    ' closing happens only in the other branch.
                                    If (objContact.Email <> "") And (objRecordTypeDetails.SignOffSubject <> "") And (objRecordTypeDetails.SignOffMessage <> "") And (objRecordTypeDetails.PrimaryAddress <> "") Then

                                        strFrom = "Hazard - Sign Off Notification" '--------------------------------------- Holds AUDIT subject.
                                        strMailTo = objContact.Email
                                        strSubject = objRecordTypeDetails.SignOffSubject
                                        strMessage = objRecordTypeDetails.SignOffMessage

                                        ' Placeholders in the templates are filled from the hazard
                                        ' and from the contact in slot intContactNumber, the slot
                                        ' that is next to sign.
                                        strSubject = objMail.ParseHazardMailText(oHazardDetails, intContactNumber, strSubject, intRegionID)
                                        strMessage = objMail.ParseHazardMailText(oHazardDetails, intContactNumber, strMessage, intRegionID)

                                        Dim objAuditLog As New AuditLog
                                        objAuditLog.ConnectionString = strConnect
                                        ' The notice is stored as an audit log entry holding the
                                        ' sender, the recipient, the parsed subject and body, and
                                        ' the signing user's ID.
                                        Result = objAuditLog.Update_AuditLog(oHazardDetails.HazardID, 1, 0, intSiteID, 117, intLoggedBy, strFrom, objRecordTypeDetails.PrimaryAddress, strMailTo, "", "", _
                                            strSubject, strMessage, "", 0, 0, 1, 1) ' %%% DATABASE OPERATION %%%
                                        objAuditLog = Nothing

                                    End If

                                Else

                                    ' Reached when no required slot above the signed one has a
                                    ' contact, which means the sign-off chain is complete.
                                    ' StatusID 3 is the closed status, and it is written and
                                    ' audited only if the hazard is not already at 3.
                                    If oHazardDetails.StatusID <> 3 Then 'Closed
                                        strSQL = "UPDATE tbl_Hazards SET StatusID = 3 WHERE HazardID = " + oHazardDetails.HazardID.ToString
                                        SignOffResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                                        Dim objAuditLog As New AuditLog
                                        objAuditLog.ConnectionString = strConnect
                                        ' The audit text records the old status name from the
                                        ' loaded hazard, taken before it is overwritten below.
                                        strFrom = "Hazard Status changed from<br><br>" + oHazardDetails.Status + "<br><br>to<br><br>Closed"
                                        Result = objAuditLog.Update_AuditLog(oHazardDetails.HazardID, 1, 0, intSiteID, 88, 1, strFrom, "", "", "", "", _
                                            "", "", "", 0, 0, 1, 1) ' %%% DATABASE OPERATION %%%
                                        objAuditLog = Nothing
                                        ' Keeps the loaded hazard in step with the row just
                                        ' updated, since the closed notifications below are parsed
                                        ' from this object.
                                        oHazardDetails.Status = "Closed"
                                        oHazardDetails.StatusID = 3
                                    End If

                                    ' Marks the hazard itself as signed off; this runs whether or
                                    ' not the status had to change.
                                    strSQL = "UPDATE tbl_Hazards SET SignOff = -1 WHERE HazardID = " + oHazardDetails.HazardID.ToString

                                    SignOffResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                                    ' Every contact flagged for closed notifications gets one
                                    ' logged notice; the loop index is used both as the collection
                                    ' index and as the contact number given to the parser.
                                    For intCounter = 1 To oHazardDetails.HazardContacts.Count
                                        objContact = oHazardDetails.HazardContacts.Item(intCounter)

                                        If (objContact.ClosedNotification) Then

                                            ' A missing email address on a contact, or missing
                                            ' template text, skips that contact without stopping
                                            ' the loop.
                                            If (objContact.Email <> "") And (objRecordTypeDetails.ClosedSubject <> "") And (objRecordTypeDetails.ClosedMessage <> "") And (objRecordTypeDetails.PrimaryAddress <> "") Then

                                                strFrom = "Hazard - Closed Notification" '--------------------------------------- Holds AUDIT subject.
                                                strMailTo = objContact.Email
                                                strSubject = objRecordTypeDetails.ClosedSubject
                                                strMessage = objRecordTypeDetails.ClosedMessage

                                                strSubject = objMail.ParseHazardMailText(oHazardDetails, intCounter, strSubject, intRegionID)
                                                strMessage = objMail.ParseHazardMailText(oHazardDetails, intCounter, strMessage, intRegionID)

                                                Dim objAuditLog As New AuditLog
                                                objAuditLog.ConnectionString = strConnect
                                                Result = objAuditLog.Update_AuditLog(oHazardDetails.HazardID, 1, 0, intSiteID, 116, 1, strFrom, objRecordTypeDetails.PrimaryAddress, strMailTo, "", "", _
                                                    strSubject, strMessage, "", 0, 0, 1, 1) ' %%% DATABASE OPERATION %%%
                                                objAuditLog = Nothing

                                            End If

                                        End If

                                    Next
                                End If

                            End If

                            ' Cleared whether or not the hazard loaded.
                            objContact = Nothing

                        ' Mirrors the hazard branch step for step, using the incident record
                        ' type's templates, the incident tables and the incident consequence.
                        Case RecordTypeEnum.incident
                            objRecordTypeDetails.RecordTypeID = 2
                            objRecordTypeDetails.GetRecordTypeDetails()

                            ' %%% DATABASE OPERATION %%%
                            oIncidentDetails.IncidentID = intRecordID
                            ' The incident is reloaded for ConsequenceID, Status and
                            ' IncidentContacts, which the page instance does not keep from the
                            ' first request.
                            If oIncidentDetails.GetIncidentDetails = True Then

                                Dim txtComments As New TextBox
                                txtComments = FindControl("txtComments" & intContactSlotID.ToString)
                                ' The posted comment from the active slot's box becomes the
                                ' sign-off comment for this incident slot.
                                strMessageHeading = txtComments.Text

                                ' %%% DATABASE OPERATION %%%
                                oIncidentDetails.SetSignOffDetails(intContactSlotID, intLoggedBy, strMessageHeading)

                                Dim rstSignOff As New DataSet

                                ' %%% DATABASE OPERATION %%%
                                rstSignOff = oSystemTools.GetIncidentContactSignOffRequirements(oIncidentDetails.ConsequenceID, oIncidentDetails.IncidentID)

                                ' As for hazards, this stops at the first required slot above the
                                ' signed one that has a non-zero contact; objIncidentContact then
                                ' holds that slot's contact.
                                For intCounter = 0 To rstSignOff.Tables(0).Rows.Count - 1

                                    If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("ContactSlotID"))) Then

                                        intContactNumber = rstSignOff.Tables(0).Rows(intCounter).Item("ContactSlotID")

                                        If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("SignOff"))) Then
                                            blnSignOff = rstSignOff.Tables(0).Rows(intCounter).Item("SignOff")
                                        Else
                                            blnSignOff = False
                                        End If

                                        If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("ContactID"))) Then
                                            intContactID = rstSignOff.Tables(0).Rows(intCounter).Item("ContactID")
                                        Else
                                            intContactID = 0
                                        End If

                                        If Not (IsDBNull(rstSignOff.Tables(0).Rows(intCounter).Item("CurrentSignOff"))) Then
                                            blnCurrentSignOff = rstSignOff.Tables(0).Rows(intCounter).Item("CurrentSignOff")
                                        Else
                                            blnCurrentSignOff = False
                                        End If

                                        If (blnSignOff = True) And (intContactNumber > intContactSlotID) Then

                                            objIncidentContact = oIncidentDetails.IncidentContacts.Item(intContactNumber)

                                            If intContactID <> 0 Then
                                                blnSendMail = True
                                            End If

                                        End If

                                    End If

                                    If blnSendMail = True Then
                                        Exit For
                                    End If

                                Next

                                ' With no such slot the chain is complete and the incident is
                                ' closed below.
                                If blnSendMail = True Then

                                    ' All four strings must be non-empty before the notice is
                                    ' logged; if any is empty, nothing is logged and the incident
                                    ' stays open.
                                    If (objIncidentContact.Email <> "") And (objRecordTypeDetails.SignOffSubject <> "") And (objRecordTypeDetails.SignOffMessage <> "") And (objRecordTypeDetails.PrimaryAddress <> "") Then

                                        strFrom = "Incident - Sign Off Notification" '--------------------------------------- Holds AUDIT subject.
                                        strMailTo = objIncidentContact.Email
                                        strSubject = objRecordTypeDetails.SignOffSubject
                                        strMessage = objRecordTypeDetails.SignOffMessage

                                        strSubject = objMail.ParseIncidentMailText(oIncidentDetails, intContactNumber, strSubject, intRegionID)
                                        strMessage = objMail.ParseIncidentMailText(oIncidentDetails, intContactNumber, strMessage, intRegionID)

                                        Dim objAuditLog As New AuditLog
                                        objAuditLog.ConnectionString = strConnect
                                        Result = objAuditLog.Update_AuditLog(oIncidentDetails.IncidentID, 2, 0, intSiteID, 242, intLoggedBy, strFrom, objRecordTypeDetails.PrimaryAddress, strMailTo, "", "", _
                                            strSubject, strMessage, "", 0, 0, 1, 1) ' %%% DATABASE OPERATION %%%
                                        objAuditLog = Nothing

                                    End If

                                Else

                                    ' The status is changed to 3, the closed status, and the
                                    ' change is audited only when it differs; the in-memory object
                                    ' is updated to match.
                                    If oIncidentDetails.StatusID <> 3 Then 'Closed
                                        strSQL = "UPDATE tbl_Incidents SET StatusID = 3 WHERE IncidentID = " + oIncidentDetails.IncidentID.ToString
                                        SignOffResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                                        Dim objAuditLog As New AuditLog
                                        objAuditLog.ConnectionString = strConnect
                                        strFrom = "Incident Status changed from<br><br>" + oIncidentDetails.Status + "<br><br>to<br><br>Closed"
                                        Result = objAuditLog.Update_AuditLog(oIncidentDetails.IncidentID, 2, 0, intSiteID, 216, 1, strFrom, "", "", "", "", _
                                            "", "", "", 0, 0, 1, 1) ' %%% DATABASE OPERATION %%%
                                        objAuditLog = Nothing
                                        oIncidentDetails.Status = "Closed"
                                        oIncidentDetails.StatusID = 3

                                    End If

                                    ' The incident's own SignOff flag is set whatever its earlier
                                    ' status was.
                                    strSQL = "UPDATE tbl_Incidents SET SignOff = -1 WHERE IncidentID = " + oIncidentDetails.IncidentID.ToString

                                    SignOffResult = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                                    ' Each contact flagged for closed notifications and holding an
                                    ' email address gets a logged closed notice built from the
                                    ' templates.
                                    For intCounter = 1 To oIncidentDetails.IncidentContacts.Count
                                        objIncidentContact = oIncidentDetails.IncidentContacts.Item(intCounter)

                                        If (objIncidentContact.ClosedNotification) Then

                                            If (objIncidentContact.Email <> "") And (objRecordTypeDetails.ClosedSubject <> "") And (objRecordTypeDetails.ClosedMessage <> "") And (objRecordTypeDetails.PrimaryAddress <> "") Then

                                                strFrom = "Incident - Closed Notification" '--------------------------------------- Holds AUDIT subject.
                                                strMailTo = objIncidentContact.Email
                                                strSubject = objRecordTypeDetails.ClosedSubject
                                                strMessage = objRecordTypeDetails.ClosedMessage

                                                strSubject = objMail.ParseIncidentMailText(oIncidentDetails, intCounter, strSubject, intRegionID)
                                                strMessage = objMail.ParseIncidentMailText(oIncidentDetails, intCounter, strMessage, intRegionID)

                                                Dim objAuditLog As New AuditLog
                                                objAuditLog.ConnectionString = strConnect
                                                Result = objAuditLog.Update_AuditLog(oIncidentDetails.IncidentID, 2, 0, intSiteID, 241, 1, strFrom, objRecordTypeDetails.PrimaryAddress, strMailTo, "", "", _
                                                    strSubject, strMessage, "", 0, 0, 1, 1) ' %%% DATABASE OPERATION %%%
                                                objAuditLog = Nothing

                                            End If

                                        End If
                                    Next

                                End If

                            End If

                            objIncidentContact = Nothing

                    End Select

                End If

            End If

            ' The helper objects made for this post-back are released before the window is closed.
            objRecordTypeDetails = Nothing
            objMail = Nothing

            ' NOW CLOSE THE CURRENT WINDOW

            Dim objClientUtils As New ClientUtils

            ' Runs after every post-back, including an unsign and a post-back that recorded
            ' nothing, so the user never sees this page re-rendered.
            objClientUtils.CloseThisWindow(Me)

            objClientUtils = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Reads the record type from its hidden field, falling back to 0, and always returns True.
    ''' </summary>
    Function Get_Form() As Boolean
        ' ****************************************************************************************
        ' Routine:      Get_Form
        ' Description:  This routine reads the form to confirm new information.
        '
        ' Parameters:   -
        ' ****************************************************************************************
        Dim intRecordTypeID As Integer


        If IsNumeric(hdnRecordTypeID.Value) Then
            intRecordTypeID = hdnRecordTypeID.Value
        Else
            intRecordTypeID = 0
        End If

        Get_Form = True

    End Function


    ''' <summary>
    ''' Writes the record ID and type into hidden fields, then for record type 1 (hazards) or 2
    ''' (incidents) loads the slot captions and every contact row with its sign-off details into
    ''' read-only slots. Any other type only sets the hidden fields. The function always returns
    ''' True.
    ''' </summary>
    Function Set_Form(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer) As Boolean
        ' ****************************************************************************************
        ' Routine:      Set_Form
        ' Description:  This routine populates the form with record data, or sets defaults.
        '
        ' Parameters:   -
        ' ****************************************************************************************
        Dim intContactSlotID As Integer
        Dim blnSignOff As Boolean
        Dim blnOpeningForm As Boolean
        Dim strName As String
        Dim strSignOffDate As String
        Dim strComments As String
        Dim hsLabels As New Hashtable

        blnOpeningForm = False

        ' These hidden values are what the post-back reads back, so this must run on every first
        ' load.
        hdnRecordID.Value = intRecordID.ToString
        hdnRecordTypeID.Value = intRecordTypeID.ToString

        Select Case intRecordTypeID
            Case 1
                ' %%% DATABASE OPERATION %%%
                hsLabels = oSystemTools.GetHazardContactLabels()
                ' Captions are looked up by the strings "1" to "10", not by integers.
                lblContactSlot1.Text = hsLabels.Item("1")
                lblContactSlot2.Text = hsLabels.Item("2")
                lblContactSlot3.Text = hsLabels.Item("3")
                lblContactSlot4.Text = hsLabels.Item("4")
                lblContactSlot5.Text = hsLabels.Item("5")
                lblContactSlot6.Text = hsLabels.Item("6")
                lblContactSlot7.Text = hsLabels.Item("7")
                lblContactSlot8.Text = hsLabels.Item("8")
                lblContactSlot9.Text = hsLabels.Item("9")
                lblContactSlot10.Text = hsLabels.Item("10")

                ' The LEFT OUTER JOIN keeps contacts that have no sign-off row yet; their date,
                ' flag and comment come back null and are handled below. The join matches site,
                ' slot and hazard, and rows are ordered by slot.
                strSQL = "SELECT tbl_HazardContacts.HazardID, tbl_HazardContacts.ContactSlotID, tbl_HazardContacts.SiteID, tbl_HazardContacts.RecNum, " + _
                    "tbl_HazardContacts.FirstName, tbl_HazardContacts.Surname, tbl_HazardContacts.Email, " + _
                    "tbl_HazardSignOff.SignOffDate, tbl_HazardSignOff.SignOff, " + _
                    "tbl_HazardSignOff.Comments " + _
                    "FROM tbl_HazardContacts LEFT OUTER JOIN tbl_HazardSignOff " + _
                    "ON tbl_HazardContacts.SiteID = tbl_HazardSignOff.SiteID " + _
                    "AND tbl_HazardContacts.ContactSlotID = tbl_HazardSignOff.ContactSlotID " + _
                    "AND tbl_HazardContacts.HazardID = tbl_HazardSignOff.HazardID " + _
                    "WHERE (tbl_HazardContacts.HazardID = " + intRecordID.ToString + ") " + _
                    "ORDER BY tbl_HazardContacts.ContactSlotID" ' %%% DATABASE OPERATION %%%

                ' The reader is read forward once and closed after the loop, which releases the
                ' connection that SqlHelper opened from the connection string.
                Dim objReader As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

                While objReader.Read()
                    ' Rows without a slot number are skipped, since no control could be named from
                    ' them.
                    If Not (IsDBNull(objReader("ContactSlotID"))) Then

                        intContactSlotID = objReader("ContactSlotID")
                        ' Concatenating onto "" turns null columns into empty text, so a contact
                        ' with no first name and surname Smith shows as " Smith".
                        strName = "" & objReader("FirstName") & " " & objReader("Surname")
                        strComments = "" & objReader("Comments")

                        If Not (IsDBNull(objReader("SignOffDate"))) Then
                            ' Dates are formatted for the region set in Page_Load; a null date
                            ' leaves the box empty.
                            strSignOffDate = oDateFormat.DisplayFormat(objReader("SignOffDate"))
                        Else
                            strSignOffDate = ""
                        End If

                        If Not (IsDBNull(objReader("SignOff"))) Then
                            blnSignOff = objReader("SignOff")
                        Else
                            blnSignOff = False
                        End If

                        ' Every slot with a contact row ends up locked here, signed or not;
                        ' Page_Load reopens at most one afterwards.
                        SetFormSignOff(intContactSlotID, strName, strSignOffDate, blnSignOff, strComments)

                    End If

                End While
                objReader.Close()
                objReader = Nothing

            Case 2
                ' Incident captions come from their own label set, again keyed by the strings "1"
                ' to "10".
                hsLabels = oSystemTools.GetIncidentContactLabels()
                lblContactSlot1.Text = hsLabels.Item("1")
                lblContactSlot2.Text = hsLabels.Item("2")
                lblContactSlot3.Text = hsLabels.Item("3")
                lblContactSlot4.Text = hsLabels.Item("4")
                lblContactSlot5.Text = hsLabels.Item("5")
                lblContactSlot6.Text = hsLabels.Item("6")
                lblContactSlot7.Text = hsLabels.Item("7")
                lblContactSlot8.Text = hsLabels.Item("8")
                lblContactSlot9.Text = hsLabels.Item("9")
                lblContactSlot10.Text = hsLabels.Item("10")

                ' Same query shape as for hazards, joining incident contacts to their sign-off
                ' rows on site, slot and incident.
                strSQL = "SELECT tbl_IncidentContacts.IncidentID, tbl_IncidentContacts.ContactSlotID, tbl_IncidentContacts.SiteID, tbl_IncidentContacts.RecNum, " + _
                    "tbl_IncidentContacts.FirstName, tbl_IncidentContacts.Surname, tbl_IncidentContacts.Email, " + _
                    "tbl_IncidentSignOff.SignOffDate, tbl_IncidentSignOff.SignOff, " + _
                    "tbl_IncidentSignOff.Comments " + _
                    "FROM tbl_IncidentContacts LEFT OUTER JOIN tbl_IncidentSignOff " + _
                    "ON tbl_IncidentContacts.SiteID = tbl_IncidentSignOff.SiteID " + _
                    "AND tbl_IncidentContacts.ContactSlotID = tbl_IncidentSignOff.ContactSlotID " + _
                    "AND tbl_IncidentContacts.IncidentID = tbl_IncidentSignOff.IncidentID " + _
                    "WHERE (tbl_IncidentContacts.IncidentID = " + intRecordID.ToString + ") " + _
                    "ORDER BY tbl_IncidentContacts.ContactSlotID" ' %%% DATABASE OPERATION %%%

                ' Read and closed the same way as the hazard reader.
                Dim objReader As SqlDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)

                While objReader.Read()
                    If Not (IsDBNull(objReader("ContactSlotID"))) Then

                        intContactSlotID = objReader("ContactSlotID")
                        strName = "" & objReader("FirstName") & " " & objReader("Surname")
                        strComments = "" & objReader("Comments")

                        If Not (IsDBNull(objReader("SignOffDate"))) Then
                            strSignOffDate = oDateFormat.DisplayFormat(objReader("SignOffDate"))
                        Else
                            strSignOffDate = ""
                        End If

                        If Not (IsDBNull(objReader("SignOff"))) Then
                            blnSignOff = objReader("SignOff")
                        Else
                            blnSignOff = False
                        End If

                        ' Fills and locks this incident slot the same way as a hazard slot.
                        SetFormSignOff(intContactSlotID, strName, strSignOffDate, blnSignOff, strComments)

                    End If

                End While
                objReader.Close()
                objReader = Nothing

        End Select

        ' Returns True whatever was loaded, including for a record type that matched no case.
        Set_Form = True

    End Function

    ''' <summary>
    ''' Finds the slot's contact, date and comment boxes and its sign-off button by name suffix,
    ''' fills the boxes with the given text and makes them read-only, and disables the button.
    ''' </summary>
    Function SetFormSignOff(ByVal intContactSlotID As Integer, ByVal strName As String, ByVal strSignOffDate As String, ByVal blnSignedOff As Boolean, ByVal strComments As String)

        Dim txtBox As New TextBox
        Dim btnSignOffButton As New HtmlInputButton

        ' The TextBox made above is replaced at once by the control that FindControl returns.
        txtBox = FindControl("txtContact" + intContactSlotID.ToString)
        txtBox.Text = strName
        txtBox.ReadOnly = True

        txtBox = FindControl("txtDate" + intContactSlotID.ToString)
        txtBox.Text = strSignOffDate
        txtBox.ReadOnly = True

        txtBox = FindControl("txtComments" + intContactSlotID.ToString)
        txtBox.Text = strComments
        txtBox.ReadOnly = True

        btnSignOffButton = FindControl("btnSig" + intContactSlotID.ToString)
        btnSignOffButton.Disabled = True

    End Function

    ''' <summary>
    ''' The Boolean passed in becomes an Integer (True as -1, False as 0) and turns back into a
    ''' Boolean on assignment, so the button shows exactly when the slot requires sign-off.
    ''' </summary>
    Function SetSignOffButtons(ByVal intContactSlotID As Integer, ByVal blnSignOff As Integer)

        Dim btnSignOffButton As New HtmlInputButton

        btnSignOffButton = FindControl("btnSig" + intContactSlotID.ToString)
        btnSignOffButton.Visible = blnSignOff

    End Function

    ''' <summary>
    ''' Reopens only the comment box and the button of the given slot, wires the button to the
    ''' client function cmdSubmit, and stores the slot number for the post-back. The hidden field
    ''' holds one value, so only one slot can be active per page.
    ''' </summary>
    Function EnableContactSlot(ByVal intContactSlotID As Integer)

        Dim txtBox As New TextBox
        Dim btnSignOffButton As New HtmlInputButton

        txtBox = FindControl("txtComments" + intContactSlotID.ToString)
        txtBox.ReadOnly = False

        btnSignOffButton = FindControl("btnSig" + intContactSlotID.ToString)
        btnSignOffButton.Disabled = False
        ' Clicking the button calls cmdSubmit in the browser, which leads to the post-back that
        ' records this slot.
        btnSignOffButton.Attributes.Add("onclick", "cmdSubmit();")

        ' The post-back signs exactly this slot, whichever button was clicked.
        hdnContactSlotID.Value = intContactSlotID.ToString

    End Function

    ''' <summary>
    ''' Clears the sign-off on the record and on all its slot sign-off rows, then writes an audit
    ''' entry naming the user. It returns True when the slot rows update touched at least one row.
    ''' </summary>
    Function UnsignRecord(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intLoggedByID As Integer) As Boolean
        ' ****************************************************************************************
        ' Routine:      UnsignRecord
        ' Description:  This routine unsigns a record
        ' Created:      06 October 2006
        '
        ' Parameters:   intRecordID - RecordID 
        '               intRecordTypeID - RecordTypeID 
        '               intLoggedByID - ContactID 
        ' ****************************************************************************************
        Dim intResult As Integer
        Dim intAffected As Integer
        Dim objAuditLog As New AuditLog
        Dim strSQL, strMessage As String
        Dim intEventID As Integer
        ' Stays False unless the last update reports affected rows.
        Dim blnComplete As Boolean = False

        objAuditLog.ConnectionString = strConnect

        Select Case intRecordTypeID
            Case 1
                ' The record's own flag is cleared first, then every slot sign-off row for it, so
                ' all slots show as not signed.
                strSQL = "UPDATE tbl_Hazards SET SignOff = 0 WHERE HazardID = " + intRecordID.ToString
                intAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                strSQL = "UPDATE tbl_HazardSignOff SET SignOff = 0 WHERE HazardID = " + intRecordID.ToString
                intAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                strMessage = "Unsign Hazard"
                intEventID = 119


            ' Same two updates against the incident tables.
            Case 2
                strSQL = "UPDATE tbl_Incidents SET SignOff = 0 WHERE IncidentID = " + intRecordID.ToString
                intAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                strSQL = "UPDATE tbl_IncidentSignOff SET SignOff = 0 WHERE IncidentID = " + intRecordID.ToString
                intAffected = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL) ' %%% DATABASE OPERATION %%%

                strMessage = "Unsign Incident"
                intEventID = 247

        End Select

        ' The audit entry is written whatever the updates affected. For a record type other than 1
        ' or 2, no update runs, and the entry is written with event 0 and no message.
        intResult = objAuditLog.Update_AuditLog(intRecordID, intRecordTypeID, 0, intSiteID, intEventID, intLoggedByID, strMessage, "", "", "", "", "", "", _
            "", 0, 0, 1, 1)

        ' intAffected holds only the count from the second update. A hazard with no sign-off rows
        ' therefore returns False even though its own flag was cleared.
        If intAffected > 0 Then
            blnComplete = True
        End If

        Return blnComplete

    End Function

End Class
