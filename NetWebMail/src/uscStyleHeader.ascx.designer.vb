Partial Public Class uscStyleHeader

    '''<summary>
    '''ltHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ltHeader As Global.System.Web.UI.WebControls.Literal
End Class
