' Lists record types in a DataGrid and can delete one on request. Page_Load does its work only on
' first load. A delete happens when del=1, recordtypeid is numeric and the current user passes
' RunCheck and IsAdministrator; the grid is then rebound, so the deleted row no longer appears.
' CheckRecordType fills each data row's label and attaches a client-side onclick that passes the
' row's id and name to cmdSelect.
Option Explicit On 

Imports Microsoft.ApplicationBlocks.Data
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class recordtype_list
	Inherits System.Web.UI.Page

	Private strSQL As String
       Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
	Private oSecurityCheck As New SecurityCheck()

       
#Region " Web Form Designer Generated Code "

       'This call is required by the Web Form Designer.
       <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

       End Sub
       Protected WithEvents dgRecordTypes As System.Web.UI.WebControls.DataGrid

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
           If Not Page.IsPostBack Then

			' If any condition fails, the delete is skipped without a message and the list is
			' still shown.
			If IsNumeric(Request.QueryString("del")) Then
				If CInt(Request.QueryString("del")) = 1 Then
					If IsNumeric(Request.QueryString("recordtypeid")) Then
						If oSecurityCheck.RunCheck Then
							If oSecurityCheck.IsAdministrator Then
								Delete_RecordType(CInt(Request.QueryString("recordtypeid")))
							End If
						End If
					End If
				End If
			End If

               Set_SystemRecordTypes()
           End If
       End Sub

       Public Function Delete_RecordType(ByVal intRecordTypeID As Integer)
           Dim strSQL As String
           strSQL = "DELETE FROM tbl_RecordTypes WHERE RecordTypeID = " & intRecordTypeID.ToString
           SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
       End Function
       Public Function Set_SystemRecordTypes()
           Dim dsRecordTypes As New DataSet
           ' RecordTypeID > 0 keeps rows with zero or negative ids out of the list, so they can't
           ' be clicked and selected here.
           strSQL = "Select RecordTypeID, RecordType From tbl_RecordTypes Where RecordTypeID > 0 Order By RecordType"
           dsRecordTypes = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
           dgRecordTypes.DataSource = dsRecordTypes.Tables(0).DefaultView
           dgRecordTypes.DataBind()
           dsRecordTypes.Dispose()
       End Function

	''' <summary>
	''' The signature matches the DataGrid item-bound event. Header, footer and other item types are
	''' ignored, so DataItem is read only for data rows.
	''' </summary>
	Public Sub CheckRecordType(ByVal objSender As Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
		If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
			Dim drvRow As DataRowView
			Dim lblRecordType As Label

			drvRow = CType(objArgs.Item.DataItem, DataRowView)
			lblRecordType = CType(objArgs.Item.FindControl("lblRecordType"), Label)

			Dim intRecordTypeID As Integer = 0
			Dim strRecordType As String = ""
			Dim strRecordTypeAdj As String

			If Not IsDBNull(drvRow("RecordTypeID")) Then intRecordTypeID = CInt(drvRow("RecordTypeID"))
			' Concatenating with an empty string turns a DBNull name into an empty string.
			strRecordType = "" & drvRow("RecordType")
			' Backslashes are doubled before apostrophes are escaped, so the backslashes added for
			' apostrophes aren't doubled again. For example, it's becomes it\'s and a\b becomes
			' a\\b, which keeps the JavaScript string literal in the onclick intact.
			strRecordTypeAdj = Replace(Replace(strRecordType, "\", "\\"), Chr(39), "\'")

			lblRecordType.Text = strRecordType

			objArgs.Item.Attributes("onclick") = "cmdSelect(this, '" & intRecordTypeID.ToString & "', '" & strRecordTypeAdj & "');"
		End If
	End Sub

End Class
