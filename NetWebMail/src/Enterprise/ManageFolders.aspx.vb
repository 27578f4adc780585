Option Explicit On 

Imports cylatia.Options
Imports cylatia.MailFolders
Imports cylatia
Imports System.Data


Namespace Enterprise
''' <summary>
''' Shows either the user's folder tree or the public folder tree in a list box, leaving out the
''' top-level system folders. Every add, edit or delete goes to ManageFolder.aspx through the query
''' values Root, FolderAction, CurrentFolder and RelativeFolderPath.
''' </summary>
Public Class ManageFolders
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Loaded from the per-language token map in Page_Load. ListFolders reads it only when no
    ''' folder can be listed, so it must be set before ListFolders runs.
    ''' </summary>
    Public oLanguageTokens As LanguageTokens
    ''' <summary>
    ''' Supplies the field-count and indent helpers that ListFolders uses to turn a folder's parent
    ''' path into indent spaces.
    ''' </summary>
    Public oUitilities As New Utilities
    Protected WithEvents lbFolders As System.Web.UI.WebControls.ListBox
    ''' <summary>
    ''' Holds either "\" for the user's own root or "Public". It is set again from the Root query
    ''' value on every request, postbacks included, and is passed back as Root in every redirect.
    ''' </summary>
    Dim gFolderVirtualRoot As String = "\"
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As System.Web.UI.WebControls.Button

    Protected UscCapImgFolders As uscCapImgFolders

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oRegistry As New RegistryAccess
        Dim tName As String

        'Read the code page to use
        tName = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") _
            + "\Webmail-default.net-tokens-" & Session("lang") & ".map"

        ' The map file name joins the registry's application directory with the session's lang
        ' value. For example, lang "en" gives "...\Webmail-default.net-tokens-en.map".
        oLanguageTokens = New LanguageTokens(tName)

        'get request at root - personal, public...
        If Request("Root") = "" Then
            gFolderVirtualRoot = "\"
        ElseIf UCase(Request("Root")) = "PUBLIC" Then
            ' The comparison is made in upper case, so Root=public and Root=Public both select the
            ' public tree. Any other non-empty value falls to the user root below.
            gFolderVirtualRoot = "Public"
        Else
            'root is User root by default
            gFolderVirtualRoot = "\"
        End If


        ' The list is filled only on the first request. On postbacks the list box keeps its items
        ' through view state, which is what lets SelectedItem be read below and in the button
        ' handlers.
        If Not Page.IsPostBack Then
            'build a safe focus script to set focus to the first button 
            Dim strScript As String = "<script language=JavaScript>" & vbCrLf
            strScript = strScript & "var oText=document.getElementById('" & btnAdd.UniqueID & "');" & vbCrLf
            strScript = strScript & "if (oText != null)" & vbCrLf
            strScript = strScript & "oText.focus();" & vbCrLf
            strScript = strScript & "</script>"
            ' Registered under the key FocusScript, so registering it a second time in the same
            ' request adds no second copy.
            Me.RegisterStartupScript("FocusScript", strScript)

            ' A double-click posts the page back with the list box's UniqueID as __EVENTTARGET and
            ' an empty argument. The Else branch below checks for exactly that target.
            lbFolders.Attributes.Add("ondblClick", "__doPostBack('" & lbFolders.UniqueID & "','')")
            ListFolders()
        Else
            If Request("__EVENTTARGET") = lbFolders.UniqueID Then
                If Not lbFolders.SelectedItem Is Nothing Then
                    ' Uses the same query as btnEdit_Click. The shown text, including its indent
                    ' spaces, goes as CurrentFolder, and the item's value, the full relative path,
                    ' goes as RelativeFolderPath.
                    Response.Redirect("ManageFolder.aspx" & "?Root=" & gFolderVirtualRoot & "&FolderAction=Edit" & "&CurrentFolder=" & Server.UrlEncode(lbFolders.SelectedItem.Text) & "&RelativeFolderPath=" & Server.UrlEncode(lbFolders.SelectedItem.Value))
                End If
            End If
        End If
    End Sub

    'List the folders and sub-folders into the listbox
    Private Sub ListFolders()
        Dim tmpFullName As String
        Dim dr As DataRow
        Dim dsFolderNames As DataSet
        Dim iFolderNum As Integer
        Dim tFolderName, tFolderPath As String
        Dim gUsername As String
        Dim gPostOffice As String
        Dim gPassword As String
        Dim iNoOfSlashes As Integer


        ' Response.Redirect ends the request, so with no signed-in user name the folder lookup
        ' below never runs.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If

        gPostOffice = Session("POSTOFFICE")
        gUsername = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        Dim oFolders As New MailFolders

        ' A root path cached in the session by an earlier call is handed to MailFolders. The path
        ' it holds after GetFolders is written back, so later pages reuse it.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        If gFolderVirtualRoot = "Public" Then
            dsFolderNames = oFolders.GetFolders(gPostOffice, gUsername, gPassword, "\Public")
        Else
            'root is User root by default
            dsFolderNames = oFolders.GetFolders(gPostOffice, gUsername, gPassword, gFolderVirtualRoot)
        End If

        Session("POSTOFFICE_ROOT_PATH") = oFolders.PostofficeRootPath

        ' With zero rows nothing is added, not even the NoFolders entry. That entry appears only
        ' when rows exist but every one of them is a system folder.
        If dsFolderNames.Tables(0).Rows.Count > 0 Then

            For Each dr In dsFolderNames.Tables(0).Rows
                ' The full name is the parent path plus the folder name, in upper case. For
                ' example, parent "\" and name "Inbox" give "\INBOX". Only top-level folders with
                ' these six names are skipped, so "\Work\Inbox" is still listed.
                tmpFullName = UCase(dr("FolderParentRelativePath").ToString & dr("FolderName").ToString)
                If tmpFullName <> "\CONTACTS" Then
                    If tmpFullName <> "\INBOX" Then
                        If tmpFullName <> "\SENT ITEMS" Then
                            If tmpFullName <> "\DELETED ITEMS" Then
                                If tmpFullName <> "\DRAFTS" Then
                                    If tmpFullName <> "\CALENDAR" Then
                                        ' The indent depth is the field count of the parent path
                                        ' split on "\", minus 2. Deeper parents give more fields
                                        ' and so more indent spaces.
                                        iNoOfSlashes = oUitilities.GetFieldCount(dr("FolderParentRelativePath"), "\") - 2
                                        iFolderNum = iFolderNum + 1
                                        tFolderName = dr("FolderName").ToString
                                        tFolderPath = dr("FolderParentRelativePath").ToString & tFolderName
                                        ' The indent is in the text only. The value keeps the
                                        ' plain relative path, which the redirects send as
                                        ' RelativeFolderPath.
                                        lbFolders.Items.Add(New ListItem(oUitilities.GetIndentSpaces(iNoOfSlashes) & tFolderName, tFolderPath))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' iFolderNum starts at 0 and counts only the folders actually listed. When none were
            ' listed, a single disabled entry shows the NoFolders token as both its text and its
            ' value.
            If iFolderNum <= 0 Then
                lbFolders.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]"), oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]")))
                lbFolders.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' With a folder selected, the new folder is added under that folder's path. With none
    ''' selected, ManageFolder.aspx gets no RelativeFolderPath.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        If Not lbFolders.SelectedItem Is Nothing Then
            Response.Redirect("ManageFolder.aspx" & "?Root=" & gFolderVirtualRoot & "&FolderAction=Add" & "&RelativeFolderPath=" & Server.UrlEncode(lbFolders.SelectedItem.Value))
        Else
            Response.Redirect("ManageFolder.aspx" & "?Root=" & gFolderVirtualRoot & "&FolderAction=Add")
        End If
    End Sub

    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        ' With nothing selected the click does nothing and the page simply renders again.
        If Not lbFolders.SelectedItem Is Nothing Then
            Response.Redirect("ManageFolder.aspx" & "?Root=" & gFolderVirtualRoot & "&FolderAction=Edit" & "&CurrentFolder=" & Server.UrlEncode(lbFolders.SelectedItem.Text) & "&RelativeFolderPath=" & Server.UrlEncode(lbFolders.SelectedItem.Value))
        End If
    End Sub

    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        ' Builds the same query as Edit, and only FolderAction differs.
        If Not lbFolders.SelectedItem Is Nothing Then
            Response.Redirect("ManageFolder.aspx" & "?Root=" & gFolderVirtualRoot & "&FolderAction=Delete" & "&CurrentFolder=" & Server.UrlEncode(lbFolders.SelectedItem.Text) & "&RelativeFolderPath=" & Server.UrlEncode(lbFolders.SelectedItem.Value))
        End If
    End Sub
End Class
End Namespace
