Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class ModalForm
    Inherits System.Web.UI.Page

    Public strPageTitle As String
    Public strFormURL As String
    Public strWindowWidth As String = "100%"
    Public strWindowHeight As String = "100%"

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
        If Not Page.IsPostBack Then
            'Get the Form URL Query String
            If Request.QueryString("FormURL") <> "" Then
                strFormURL = Request.QueryString("FormURL")
            End If
            'Get the Window Title Query String
            If Request.QueryString("PageTitle") <> "" Then
                strPageTitle = Request.QueryString("PageTitle")
            End If
            'Get the Window Width and Height
            If Request.QueryString("Width") <> "" Then
                strWindowWidth = Request.QueryString("Width")
            End If
            If Request.QueryString("Height") <> "" Then
                strWindowHeight = Request.QueryString("Height")
            End If
        End If
        EnableViewState = False
        DataBind()
    End Sub

End Class
