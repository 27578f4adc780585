Partial Public Class uscListFolders

    '''<summary>
    '''rptFolders control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents rptFolders As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''liMessage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents liMessage As Global.System.Web.UI.WebControls.Literal
End Class
