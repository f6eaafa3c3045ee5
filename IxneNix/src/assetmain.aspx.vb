Public Class assetmain
    Inherits System.Web.UI.Page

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
            ' Hidden unless display mode 1 turns it on; a missing or other mode keeps it hidden.
            btnApply.Visible = False
            If IsNumeric(Request.QueryString("dmode")) Then
                ' Decimal text passes IsNumeric and CInt rounds it, so "1.6" selects mode 2.
                ' Numbers other than 1 or 2 keep the default layout.
                Select Case CInt(Request.QueryString("dmode"))
                    Case 1
                        Me.cellButtons.Visible = False
                        ' Span 2 lets the frame take the column of the hidden button cell.
                        Me.cellIFRAME.ColSpan = 2
                        Me.btnApply.Visible = True
                    Case 2
                        Me.cellButtons.Visible = False
                        Me.cellIFRAME.ColSpan = 2
                        Me.btnApply.Visible = False
                End Select
            End If
        End If
        Me.DataBind()
    End Sub

End Class
