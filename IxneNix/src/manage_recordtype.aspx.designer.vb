Partial Public Class manage_recordtype
    Inherits System.Web.UI.Page

    '''<summary>
    '''txtContactDefault5 control.
    '''</summary>
    Protected WithEvents txtContactDefault5 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtContactDefault6 control.
    '''</summary>
    Protected WithEvents txtContactDefault6 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtContactDefault7 control.
    '''</summary>
    Protected WithEvents txtContactDefault7 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtContactDefault8 control.
    '''</summary>
    Protected WithEvents txtContactDefault8 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtContactDefault9 control.
    '''</summary>
    Protected WithEvents txtContactDefault9 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtContactDefault10 control.
    '''</summary>
    Protected WithEvents txtContactDefault10 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''hdnContactID1 control.
    '''</summary>
    Protected WithEvents hdnContactID1 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID2 control.
    '''</summary>
    Protected WithEvents hdnContactID2 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID3 control.
    '''</summary>
    Protected WithEvents hdnContactID3 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID4 control.
    '''</summary>
    Protected WithEvents hdnContactID4 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID5 control.
    '''</summary>
    Protected WithEvents hdnContactID5 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID6 control.
    '''</summary>
    Protected WithEvents hdnContactID6 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID7 control.
    '''</summary>
    Protected WithEvents hdnContactID7 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID8 control.
    '''</summary>
    Protected WithEvents hdnContactID8 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID9 control.
    '''</summary>
    Protected WithEvents hdnContactID9 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''hdnContactID10 control.
    '''</summary>
    Protected WithEvents hdnContactID10 As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''cboxSignOff1_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff1_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff2_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff2_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff3_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff3_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff4_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff4_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff5_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff5_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff6_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff6_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff7_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff7_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff8_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff8_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff9_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff9_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff10_1 control.
    '''</summary>
    Protected WithEvents cboxSignOff10_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff1_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff1_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff2_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff2_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff3_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff3_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff4_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff4_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff5_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff5_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff6_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff6_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff7_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff7_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff8_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff8_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff9_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff9_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff10_2 control.
    '''</summary>
    Protected WithEvents cboxSignOff10_2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff1_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff1_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff2_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff2_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff3_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff3_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff4_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff4_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff5_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff5_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff6_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff6_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff7_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff7_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff8_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff8_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff9_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff9_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff10_3 control.
    '''</summary>
    Protected WithEvents cboxSignOff10_3 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff1_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff1_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff2_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff2_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff3_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff3_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff4_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff4_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff5_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff5_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff6_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff6_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff7_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff7_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff8_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff8_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff9_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff9_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff10_4 control.
    '''</summary>
    Protected WithEvents cboxSignOff10_4 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff1_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff1_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff2_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff2_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff3_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff3_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff4_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff4_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff5_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff5_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff6_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff6_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff7_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff7_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff8_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff8_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff9_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff9_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxSignOff10_5 control.
    '''</summary>
    Protected WithEvents cboxSignOff10_5 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxNew1_1 control.
    '''</summary>
    Protected WithEvents cboxNew1_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxNew2_1 control.
    '''</summary>
    Protected WithEvents cboxNew2_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxNew3_1 control.
    '''</summary>
    Protected WithEvents cboxNew3_1 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''cboxNew4_1 control.
    '''</summary>
    Protected WithEvents cboxNew4_1 As Global.System.Web.UI.WebControls.CheckBox

End Class
