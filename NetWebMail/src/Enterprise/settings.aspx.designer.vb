Namespace Enterprise
    Partial Public Class Settings

        '''<summary>
        '''dlDefaultAddress control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dlDefaultAddress As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''dlCharSet control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dlCharSet As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''dlTimeZone control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents dlTimeZone As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''chkAutoSignature control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAutoSignature As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''txtAutoSignature control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtAutoSignature As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''ltStatus control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ltStatus As Global.System.Web.UI.WebControls.Literal

        '''<summary>
        '''btnSubmit control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.Button

        '''<summary>
        '''lblFriendlyName control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblFriendlyName As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''txtNumberOfMessagesDisplayed control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtNumberOfMessagesDisplayed As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''chkMoveDeletedMessages control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkMoveDeletedMessages As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''chkClearDeletedItems control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkClearDeletedItems As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''chkAlloNewWindows control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAlloNewWindows As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''txtFriendlyName control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtFriendlyName As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''ddlMessageFormat control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddlMessageFormat As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''chkAllowNewWindows control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkAllowNewWindows As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''Label1 control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''uscTabBar control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents uscTabBar As uscTabBarOptions
    End Class
End Namespace
