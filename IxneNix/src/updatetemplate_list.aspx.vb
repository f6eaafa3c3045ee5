' Lists the rows of tbl_RecordUpdateTemplates in a DataGrid, filtered by the first letter of
' TemplateName, and lets administrators delete a template through the query string. On the first
' load, Page_Load may run Delete_Template, and then Set_Templates builds the query and binds the
' grid. As the grid binds each row, CheckTemplate adds a client onclick that carries the row's ID
' and escaped name. It also fills the lastdate label with LastUpdated, formatted according to the
' Region setting.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Microsoft.ApplicationBlocks.Data

Public Class updatetemplate_list
    Inherits System.Web.UI.Page

    Protected WithEvents dgTemplates As System.Web.UI.WebControls.DataGrid
    Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Chooses the date layout in CheckTemplate: 1 puts the month first, and any other value puts
    ''' the day first.
    ''' </summary>
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim oSecurityCheck As New SecurityCheck()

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
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            ' A delete needs del=1, a numeric templateid and both security checks to pass; if any
            ' of these fails, the delete is skipped without a message.
            If IsNumeric(Request.QueryString("del")) = True Then
                Dim dmode As Integer
                dmode = Request.QueryString("del")
                If dmode = 1 Then
                    If IsNumeric(Request.QueryString("templateid")) = True Then
                        If oSecurityCheck.RunCheck = True Then
                            If oSecurityCheck.IsAdministrator = True Then
                                Delete_Template(Request.QueryString("templateid"))
                            End If
                        End If
                    End If
                End If
            End If

            ' Runs after any delete, so the rebound grid no longer shows the removed row.
            Set_Templates()
        End If
    End Sub

    Function Delete_Template(ByVal intTemplateID As Integer)
        Dim intRows As Integer
        Dim strSQL As String

        ' intTemplateID is an Integer, so only a number is joined into the SQL text.
        strSQL = "DELETE FROM tbl_RecordUpdateTemplates WHERE TemplateID = " & intTemplateID.ToString
        intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
    End Function

    Function Set_Templates()
        Dim intTemp As Integer
        Dim strAlpha As String
        Dim ds As DataSet

        ' alpha picks the letter: 1 to 26 map through Chr(n + 64) to A to Z, so 3 gives "C" and
        ' the filter Like 'C%'. 27 removes the filter. Any other number, or a missing or
        ' non-numeric value, falls back to 1, which is "A".
        If IsNumeric(Request.QueryString("alpha")) = True Then
            intTemp = Request.QueryString("alpha")

            If intTemp = 27 Then
                strAlpha = ""
            Else
                If intTemp < 1 Or intTemp > 26 Then intTemp = 1
                strAlpha = Chr(intTemp + 64)
            End If
        Else
            intTemp = 1
            strAlpha = Chr(intTemp + 64)
        End If

        strSQL = "SELECT TemplateID, TemplateName, LastUpdated FROM tbl_RecordUpdateTemplates"
        If strAlpha <> "" Then
            strSQL = strSQL & " WHERE TemplateName Like '" & strAlpha & "%'"
        End If

        strSQL = strSQL & " ORDER BY TemplateName"

        ds = New DataSet
        ds = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        dgTemplates.DataSource = ds.Tables(0).DefaultView
        dgTemplates.DataBind()

        ds.Dispose()
        ds = Nothing
    End Function

    Public Sub CheckTemplate(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        Dim strParams As String
        Dim strClickEvent As String
        Dim intTemp As Integer
        Dim strDate As String
        Dim tmpDate As Date
        Dim lblDate As Label

        ' Only Item and AlternatingItem rows carry a DataRowView, so header and footer rows are
        ' skipped.
        If objArgs.Item.ItemType = ListItemType.Item Or objArgs.Item.ItemType = ListItemType.AlternatingItem Then
            Dim dv As DataRowView = objArgs.Item.DataItem
            intTemp = 0

            strParams = ""
            ' A null ID is sent to the client as 0, and a null name as an empty string.
            If Not IsDBNull(dv("TemplateID")) Then
                intTemp = dv("TemplateID")
            End If
            If Not IsDBNull(dv("TemplateName")) Then
                strParams = dv("TemplateName")
                ' Backslashes are doubled before quotes are escaped, so the backslash added for a
                ' quote is not doubled again; O'Brien becomes O\'Brien inside the quoted
                ' JavaScript argument.
                strParams = Replace(strParams, "\", "\\")
                strParams = Replace(strParams, "'", "\'")
            End If

            objArgs.Item.Attributes("onclick") = "cmdSelect(this, '" & intTemp.ToString & "', '" & strParams & "');"

            lblDate = objArgs.Item.FindControl("lastdate")

            ' When LastUpdated is null, the label keeps whatever text the grid template gave it.
            If Not IsDBNull(dv("LastUpdated")) Then
                tmpDate = dv("LastUpdated")

                Select Case intRegion
                    Case 1 'US
                        strDate = Format(tmpDate, "MM/dd/yyyy h:mm:ss tt")
                    Case 2 'International
                        strDate = Format(tmpDate, "dd/MM/yyyy h:mm:ss tt")
                    Case Else 'Default
                        strDate = Format(tmpDate, "dd/MM/yyyy h:mm:ss tt")
                End Select

                lblDate.Text = strDate

            End If
        End If
    End Sub
End Class
