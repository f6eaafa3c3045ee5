Option Strict On
Option Explicit On


Partial Public Class IncidentType_InjuryIllness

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
    '''txtAdditionalNotes control.
    '''</summary>
    Protected WithEvents txtAdditionalNotes As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''hdnIncidentID control.
    '''</summary>
    Protected WithEvents hdnIncidentID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnIncidentTypeID control.
    '''</summary>
    Protected WithEvents hdnIncidentTypeID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''lstMedicalAttention control.
    '''</summary>
    Protected WithEvents lstMedicalAttention As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lstNatureOfInjuryDisease control.
    '''</summary>
    Protected WithEvents lstNatureOfInjuryDisease As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lstBodilyLocation control.
    '''</summary>
    Protected WithEvents lstBodilyLocation As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lstAgencyOfInjuryDisease control.
    '''</summary>
    Protected WithEvents lstAgencyOfInjuryDisease As Global.System.Web.UI.WebControls.ListBox

    '''<summary>
    '''lstMechanismOfInjuryDisease control.
    '''</summary>
    Protected WithEvents lstMechanismOfInjuryDisease As Global.System.Web.UI.WebControls.ListBox
End Class
