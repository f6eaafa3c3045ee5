' Renders a printable view of one action record. The user must first pass the security check, and
' the action ID comes from the query string. The page then loads the action and its escalations,
' checks the parent ID with CheckHazard for this user, and prepares the text fields and dates for
' display. Labels come from the application-wide OHS_LABELS hashtable, which the NT auto-logon
' page reloads each time it is hit. Formatted dates are held in private fields and exposed through
' the public string properties, and Page.DataBind runs only after every field is set.
Option Explicit On 

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Configuration
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class printaction
    Inherits System.Web.UI.Page

    ' Declare Variables
    Public oRecordActionDetails As New RecordActionDetails
    Public oDateFormat As New DateFormat
    Public oUtils As New utils1
    ''' <summary>
    ''' These configuration reads run as field initializers, so each request's page instance reads
    ''' them afresh.
    ''' </summary>
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Region is handed to oDateFormat before any date is formatted.
    ''' </summary>
    Dim intRegion As Integer = CInt(ConfigurationSettings.AppSettings("Region"))
    ''' <summary>
    ''' An empty setting hides the logo image instead of leaving a blank image URL.
    ''' </summary>
    Dim strCorporateLogo1 As String = ConfigurationSettings.AppSettings("CorporateLogo1")
    ''' <summary>
    ''' The formatted date strings stay Nothing whenever no record ID is loaded.
    ''' </summary>
    Dim strDateEntered As String
    Dim strLastUpdated As String
    Dim strDateStarted As String
    Dim strDueDate As String
    Dim strDateCompleted As String
    Dim strTrigger1 As String
    Dim strTrigger2 As String
    Dim strTrigger3 As String
    Dim strTrigger4 As String
    Dim strTrigger5 As String
    Dim oSecurityCheck As New SecurityCheck
    ''' <summary>
    ''' This empty table is replaced in Page_Load by the shared copy held in application state.
    ''' </summary>
    Dim hshSystemLabels As New Hashtable()
    Protected WithEvents txtParentID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents imgCorporateLogo1 As System.Web.UI.WebControls.Image
    Protected WithEvents lblLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel15 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel16 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel17 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel18 As System.Web.UI.WebControls.Label
    Protected WithEvents lblCustLabel19 As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim intUserID As Int32
        Dim intRecordID As Int32
        Dim intParentID As Integer = 0

        ' Perform Security Check
        If oSecurityCheck.RunCheck Then
            intUserID = oSecurityCheck.UserID
        Else
            ' Response.Redirect ends the response here, so a denied user never reaches the code
            ' below.
            Call DenyUser()
        End If

        ' System Labels
        hshSystemLabels = Application("OHS_LABELS")

        ' The record ID is read only on the first request; on a postback it stays 0, so no action
        ' details are loaded.
        If Not Page.IsPostBack Then
            ' IsNumeric accepts decimals, and CInt rounds half to even, so "7.5" gives 8 and "6.5"
            ' gives 6.
            If IsNumeric(Request.QueryString("recordactionid")) Then
                intRecordID = CInt(Request.QueryString("recordactionid"))
            End If
        End If

        ' Corporate Logo
        If strCorporateLogo1 <> "" Then
            imgCorporateLogo1.ImageUrl = strCorporateLogo1
        Else
            imgCorporateLogo1.Visible = False
        End If

        ' Get Action Details
        If intRecordID <> Nothing Then
            ' Comparing an Integer with Nothing is a comparison with 0, so a missing, non-numeric
            ' or zero ID skips this whole block.
            oRecordActionDetails.ConnectionString = strConnect
            oRecordActionDetails.RecordActionID = intRecordID
            oRecordActionDetails.GetRecordActionDetails()
            oRecordActionDetails.GetRecordActionEscalations()
            ' The parent ID goes with the user ID to CheckHazard; a result of 0 sends the user to
            ' the denied page.
            intParentID = oRecordActionDetails.ParentID
            ' Perform Security Check
            If oSecurityCheck.CheckHazard(intParentID, intUserID) = 0 Then
                Call DenyUser()
            End If

            ' Convert HTML-type characters to char-code equivalents
            If oUtils.HTMLCheck(oRecordActionDetails.ActionDescription) = -1 Then
            Else
                ' HTMLCheck returning -1 leaves the text untouched; otherwise the text is
                ' converted first and the <br> tags are added afterwards, so the conversion never
                ' touches them. Only carriage returns are replaced, so any line feeds stay in the
                ' text.
                oRecordActionDetails.ActionDescription = oUtils.ConvertToSpecialChars(oRecordActionDetails.ActionDescription)
                oRecordActionDetails.ActionDescription = Replace(oRecordActionDetails.ActionDescription, Chr(13), "<br>")
            End If
            If oUtils.HTMLCheck(oRecordActionDetails.Notes) = -1 Then
            Else
                oRecordActionDetails.Notes = oUtils.ConvertToSpecialChars(oRecordActionDetails.Notes)
                oRecordActionDetails.Notes = Replace(oRecordActionDetails.Notes, Chr(13), "<br>")
            End If
            If oUtils.HTMLCheck(oRecordActionDetails.Resolution) = -1 Then
            Else
                oRecordActionDetails.Resolution = oUtils.ConvertToSpecialChars(oRecordActionDetails.Resolution)
                oRecordActionDetails.Resolution = Replace(oRecordActionDetails.Resolution, Chr(13), "<br>")
            End If

            ' Date Formats
            oDateFormat.Region = intRegion
            ' Every date goes through the same formatter, so the Region must be set before the
            ' first DisplayFormat call.
            strDateEntered = oDateFormat.DisplayFormat(oRecordActionDetails.DateEntered)
            strLastUpdated = oDateFormat.DisplayFormat(oRecordActionDetails.LastUpdated)
            strDateStarted = oDateFormat.DisplayFormat(oRecordActionDetails.DateStarted)
            strDueDate = oDateFormat.DisplayFormat(oRecordActionDetails.DueDate)
            strDateCompleted = oDateFormat.DisplayFormat(oRecordActionDetails.DateCompleted)
            strTrigger1 = oDateFormat.DisplayFormat(oRecordActionDetails.Trigger1)
            strTrigger2 = oDateFormat.DisplayFormat(oRecordActionDetails.Trigger2)
            strTrigger3 = oDateFormat.DisplayFormat(oRecordActionDetails.Trigger3)
            strTrigger4 = oDateFormat.DisplayFormat(oRecordActionDetails.Trigger4)
            strTrigger5 = oDateFormat.DisplayFormat(oRecordActionDetails.Trigger5)
        End If

        ' Literals Title
        LiteralTitle.Text = "Action Details [ " & hshSystemLabels("SysLabel2") & " " & oRecordActionDetails.ParentID.ToString() & " - Action Number " & intRecordID.ToString() & "]"
        ' With no record loaded, the title still renders, showing the unloaded object's ParentID
        ' and action number 0.
        LiteralTitle.DataBind()

        ' Custom Labels
        lblCustLabel2.Text = hshSystemLabels("SysLabel24")
        ' Each label lookup returns Nothing for a key missing from the hashtable, which leaves
        ' that label blank.
        lblCustLabel3.Text = hshSystemLabels("SysLabel25")
        lblCustLabel4.Text = hshSystemLabels("SysLabel26")
        lblCustLabel5.Text = hshSystemLabels("SysLabel27")
        lblCustLabel15.Text = hshSystemLabels("SysLabel15")
        lblCustLabel16.Text = hshSystemLabels("SysLabel16")
        lblCustLabel17.Text = hshSystemLabels("SysLabel17")
        lblCustLabel18.Text = hshSystemLabels("SysLabel18")
        lblCustLabel19.Text = hshSystemLabels("SysLabel19")

        ' DataBind must stay last, because it evaluates the page's binding expressions against the
        ' fields and properties filled above.
        Page.DataBind()
    End Sub

    ''' <summary>
    ''' DenyUser declares no return type and callers ignore its result; it exists only to send the
    ''' user to the denied page.
    ''' </summary>
    Function DenyUser()
        Response.Redirect("denied.aspx")

    End Function

    ''' <summary>
    ''' These properties only expose the formatted strings set in Page_Load; setting one afterwards
    ''' changes what a later bind displays.
    ''' </summary>
    Public Property DateEntered() As String
        Get
            Return strDateEntered
        End Get
        Set(ByVal Value As String)
            strDateEntered = Value
        End Set
    End Property

    Public Property LastUpdated() As String
        Get
            Return strLastUpdated
        End Get
        Set(ByVal Value As String)
            strLastUpdated = Value
        End Set
    End Property

    Public Property DateStarted() As String
        Get
            Return strDateStarted
        End Get
        Set(ByVal Value As String)
            strDateStarted = Value
        End Set
    End Property

    Public Property DueDate() As String
        Get
            Return strDueDate
        End Get
        Set(ByVal Value As String)
            strDueDate = Value
        End Set
    End Property

    Public Property DateCompleted() As String
        Get
            Return strDateCompleted
        End Get
        Set(ByVal Value As String)
            strDateCompleted = Value
        End Set
    End Property

    Public Property Trigger1() As String
        Get
            Return strTrigger1
        End Get
        Set(ByVal Value As String)
            strTrigger1 = Value
        End Set
    End Property

    Public Property Trigger2() As String
        Get
            Return strTrigger2
        End Get
        Set(ByVal Value As String)
            strTrigger2 = Value
        End Set
    End Property

    Public Property Trigger3() As String
        Get
            Return strTrigger3
        End Get
        Set(ByVal Value As String)
            strTrigger3 = Value
        End Set
    End Property

    Public Property Trigger4() As String
        Get
            Return strTrigger4
        End Get
        Set(ByVal Value As String)
            strTrigger4 = Value
        End Set
    End Property

    Public Property Trigger5() As String
        Get
            Return strTrigger5
        End Get
        Set(ByVal Value As String)
            strTrigger5 = Value
        End Set
    End Property
End Class
