Imports System.Data.SqlClient       'Reference to the MS SQLServer .NET Data Provider
Imports Microsoft.ApplicationBlocks.Data    'Reference to Data Access Application Block
Imports IxneNix.CustFunc
Imports System.Web.UI.WebControls
Public Class incident_types
    Inherits System.Web.UI.Page

    Protected WithEvents tblHeader As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents dgIncidentTypes As System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtIncidentID As System.Web.UI.HtmlControls.HtmlInputHidden

    Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    Dim intSiteID As Integer = System.Configuration.ConfigurationSettings.AppSettings("SiteID")
    Dim oSecurityCheck As New SecurityCheck
    Dim hshSystemLabels As New Hashtable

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

        hshSystemLabels = Application("OHS_LABELS")

        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            Dim intIncidentID As Integer

            If IsNumeric(Request.QueryString("incidentid")) Then
                intIncidentID = Request.QueryString("incidentid")
            Else
                intIncidentID = 0
            End If
            txtIncidentID.Value = intIncidentID.ToString
            If intIncidentID <> 0 Then
                Call Set_IncidentTypes(intIncidentID)
            End If


        End If

    End Sub

    Public Function Set_IncidentTypes(ByVal intIncidentID As Integer)
        Dim dsIncidentTypes As DataSet

        strSQL = "SELECT IncidentTypeID, IncidentID, DateEntered, LastUpdated, 'Environmental Damage' AS IncidentType, 5 AS TypeID FROM tbl_IncidentType_EnvironmentalDamage WHERE IncidentID = " & intIncidentID.ToString & _
         " UNION SELECT IncidentTypeID, IncidentID, DateEntered, LastUpdated, 'Near Miss' AS IncidentType, 1 AS TypeID FROM tbl_IncidentType_NearMiss WHERE IncidentID = " & intIncidentID.ToString & _
         " UNION SELECT IncidentTypeID, IncidentID, DateEntered, LastUpdated, 'Equipment Damage' AS IncidentType, 3 AS TypeID FROM tbl_IncidentType_EquipmentDamage WHERE IncidentID = " & intIncidentID.ToString & _
         " UNION SELECT IncidentTypeID, IncidentID, DateEntered, LastUpdated, 'Property Damage' AS IncidentType, 4 AS TypeID FROM tbl_IncidentType_PropertyDamage WHERE IncidentID = " & intIncidentID.ToString & _
         " UNION SELECT IncidentTypeID, IncidentID, DateEntered, LastUpdated, 'Injury Illness' AS IncidentType, 2 AS TypeID FROM tbl_IncidentType_InjuryIllness WHERE IncidentID = " & intIncidentID.ToString


        dsIncidentTypes = New DataSet

        dsIncidentTypes = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        dgIncidentTypes.DataSource = dsIncidentTypes.Tables(0).DefaultView
        dgIncidentTypes.DataBind()

        dsIncidentTypes.Dispose()
        dsIncidentTypes = Nothing
    End Function
    Public Sub CheckIncidentType(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        'Checks the dgIncidentTypes datagrid for bound items (records) and formats the
        'DateEntered and LastUpdated based on regional settings for display.

        Dim objDateEntered As DateTime
        Dim objDateupdated As DateTime
        Dim intIncidentTypeID As Integer
        Dim intTypeID As Integer
        Dim objLabel As Label
        Dim strDateEntered As String

        'If item is a record (not a header or footer) then proceed
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then

            'objDataRowView, holds the entire DataRow object that is being processed in the Data Bound data grid
            'This can be used to reference any particular value in the incoming datarow and format the display
            Dim objDataRowView As DataRowView
            objDataRowView = objArgs.Item.DataItem()

            intIncidentTypeID = 0
            intTypeID = 0
            If Not IsDBNull(objDataRowView("IncidentTypeID")) Then
                intIncidentTypeID = CType(objDataRowView("IncidentTypeID"), Integer)
            End If
            If Not IsDBNull(objDataRowView("TypeID")) Then
                intTypeID = CType(objDataRowView("TypeID"), Integer)
            End If
            'Assign the onclick attribute for the row
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & intIncidentTypeID.ToString & "', '" & intTypeID.ToString & "');"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & intIncidentTypeID.ToString & "', '" & intTypeID.ToString & "');"
            objLabel = objArgs.Item.FindControl("dateentered")

            'Format the DateEntered based on the regional settings of the client.
            If Not IsDBNull(objDataRowView("DateEntered")) Then
                objDateEntered = objDataRowView("DateEntered")
                Select Case intRegion
                    Case 1
                        strDateEntered = Format(objDateEntered, "MM/dd/yyyy h:mm:ss tt")
                    Case 2
                        strDateEntered = Format(objDateEntered, "dd/MM/yyyy h:mm:ss tt")
                    Case Else
                        strDateEntered = Format(objDateEntered, "dd/MM/yyyy h:mm:ss tt")
                End Select
                objLabel.Text = strDateEntered
            End If

            objLabel = objArgs.Item.FindControl("dateupdated")

            'Format the LastUpdated based on the regional settings of the client.
            If Not IsDBNull(objDataRowView("LastUpdated")) Then
                objDateupdated = objDataRowView("LastUpdated")
                Select Case intRegion
                    Case 1
                        strDateEntered = Format(objDateupdated, "MM/dd/yyyy h:mm:ss tt")
                    Case 2
                        strDateEntered = Format(objDateupdated, "dd/MM/yyyy h:mm:ss tt")
                    Case Else
                        strDateEntered = Format(objDateupdated, "dd/MM/yyyy h:mm:ss tt")
                End Select
                objLabel.Text = strDateEntered
            End If

        End If

    End Sub
End Class
