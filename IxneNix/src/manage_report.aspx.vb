' Shows and saves one report's editable details in a form. On the first request it loads the
' report named by the reportid query value, fills the boxes and the access-type list, and stores
' the id in a hidden field. On the postback, an administrator's form values are written back
' through the same ReportDetails object, and the window is then closed. The hidden id is the only
' report state carried between the two requests.
Imports System.Configuration
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class manage_report
	Inherits System.Web.UI.Page

	Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
	Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents txtReportName As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtLastUpdated As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtDateEntered As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
	Protected WithEvents cboxStatus As System.Web.UI.HtmlControls.HtmlInputCheckBox
	Protected WithEvents lstType As System.Web.UI.HtmlControls.HtmlSelect
	Protected WithEvents txtReport As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtReportID As System.Web.UI.HtmlControls.HtmlInputHidden

	Dim strSQL As String
	Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
	''' <summary>
	''' CType throws if the SiteID or Region setting is present but not numeric.
	''' </summary>
	Dim intSiteID As Int32 = CType(ConfigurationSettings.AppSettings("SiteID"), Int32)
	Dim intRegionID As Int32 = CType(ConfigurationSettings.AppSettings("Region"), Int32)
	Dim oReportDetails As New ReportDetails
	Dim oDateFormat As New DateFormat
	Dim oSecurityCheck As New SecurityCheck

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

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Saving stays disabled unless the user passes the security check and is an administrator.
		btnOK.Disabled = True
		If (oSecurityCheck.RunCheck = True AndAlso oSecurityCheck.IsAdministrator = True) Then
			btnOK.Disabled = False
		End If

		Dim intReportID As Integer = 0
		LiteralTitle.Text = "Manage Report"
		oDateFormat.Region = intRegionID

		If (Not Page.IsPostBack) Then
			' A missing or non-numeric id, or a failed load, leaves the id at 0 and the form
			' filled from an unloaded ReportDetails.
			If (IsNumeric(Request.QueryString("reportid"))) Then
				intReportID = CType(Request.QueryString("reportid"), Int32)
				oReportDetails.ID = intReportID
				If (oReportDetails.GetReportDetails() = False) Then
					intReportID = 0
				End If
			End If
			txtReportName.Text = oReportDetails.Name
			txtDescription.Text = oReportDetails.Description
			txtReport.Text = oReportDetails.Report
			' A date shown as 01/01/0001 is treated as unset, so today's date is displayed
			' instead.
			If (oDateFormat.DisplayShortFormat(oReportDetails.DateEntered) <> "01/01/0001") Then
				txtDateEntered.Text = oDateFormat.DisplayShortFormat(oReportDetails.DateEntered)
			Else
				txtDateEntered.Text = oDateFormat.DisplayShortFormat(Now)
			End If
			If (oDateFormat.DisplayShortFormat(oReportDetails.LastUpdated) <> "01/01/0001") Then
				txtLastUpdated.Text = oDateFormat.DisplayShortFormat(oReportDetails.LastUpdated)
			Else
				txtLastUpdated.Text = oDateFormat.DisplayShortFormat(Now)
			End If
			' The date boxes are disabled, so the postback never writes them back.
			txtDateEntered.Enabled = False
			txtLastUpdated.Enabled = False
			cboxStatus.Checked = oReportDetails.Status
			Set_Security(oReportDetails.Security)
			' The postback branch reads this hidden value back as the report id.
			txtReportID.Value = intReportID.ToString
			Page.DataBind()
		Else
			' The rights check is repeated here because the disabled button only affects the
			' rendered page.
			If (oSecurityCheck.RunCheck = True AndAlso oSecurityCheck.IsAdministrator = True) Then
				oReportDetails.ID = CType(txtReportID.Value, Int32)
				oReportDetails.Name = txtReportName.Text
				oReportDetails.Description = txtDescription.Text
				oReportDetails.Report = txtReport.Text
				' If the "{ Select Below }" entry is chosen, the security value saved is 0.
				oReportDetails.Security = CType(lstType.Value, Int32)
				oReportDetails.Status = cboxStatus.Checked
				oReportDetails.SetReportDetails()
			End If
			' The window closes whether or not anything was saved.
			Dim oClientUtils As New ClientUtils
			oClientUtils.CloseThisWindow(Me)
		End If
	End Sub

	Public Function Set_Security(ByVal intListValue As Integer) As Object
		' Items are appended on each call, so this runs only on the first request.
		lstType.Items.Add(New ListItem("{ Select Below }", "0"))
		lstType.Items.Add(New ListItem("Administrator", "1"))
		lstType.Items.Add(New ListItem("User", "2"))
		lstType.DataBind()
		Dim liValue As Integer
		' For example, Security 2 finds value "2" at index 2 and selects "User". A value of 0 or
		' an unknown value leaves the first item selected.
		If (intListValue <> 0) Then
			liValue = lstType.Items.IndexOf(lstType.Items.FindByValue(intListValue.ToString()))
			If (liValue <> -1) Then
				lstType.SelectedIndex = liValue
			End If
		End If
	End Function
End Class
