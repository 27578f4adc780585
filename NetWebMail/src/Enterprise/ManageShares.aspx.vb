' Lists the signed-in user's shared resources in a list box and sends add and edit requests to
' ManageShare.aspx, passing on the incoming SelectedIndex query value so that page can link back
' here. Page_Load hides the whole page when the security object disallows sharing. Otherwise it
' reads the mailbox and postoffice from session and binds the list on the first request only.
' ListShares and the delete handler both copy those two values into the security object before
' calling it, so they rely on Page_Load having set them earlier in the same request.
Imports System.Web.UI.WebControls

Namespace Enterprise
  Public Class ManageShares
    Inherits System.Web.UI.Page
    Protected WithEvents btnDelete As System.Web.UI.WebControls.Button

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
      'CODEGEN: This method call is required by the Web Form Designer
      'Do not modify it using the code editor.
      InitializeComponent()
    End Sub

#End Region


    Protected WithEvents Shares As System.Web.UI.WebControls.ListBox
    Public DV As DataView
    Private designerPlaceholderDeclaration As System.Object
    Dim gMailbox As String
    Dim gPostoffice As String
    Public oSecurity As New CylaTia.Security
    Protected WithEvents uscTabBar As uscTabBarOptions

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      ' When sharing is disallowed the page renders nothing and returns before the session values
      ' or the list are loaded.
      If Not (oSecurity.AllowSharing) Then
        Me.Visible = False
        Exit Sub
      End If

      gMailbox = Session("AUTH_USERNAME")
      gPostoffice = Session("AUTH_ACCOUNT")
      ' An empty AUTH_ACCOUNT falls back to the POSTOFFICE session value.
      If gPostoffice = "" Then gPostoffice = Session("POSTOFFICE")

      uscTabBar.DisplayTabBar()

      ' Binding only on the first request keeps the posted list selection, which edit and delete
      ' read through SelectedValue; rebinding on postback would replace the items before the click
      ' handlers run.
      If (Not Page.IsPostBack) Then
        Call ListShares(Shares)
      End If
    End Sub


    Protected WithEvents btnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As System.Web.UI.WebControls.Button

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
      Response.Redirect("ManageShare.aspx?SelectedIndex=" & Request("SelectedIndex") & "&Mode=Add")
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
      ' The Resource parameter carries the selected item's value, which ListShares binds to the
      ' DESCRIPTION column.
      Response.Redirect("ManageShare.aspx?SelectedIndex=" & Request("SelectedIndex") & "&Mode=Edit&Resource=" & Shares.SelectedValue)
    End Sub


    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click

      Dim sShare As String
      oSecurity.CurrentPostoffice = gPostoffice
      oSecurity.CurrentUser = gMailbox
      sShare = Shares.SelectedValue
      oSecurity.RemoveShare(sShare)

      ' The list is rebound so the removed share no longer appears.
      Call ListShares(Shares)
    End Sub

    Sub ListShares(ByRef lsShares As ListBox)

      oSecurity.CurrentPostoffice = gPostoffice
      oSecurity.CurrentUser = gMailbox

      DV = oSecurity.GetShares("")

      lsShares.DataSource = DV
      lsShares.DataTextField = "RESOURCE"
      lsShares.DataValueField = "DESCRIPTION"

      ' A Nothing result hides the list, and GetSharesAnnotation tests that visibility to decide
      ' whether to emit its no-shares message.
      If DV Is Nothing Then
        Shares.Visible = False
      Else
        Shares.Visible = True
        Shares.DataBind()
      End If

    End Sub

    Public Function GetSharesAnnotation()
      Dim s
      ' Returns the message markup only while the list is hidden, and Nothing otherwise.
      If Shares.Visible = False Then
        s = "<CENTER><BR><BR>&nbsp;[ME_TXT-NoSharedResources]&nbsp;<BR><BR><BR></CENTER>"
      End If
      Return s
    End Function

    Public Function GetCSSURL() As String
      Dim s As String
      ' The skin session value is used as a path prefix: "skins/blue/" gives "skins/blue/me.css".
      s = Session("skin") & "me.css"
      Return s
    End Function

  End Class
End Namespace
