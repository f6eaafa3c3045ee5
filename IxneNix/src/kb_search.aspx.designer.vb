Partial Public Class kb_search

    '''<summary>
    '''ltResults control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltResults As Global.System.Web.UI.WebControls.Literal
End Class
