Partial Public Class uscTabBarMessage

    '''<summary>
    '''litTabBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litTabBar As Global.System.Web.UI.WebControls.Literal
End Class
