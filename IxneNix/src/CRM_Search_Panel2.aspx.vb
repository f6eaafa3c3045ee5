' Sets up a CRM search panel page from its query string on the first request. An optional contact
' id loads that contact's details, an administrator check can reveal the edit button, and a mode
' value and a rec value decide which add buttons appear. The mode switch runs first and the rec
' switch second, so the rec switch always decides the To, Cc and Bcc buttons, whatever the mode
' chose. Data binding runs on every request, postbacks included, after any contact has been
' loaded.
Imports System.Configuration

Public Class CRM_Search_Panel2 : Inherits System.Web.UI.Page

	Protected WithEvents btnEdit As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd1 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd2 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd3 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd4 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd5 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd6 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd7 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd8 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd9 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd10 As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAddTo As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAddCc As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAddBcc As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAddAsset As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
	Protected WithEvents pnlContact1 As System.Web.UI.WebControls.Panel
	Private strSQL As String
	''' <summary>
	''' Read from the DSN application setting when the page instance is created.
	''' </summary>
	Private strConnect As String = ConfigurationSettings.AppSettings("DSN")

	Dim oSecurityCheck As New SecurityCheck
	''' <summary>
	''' Page_Load fills this through Get_ContactDetails only when a nonzero contactid is given.
	''' Otherwise it is still freshly constructed when DataBind runs.
	''' </summary>
	Public oOHSContacts As New OHSContacts

#Region " Windows Form Designer generated code "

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
		Dim intParamMode As Integer = -1
		Dim intParamContactId As Integer = -1
		Dim intMode As Integer = 0
		Dim intRec As Integer = 0

		' Hidden on every request, postbacks included. Only the first-request administrator check
		' below turns it back on.
		btnEdit.Visible = False

		If Not Page.IsPostBack Then

			' A missing or non-numeric value, or one outside Integer range, leaves 0, which hides
			' every add button.
			If IsNumeric(Request.QueryString("mode")) AndAlso CDbl(Request.QueryString("mode")) >= Integer.MinValue AndAlso CDbl(Request.QueryString("mode")) <= Integer.MaxValue Then intMode = CInt(Request.QueryString("mode"))
			' Uses the same guard as mode. CInt rounds fractions, so rec=1.6 becomes 2 and shows
			' all three recipient buttons.
			If IsNumeric(Request.QueryString("rec")) AndAlso CDbl(Request.QueryString("rec")) >= Integer.MinValue AndAlso CDbl(Request.QueryString("rec")) <= Integer.MaxValue Then intRec = CInt(Request.QueryString("rec"))

			pnlContact1.Visible = False
			' A missing or non-numeric contactid becomes 0, which skips the contact lookup.
			If IsNumeric(Request.QueryString("contactid")) Then
				intParamContactId = CInt(Request.QueryString("contactid"))
			Else
				intParamContactId = 0
			End If

			If intParamContactId <> 0 Then
				oOHSContacts.ID = intParamContactId
				oOHSContacts.Get_ContactDetails()
			End If

			If oSecurityCheck.RunCheck Then
				If oSecurityCheck.IsAdministrator Then
					btnEdit.Visible = True
				End If
			End If

			pnlContact1.Visible = True
			' Modes 1 and 2 hide the same buttons and leave the ten numbered add buttons as the
			' markup sets them. Any To/Cc/Bcc visibility set in this switch is replaced by the rec
			' switch further down.
			Select Case intMode
				Case 1
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
					btnAddAsset.Visible = False
					btnAdd.Visible = False

				Case 2
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
					btnAddAsset.Visible = False
					btnAdd.Visible = False

				' Hides the numbered add buttons, the asset button and the generic add button, and
				' leaves To/Cc/Bcc to the rec switch.
				Case 3
					btnAdd1.Visible = False
					btnAdd2.Visible = False
					btnAdd3.Visible = False
					btnAdd4.Visible = False
					btnAdd5.Visible = False
					btnAdd6.Visible = False
					btnAdd7.Visible = False
					btnAdd8.Visible = False
					btnAdd9.Visible = False
					btnAdd10.Visible = False
					btnAddAsset.Visible = False
					btnAdd.Visible = False

				' Mode 4 leaves the asset button as the only one this switch does not hide.
				Case 4
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
					btnAdd1.Visible = False
					btnAdd2.Visible = False
					btnAdd3.Visible = False
					btnAdd4.Visible = False
					btnAdd5.Visible = False
					btnAdd6.Visible = False
					btnAdd7.Visible = False
					btnAdd8.Visible = False
					btnAdd9.Visible = False
					btnAdd10.Visible = False
					btnAdd.Visible = False

				' Modes 5 through 28 show only the generic add button, and its client onclick
				' carries the mode. For example, mode 7 renders cmdAdd('7', '0').
				Case 5
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
					btnAdd1.Visible = False
					btnAdd2.Visible = False
					btnAdd3.Visible = False
					btnAdd4.Visible = False
					btnAdd5.Visible = False
					btnAdd6.Visible = False
					btnAdd7.Visible = False
					btnAdd8.Visible = False
					btnAdd9.Visible = False
					btnAdd10.Visible = False
					btnAddAsset.Visible = False
					btnAdd.Visible = True
					btnAdd.Attributes.Add("onclick", "cmdAdd('" & intMode.ToString() & "', '0')")

				Case 6, 7, 8, 9, 10
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
					btnAdd1.Visible = False
					btnAdd2.Visible = False
					btnAdd3.Visible = False
					btnAdd4.Visible = False
					btnAdd5.Visible = False
					btnAdd6.Visible = False
					btnAdd7.Visible = False
					btnAdd8.Visible = False
					btnAdd9.Visible = False
					btnAdd10.Visible = False
					btnAddAsset.Visible = False
					btnAdd.Visible = True
					btnAdd.Attributes.Add("onclick", "cmdAdd('" & intMode.ToString() & "', '0')")

				Case 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
					btnAdd1.Visible = False
					btnAdd2.Visible = False
					btnAdd3.Visible = False
					btnAdd4.Visible = False
					btnAdd5.Visible = False
					btnAdd6.Visible = False
					btnAdd7.Visible = False
					btnAdd8.Visible = False
					btnAdd9.Visible = False
					btnAdd10.Visible = False
					btnAddAsset.Visible = False
					btnAdd.Visible = True
					btnAdd.Attributes.Add("onclick", "cmdAdd('" & intMode.ToString() & "', '0')")

				' Mode 0 (the default), negative modes and anything above 28 hide every add
				' button.
				Case Else
					btnAdd1.Visible = False
					btnAdd2.Visible = False
					btnAdd3.Visible = False
					btnAdd4.Visible = False
					btnAdd5.Visible = False
					btnAdd6.Visible = False
					btnAdd7.Visible = False
					btnAdd8.Visible = False
					btnAdd9.Visible = False
					btnAdd10.Visible = False
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
					btnAddAsset.Visible = False
					btnAdd.Visible = False

			End Select

			' Rec 1 shows Cc and Bcc but not To, rec 2 shows all three, and any other value hides
			' all three. So mode 1 with rec 2 still shows To, Cc and Bcc.
			Select Case intRec
				Case 1
					btnAddTo.Visible = False
					btnAddCc.Visible = True
					btnAddBcc.Visible = True
				Case 2
					btnAddTo.Visible = True
					btnAddCc.Visible = True
					btnAddBcc.Visible = True
				Case Else
					btnAddTo.Visible = False
					btnAddCc.Visible = False
					btnAddBcc.Visible = False
			End Select

		End If   ' not Page.IsPostBack 

		' Runs on postbacks too, evaluating the page's binding expressions after the contact
		' lookup above.
		MyBase.DataBind()

	End Sub

End Class
