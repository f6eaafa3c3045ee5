' Lists reports in a DataGrid filtered by the caller's report rights, a starting letter and
' optionally an active status, and deletes one report on request. Page_Load first works out the
' security level from the user's details and sends anyone without report rights to the denied
' page. On first load it then handles a delete request and calls Set_Reports, which builds the
' query. CheckReport runs for each bound row to attach the selection script, name the security
' level and format the last-updated time by region.
Option Explicit On

Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class report_list
    Inherits System.Web.UI.Page

    Private strSQL As String
Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
Private intRegion As Integer = CInt(System.Configuration.ConfigurationSettings.AppSettings("Region"))
    Private oSecurityCheck As New SecurityCheck()
    

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents dgReports As System.Web.UI.WebControls.DataGrid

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
       
Dim bCont As Boolean = False
Dim intDMode As Integer
' Left at 0 unless a report right is found; 2 means user reports and 1 means administrator
' reports.
Dim intSecurity As Integer

        If oSecurityCheck.RunCheck() Then

            Dim oUser As New UserDetails

            oUser.UserID = CInt(Session("OHS_USER").UserID)
            oUser.SetUserDetails()

            If oUser.CanRunReports Then
                bCont = True
                intSecurity = 2
            End If

            ' Checked after CanRunReports, so a user with both rights ends up with level 1 and
            ' sees both kinds of report.
            If oUser.CanRunAdminReports Then
                bCont = True
                intSecurity = 1
            End If
        End If

        If Not bCont Then
            ' Server.Transfer ends this page's processing, so no listing or delete is attempted.
            Server.Transfer("denied.aspx")
        End If

        If Not Page.IsPostBack Then

' dmode=1 restricts the list to Status = 1; any other or missing value shows all statuses.
If IsNumeric(Request.QueryString("dmode")) Then
	intDMode = CInt(Request.QueryString("dmode"))
Else
	intDMode = 0
End If

If IsNumeric(Request.QueryString("del")) Then
	If CInt(Request.QueryString("del")) = 1 Then
		If IsNumeric(Request.QueryString("reportid")) Then
			' Deleting needs administrator status on top of report rights. Otherwise the request
			' is ignored and the list still loads.
			If oSecurityCheck.RunCheck Then
				If oSecurityCheck.IsAdministrator Then
					Delete_Report(CInt(Request.QueryString("reportid")))
				End If
			End If
		End If
	End If
End If

Set_Reports(intSecurity, intDMode)

        End If
    End Sub

Public Function Delete_Report(ByVal intReportID As Integer)
Dim intRows As Integer
Dim strSQL As String
strSQL = "DELETE FROM tbl_Reports WHERE ReportID = " & intReportID.ToString
intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
End Function

Public Function Set_Reports(ByVal intSecurity As Integer, ByVal intDMode As Integer)

Dim intAlpha As Integer
Dim dsReports As DataSet
Dim strAlpha As String

' alpha picks a starting letter, and 1 to 26 map to A to Z through Chr(alpha + 64). For example, 3
' gives Chr(67) = "C" and the filter ReportName Like 'C%'. A value of 27 drops the letter filter,
' other numbers fall back to 1, and a missing or non-numeric value also gives "A".
If IsNumeric(Request.QueryString("alpha")) Then
intAlpha = CInt(Request.QueryString("alpha"))
If intAlpha = 27 Then
	strAlpha = ""
Else
	If intAlpha < 1 Or intAlpha > 26 Then intAlpha = 1
	strAlpha = Chr(intAlpha + 64)
End If
Else
intAlpha = 1
strAlpha = Chr(intAlpha + 64)
End If

strSQL = "SELECT ReportID, ReportName, Security, LastUpdated FROM tbl_Reports"

' Level 1 sees reports with Security 1 or 2, and level 2 sees only Security 2.
Select Case intSecurity
Case 1	' Admin
	strSQL = strSQL & " WHERE Security IN (1,2)"
Case 2
	strSQL = strSQL & " WHERE Security IN (2)"
End Select

' The letter and status clauses begin with AND, so they rely on the WHERE added by the security
' clause.
If strAlpha <> "" Then
strSQL = strSQL & " AND ReportName Like '" & strAlpha & "%'"
End If

If intDMode = 1 Then
strSQL = strSQL & " AND Status = 1"
End If

strSQL = strSQL & " ORDER BY ReportName"

dsReports = New DataSet

dsReports = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)

dgReports.DataSource = dsReports.Tables(0).DefaultView
dgReports.DataBind()

dsReports.Dispose()
dsReports = Nothing

End Function

Public Sub CheckReport(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
Dim drvRow As DataRowView
Dim lblType As Label

drvRow = CType(objArgs.Item.DataItem, DataRowView)

Dim intReportID As Integer = 0
Dim strReportName As String = ""

If Not IsDBNull(drvRow("ReportID")) Then intReportID = CInt(drvRow("ReportID"))
If Not IsDBNull(drvRow("ReportName")) Then
	strReportName = CStr(drvRow("ReportName"))
	strReportName = Replace(strReportName, "\", "\\")
	strReportName = Replace(strReportName, Chr(39), "\'")
End If

objArgs.Item.Attributes("onclick") = "cmdSelect(this, '" & intReportID.ToString & "', '" & strReportName & "');"

lblType = CType(objArgs.Item.FindControl("lblType"), Label)
Dim objType As Object
If Not IsDBNull(drvRow("Security")) Then
	objType = drvRow("Security")
	' Security 1 shows Administrator and 2 shows User; any other value leaves the label unchanged.
	Select Case objType
		Case 1
			lblType.Text = "Administrator"
		Case 2
			lblType.Text = "User"
	End Select
End If

Dim datDate As DateTime
Dim strDate As String

' The same variable is reused for the lastdate label.
lblType = CType(objArgs.Item.FindControl("lastdate"), Label)
If Not IsDBNull(drvRow("LastUpdated")) Then
	datDate = CDate(drvRow("LastUpdated"))

	' Region 1 puts the month first, while region 2 and any other value put the day first. Both
	' use a 12-hour time with an AM/PM designator.
	Select Case intRegion
		Case 1
			strDate = Format(datDate, "MM/dd/yyyy h:mm:ss tt")
		Case 2
			strDate = Format(datDate, "dd/MM/yyyy h:mm:ss tt")
		Case Else
			strDate = Format(datDate, "dd/MM/yyyy h:mm:ss tt")
	End Select
	lblType.Text = strDate
End If

End If
End Sub

End Class
