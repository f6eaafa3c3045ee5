Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Microsoft.ApplicationBlocks.Data

Public Class reportsmain
    Inherits System.Web.UI.Page

    Protected WithEvents txtDMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnEdit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRefresh As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnApply As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cellIFRAME As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cellButtons As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents SysReportFrame As System.Web.UI.HtmlControls.HtmlGenericControl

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

    ''' <summary>
    ''' dmode stays 0 when the query value is missing or not numeric, which gives the normal layout
    ''' with side buttons.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        Dim dmode As Integer

        'we will check if the user has clicked on the delete mode nav icon and display the appropriate frame
        If Page.IsPostBack = False Then 'on page load
            'initialize

            btnApply.Visible = False


            If IsNumeric(Request.QueryString("dmode")) Then 'if the dmode is set
                ' CInt rounds fractions, so "1.4" also gives delete mode; a number outside Integer
                ' range throws.
                dmode = CInt(Request.QueryString("dmode"))

                'if dmode set
                If dmode = 1 Then '1=delete mode
                    cellButtons.Visible = False
                    ' With the button cell hidden, the frame spans both columns.
                    cellIFRAME.ColSpan = 2
                    btnApply.Visible = True
                End If
            End If

            ' The hidden field posts the mode back with the form.
            txtDMode.Value = dmode.ToString

            ' The list receives the same value as the hidden field.
            SysReportFrame.Attributes.Add("SRC", "report_list.aspx?dmode=" + dmode.ToString)
        End If
        Page.DataBind()
    End Sub
End Class
