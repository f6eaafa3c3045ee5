Imports System.Web.UI.WebControls

Public Class colourpalette

    Inherits System.Web.UI.Page
    Public intAlertID As Integer
    Public strAlertColour As String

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

        intAlertID = 0
        strAlertColour = ""


        ' On postback nothing is read, so the ID stays 0, the colour stays "" and nothing is
        ' bound.
        If Not Page.IsPostBack Then

            ' CInt rounds to even, so an aid of "2.5" gives 2.
            If IsNumeric(Request.QueryString("aid")) Then intAlertID = CInt(Request.QueryString("aid"))
            strAlertColour = Server.HtmlEncode(Trim(Request.QueryString("cval")))
            ' A missing or blank cval falls back to white.
            If strAlertColour = "" Then strAlertColour = "FFFFFF"
            Page.DataBind()

        End If

    End Sub


End Class
