Option Strict On
Option Explicit On


Partial Public Class IncidentType_NearMiss

    '''<summary>
    '''LiteralTitle control.
    '''</summary>
    Protected WithEvents LiteralTitle As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''btnOK control.
    '''</summary>
    Protected WithEvents btnOK As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''btnCancel control.
    '''</summary>
    Protected WithEvents btnCancel As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''txtNotes control.
    '''</summary>
    Protected WithEvents txtNotes As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''hdnIncidentID control.
    '''</summary>
    Protected WithEvents hdnIncidentID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnIncidentTypeID control.
    '''</summary>
    Protected WithEvents hdnIncidentTypeID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
End Class
