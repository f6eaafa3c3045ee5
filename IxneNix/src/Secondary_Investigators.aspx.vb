' Renders a form of five secondary-investigator text boxes with OK and Cancel buttons, and on each
' load wires every box's keydown event to the client-side function cmdResetInvestigator with that
' box's own number.
Option Strict Off
Option Explicit On
Imports System.Web.UI

Public Class Secondary_Investigators
    Inherits System.Web.UI.Page

    Protected WithEvents btnOK As System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' The five text inputs are declared out of numeric order, but each is wired by its name's
    ''' number, not by declaration order.
    ''' </summary>
    Protected WithEvents txtSecondaryInvestigator1 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnCancel As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtSecondaryInvestigator3 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSecondaryInvestigator4 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSecondaryInvestigator5 As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtSecondaryInvestigator2 As System.Web.UI.HtmlControls.HtmlInputText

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

        ' This runs on every request, postbacks included, so each box keeps its keydown handler;
        ' the argument 1 to 5 lets one client function tell which box fired.
        txtSecondaryInvestigator1.Attributes.Add("onkeydown", "cmdResetInvestigator(1)")
        txtSecondaryInvestigator2.Attributes.Add("onkeydown", "cmdResetInvestigator(2)")
        txtSecondaryInvestigator3.Attributes.Add("onkeydown", "cmdResetInvestigator(3)")
        txtSecondaryInvestigator4.Attributes.Add("onkeydown", "cmdResetInvestigator(4)")
        txtSecondaryInvestigator5.Attributes.Add("onkeydown", "cmdResetInvestigator(5)")

    End Sub


End Class
