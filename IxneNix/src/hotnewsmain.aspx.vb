''' <summary>
''' Gates an admin page for hot news: only administrators, or members of the queue for the record
''' type given in the query string, get past Page_Load, and everyone else is redirected to the
''' denied page. On first load it stores the requested record type ID in a hidden field. In display
''' mode 1 it hides the button column, widens the frame cell and shows the Apply button, then binds
''' the page.
''' </summary>
Public Class hotnewsmain
    Inherits System.Web.UI.Page

    Protected WithEvents btnAdd As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnEdit As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRemove As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnRefresh As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnApply As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents hdnRecordTypeID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents cellIFRAME As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents cellButtons As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents hdnQueueID As System.Web.UI.HtmlControls.HtmlInputHidden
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
        Dim dmode As Integer
        Dim intRecordTypeID As Integer
        Dim bIsAdmin As Boolean = False
        Dim bIsQueueAdvisor As Boolean = False

        'run security check
        If oSecurityCheck.RunCheck Then
            'Get admin info

            If oSecurityCheck.IsAdministrator Then
                bIsAdmin = True
            Else
                ' AndAlso means the queue check and CInt run only when the query string value is
                ' numeric, so a missing or non-numeric ID leaves the user as neither admin nor
                ' advisor.
                If IsNumeric(Request.QueryString("recordtypeid")) AndAlso oSecurityCheck.IsQueueMember(CInt(Request.QueryString("recordtypeid"))) Then
                    intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
                    bIsQueueAdvisor = True
                End If
            End If

        Else
            Response.Redirect("../../denied.aspx")
        End If


        'check to see if is admin, else deny
        If Not bIsAdmin And Not bIsQueueAdvisor Then
            ' Covers users who passed the security check but are neither administrators nor
            ' members of the requested queue.
            Response.Redirect("../../denied.aspx")
        End If

        If Not Page.IsPostBack Then


            btnApply.Visible = False

            ' A missing or non-numeric ID becomes 0, which is then what the hidden field carries.
            If IsNumeric(Request.QueryString("recordtypeid")) Then
                intRecordTypeID = CInt(Request.QueryString("recordtypeid"))
            Else
                intRecordTypeID = 0
            End If

            hdnRecordTypeID.Value = intRecordTypeID.ToString

            If IsNumeric(Request.QueryString("dmode")) Then
                dmode = CInt(Request.QueryString("dmode"))

                ' Only dmode 1 changes the layout; any other number keeps the default buttons.
                If dmode = 1 Then
                    'hide buttons
                    cellButtons.Visible = False
                    cellIFRAME.ColSpan = 2
                    btnApply.Visible = True
                End If

            End If

        End If

        Page.DataBind()



    End Sub


End Class
