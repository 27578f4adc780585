Imports cylatia.Options
Imports cylatia.MailFolders
Imports cylatia
Imports cylatia.Folders

Imports System.Data

Namespace Enterprise
''' <summary>
''' Code-behind for the dialog that adds, renames or deletes one mail folder. Page_Load reads the
''' session and query string into the page fields on every request, and the button handlers use
''' those fields afterwards. ASP.NET runs Load before postback click events, so gFolderVirtualRoot
''' is already set when btnOK_Click or btnCancel_Click runs.
''' </summary>
Public Class Managefolder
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


    Public oOptions As Options
    Public gPostOffice, CurrentFolderName, gPassword, gUsername, WebMailWebPath, gOldFolderName As String
    Public oLanguageTokens As LanguageTokens
    Public oUtilities As New Utilities
    ''' <summary>
    ''' "\" stands for the user's own folder tree. Page_Load always overwrites it with "\" or
    ''' "Public" before anything reads it.
    ''' </summary>
    Dim gFolderVirtualRoot As String = "\"
    Protected WithEvents txtFolderName As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnOK As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents liWindowTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents ddlParentFolder As System.Web.UI.WebControls.DropDownList

    Protected UscCapImgFolders As uscCapImgFolders

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim FolderAction, tName, FolderPath As String
        Dim iPos As Integer

        ' A missing session value has length 0, so an expired login is sent to the timeout page
        ' before any session credentials are used.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If

        gPostOffice = Session("POSTOFFICE")
        gUsername = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        'get request at root - personal, public...
        If Request("Root") = "" Then
            gFolderVirtualRoot = "\"
        ElseIf UCase(Request("Root")) = "PUBLIC" Then
            gFolderVirtualRoot = "Public"
        Else
            'root is User root by default
            gFolderVirtualRoot = "\"
        End If

        ' In the public tree the path gets the "Public" prefix. For example, RelativeFolderPath
        ' "\Projects" becomes "Public\Projects". ListParentFolders builds public item values the
        ' same way, so this path can match a dropdown value.
        If (gFolderVirtualRoot = "Public") Then
            FolderPath = gFolderVirtualRoot & Request("RelativeFolderPath")
        Else
            FolderPath = Request("RelativeFolderPath")
        End If

        gOldFolderName = Request("CurrentFolder")

        ' Len returns 0 for a missing query value, so Trim is only called on an actual string.
        If Len(gOldFolderName) > 0 Then
            gOldFolderName = gOldFolderName.Trim
        End If

        Dim oRegistry As New RegistryAccess

        'Read the code page to use
        tName = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") _
            + "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"

        oLanguageTokens = New LanguageTokens(tName)

        ' Setup runs only on the first request. On postback the textbox and dropdown keep their
        ' state from view state, and the list is not filled a second time.
        If Not Page.IsPostBack Then

            'build a safe focus script to set focus to the name of the folder 
            Dim strScript As String = "<script language=JavaScript>" & vbCrLf
            strScript = strScript & "var oText=document.getElementById('" & txtFolderName.UniqueID & "');" & vbCrLf
            strScript = strScript & "if (oText != null)" & vbCrLf
            strScript = strScript & "oText.focus();" & vbCrLf
            strScript = strScript & "</script>"
            Me.RegisterStartupScript("FocusScript", strScript)

            txtFolderName.Text = gOldFolderName
            ListParentFolders()

            ' iPos is the position of the last backslash and is 0 when there is none. For
            ' "\Work\Reports" it is 6, so Left(FolderPath, 5) gives the parent "\Work".
            iPos = InStrRev(FolderPath, "\", , vbBinaryCompare)

            FolderAction = Request("FolderAction")

            If FolderAction = "Add" Then
                liWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-AddNew]")

                ' When adding, the folder the user came from becomes the suggested parent. A path
                ' with no backslash selects the root entry, which is always at index 0.
                If oUtilities.InstrCount(FolderPath, "\") < 1 Then
                    ddlParentFolder.SelectedIndex = 0
                Else
                    'Locate it in the list
                    ddlParentFolder.SelectedValue = FolderPath
                End If
            ElseIf FolderAction = "Edit" Then
                ' Renaming needs a real current folder. An empty name or the "no folders"
                ' placeholder text sends the user back to the folder list.
                If Len(Request("CurrentFolder")) <= 0 Or Request("CurrentFolder") = oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]") Then
                    Response.Redirect("ManageFolders.aspx")
                End If
                CurrentFolderName = Request("CurrentFolder")

                ' One backslash means a top-level folder, so its parent is the root entry. Deeper
                ' paths select everything before the last backslash, and iPos is then at least 2.
                If oUtilities.InstrCount(FolderPath, "\") <= 1 Then
                    ddlParentFolder.SelectedIndex = 0
                Else
                    'Locate it in the list
                    ddlParentFolder.SelectedValue = Left(FolderPath, iPos - 1)
                End If
                ' The parent is locked because a rename only changes the name, using
                ' RelativeFolderPath from the request.
                ddlParentFolder.Enabled = False

                liWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-RenameFolder]")

            ElseIf FolderAction = "Delete" Then
                If Len(Request("CurrentFolder")) <= 0 Or Request("CurrentFolder") = oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]") Then
                    Response.Redirect("ManageFolders.aspx")
                End If
                CurrentFolderName = Request("CurrentFolder")

                If oUtilities.InstrCount(FolderPath, "\") <= 1 Then
                    ddlParentFolder.SelectedIndex = 0
                Else
                    'Locate it in the list
                    ddlParentFolder.SelectedValue = Left(FolderPath, iPos - 1)
                End If

                ' For a delete, the name and parent are shown only for confirmation and cannot be
                ' edited.
                txtFolderName.ReadOnly = True
                ddlParentFolder.Enabled = False

                liWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-RemoveFolder]")
            End If
        End If
    End Sub

    'FUNCTION FOR POPULATING THE DROPDOWNLIST
    Private Sub ListParentFolders()

        Dim dsFolderNames As DataSet
        Dim dr As DataRow
        Dim oFolders As New MailFolders
        Dim iNoOfSlashes As Integer
        Dim tmpFullName As Object

        ' The root item always comes first, with gFolderVirtualRoot as its value. This is why
        ' SelectedIndex 0 means the root elsewhere in the page.
        ddlParentFolder.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-RootFolder]"), gFolderVirtualRoot))

        If gFolderVirtualRoot = "Public" Then
            ' For the public tree the query path starts with a leading backslash, unlike
            ' gFolderVirtualRoot.
            dsFolderNames = oFolders.GetFolders(gPostOffice, gUsername, gPassword, "\Public")
        Else
            'root is User root by default
            dsFolderNames = oFolders.GetFolders(gPostOffice, gUsername, gPassword, gFolderVirtualRoot)
        End If


        If dsFolderNames.Tables(0).Rows.Count > 0 Then
            For Each dr In dsFolderNames.Tables(0).Rows
                ' The uppercased full path is checked against the built-in folders. Matching rows
                ' are left out of the parent list, so they cannot be chosen as a parent.
                tmpFullName = UCase(dr("FolderParentRelativePath") & dr("FolderName"))
                If tmpFullName <> "\INBOX" Then
                    If tmpFullName <> "\DELETED ITEMS" Then
                        If tmpFullName <> "\CONTACTS" Then
                            If tmpFullName <> "\DRAFTS" Then
                                If tmpFullName <> "\SENT ITEMS" Then
                                    If tmpFullName <> "\CALENDAR" Then
                                        ' The indent depth comes from the number of
                                        ' backslash-separated fields in the parent path, minus
                                        ' two, so deeper folders are shown further in.
                                        iNoOfSlashes = oUtilities.GetFieldCount(dr("FolderParentRelativePath"), "\") - 2



                                        If UCase(gFolderVirtualRoot) = "PUBLIC" Then
                                            ' Public values get the same "Public" prefix as
                                            ' FolderPath in Page_Load, so SelectedValue lookups
                                            ' match.
                                            ddlParentFolder.Items.Add(New ListItem(oUtilities.GetIndentSpaces(iNoOfSlashes) & dr("FolderName"), gFolderVirtualRoot & dr("FolderParentRelativePath") & dr("FolderName")))
                                        Else
                                            ddlParentFolder.Items.Add(New ListItem(oUtilities.GetIndentSpaces(iNoOfSlashes) & dr("FolderName"), dr("FolderParentRelativePath") & dr("FolderName")))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim FolderAction, tFolderPath As String
        Dim oFolder As New CylaTia.Folders.MailFolder

        ' The postoffice root path is passed in from the session if one is stored, and the value
        ' the folder object ends with is saved back after each action.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oFolder.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        If (gFolderVirtualRoot = "Public") Then
            tFolderPath = gFolderVirtualRoot & Request("RelativeFolderPath")
        Else
            tFolderPath = Request("RelativeFolderPath")
        End If

        FolderAction = Request("FolderAction")

        'CREATE A FOLDER
        If FolderAction = "Add" Then


            ' A folder named "PUBLIC", ignoring case, is skipped without a message. The page still
            ' redirects with Action=Notify.
            If UCase(txtFolderName.Text) <> "PUBLIC" Then
                ' The new folder's parent comes from the dropdown value, not from
                ' RelativeFolderPath.
                oFolder.CreateFolder(gPostOffice, gUsername, gPassword, ddlParentFolder.SelectedValue, txtFolderName.Text)
            End If


            Session("POSTOFFICE_ROOT_PATH") = oFolder.PostofficeRootPath
            oFolder = Nothing
            Response.Redirect("ManageFolders.aspx?Action=Notify" & "&Root=" & gFolderVirtualRoot)

            'RENAME A FOLDER
        ElseIf FolderAction = "Edit" Then

            If UCase(txtFolderName.Text) <> "PUBLIC" Then
                ' The rename targets the folder path from the request. Only the new name comes
                ' from the textbox.
                oFolder.RenameFolder(gPostOffice, gUsername, gPassword, tFolderPath, txtFolderName.Text)
            End If

            Session("POSTOFFICE_ROOT_PATH") = oFolder.PostofficeRootPath
            oFolder = Nothing
            Response.Redirect("ManageFolders.aspx?Action=Notify" & "&Root=" & gFolderVirtualRoot)

            'DELETE FOLDER
        ElseIf FolderAction = "Delete" Then
            ' Delete has no "PUBLIC" name check and acts on the request path directly.
            oFolder.DeleteFolder(gPostOffice, gUsername, gPassword, tFolderPath)
            Session("POSTOFFICE_ROOT_PATH") = oFolder.PostofficeRootPath
            oFolder = Nothing
            Response.Redirect("ManageFolders.aspx?Action=Notify" & "&Root=" & gFolderVirtualRoot)
        End If


    End Sub

    'USER NAVIGATION IF HE WANTS TO ABORT 
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Root is kept in the URL so the folder list reopens on the same tree.
        Response.Redirect("ManageFolders.aspx" & "?Root=" & gFolderVirtualRoot)
    End Sub

    'DO NOTHING...
    Private Sub dlFolder_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlParentFolder.SelectedIndexChanged

    End Sub


End Class
End Namespace
