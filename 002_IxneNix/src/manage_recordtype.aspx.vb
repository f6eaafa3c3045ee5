Imports System.Data.SqlClient
Imports Microsoft.ApplicationBlocks.Data

Partial Class manage_recordtype
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Control Declarations "


    'NOTE: The following placeholder declarations are required by the Web Form Designer.
    'Do not delete or move it.

    Protected WithEvents cboxNew6_2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblCustLabel1 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Alert rows run from 1 to 5. Each row pairs lstAlertN with txtAlertNColour, and the lblUnit
    ''' labels also run from 1 to 5.
    ''' </summary>
    Protected WithEvents txtAlert1Colour As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Working hours are split into separate hour and minute lists for the start and for the end. A
    ''' time is only complete when both of its lists are read together.
    ''' </summary>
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
    ''' These are plain HTML checkboxes (HtmlInputCheckBox), not the WebControls.CheckBox used by
    ''' the notification grids. The type declared here must match the element in the markup, so
    ''' change both together.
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
    ''' <summary>
    ''' txtNumMins and txtDisplayLabel are HtmlInputText, so their content is in Value, not in Text
    ''' as on the TextBox fields. A number typed here arrives as a string and has to be parsed
    ''' before use.
    ''' </summary>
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
    ''' The closed grid is named cBoxClosed{slot}_{column}. Slot runs from 1 to 10 and column from 1
    ''' to 5, which gives 50 boxes, the same shape as the cboxNew and cboxSignOff grids. This prefix
    ''' has a capital B, unlike the other two grids, so spell it exactly as declared.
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
    ''' <summary>
    ''' cboxNew6_2 is declared at the top of the region, not here between cboxNew5_2 and cboxNew7_2.
    ''' </summary>
    Protected WithEvents cboxNew7_2 As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' lstPriority is a ListBox, unlike the DropDownList controls used for alerts and times. Its
    ''' SelectedValue returns the value of the first selected item only.
    ''' </summary>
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
    ''' <summary>
    ''' cBoxClosed4_4 to cBoxClosed6_4 are declared here, out of order. The rest of column 4 follows
    ''' further down.
    ''' </summary>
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
    ''' Dim at class level makes these fields private to the page. ASP.NET creates a new page object
    ''' for every request, so nothing stored in them survives a post back. Anything needed after a
    ''' post back must be loaded again or carried in view state or hidden fields.
    ''' </summary>
    Dim strSQL As String
    Dim strConnect As String
    Dim intAlertUnits As Integer
    Dim intSiteID As Integer
    Dim oSecurityCheck As SecurityCheck
    Dim oRecordTypeDetails As RecordTypeDetails
    Dim oContactSlotSettings As DefaultContactSlotSettings
    Dim oSystemTools As SystemTools
    ''' <summary>
    ''' Hashtable is not generic, so a lookup returns Object and must be cast. A missing key gives
    ''' Nothing rather than an exception.
    ''' </summary>
    Dim hshSystemLabels As Hashtable

End Class
