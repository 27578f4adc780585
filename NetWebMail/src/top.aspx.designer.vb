Option Strict Off
Option Explicit On


Partial Public Class top

    '''<summary>
    '''Required field for WebControl hlLogoff
    '''</summary>
    Protected WithEvents hlLogoff As System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Required field for WebControl hlOption
    '''</summary>
    Protected WithEvents hlOption As System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Required field for WebControl hlDelete
    '''</summary>
    Protected WithEvents hlDelete As System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Required field for WebControl imgCompose
    '''</summary>
    Protected WithEvents imgCompose As System.Web.UI.WebControls.Image

    '''<summary>
    '''Required field for WebControl imgCheckInbox
    '''</summary>
    Protected WithEvents imgCheckInbox As System.Web.UI.WebControls.Image

    '''<summary>
    '''Required field for WebControl imgLogoff
    '''</summary>
    Protected WithEvents imgLogoff As System.Web.UI.WebControls.Image

    '''<summary>
    '''Required field for WebControl imgOption
    '''</summary>
    Protected WithEvents imgOption As System.Web.UI.WebControls.Image

    '''<summary>
    '''Required field for WebControl imgDelete
    '''</summary>
    Protected WithEvents imgDelete As System.Web.UI.WebControls.Image

    '''<summary>
    '''Required field for WebControl hlCompose
    '''</summary>
    Protected WithEvents hlCompose As System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Required field for WebControl lblCompose
    '''</summary>
    Protected WithEvents lblCompose As System.Web.UI.WebControls.Label

    '''<summary>
    '''Required field for WebControl hlCheckInbox
    '''</summary>
    Protected WithEvents hlCheckInbox As System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''Required field for WebControl lblCheckInbox
    '''</summary>
    Protected WithEvents lblCheckInbox As System.Web.UI.WebControls.Label

    '''<summary>
    '''Required field for WebControl lblOptions
    '''</summary>
    Protected WithEvents lblOptions As System.Web.UI.WebControls.Label

    '''<summary>
    '''Required field for WebControl lblDelete
    '''</summary>
    Protected WithEvents lblDelete As System.Web.UI.WebControls.Label

    '''<summary>
    '''Required field for WebControl lblLogOff
    '''</summary>
    Protected WithEvents lblLogOff As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

End Class
