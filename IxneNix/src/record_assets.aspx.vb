' Lets a user view and edit the links between records and assets, in two modes chosen by the query
' string. With a record id, it lists the assets tied to that record. With an asset id, it lists
' the hazards and incidents tied to that asset. On a postback, Page_Load reads the ids back from
' hidden fields and removes, adds or looks up an asset by a chosen handle. It then transfers to
' this page again so the list is rebuilt from the database. Links are flagged through Removed
' rather than deleted, and each change stamps SysReplication with two raised to the configured
' site id.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.ApplicationBlocks.Data
Imports System.Configuration

Public Class record_assets
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Keeps the record id between requests; when it is not numeric on postback, nothing is changed
    ''' and only the transfer runs.
    ''' </summary>
    Protected WithEvents hdnRecordID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnRecordTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Not filled in by this code on first load; on postback, -99 means the asset must be found by
    ''' handle from lstAssetHandle and txtAssetHandle, and any other number is used as the asset id
    ''' itself.
    ''' </summary>
    Protected WithEvents hdnAssetID As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Only a numeric value of 1 triggers removal; any other numeric value does nothing, and a
    ''' non-numeric value lets the add branches run.
    ''' </summary>
    Protected WithEvents hdnRemove As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents dgAssets As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgData As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tblAssetHeader As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lstAssetHandle As System.Web.UI.HtmlControls.HtmlSelect
    Protected WithEvents txtAssetHandle As System.Web.UI.HtmlControls.HtmlInputText

    ''' <summary>
    ''' Shared by Set_RecordAssets, Set_Assets and Add_Asset; RemoveAssetFromRecord and
    ''' GetAssetIDByHandle declare their own local of the same name instead.
    ''' </summary>
    Dim strSQL As String
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Selects the date order used by CheckAsset and CheckData: 1 gives month first, while 2 and
    ''' any other value give day first.
    ''' </summary>
    Dim intRegion As Integer = ConfigurationSettings.AppSettings("Region")
    ''' <summary>
    ''' Written into new link rows and used as the exponent for the SysReplication value.
    ''' </summary>
    Dim intSiteID As Integer = ConfigurationSettings.AppSettings("SiteID")
    Dim oSecurityCheck As New SecurityCheck()

    Dim hshSystemLabels As New Hashtable()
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
        If Not Page.IsPostBack Then
            'get url references
            Dim intRecordID As Integer
            Dim intRecordTypeID As Integer
            Dim intAssetID As Integer

            ' A missing or non-numeric query value falls back to 0, which the branches below treat
            ' as not given.
            If IsNumeric(Request.QueryString("recordid")) Then
                intRecordID = CInt(Request.QueryString("recordid"))
            Else
                intRecordID = 0
            End If

            If IsNumeric(Request.QueryString("recordtypeid")) Then
                intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
            Else
                intRecordTypeID = 0
            End If

            If IsNumeric(Request.QueryString("assetid")) Then
                intAssetID = CInt(Request.QueryString("assetid"))
            Else
                intAssetID = 0
            End If
            ' Stored in hidden fields so the postback branch knows which record an add or remove
            ' applies to.
            hdnRecordID.Value = intRecordID.ToString
            hdnRecordTypeID.Value = intRecordTypeID.ToString
            ' With no asset id, the page shows the record's assets and hides the asset-side grid.
            ' With no record id, it shows the records for the asset and hides the header and asset
            ' grid. When both are 0, both branches run.
            If intAssetID = 0 Then
                Set_RecordAssets(intRecordID, intRecordTypeID)
                dgData.Visible = False
            End If
            If intRecordID = 0 Then
                Set_Assets(intAssetID)

                tblAssetHeader.Visible = False
                dgData.DataBind()
                dgAssets.Visible = False
            End If
        ElseIf Page.IsPostBack Then
            Dim intRecordID As Integer
            Dim intAssetHandleType As Integer
            Dim intRecordTypeID As Integer
            Dim intAssetID As Integer
            Dim strAssetHandle As String

            If IsNumeric(hdnRecordID.Value) Then
                intRecordID = hdnRecordID.Value
                If IsNumeric(hdnAssetID.Value) Then
                    intAssetID = hdnAssetID.Value
                    ' Record type is read only when the asset id is numeric; if hdnAssetID is not
                    ' numeric, the transfer below carries record type 0.
                    If IsNumeric(hdnRecordTypeID.Value) Then
                        intRecordTypeID = hdnRecordTypeID.Value
                    Else
                        intRecordTypeID = 0
                    End If
                    If IsNumeric(hdnRemove.Value) Then
                        If CDbl(hdnRemove.Value) = 1 Then
                            RemoveAssetFromRecord(intRecordID, intRecordTypeID, intAssetID, intSiteID)
                        End If
                    ElseIf intAssetID = -99 Then
                        ' A non-numeric list value or an empty handle text skips the add without
                        ' notice; a 0 from GetAssetIDByHandle means no match and also skips it.
                        If IsNumeric(lstAssetHandle.Value) Then
                            intAssetHandleType = CInt(lstAssetHandle.Value)
                            strAssetHandle = txtAssetHandle.Value
                            If strAssetHandle = "" Then
                            Else
                                intAssetID = GetAssetIDByHandle(intAssetHandleType, strAssetHandle)
                                If intAssetID <> 0 Then
                                    Add_Asset(intRecordID, intRecordTypeID, intAssetID, intSiteID)
                                End If
                            End If
                        End If
                    Else
                        Add_Asset(intRecordID, intRecordTypeID, intAssetID, intSiteID)
                    End If
                End If
            Else
                intRecordID = 0
            End If
            ' The target URL carries no assetid, so a fresh load of it reads 0 and takes the
            ' record-asset branch, listing the record's assets after the change.
            Server.Transfer("record_assets.aspx?recordid=" & intRecordID.ToString & "&recordtypeid=" & intRecordTypeID.ToString)

        End If
    End Sub

    Function RemoveAssetFromRecord(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intAssetID As Integer, ByVal intSiteID As Integer) As Boolean
        Dim bReturnValue As Boolean = False
        Dim intRowCount As Integer
        Dim strSQL As String
        ' SysReplication gets 2 raised to the site id, so site 3 gives 8; Math.Pow returns a
        ' Double, which is converted to Integer here because Option Strict is off.
        Dim intValue As Integer = Math.Pow(2, intSiteID)
        ' The row is kept with Removed = 1, so Set_RecordAssets filters it out, and Add_Asset
        ' later clears the flag instead of inserting the link again.
        strSQL = "UPDATE tbl_RecordAssets SET Removed = 1, SysReplication = " & intValue.ToString & " WHERE AssetID = " & intAssetID.ToString & " AND RecordID = " & intRecordID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString
        intRowCount = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
        ' True when at least one link row matched the asset, record and record type.
        If intRowCount > 0 Then
            bReturnValue = True
        End If

        Return (bReturnValue)
    End Function

    Function GetAssetIDByHandle(ByVal intAssetHandleType As Integer, ByVal strAssetHandle As String) As Integer
        Dim strSQL As String = ""
        Dim intAssetID As Integer = 0

        ' Handle types 1 to 4 pick the column to match; any other value leaves strSQL empty, and
        ' the function returns 0 without querying.
        Select Case intAssetHandleType
            Case 1
                strSQL = "SELECT AssetID From tbl_Assets WHERE AssetDisplayID = @AssetHandle"
            Case 2
                strSQL = "SELECT AssetID From tbl_Assets WHERE ComputerName = @AssetHandle"
            Case 3
                strSQL = "SELECT AssetID From tbl_Assets WHERE AssetTag = @AssetHandle"
            Case 4
                strSQL = "SELECT AssetID From tbl_Assets WHERE SerialNumber = @AssetHandle"
        End Select
        If strSQL <> "" Then
            Dim objDataReader As SqlDataReader
            ' The handle goes in as a parameter; if several assets share it, only the first row
            ' read is used.
            objDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL, New SqlParameter("@AssetHandle", strAssetHandle))
            If objDataReader.Read Then
                If Not IsDBNull(objDataReader("AssetID")) Then
                    intAssetID = CInt(objDataReader("AssetID"))
                End If
            End If
            objDataReader.Close()
            objDataReader = Nothing
        End If

        Return (intAssetID)
    End Function

    Function Set_RecordAssets(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer)
        ' The LEFT OUTER JOIN keeps link rows whose asset is missing from tbl_Assets, giving a
        ' null AssetDisplayID and LastUpdated, which CheckAsset tolerates.
        strSQL = "SELECT tbl_RecordAssets.RecordID, tbl_RecordAssets.RecordTypeID, tbl_RecordAssets.AssetID, tbl_Assets.AssetDisplayID, tbl_Assets.LastUpdated AS LastUpdated FROM tbl_RecordAssets LEFT OUTER JOIN tbl_Assets ON tbl_RecordAssets.AssetID = tbl_Assets.AssetID WHERE tbl_RecordAssets.RecordID = " & intRecordID.ToString & " AND tbl_RecordAssets.RecordTypeID = " & intRecordTypeID.ToString & " AND tbl_RecordAssets.Removed = 0 ORDER BY tbl_Assets.AssetDisplayID"
        Dim dsData As DataSet = New DataSet
        dsData = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        dgAssets.DataSource = dsData.Tables(0).DefaultView
        dgAssets.DataBind()
        dsData.Dispose()
        dsData = Nothing
    End Function

    ''' <summary>
    ''' Reads the AssetID, AssetDisplayID and LastUpdated columns that Set_RecordAssets selects. The
    ''' item type test limits it to data rows, so header and footer items are left alone.
    ''' </summary>
    Public Sub CheckAsset(ByVal objSender As System.Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then

            Dim drvData As DataRowView
            Dim datDateValue As Date
            Dim strDateValue As String
            Dim intRecordID As Integer
            Dim lbl As Label

            drvData = objArgs.Item.DataItem
            intRecordID = 0
            Dim strDisplayID As String = ""
            ' intRecordID holds the row's AssetID here and stays 0 when that column is null.
            If IsDBNull((drvData("AssetID"))) = False Then
                intRecordID = CType(drvData("AssetID"), Integer)
            End If
            If IsDBNull((drvData("AssetDisplayID"))) = False Then
                strDisplayID = CType(drvData("AssetDisplayID"), String)
                ' Escapes the display id for a single-quoted script string. Backslashes are
                ' doubled first so the backslash added before a quote is not doubled again; for
                ' example, O'B\1 becomes O\'B\\1.
                strDisplayID = Replace(strDisplayID, "\", "\\")
                strDisplayID = Replace(strDisplayID, "'", "\'")
            End If
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & intRecordID.ToString & "', '" & strDisplayID & "');"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & intRecordID.ToString & "', '" & strDisplayID & "');"
            ' Expects a Label with id lastdate in the item; a null LastUpdated leaves its text as
            ' bound.
            lbl = objArgs.Item.FindControl("lastdate")
            If IsDBNull((drvData("LastUpdated"))) = False Then
                datDateValue = CDate(drvData("LastUpdated"))
                ' A value on day 5 of month 3 at 14:07:09 shows month 03 before day 05 for region
                ' 1, and day 05 before month 03 otherwise, followed by 2:07:09 PM.
                Select Case intRegion
                    Case 1 'mm/dd/yyyy
                        strDateValue = Format(datDateValue, "MM/dd/yyyy") & " " & Format(datDateValue, "h:mm:ss tt")
                    Case 2 'dd/mm/yyyy
                        strDateValue = Format(datDateValue, "dd/MM/yyyy") & " " & Format(datDateValue, "h:mm:ss tt")
                    Case Else
                        strDateValue = Format(datDateValue, "dd/MM/yyyy") & " " & Format(datDateValue, "h:mm:ss tt")
                End Select
                lbl.Text = strDateValue
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads DateEntered from the rows Set_Assets selects and writes date and time into the
    ''' dateEntered label on two lines joined by an HTML break. Rows with a null date keep the label
    ''' unchanged.
    ''' </summary>
    Public Sub CheckData(ByVal objSender As System.Object, ByVal objArgs As System.Web.UI.WebControls.DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then

            Dim drvData As DataRowView
            Dim datDateValue As Date
            Dim strDateValue As String
            Dim strTime As String
            Dim lbl As Label
            drvData = objArgs.Item.DataItem
            lbl = objArgs.Item.FindControl("dateEntered")

            If IsDBNull((drvData("DateEntered"))) = False Then
                datDateValue = CDate(drvData("DateEntered"))
                Select Case intRegion
                    Case 1 'mm/dd/yyyy
                        strDateValue = Format(datDateValue, "MM/dd/yyyy")
                        strTime = Format(datDateValue, "h:mm:ss tt")
                    Case 2 'dd/mm/yyyy
                        strDateValue = Format(datDateValue, "dd/MM/yyyy")
                        strTime = Format(datDateValue, "h:mm:ss tt")
                    Case Else
                        strDateValue = Format(datDateValue, "dd/MM/yyyy")
                        strTime = Format(datDateValue, "h:mm:ss tt")
                End Select
                lbl.Text = strDateValue & "<br>" & strTime
            End If

        End If
    End Sub

    Function Set_Assets(ByVal intAssetID As Integer)

        ' Unites hazard links (record type 1) and incident links (record type 2) for the asset,
        ' skipping removed links. The left joins keep links whose hazard or incident row is
        ' missing, with a null date and description, and UNION drops identical rows.
        strSQL = "SELECT dbo.tbl_RecordAssets.RecordID, dbo.tbl_RecordAssets.RecordTypeID, " &
                 "'Hazard' AS RecordType, dbo.tbl_Hazards.DateEntered, dbo.tbl_Hazards.Description " &
                 "FROM dbo.tbl_RecordAssets LEFT OUTER JOIN dbo.tbl_Hazards ON dbo.tbl_RecordAssets.RecordID = dbo.tbl_Hazards.HazardID " &
                 "WHERE(dbo.tbl_RecordAssets.RecordTypeID = 1) And (dbo.tbl_RecordAssets.Removed = 0) AND (dbo.tbl_RecordAssets.AssetID = @AssetID) " &
                 "UNION " &
                 "SELECT dbo.tbl_RecordAssets.RecordID, dbo.tbl_RecordAssets.RecordTypeID, 'Incident' AS RecordType, dbo.tbl_Incidents.DateEntered, dbo.tbl_Incidents.Description FROM dbo.tbl_RecordAssets LEFT OUTER JOIN dbo.tbl_Incidents ON dbo.tbl_RecordAssets.RecordID = dbo.tbl_Incidents.IncidentID " &
                 "WHERE (dbo.tbl_RecordAssets.RecordTypeID = 2) AND (dbo.tbl_RecordAssets.Removed = 0) AND (dbo.tbl_RecordAssets.AssetID = @AssetID) " &
                 "ORDER BY dbo.tbl_RecordAssets.RecordID "

        Dim dsData As DataSet = New DataSet
        ' The one asset id parameter serves both halves of the union.
        dsData = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL, New SqlParameter("@AssetID", intAssetID))
        dgData.DataSource = dsData.Tables(0).DefaultView
        dgData.DataBind()
        dsData.Dispose()
        dsData = Nothing
    End Function

    ''' <summary>
    ''' Links an asset to a record without adding a second row for the same triple. An existing
    ''' link, removed or not, is reactivated with an UPDATE; otherwise a new row is inserted.
    ''' Returns the number of rows affected.
    ''' </summary>
    Function Add_Asset(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal intAssetID As Integer, ByVal intSiteID As Integer) As Integer

        Dim intRowCount As Integer = 0
        Dim bolAssetExists As Boolean = True
        Dim intValue As Integer
        ' Matches regardless of Removed, so a link removed earlier is found and revived.
        strSQL = "SELECT AssetID FROM tbl_RecordAssets WHERE RecordID = " & intRecordID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString & " AND AssetID = " & intAssetID.ToString
        Dim objDataReader As SqlDataReader
        objDataReader = SqlHelper.ExecuteReader(strConnect, CommandType.Text, strSQL)
        ' A found row sets bolAssetExists to False, which selects the UPDATE below; True leads to
        ' the INSERT.
        If objDataReader.Read() Then
            'record exists
            bolAssetExists = False
        End If
        objDataReader.Close()
        objDataReader = Nothing
        intValue = Math.Pow(2, intSiteID)

        If bolAssetExists = True Then
            ' New rows carry the configured site id, Removed = 0 and the same SysReplication value
            ' the update branch writes.
            strSQL = "INSERT INTO tbl_RecordAssets (RecordID, RecordTypeID, SiteID, AssetID, Removed, SysReplication) VALUES (" & intRecordID.ToString & ", " & intRecordTypeID.ToString & ", " & intSiteID.ToString & ", " & intAssetID.ToString & ", 0, " & intValue.ToString & ")"
        Else
            strSQL = "UPDATE tbl_RecordAssets SET Removed = 0, SysReplication = " & intValue.ToString & " WHERE AssetID = " & intAssetID.ToString & " AND RecordID = " & intRecordID.ToString & " AND RecordTypeID = " & intRecordTypeID.ToString
        End If

        intRowCount = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
        Return (intRowCount)

    End Function

End Class
