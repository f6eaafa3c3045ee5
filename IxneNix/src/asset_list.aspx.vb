' Shows the asset list in the dgAssets grid, filtered by a starting letter on one chosen column
' and sorted by a chosen column, and lets an administrator delete an asset. All work happens on
' the first request, and postbacks do nothing in Page_Load. Page_Load may call Delete_Asset, then
' Set_Assets reads filter, orderbyid and alpha from the query string, runs the query through
' SqlHelper and rewrites the column headers as sort links. CheckAsset runs for each bound row,
' adding client click handlers and a region-dependent date.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.ApplicationBlocks.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class asset_list
    Inherits System.Web.UI.Page
    Protected WithEvents dgAssets As System.Web.UI.WebControls.DataGrid

    Dim strSQL As String
    Private strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Converted implicitly to Integer when the page is created; CheckAsset uses it to choose the
    ''' date layout.
    ''' </summary>
    Private intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    ''' <summary>
    ''' Used only to gate deletion in Page_Load.
    ''' </summary>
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
        If Not Me.Page.IsPostBack Then
            ' -----------------------------------------------------------------
            ' Get the Query String that tells which asset to display
            ' -----------------------------------------------------------------
            If IsNumeric(Request.QueryString("del")) AndAlso CInt(Request.QueryString("del")) = 1 Then
                ' Deletion also needs a numeric assetid, a passing RunCheck and the administrator
                ' flag. If any condition fails the delete is skipped and the list is still shown.
                If IsNumeric(Request.QueryString("assetid")) Then
                    If oSecurityCheck.RunCheck Then
                        If oSecurityCheck.IsAdministrator Then Delete_Asset(CInt(Request.QueryString("assetid")))
                    End If
                End If
            End If

            ' -----------------------------------------------------------------
            ' Fill the datagrid with the data required
            ' -----------------------------------------------------------------
            Set_Assets()

            Page.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Deletes one asset row by ID. The ID is an Integer, so the concatenated SQL can hold only
    ''' digits and an optional minus sign.
    ''' </summary>
    Function Delete_Asset(ByVal intAssetID As Integer)
        Dim intRows As Integer
        Dim strSQL As String = "DELETE FROM tbl_Assets WHERE AssetID = " & intAssetID.ToString

        intRows = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
    End Function

    ''' <summary>
    ''' Builds the list query from three query-string values, each with a default. It binds the
    ''' grid, then turns the headers into sort links that reverse direction for the current column.
    ''' </summary>
    Function Set_Assets()
        Dim intStart As Integer
        Dim intLoop As Integer
        Dim intNewOrder As Integer
        Dim intFilter As Integer
        Dim intOrderBy As Integer
        Dim intOrder(10) As Integer
        Dim objDataSet As DataSet
        Dim oUtils1 As New utils1
        Dim strStart As String
        Dim strOrderBy As String
        Dim strMenuItem As String

        ' -----------------------------------------------------------------
        ' Get the field to filter by, default to 1
        ' -----------------------------------------------------------------
        intFilter = 1
        If IsNumeric(Request.QueryString("filter")) Then
            intFilter = CInt(Request.QueryString("filter"))
        End If
        ' filter picks the column matched against the starting letter: 1 is the display ID, 2 the
        ' surname and 3 the first name, and anything else falls back to the display ID.
        Select Case intFilter
            Case 1 : strMenuItem = "tbl_Assets.AssetDisplayID"
            Case 2 : strMenuItem = "tbl_Assets.Surname"
            Case 3 : strMenuItem = "tbl_Assets.FirstName"
            Case Else : strMenuItem = "tbl_Assets.AssetDisplayID"
        End Select

        ' -----------------------------------------------------------------
        ' Get the field to Order By, default to 1
        ' -----------------------------------------------------------------
        intOrderBy = 1
        If IsNumeric(Request.QueryString("orderbyid")) Then
            intOrderBy = CInt(Request.QueryString("orderbyid"))
        End If
        ' orderbyid carries both column and direction: its absolute value picks the column and a
        ' negative value adds DESC. For example, -5 gives ORDER BY AssignedTo DESC, while 0 or 12
        ' give AssetDisplayID.
        Select Case Math.Abs(intOrderBy)
            Case 1 : strOrderBy = "AssetDisplayID"
            Case 2 : strOrderBy = "AssetType"
            Case 3 : strOrderBy = "Model"
            Case 4 : strOrderBy = "SerialNumber"
            Case 5 : strOrderBy = "AssignedTo"
            Case 6 : strOrderBy = "BDepartment"
            Case 7 : strOrderBy = "Location"
            Case 8 : strOrderBy = "AssetStatus"
            Case 9 : strOrderBy = "LastUpdated"
            Case Else : strOrderBy = "AssetDisplayID"
        End Select
        If intOrderBy < 0 Then strOrderBy = strOrderBy & " DESC"

        ' -----------------------------------------------------------------
        ' Get the Characters that the AssetID is to start with.
        ' -----------------------------------------------------------------
        If IsNumeric(Request.QueryString("alpha")) Then
            ' alpha 1 to 26 maps to A to Z through Chr(alpha + 64), so 3 gives "C". 27 clears the
            ' letter so that no WHERE clause is added, and any other number, or a missing value,
            ' falls back to "A".
            intStart = CInt(Request.QueryString("alpha"))
            If intStart = 27 Then
                strStart = ""
            Else
                If intStart < 1 Or intStart > 26 Then intStart = 1
                strStart = Chr(intStart + 64)
            End If
        Else
            intStart = 1
            strStart = Chr(intStart + 64)
        End If

        ' AssignedTo joins first name and surname, and correlated subqueries fetch the type and
        ' status names, so each row carries the text the grid shows and sorts on.
        strSQL = "SELECT tbl_Assets.AssetID, tbl_Assets.AssetDisplayID, tbl_Assets.Model, tbl_Assets.Location, " & _
                 "tbl_Assets.BDepartment, tbl_Assets.AssetTypeID, tbl_Assets.AssetStatusID, tbl_Assets.SerialNumber, " & _
                 "(tbl_Assets.FirstName + ' ' + tbl_Assets.Surname) AS AssignedTo, tbl_Assets.LastUpdated, " & _
                 "(select AssetType from tbl_AssetTypes where AssetTypeID = tbl_Assets.AssetTypeID) AS AssetType, " & _
                 "(select AssetStatus from tbl_AssetStatus where AssetStatusID = tbl_Assets.AssetStatusID) AS AssetStatus " & _
                 "FROM tbl_Assets"
        ' For example, filter 2 with alpha 2 appends WHERE tbl_Assets.Surname Like 'B%'. The
        ' letter comes from Chr, so only A to Z can appear inside the quotes.
        If strStart <> "" Then strSQL = strSQL & " WHERE " & strMenuItem & " Like '" & strStart & "%'"
        strSQL = strSQL & " ORDER BY " & strOrderBy
        objDataSet = New DataSet()
        ' The data set returned by SqlHelper replaces the one just created, and its first table
        ' feeds the grid.
        objDataSet = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        dgAssets.DataSource = objDataSet.Tables(0).DefaultView
        dgAssets.DataBind()

        ' -----------------------------------------------------------------
        ' Set up the Sort links on the Datagrid header
        ' -----------------------------------------------------------------
        For intLoop = 1 To 10
            ' Each header link carries the orderbyid to request next. The current sort column gets
            ' its value negated so a second click reverses it, and every other column gets its own
            ' positive index. For example, orderbyid 3 gives intOrder(3) = -3 and intOrder(1) = 1,
            ' while orderbyid -3 gives intOrder(3) = 3.
            If intLoop = Math.Abs(intOrderBy) Then
                intNewOrder = intOrderBy * -1
            Else
                intNewOrder = intLoop
            End If
            intOrder(intLoop) = intNewOrder
        Next
        ' Grid columns 0 to 8 use intOrder(1) to intOrder(9), matching the numbers in the
        ' orderbyid Select Case. Each link calls the client function cmdSort, and its text passes
        ' through oUtils1.ConvertQuotes before use.
        dgAssets.Columns(0).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(1).ToString & ");' title='Click to sort'>AssetID</a>")
        dgAssets.Columns(1).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(2).ToString & ");' title='Click to sort'>Type</a>")
        dgAssets.Columns(2).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(3).ToString & ");' title='Click to sort'>Model</a>")
        dgAssets.Columns(3).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(4).ToString & ");' title='Click to sort'>Serial No.</a>")
        dgAssets.Columns(4).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(5).ToString & ");' title='Click to sort'>Assigned To</a>")
        dgAssets.Columns(5).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(6).ToString & ");' title='Click to sort'>Department</a>")
        dgAssets.Columns(6).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(7).ToString & ");' title='Click to sort'>Location</a>")
        dgAssets.Columns(7).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(8).ToString & ");' title='Click to sort'>Status</a>")
        dgAssets.Columns(8).HeaderText = oUtils1.ConvertQuotes("<a href='javascript:cmdSort(" & intOrder(9).ToString & ");' title='Click to sort'>Last Updated</a>")
        objDataSet.Dispose()
        objDataSet = Nothing
    End Function

    ''' <summary>
    ''' Runs for each grid item but acts only on data rows.
    ''' </summary>
    Sub CheckAsset(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then
            Dim objDataRowView As DataRowView = objArgs.Item.DataItem
            Dim lblDate As Label
            Dim strDate As String
            Dim dtmLastUpdated As DateTime
            Dim intAssetID As Integer = 0
            Dim strAssetDisplayID As String = ""

            ' -----------------------------------------------------------------
            ' Add on Client Side Attributes
            ' -----------------------------------------------------------------
            If Not IsDBNull(objDataRowView("AssetID")) Then intAssetID = CInt(objDataRowView("AssetID"))
            If Not IsDBNull(objDataRowView("AssetDisplayID")) Then
                strAssetDisplayID = CStr(objDataRowView("AssetDisplayID"))
                ' Escapes the display ID for a single-quoted JavaScript string inside the onclick
                ' attribute. Backslashes go first so that the backslashes added by the later
                ' replacements are not doubled. CR, LF, U+2028 and U+2029 are replaced because a
                ' JavaScript string literal may not hold raw line terminators.
                strAssetDisplayID = Replace(strAssetDisplayID, "\", "\\")
                strAssetDisplayID = Replace(strAssetDisplayID, "'", "\'")
                strAssetDisplayID = Replace(strAssetDisplayID, vbCr, "\r")
                strAssetDisplayID = Replace(strAssetDisplayID, vbLf, "\n")
                strAssetDisplayID = Replace(strAssetDisplayID, ChrW(&H2028), "\u2028")
                strAssetDisplayID = Replace(strAssetDisplayID, ChrW(&H2029), "\u2029")
            End If
            ' onclick passes both the ID and the escaped display ID, and ondblclick passes only
            ' the ID. A null AssetID is sent as 0 and a null display ID as an empty string.
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this, '" & intAssetID.ToString & "', '" & strAssetDisplayID & "');"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this, '" & intAssetID.ToString & "');"

            ' -----------------------------------------------------------------
            ' Display the date
            ' -----------------------------------------------------------------
            lblDate = objArgs.Item.FindControl("lastdate")
            If Not IsDBNull(objDataRowView("LastUpdated")) Then
                dtmLastUpdated = CDate(objDataRowView("LastUpdated"))
                ' Region 1 writes month-first dates and every other value day-first; a null
                ' LastUpdated leaves the label unchanged.
                Select Case intRegion
                    Case 1 : strDate = Format(dtmLastUpdated, "MM/dd/yyyy h:mm:ss tt")
                    Case 2 : strDate = Format(dtmLastUpdated, "dd/MM/yyyy h:mm:ss tt")
                    Case Else : strDate = Format(dtmLastUpdated, "dd/MM/yyyy h:mm:ss tt")
                End Select
                lblDate.Text = strDate
            End If
        End If
    End Sub

End Class
