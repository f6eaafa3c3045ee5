' Lists the hazards linked to one incident and lets a posted form add or remove a single link,
' with every write scoped to the site ID from AppSettings. Page_Load first runs the security
' check. For a request with no body it reads the incident from the query string; for a posted form
' it reads hidden fields, checks incident access, then applies the add or delete. Either way it
' calls Show_Hazards to fill dgHazards. CheckHazard takes each bound grid item's arguments,
' attaches client script calls to the row and its delete button, and formats the hazard's entry
' date.
Imports Microsoft.ApplicationBlocks.Data    'Reference to Data Access Application Block
Imports IxneNix.CustFunc
Imports System.Web.UI.WebControls
Public Class Incident_Hazards
    Inherits System.Web.UI.Page

    Protected WithEvents dgHazards As System.Web.UI.WebControls.DataGrid

    Dim strSQL As String
    Dim strConnect As String = System.Configuration.ConfigurationSettings.AppSettings("DSN")
    ''' <summary>
    ''' Chooses the date layout in CheckHazard: 1 puts the month first, and any other value puts the
    ''' day first.
    ''' </summary>
    Dim intRegion As Integer = System.Configuration.ConfigurationSettings.AppSettings("Region")
    ''' <summary>
    ''' Site written into every inserted link and matched by every delete.
    ''' </summary>
    Dim intSiteID As Integer = System.Configuration.ConfigurationSettings.AppSettings("SiteID")
    Dim intMode As Integer = 0
    Dim intIncidentID As Integer
    Dim intHazardID As Integer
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

        intIncidentID = 0
        intHazardID = 0

        ' Response.Redirect ends the response by default, so nothing below runs after a failed
        ' check.
        If Not oSecurityCheck.RunCheck() Then Response.Redirect("denied.aspx")

        ' No body means nothing was posted, so the page only lists links. An absent or non-numeric
        ' incident id stays 0, and the page lists links stored under incident 0.
        If Request.TotalBytes = 0 Then

            If IsNumeric(Request.QueryString("incidentid")) Then
                intIncidentID = Request.QueryString("incidentid")
            End If

            Call Show_Hazards(intIncidentID)
            Page.DataBind()

        Else

            ' A missing or non-numeric hdnMode falls back to 0, which is the delete branch below.
            If IsNumeric(Request.Form("hdnMode")) Then
                intMode = Request.Form("hdnMode")
            Else
                intMode = 0
            End If

            If IsNumeric(Request.Form("hdnIncidentID")) Then
                intIncidentID = Request.Form("hdnIncidentID")
            Else
                intIncidentID = 0
            End If
            ' The incident access check runs before either write, so a user without access never
            ' reaches Delete_HazardLink or Add_HazardLink.
            If oSecurityCheck.CheckIncident(intIncidentID, oSecurityCheck.UserID) = 0 Then Response.Redirect("denied.aspx")

            If IsNumeric(Request.Form("hdnHazardID")) Then
                intHazardID = Request.Form("hdnHazardID")
            Else
                intHazardID = 0
            End If
            ' Modes other than 0 and 1, or a zero incident or hazard id, change nothing and only
            ' redisplay the list.
            Select Case intMode
                Case 0 'Delete mode
                    If (intIncidentID <> 0) And (intHazardID <> 0) Then
                        Call Delete_HazardLink(intIncidentID, intHazardID, intSiteID)
                    End If
                Case 1 'Add Mode
                    If (intIncidentID <> 0) And (intHazardID <> 0) Then
                        Call Add_HazardLink(intIncidentID, intHazardID, intSiteID)
                    End If
            End Select
            Call Show_Hazards(intIncidentID)
            Page.DataBind()
        End If

    End Sub

    Public Function Show_Hazards(ByVal intIncidentID As Integer)

        Dim dsHazards As DataSet

        ' The subquery matches both HazardID and SiteID. A link with no matching hazard row for
        ' that site gets a null DateEntered, and CheckHazard then leaves that label untouched.
        strSQL = "SELECT tbl_IncidentHazards.IncidentID, tbl_IncidentHazards.SiteID, tbl_IncidentHazards.HazardID, " _
        & "(select DateEntered from tbl_Hazards where HazardID = tbl_IncidentHazards.HazardID AND SiteID = tbl_IncidentHazards.SiteID) " _
        & "AS DateEntered FROM tbl_IncidentHazards WHERE IncidentID = " _
        & intIncidentID.ToString & " ORDER BY HazardID"

        dsHazards = New DataSet

        dsHazards = SqlHelper.ExecuteDataset(strConnect, CommandType.Text, strSQL)
        dgHazards.DataSource = dsHazards.Tables(0).DefaultView
        dgHazards.DataBind()

    End Function

    Public Function Delete_HazardLink(ByVal intIncidentID As Integer, ByVal intHazrdID As Integer, ByVal intSiteID As Integer) As Integer
        Dim intDeleted As Integer = 0

        strSQL = "DELETE FROM tbl_IncidentHazards WHERE IncidentID = " _
        & intIncidentID.ToString & " AND HazardID = " & intHazardID.ToString & " AND SiteID = " & intSiteID.ToString
        ' Returns the number of rows removed, which is 0 when no link matched.
        intDeleted = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)

        Return intDeleted

    End Function

    Public Function Add_HazardLink(ByVal intIncidentID As Integer, ByVal intHazardID As Integer, ByVal intSiteID As Integer) As Integer

        Dim intInserted As Integer = 0
        ' Removing any existing link first means adding the same hazard again still leaves a
        ' single row.
        Call Delete_HazardLink(intIncidentID, intHazardID, intSiteID)
        ' Values follow the column order IncidentID, SiteID, HazardID. For example, incident 12,
        ' site 3 and hazard 7 give "(12, 3, 7 )".
        Dim strValues As String = "(" & intIncidentID.ToString & ", " & intSiteID.ToString & ", " & intHazardID.ToString & " )"
        strSQL = "INSERT INTO tbl_IncidentHazards (IncidentID, SiteID, HazardID) VALUES " & strValues
        intInserted = SqlHelper.ExecuteNonQuery(strConnect, CommandType.Text, strSQL)
        Return intInserted

    End Function

    Public Sub CheckHazard(ByVal objSender As Object, ByVal objArgs As DataGridItemEventArgs)
        'Checks the dgHazards datagrid for bound items (records), sets the delete button
        'and formats the DateEntered based on regional settings for display.

        Dim objDateEntered As DateTime
        Dim objHtmlInputRemove As System.Web.UI.HtmlControls.HtmlInputButton
        Dim objDateLabel As Label
        Dim strDateEntered As String

        'If item is a record (not a header or footer) then proceed
        If objArgs.Item.ItemType = ListItemType.AlternatingItem Or objArgs.Item.ItemType = ListItemType.Item Then

            'objDataRowView, holds the entire DataRow object that is being processed in the Data Bound data grid
            'This can be used to reference any particular value in the incoming datarow and format the display
            Dim objDataRowView As DataRowView
            objDataRowView = objArgs.Item.DataItem()

            'Assign the onclick attribute for the row
            objArgs.Item.Attributes("onclick") = "cmdRecordClick(this);"
            objArgs.Item.Attributes("ondblclick") = "cmdRecordDblClick(this);"

            objHtmlInputRemove = objArgs.Item.FindControl("btnDelete")
            ' Hands the row's incident and hazard ids, each quoted, to the client-side delete
            ' handler.
            Dim strJScriptCall As String = "cmdDelHazardLink('" & objDataRowView("IncidentID") & "', '" & objDataRowView("HazardID") & "');"
            objHtmlInputRemove.Attributes.Add("onclick", strJScriptCall)

            objDateLabel = objArgs.Item.FindControl("dateEntered")

            'Format the DateEntered based on the regional settings of the client.
            If Not IsDBNull(objDataRowView("DateEntered")) Then
                objDateEntered = objDataRowView("DateEntered")
                ' For example, the fifth of March at 2:07:09 in the afternoon shows as 03/05/…
                ' 2:07:09 PM under region 1, and as 05/03/… 2:07:09 PM under any other region.
                Select Case intRegion
                    Case 1
                        strDateEntered = Format(objDateEntered, "MM/dd/yyyy h:mm:ss tt")
                    Case 2
                        strDateEntered = Format(objDateEntered, "dd/MM/yyyy h:mm:ss tt")
                    Case Else
                        strDateEntered = Format(objDateEntered, "dd/MM/yyyy h:mm:ss tt")
                End Select
                objDateLabel.Text = strDateEntered
            End If


        End If

    End Sub

End Class
