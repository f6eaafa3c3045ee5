' Builds a printable view of one hazard record named by the hazardid query value. Page_Load reads
' the id, sets the title and logo, runs the access check and loads the record into the public
' oHazardDetails. It then reformats the record's free-text control fields, turns its dates into
' regional display strings and binds the whole page. The date strings live in private fields
' exposed through the four properties, so they must be filled before Page.DataBind runs.
Option Strict On
Option Explicit On 

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class printhazard
	Inherits System.Web.UI.Page

       ''' <summary>
       ''' Public so the page's data-binding expressions can read the loaded hazard fields; it is
       ''' filled only when a nonzero id is given.
       ''' </summary>
       Public oHazardDetails As New HazardDetails
       Public oDateFormat As New DateFormat
       Public oUtils As New utils1

	Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
	''' <summary>
	''' Region code read when the page object is built and later handed to oDateFormat; a
	''' non-numeric setting makes CInt throw at that point.
	''' </summary>
	Private intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
	Private strCorporateLogo1 As String = System.Configuration.ConfigurationSettings.AppSettings("CorporateLogo1")
	''' <summary>
	''' Display-ready date strings; they stay Nothing when no hazard is loaded.
	''' </summary>
	Private strHazardDate, strDateEntered, strLastUpdated, strDueDate As String
	Private oSecurityCheck As New SecurityCheck()
       Private hshSystemLabels As New Hashtable
#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
	Protected WithEvents imgCorporateLogo1 As System.Web.UI.WebControls.Image
	Protected WithEvents lblLabel1 As System.Web.UI.WebControls.Label
       Protected WithEvents lblLabel2 As System.Web.UI.WebControls.Label

	'NOTE: The following procedure is required by the Web Form Designer
	'It can be modified using the Web Form Designer.  
	'Do not modify it using the code editor.
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
       End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Stays 0 on a postback or when hazardid is missing or not numeric. That skips the lookup
		' and the access check, and the page is titled "Hazard No. 0".
		Dim intHazardID As Integer = 0

		hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

		If Not Page.IsPostBack Then
			If IsNumeric(Request.QueryString("hazardid")) Then
				intHazardID = CInt(Request.QueryString("hazardid"))
			End If
		End If

		LiteralTitle.Text = "Hazard Details [ Hazard No. " & intHazardID.ToString & " ]"
		LiteralTitle.DataBind()

		'Get the Corporate Logo Image
		If strCorporateLogo1 <> "" Then
			imgCorporateLogo1.ImageUrl = strCorporateLogo1
		Else
			imgCorporateLogo1.Visible = False
		End If

		If intHazardID <> 0 Then
			' OrElse skips CheckHazard when RunCheck fails, and a zero result from CheckHazard for
			' this user also denies access. Redirect with one argument ends the response, so
			' nothing below runs for a denied user.
			If Not oSecurityCheck.RunCheck() OrElse oSecurityCheck.CheckHazard(intHazardID, oSecurityCheck.UserID) = 0 Then
				Response.Redirect("denied.aspx")
			End If
			'retrieves the details for the particular hazard selected.
			oHazardDetails.ConnectionString = strConnect
			oHazardDetails.HazardID = intHazardID
			oHazardDetails.GetHazardDetails()

			' Each of the six control fields gets the same treatment. When HTMLCheck returns
			' False, the text goes through ConvertToSpecialChars and every carriage return becomes
			' a <br> tag, so line breaks survive in the printed HTML. Text for which HTMLCheck
			' returns True is left as stored.
			If Not oUtils.HTMLCheck(oHazardDetails.ControlsRequired) Then
				oHazardDetails.ControlsRequired = oUtils.ConvertToSpecialChars(oHazardDetails.ControlsRequired)
				oHazardDetails.ControlsRequired = Replace(oHazardDetails.ControlsRequired, Chr(13), "<br>")
			End If

			If Not oUtils.HTMLCheck(oHazardDetails.Elimination) Then
				oHazardDetails.Elimination = oUtils.ConvertToSpecialChars(oHazardDetails.Elimination)
				oHazardDetails.Elimination = Replace(oHazardDetails.Elimination, Chr(13), "<br>")
			End If

			If Not oUtils.HTMLCheck(oHazardDetails.Substitution) Then
				oHazardDetails.Substitution = oUtils.ConvertToSpecialChars(oHazardDetails.Substitution)
				oHazardDetails.Substitution = Replace(oHazardDetails.Substitution, Chr(13), "<br>")
			End If

			If Not oUtils.HTMLCheck(oHazardDetails.Engineering) Then
				oHazardDetails.Engineering = oUtils.ConvertToSpecialChars(oHazardDetails.Engineering)
				oHazardDetails.Engineering = Replace(oHazardDetails.Engineering, Chr(13), "<br>")
			End If

			If Not oUtils.HTMLCheck(oHazardDetails.Administrative) Then
				oHazardDetails.Administrative = oUtils.ConvertToSpecialChars(oHazardDetails.Administrative)
				oHazardDetails.Administrative = Replace(oHazardDetails.Administrative, Chr(13), "<br>")
			End If

			If Not oUtils.HTMLCheck(oHazardDetails.PersonalProtectiveEquipment) Then
				oHazardDetails.PersonalProtectiveEquipment = oUtils.ConvertToSpecialChars(oHazardDetails.PersonalProtectiveEquipment)
				oHazardDetails.PersonalProtectiveEquipment = Replace(oHazardDetails.PersonalProtectiveEquipment, Chr(13), "<br>")
			End If

			' Region must be set before any DisplayFormat call, since DisplayFormat lays out dates
			' by region.
			oDateFormat.Region = intRegion

			strHazardDate = oDateFormat.DisplayFormat(oHazardDetails.HazardDate)
			strDateEntered = oDateFormat.DisplayFormat(oHazardDetails.DateEntered)
			strLastUpdated = oDateFormat.DisplayFormat(oHazardDetails.LastUpdated)

			' A due date that formats as 0001-01-01 is the date type's default value. It is
			' treated as no due date and shown blank instead of being formatted.
			If Format(oHazardDetails.DueDate, "yyyy-MM-dd") <> "0001-01-01" Then
				strDueDate = oDateFormat.DisplayFormat(oHazardDetails.DueDate)
			Else
				strDueDate = ""
			End If

		End If
           ' Runs on every request, including when no hazard was loaded, so the binding
           ' expressions then see an empty details object and Nothing dates.
           Page.DataBind()
       End Sub

	''' <summary>
	''' Page_Load overwrites the backing field whenever a hazard is loaded, so any value set from
	''' outside before Load is replaced.
	''' </summary>
	Public Property DateEntered() As String
		Get
			Return strDateEntered
		End Get
		Set(ByVal Value As String)
			strDateEntered = Value
		End Set
	End Property

	Public Property HazardDate() As String
		Get
			Return strHazardDate
		End Get
		Set(ByVal Value As String)
			strHazardDate = Value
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

	Public Property DueDate() As String
		Get
			Return strDueDate
		End Get
		Set(ByVal Value As String)
			strDueDate = Value
		End Set
	End Property
End Class
