' Manages the sharing of one mail folder: a drop-down selects the folder, and a grid lists the
' mailboxes that have access to it. In Edit mode the drop-down is locked to the single Resource
' from the query string and the share button is hidden. Otherwise ListFolders fills the drop-down
' with the user's folders. Every handler copies the session mailbox and postoffice into the
' security object before calling it, and strips one leading backslash from the folder value. After
' a change, RebindData reloads the grid: btnAdd shares the folder and grants a named mailbox
' access, while the grid command removes one grant.
Imports System.Web.UI.WebControls

Public Class ManageShare
  Inherits System.Web.UI.Page
  Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
  Protected WithEvents btnBack As System.Web.UI.WebControls.Button
  Protected WithEvents CheckBox1 As System.Web.UI.WebControls.CheckBox
  Protected WithEvents btnShare As System.Web.UI.WebControls.Button
  Protected WithEvents Resource As System.Web.UI.WebControls.DropDownList
  Protected WithEvents CheckBox2 As System.Web.UI.WebControls.CheckBox
  Protected WithEvents btnAdd As System.Web.UI.WebControls.Button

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

  Protected WithEvents dgConnections As System.Web.UI.WebControls.DataGrid
  Private designerPlaceholderDeclaration As System.Object
  Dim sLanguageTokensMapFilePath As String
  Public oSecurity As New CylaTia.Security
  Public oLanguageTokens As CylaTia.LanguageTokens
  Dim DV As DataView
  Dim gMailbox As String
  Dim gPostoffice As String
  Dim oRegistry As CylaTia.RegistryAccess
  Public oUitilities As New CylaTia.Utilities


  Protected WithEvents uscTabBar As NetWebMail.Enterprise.uscTabBarOptions

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      If Not (oSecurity.AllowSharing) Then
          Me.Visible = False
          Exit Sub
      End If


      'Put user code to initialize the page here
      oRegistry = New CylaTia.RegistryAccess
      ' The token map path is the registry application directory plus a name carrying the session
      ' language; language "en" gives "\Webmail-enterprise.net-tokens-en.map" appended to that
      ' directory.
      sLanguageTokensMapFilePath = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"

      oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensMapFilePath)

      gMailbox = Session("AUTH_USERNAME")
      gPostoffice = Session("AUTH_ACCOUNT")
      If gPostoffice = "" Then gPostoffice = Session("POSTOFFICE")


    uscTabBar.DisplayTabBar()

    If (Not Page.IsPostBack) Then

      ' In Edit mode the drop-down holds exactly one item, so the folder cannot change and the
      ' grid always shows that resource's grants.
      If (Request("Mode") = "Edit") Then
        'only allow the same resource since it cant be changed
        Resource.Items.Clear()
        Resource.Items.Add(New ListItem(Request("Resource"), Request("Resource")))
        Resource.SelectedValue = Request("Resource")
        Call RebindData()

        Resource.Enabled = False
        btnShare.Visible = False
      Else

        Resource.Enabled = True
        Call ListFolders(Resource)
        ' Selecting the first item gives RebindData a folder value to look up on the first
        ' display.
        Resource.SelectedIndex = 0
        btnShare.Visible = True

        Call RebindData()
      End If

    End If

  End Sub

  Private Sub Resource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Resource.SelectedIndexChanged
    ' Reloads the grid for the newly chosen folder.
    Call RebindData()
  End Sub

  Public Function ShowUserName(ByVal sUser As String) As String

    ' Errors are ignored and execution continues with the next statement, so a failing token
    ' lookup does not raise to the caller.
    On Error Resume Next

    If Right(sUser, 2) = "/*" Then
      Dim s = oLanguageTokens.GetTokenValue("[ME_TXT-AllPostofficeUsers]")
      ShowUserName = "(" & s & ")"
    Else
      ShowUserName = sUser
    End If


  End Function

  Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
    Response.Redirect("ManageShares.aspx?SelectedIndex=" & Request("SelectedIndex"))
  End Sub

  Private Sub btnShare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShare.Click
    Dim sMailBox As String = Request("ME_MAILBOX_NAME")
    Dim sAccess = Request("ME_ACCESS")
    oSecurity.CurrentPostoffice = gPostoffice
    oSecurity.CurrentUser = gMailbox

    If (Resource.SelectedValue <> "") Then
      Dim sResource As String = Resource.SelectedValue

      ' Strips one leading backslash from the folder path, so "\Inbox\Sub" becomes "Inbox\Sub".
      If Left(sResource, 1) = "\" Then
        sResource = Mid(sResource, 2)
      End If

      ' The share is added and the browser returns to the list only when a folder is selected;
      ' with an empty selection the click does nothing.
      oSecurity.AddShare(sResource, "")

      Response.Redirect("ManageShares.aspx?SelectedIndex=" & Request("SelectedIndex"))
    End If

  End Sub

  Public Function GetShareAnnotation()
    Dim s
    ' Emits the no-access message only while RebindData has hidden the grid; otherwise it returns
    ' Nothing.
    If dgConnections.Visible = False Then
      s = "<CENTER><BR><BR>&nbsp;[ME_TXT-NoAccessToOthers]&nbsp;<BR></CENTER>"
    End If
    Return s
  End Function

  Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
    Dim sMailBox As String = Request("ME_MAILBOX_NAME")
    Dim sAccess = Request("ME_ACCESS")
    oSecurity.CurrentPostoffice = gPostoffice
    oSecurity.CurrentUser = gMailbox

    If (Resource.SelectedValue <> "") Then
      Dim sResource As String = Resource.SelectedValue

      If Left(sResource, 1) = "\" Then
        sResource = Mid(sResource, 2)
      End If

      oSecurity.AddShare(sResource, "")

      Dim ResourceName As String, Mailbox As String
      ' The key joins postoffice, owner mailbox and folder: "PO1", "user1" and "Inbox" give
      ' "SF:PO1/user1/Inbox". Only the grantee mailbox is upper-cased, so "po1" and "user2" give
      ' "PO1/USER2".
      ResourceName = "SF:" & gPostoffice & "/" & gMailbox & "/" & sResource
      Mailbox = UCase(gPostoffice) & "/" & UCase(Request("ME_MAILBOX_NAME"))

      ' The share is added whatever is posted, but access is granted only when a mailbox name was
      ' posted.
      If Request("ME_MAILBOX_NAME") <> "" Then

        ' Any ME_ACCESS value other than "FULL", compared case-insensitively, grants read-only
        ' "R".
        If UCase(Request("ME_ACCESS")) = "FULL" Then
          oSecurity.SetAccess(ResourceName, Mailbox, "F")
        Else
          oSecurity.SetAccess(ResourceName, Mailbox, "R")
        End If

        Call RebindData()


      End If

    End If

  End Sub

  ''' <summary>
  ''' Removes the grant of the mailbox shown in the first cell of the clicked grid row. The resource
  ''' key is built in the same "SF:postoffice/mailbox/folder" form that btnAdd passes to SetAccess.
  ''' </summary>
  Sub dgConnections_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
    Dim sMailBox As String = Request("ME_MAILBOX_NAME")
    Dim sAccess = Request("ME_ACCESS")
    oSecurity.CurrentPostoffice = gPostoffice
    oSecurity.CurrentUser = gMailbox

    Dim sResource As String = Resource.SelectedValue

    If sResource <> "" Then
      If Left(sResource, 1) = "\" Then
        sResource = Mid(sResource, 2)
      End If

    End If


    Dim ResourceName As String
    ResourceName = "SF:" & gPostoffice & "/" & gMailbox & "/" & sResource


    oSecurity.RemoveAccess(ResourceName, e.Item.Cells(0).Text)

    Call RebindData()
  End Sub

  Function GetACLText(ByVal ACL As String) As String

    ' Any ACL string containing "F" reads as full access; every other string, including an empty
    ' one, reads as read-only.
    If InStr(1, ACL, "F") > 0 Then
      Return oLanguageTokens.GetTokenValue("[ME_TXT-FullAccess]")
    Else
      Return oLanguageTokens.GetTokenValue("[ME_TXT-ReadOnlyAccess]")

    End If
  End Function

  ''' <summary>
  ''' When the drop-down has no selected value, GetAccess is skipped and DV keeps whatever it holds
  ''' in this request; that is Nothing if no earlier lookup ran, which hides the grid.
  ''' </summary>
  Public Function RebindData()
    oSecurity.CurrentUser = gMailbox
    oSecurity.CurrentPostoffice = gPostoffice

    Dim sResource As String = Resource.SelectedValue

    If Resource.SelectedValue <> "" Then
      If Left(sResource, 1) = "\" Then
        sResource = Mid(sResource, 2)
      End If

      DV = oSecurity.GetAccess(sResource, "")
    End If


    If DV Is Nothing Then
      dgConnections.Visible = False
    Else
      dgConnections.Visible = True
      dgConnections.DataSource = DV
      dgConnections.DataBind()
    End If

  End Function


  Private Sub ListFolders(ByRef lbFolders As DropDownList)


    ' A missing username in session sends the browser to the timeout page, and the redirect ends
    ' the request.
    If Len(Session("AUTH_USERNAME")) <= 0 Then
      Response.Redirect("Timeout.aspx")
    End If

      Dim dsFolders As DataSet
      Dim row As DataRow
      Dim i As Integer
      Dim lIndents As Integer
      Dim PostOffice As String
      Dim AuthUser As String
      Dim AuthPassword As String
      Dim FolderName As String
      Dim FolderPath As String

      PostOffice = Session("POSTOFFICE")
      AuthUser = Session("AUTH_USERNAME")
      AuthPassword = Session("AUTH_PASSWORD")

      ' Retrieve the list of folders
      Dim fldrs As CylaTia.MailFolders
      fldrs = New CylaTia.MailFolders
      ' The postoffice root path is cached in session: a stored value is passed to the folder
      ' reader, and the reader's value is written back after GetFolders for later requests.
      If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
        fldrs.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
      End If

      dsFolders = fldrs.GetFolders(PostOffice, AuthUser, AuthPassword, "\")
      Session("POSTOFFICE_ROOT_PATH") = fldrs.PostofficeRootPath

      lbFolders.Items.Clear()

      ' list them in the folder drop down
      If dsFolders.Tables(0).Rows.Count > 0 Then
        For Each row In dsFolders.Tables(0).Rows
          ' Indentation grows with the number of backslash-separated fields in the parent path, so
          ' nested folders appear further to the right.
          lIndents = oUitilities.GetFieldCount(row("FolderParentRelativePath"), "\") - 2
          i += 1
          FolderName = row("FolderName").ToString
          ' Each item's value is the parent path plus the folder name; the share handlers and
          ' RebindData strip its leading backslash.
          FolderPath = row("FolderParentRelativePath").ToString & FolderName
          lbFolders.Items.Add(New ListItem(oUitilities.GetIndentSpaces(lIndents) & FolderName, FolderPath))
        Next
      End If

      ' The counter i counts the listed rows. When it is zero, one placeholder item with the
      ' translated no-folders text as both its text and its value is added, and the drop-down is
      ' disabled.
      If i <= 0 Then
        lbFolders.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]"), oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]")))
        lbFolders.Enabled = False
      End If

  End Sub

End Class
