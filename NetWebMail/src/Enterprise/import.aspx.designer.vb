Option Strict On
Option Explicit On


Namespace Enterprise
Partial Public Class import

    '''<summary>
    '''txtFile control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents txtFile As Global.System.Web.UI.HtmlControls.HtmlInputFile
End Class
End Namespace
