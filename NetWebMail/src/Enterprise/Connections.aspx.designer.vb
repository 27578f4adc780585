Option Strict On
Option Explicit On


Namespace Enterprise
Partial Public Class Connections

    '''<summary>
    '''dgConnections control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents dgConnections As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''uscTabBar control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents uscTabBar As Global.NetWebMail.Enterprise.uscTabBarOptions

    '''<summary>
    '''btnAdd control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents btnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''tblConnectionList control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents tblConnectionList As Global.System.Web.UI.WebControls.Table
End Class
End Namespace
