Option Strict On
Option Explicit On

Public Class recordtypemain
    Inherits System.Web.UI.Page
    Protected WithEvents LiteralTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents ltTab1 As System.Web.UI.WebControls.Literal
    Private hshSystemLabels As New Hashtable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            hshSystemLabels = CType(Application("OHS_LABELS"), Hashtable)

            LiteralTitle.Text = "System Record Types"

            ltTab1.Text = Replace("<TD class=`tabselected` id=`tabcell` title=`Record Types` noWrap tagname=`1`>&nbsp;&nbsp;Record Types&nbsp;&nbsp;</TD>", "`", Chr(34))

        End If
        Page.DataBind()
    End Sub

End Class
