Option Strict Off
Option Explicit On

Partial Public Class Read

    '''<summary>
    '''hlReply control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlReply As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlReplyAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlReplyAll As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlForward control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlForward As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''hlDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hlDelete As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''imgReply control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgReply As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''imgReplyAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgReplyAll As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''imgForward control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgForward As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''imgDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents imgDelete As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''lblReply control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblReply As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblReplyAll control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblReplyAll As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblForward control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblForward As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''lblDelete control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents lblDelete As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''litImageAttachments control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litImageAttachments As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''uscTabBarRead control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscTabBarRead As Global.NetWebMail.uscTabBarMessage
End Class
