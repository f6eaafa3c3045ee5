' Code-behind for a page listing the actions attached to a parent record, which the query string
' identifies by id and record type. On first load Page_Load reads both values and keeps them in
' hidden fields. When both are nonzero, it applies the security checks and then calls
' Set_RecordActions, which queries the actions and binds them to the grid. CheckAction then runs
' for each grid row, adding client-side click handlers and writing the entry and due dates in the
' order the Region setting chooses.
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class Actions
	Inherits System.Web.UI.Page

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
	Protected WithEvents txtActionID As System.Web.UI.HtmlControls.HtmlInputHidden

	Dim strSQL As String
	Protected WithEvents tblActionHeader As System.Web.UI.HtmlControls.HtmlTable
	Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
	''' <summary>
	''' Region is read as text and converted when the page object is built. A value of 1 selects
	''' month-first dates in CheckAction, and any other value selects day-first.
	''' </summary>
	Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
	Dim intSiteID As Integer = System.Configuration.ConfigurationSettings.AppSettings("SiteID")
	Dim oSecurityCheck As New SecurityCheck()
	Dim hshSystemLabels As New Hashtable
	
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)
		' Everything below runs only on the first request, so a postback neither repeats the
		' security checks nor queries the grid again here.
		If Me.Page.IsPostBack = False Then
			Dim intParentID As Integer
			Dim intParentTypeID As Integer
			' A missing or non-numeric value becomes 0.
			If IsNumeric(Request.QueryString("parentid")) Then
				intParentID  = CInt(Request.QueryString("parentid"))
			Else
				intParentID = 0
			End If

			If IsNumeric(Request.QueryString("parenttypeid")) Then
				intParentTypeID  = CInt(Request.QueryString("parenttypeid"))
			Else
				intParentTypeID = 0
			End If
			hdnParentID.Value = intParentID.ToString()
			hdnParentTypeID.Value = intParentTypeID.ToString()
			' Both values must be nonzero; otherwise no security check runs and the grid stays
			' unbound.
			If intParentID <> 0 And intParentTypeID <> 0 Then
				If Not oSecurityCheck.RunCheck() Then Response.Redirect("denied.aspx")
				' Only hazard and incident parents get a per-record check, and a result of 0 from
				' that check redirects to the denied page. Any other type goes ahead once RunCheck
				' has passed.
				Select Case intParentTypeID
					Case RecordTypeEnum.hazard
						If oSecurityCheck.CheckHazard(intParentID, oSecurityCheck.UserID) = 0 Then Response.Redirect("denied.aspx")
					Case RecordTypeEnum.incident
						If oSecurityCheck.CheckIncident(intParentID, oSecurityCheck.UserID) = 0 Then Response.Redirect("denied.aspx")
				End Select
				Set_RecordActions(intParentID, intParentTypeID)
			End If

		End If
	End Sub
	Protected WithEvents hdnParentTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
	Protected WithEvents hdnParentID As System.Web.UI.HtmlControls.HtmlInputHidden

	Public Function Set_RecordActions(ByVal intParentID As Integer, ByVal intParentTypeID As Integer) As Boolean
		
		' Both ids are integers, so only digits reach the SQL text. The outer joins keep actions
		' that have no risk or status, leaving those columns null.
		strSQL = "SELECT tbl_Actions.RecordActionID, tbl_Actions.ParentID, " & _
				"tbl_Actions.ActionTitle, tbl_ActionStatus.ActionStatus, " & _
				"tbl_Actions.PercentComplete, " & _
				"tbl_Actions.AssignedToFirstName + ' ' + tbl_Actions.AssignedToLastName AS AssignedTo, " & _
				"tbl_ActionRisk.Risk, tbl_Actions.DateEntered, tbl_Actions.DueDate " & _
				"FROM tbl_Actions LEFT OUTER JOIN tbl_ActionRisk " & _
				"ON tbl_Actions.RiskID = tbl_ActionRisk.RiskID " & _
				"LEFT OUTER JOIN tbl_ActionStatus " & _
				"ON tbl_Actions.ActionStatusID = tbl_ActionStatus.ActionStatusID " & _
				"WHERE tbl_Actions.ParentID = " & intParentID.ToString() & " " & _
				"AND tbl_Actions.ParentTypeID = " & intParentTypeID.ToString() & " " & _
				"ORDER BY RecordActionID"
				

		Dim dsActions As New Data.DataSet
		dsActions = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
		dgActions.DataSource = dsActions.Tables(0).DefaultView
		dgActions.DataBind() 
		dsActions.Dispose()
		dsActions = Nothing
		' Always returns True; failures come out as exceptions from the query instead.
		Return True
	End Function
	Protected WithEvents dgActions As System.Web.UI.WebControls.DataGrid


   ''' <summary>
   ''' Receives each grid item with its bound row. Header, footer and other item types fail the type
   ''' test and are left alone.
   ''' </summary>
   Public Sub CheckAction(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
	   ' Check to ensure we are dealing with actual items in the data grid - not the header
	   If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
		   Dim drvAction As DataRowView = CType(objArgs.Item.DataItem, DataRowView)
		   Dim strFormattedDate As String
		   Dim dtmDate As Date
		   Dim lblDate As Label
		   
			Dim intRecordActionID As Integer = 0
			' A null id is sent to both client handlers as '0'.
			If Not IsDBNull(drvAction("RecordActionID")) Then
				intRecordActionID = CInt(drvAction("RecordActionID"))
			End If
		   	objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & intRecordActionID.ToString() & "');"
			objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & intRecordActionID.ToString() & "');"

		   	lblDate = objArgs.Item.FindControl("dateentered")
		   ' Format the date into the user's format
		   If Not IsDBNull(drvAction("DateEntered")) Then
			   ' A null date leaves the label's text as it was. With Region 1 the month comes
			   ' first: the 9th of April at 14:05 becomes 04/09/yyyy 2:05:00 PM. Region 2 or any
			   ' other value gives 09/04/yyyy 2:05:00 PM.
			   dtmDate = CDate(drvAction("DateEntered"))
			   Select Case intRegion
				   Case 1
					   strFormattedDate = Format(dtmDate, "MM/dd/yyyy h:mm:ss tt")
				   Case 2
					   strFormattedDate = Format(dtmDate, "dd/MM/yyyy h:mm:ss tt")
				   Case Else
					   strFormattedDate = Format(dtmDate, "dd/MM/yyyy h:mm:ss tt")
			   End Select
			   lblDate.Text = strFormattedDate
			 End If
			 lblDate = objArgs.Item.FindControl("datedue")
		   ' Format the date into the user's format
		   If Not IsDBNull(drvAction("DueDate")) Then
			   ' The due date follows the same rule as the entry date, written into the datedue
			   ' label.
			   dtmDate = CDate(drvAction("DueDate"))
			   Select Case intRegion
				   Case 1
					   strFormattedDate = Format(dtmDate, "MM/dd/yyyy h:mm:ss tt")
				   Case 2
					   strFormattedDate = Format(dtmDate, "dd/MM/yyyy h:mm:ss tt")
				   Case Else
					   strFormattedDate = Format(dtmDate, "dd/MM/yyyy h:mm:ss tt")
			   End Select
			   lblDate.Text = strFormattedDate
		   End If
	   End If
	
   End Sub

End Class
