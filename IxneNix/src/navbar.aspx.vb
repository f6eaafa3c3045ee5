Option Explicit On 

Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls


Public Class navbar
    Inherits System.Web.UI.Page

    ' Declare Variables
    Dim strSQL As String
    Dim objDataSet As New DataSet
    Dim strConnect As String = ConfigurationSettings.AppSettings("DSN")
    Dim hshSystemLabels As New Hashtable
    Dim oSecurityCheck As New SecurityCheck()
    Protected WithEvents txtDisplayMode As System.Web.UI.HtmlControls.HtmlInputHidden

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Perform Security Check
        Dim intRecordID As Int32
        If oSecurityCheck.RunCheck Then
            intRecordID = oSecurityCheck.UserID
        Else
            intRecordID = -1
            Response.Redirect("denied.aspx")
        End If

        ' System Labels
        hshSystemLabels = Application("OHS_LABELS")

        Page.DataBind()

    End Sub

End Class
