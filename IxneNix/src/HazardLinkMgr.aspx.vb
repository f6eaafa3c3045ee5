Public Class HazardLinkMgr
    Inherits System.Web.UI.Page

    Dim intIncidentID As Integer

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtFilename As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents hdnIncidentID As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        intIncidentID = 0

        If Not Page.IsPostBack Then

            If IsNumeric(Request.QueryString("incidentid")) Then intIncidentID = CInt(Request.QueryString("incidentid"))

            If intIncidentID = 0 Then
                Server.Transfer("denied.aspx")
            End If

            hdnIncidentID.Value = intIncidentID.ToString

        Else
            If IsNumeric(hdnIncidentID.Value) Then intIncidentID = CInt(hdnIncidentID.Value)
        End If

        Page.DataBind()

    End Sub

End Class
