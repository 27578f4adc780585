Imports CylaTia

Namespace Enterprise
''' <summary>
''' Lists the contacts of the selected mailbox folder or the post office directory in a paged,
''' sortable grid, and wires the add, import and delete links around it. Data is loaded in Page_Load
''' only on the first request. Postback handlers reload it themselves through RebindData or the sort
''' handler, because DV is not kept between requests.
''' </summary>
Public Class listContact
    Inherits System.Web.UI.Page

    Protected WithEvents uscAccess As uscAccess
    Protected WithEvents grd As System.Web.UI.WebControls.DataGrid
    Protected WithEvents ContactsGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents ltHeader As System.Web.UI.WebControls.Literal
    Protected WithEvents ddlPages As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnGoTo As System.Web.UI.WebControls.Button
    Protected WithEvents liMessage As System.Web.UI.WebControls.Literal
    Protected WithEvents liRelativeFolder As System.Web.UI.WebControls.Literal
    Protected WithEvents imgAddContact As System.Web.UI.WebControls.Image
    Protected WithEvents imgImportContacts As System.Web.UI.WebControls.Image
    Protected WithEvents imgDeleteSelected As System.Web.UI.WebControls.Image
    Protected WithEvents lbtAddContact As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtImportContacts As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtDeleteSelected As System.Web.UI.WebControls.LinkButton
    Protected WithEvents tblContactSource As System.Web.UI.WebControls.Table
    Protected WithEvents tblContactNavigation As System.Web.UI.WebControls.Table
    Protected WithEvents tblContactFunctions As System.Web.UI.WebControls.Table
    Protected WithEvents dlSource As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Backing store for FrmMailboxCharSet. When it is non-empty, Page_Load writes a content-type
    ''' meta tag with this charset into ltHeader.
    ''' </summary>
    Private mFrmMailboxCharSet As String
    ''' <summary>
    ''' Copied from uscAccess.AccessList after CheckAccess has run.
    ''' </summary>
    Public mAccess As String
    Public RelativeFolderPath As String
    Public gPostOffice As String
    Public gUsername As String
    Public gPassword As String
    Public AdvancedBrowser As String
    Public MessageReadWidth As Integer
    Public MessageAttachmentWidth As Integer
    Public FullNameWidth As String
    Public DisplayNameWidth As Integer
    Public EMailAddressWidth As Integer
    Public VCARDIDWidth As Integer
    Public DS As DataSet
    ''' <summary>
    ''' The current view of the contact or directory rows. It is Nothing at the start of every
    ''' postback until RebindData or ContactsGrid_SortCommand fills it again.
    ''' </summary>
    Public DV As DataView
    ''' <summary>
    ''' Sort direction suffixes. The sort expressions used with DV have the form "&lt;column&gt;
    ''' Asc" or "&lt;column&gt; Desc".
    ''' </summary>
    Public Const SORT_ASC = "Asc"
    Public Const SORT_DESC = "Desc"
    Public bAllowNewWindows As Boolean
    ''' <summary>
    ''' Rows per grid page, taken from the session or the user's WebMail-MessagesPerPage option.
    ''' Zero becomes 10 in Page_Load.
    ''' </summary>
    Public gContactsPerPage As Integer
    ''' <summary>
    ''' 0 means mailbox contacts and 1 means the directory. It is worked out only when the page is
    ''' not a postback, so on postbacks it keeps its initial 0. DeleteSelectedContacts passes it to
    ''' RebindData.
    ''' </summary>
    Public gContactsSource As Integer = 0
    ''' <summary>
    ''' Recomputed on every request from dlSource.SelectedValue. Paging, sorting and the edit and
    ''' view URLs all branch on it.
    ''' </summary>
    Public mContactsSource As Long = 0
    Public oLanguageTokens As CylaTia.LanguageTokens
    Public mSelectedMailbox As String
    Public mSelectedPostoffice As String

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
    ''' Order matters here. The session check, language tokens and access check come first, because
    ''' the source choice, the page size and the folder path depend on them. Data is bound only on a
    ''' first request; postback events rebind later in the page cycle.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim d As Object
        Dim c As CylaTia.MailboxContact.Contacts
        Dim dir As CylaTia.Directory
        Dim o As New CylaTia.Options

        ' An unset session username has length 0, which sends the user to Timeout.aspx. If
        ' GetFormsWebPath returns Nothing, no redirect happens and the page goes on loading.
        If Len(Session("AUTH_USERNAME")) <= 0 Then  ' Do we need to login?

            Dim wPath As New CylaTia.WebPath
            Dim url As String = wPath.GetFormsWebPath(Request)

            If Not IsNothing(url) Then
                wPath = Nothing
                Response.Redirect(url & "Timeout.aspx")
            End If
        End If

        ' Both toolbars use the current skin's bar background, tiled horizontally only.
        tblContactFunctions.Attributes.Add("background", Session("skin") & "bar_bg.gif")
        tblContactFunctions.Attributes.Add("style", "background-repeat:repeat-x")

        tblContactNavigation.Attributes.Add("background", Session("skin") & "bar_bg.gif")
        tblContactNavigation.Attributes.Add("style", "background-repeat:repeat-x")


        Dim reg As New CylaTia.RegistryAccess
        ' The token map file is chosen by the application directory stored in the registry plus
        ' the session language. Every label on this page comes from it.
        Dim sTokenFile As String = reg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New LanguageTokens(sTokenFile)

        ' The "Directory" option decides, by being equal to 1, whether the directory entry is
        ' offered in dlSource.
        d = o.GetOptionValue("Directory", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))

        ' A value already cached in the session overrides the per-user system option.
        If Len(Session("AllowNewWindows")) > 0 Then
            bAllowNewWindows = CBool(Session("AllowNewWindows") = "1")
        Else
            bAllowNewWindows = o.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1"
        End If

        gUsername = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        gPostOffice = Session("AUTH_ACCOUNT")

        ' Some logins leave AUTH_ACCOUNT empty and set only POSTOFFICE, so that value is used as a
        ' fallback.
        If gPostOffice = "" Then
            gPostOffice = Session("POSTOFFICE")
        End If

        ' CheckAccess must run before reading SelectedMailbox and SelectedPostoffice. Those two
        ' values, not gUsername and gPostOffice, decide whose contacts are listed and deleted.
        uscAccess.CheckAccess()
        mSelectedMailbox = uscAccess.SelectedMailbox
        mSelectedPostoffice = uscAccess.SelectedPostoffice
        mAccess = uscAccess.AccessList

        If Not Page.IsPostBack Then

            ' Session("ContactsSource") holds the localized display text of the chosen item, not a
            ' number. Any text other than the contacts token counts as the directory.
            If Len(Session("ContactsSource")) > 0 Then
                If Session("ContactsSource") = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]") Then
                    gContactsSource = 0
                Else
                    gContactsSource = 1
                End If

            Else
                ' With no session value, the numeric per-user option is used. A non-numeric or
                ' empty option leaves the source at 0.
                Dim strContactsSource As String = o.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-ContactsSource")

                If IsNumeric(strContactsSource) Then
                    gContactsSource = CInt(strContactsSource)
                End If
            End If

            ' Each item's value equals its localized text, which is why source selection is
            ' compared against token text throughout.
            dlSource.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]"), oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")))

            If d = 1 Then
                dlSource.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]"), oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]")))
            End If

            ' A remembered choice is restored. Otherwise the numeric default picks the item, and
            ' the result is stored so later requests use the session branch above.
            If Len(Session("ContactsSource")) > 0 Then
                dlSource.SelectedValue = Session("ContactsSource")
            Else
                If gContactsSource = 1 Then
                    dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]")
                Else
                    dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")
                End If

                Session("ContactsSource") = dlSource.SelectedValue
            End If
        End If

        ' Runs on postbacks too, where dlSource has been restored from view state. This keeps
        ' mContactsSource in line with what the user sees.
        If dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]") Then
            mContactsSource = 1
        Else
            mContactsSource = 0
        End If

        ' The add, import and delete toolbar is hidden for the directory. In directory mode the
        ' grid's first column is hidden as well, and entries open in View mode only.
        tblContactFunctions.Visible = Not (mContactsSource = 1) 'display of function links inbox
        tblContactSource.Visible = True 'display of source drop down links

        ' The same session-then-option pattern as the source setting. A non-numeric session value
        ' leaves gContactsPerPage at 0, which the default below then replaces.
        If Len(Session("MessagesPerPage")) > 0 Then
            If IsNumeric(Session("MessagesPerPage")) Then
                gContactsPerPage = CInt(Session("MessagesPerPage"))
            End If
        Else
            Dim sMessagesPerPage As String = o.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-MessagesPerPage")

            If IsNumeric(sMessagesPerPage) Then
                gContactsPerPage = CInt(sMessagesPerPage)
            End If
        End If

        If gContactsPerPage = 0 Then gContactsPerPage = 10
        AdvancedBrowser = True
        ' Caching is turned off so that the list is rebuilt after contacts are added or deleted
        ' elsewhere.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        'Add meta tag for character encoding
        If Len(FrmMailboxCharSet) > 0 Then
            ltHeader.Text &= "<meta http-equiv=""Content-Type"" content=""text/html; charset=" & FrmMailboxCharSet & """>"
        End If

        ' Fixed column widths that the page markup can read. FullNameWidth "*" lets that column
        ' take the remaining space.
        MessageReadWidth = 30
        MessageAttachmentWidth = 30
        FullNameWidth = "*"
        DisplayNameWidth = 200
        EMailAddressWidth = 200
        VCARDIDWidth = 100

        ' With no ID, or the literal "$DIRECTORY" that the directory view URLs send, the default
        ' \Contacts folder is listed.
        If Len(Request("ID")) <= 0 Or Request("ID") = UCase("$DIRECTORY") Then
            RelativeFolderPath = "\Contacts"
        Else
            ' A decoded folder ID is accepted only if no segment consists solely of dots and
            ' spaces. For example, "\Contacts\.." falls back to "\Contacts".
            RelativeFolderPath = Server.UrlDecode(Request("ID"))

            If Not IsRelativeFolderPath(RelativeFolderPath) Then
                RelativeFolderPath = "\Contacts"
            End If
        End If

        ' Tooltips and icons are set on every request, so they still render after postbacks.
        lbtAddContact.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-AddContact]"))
        imgAddContact.ImageUrl = Session("skin") & "AddContact.gif"
        imgAddContact.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-AddContact]")
        imgAddContact.Style.Add("cursor", "hand")

        lbtImportContacts.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ImportContacts]"))
        imgImportContacts.ImageUrl = Session("skin") & "getmail.gif"
        imgImportContacts.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ImportContacts]")
        imgImportContacts.Style.Add("cursor", "hand")

        lbtDeleteSelected.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedContacts]"))
        imgDeleteSelected.ImageUrl = Session("skin") & "delete.gif"
        imgDeleteSelected.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedContacts]")
        imgDeleteSelected.Style.Add("cursor", "hand")

        ' Only the first request loads data here. On postbacks the grid rows come from view state,
        ' and handlers call RebindData when fresh data is needed.
        If Not Page.IsPostBack Then

            ' Mailbox contacts are read with the cached post office root path, if there is one.
            ' The path the object ends up with is stored back in the session for later calls.
            If mContactsSource = 0 Then
                c = New CylaTia.MailboxContact.Contacts
                c.Postoffice = mSelectedPostoffice
                c.UserName = mSelectedMailbox
                c.RelativeFolderPath = RelativeFolderPath
                c.Password = gPassword
                c.RecordsPerPage = gContactsPerPage

                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    c.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If

                DV = c.ListContacts() 'Retrieve this page
                Session("POSTOFFICE_ROOT_PATH") = c.PostofficeRootPath
                ContactsGrid.Columns(0).Visible = True
            Else
                ' The directory is read for gPostOffice, the logged-in post office, and its
                ' entries cannot be selected because column 0 is hidden.
                dir = New CylaTia.Directory
                dir.Account = gPostOffice
                DV = dir.ListDirectory()
                ContactsGrid.Columns(0).Visible = False
            End If

            ' Nothing from either source means there is nothing to show. The empty message and
            ' links are still rendered before returning.
            If IsNothing(DV) Then  'Check for end of file
                DenoteNoContacts()
                AddLinks()
                Exit Sub
            End If

            ContactsGrid.DataSource = DV

            ' Mid(…, 2) drops the leading backslash, so "\Inbox" becomes "Inbox" and maps to its
            ' localized token. Nested paths such as "\Contacts\Work" are looked up as
            ' "Contacts\Work" unchanged.
            liRelativeFolder.Text = "<B>\" & GetLanguageTokenValue(Mid(RelativeFolderPath, 2)) & "</B>"

            ' SortMode is passed back in the compose URLs, so returning from compose keeps the
            ' user's sort. The default is ascending by full name.
            If Len(Request("SortMode")) > 0 Then
                DV.Sort = Request("SortMode")
            Else
                DV.Sort = "FullName Asc"
            End If

            ViewState("SortMode") = DV.Sort
            ' The first bind is needed so that PageCount is known before the requested page is
            ' checked.
            ContactsGrid.PageSize = gContactsPerPage
            ContactsGrid.DataBind()

            ' The requested page is clamped to a valid index. For example, with 25 rows and 10 per
            ' page, PageCount is 3: Page=7 gives index 2, and Page=-1 gives 0. Max(…, 0) covers a
            ' PageCount of 0. The grid is bound again because its page index has changed.
            Dim sPageNumber As String = Request("Page")
            If Len(sPageNumber) > 0 And IsNumeric(sPageNumber) Then
                If CInt(sPageNumber) < 0 Then
                    ContactsGrid.CurrentPageIndex() = 0
                ElseIf ContactsGrid.PageCount - 1 >= CInt(sPageNumber) Then
                    ContactsGrid.CurrentPageIndex() = CInt(sPageNumber)
                Else
                    ContactsGrid.CurrentPageIndex() = System.Math.Max(ContactsGrid.PageCount - 1, 0)
                End If

                ContactsGrid.PageSize = gContactsPerPage
                ContactsGrid.DataBind()
            End If

            ' An empty grid is possible even with a non-Nothing view, such as an empty folder.
            If ContactsGrid.Items.Count = 0 Then
                DenoteNoContacts()
            Else
                liMessage.Visible = False
                PopulatePagesList()
            End If

            AddLinks()

        End If

        c = Nothing
    End Sub

    ''' <summary>
    ''' Hides the grid and shows a single "no contacts" table row in its place. It also reduces the
    ''' pager to a disabled "1", so no page change can be posted.
    ''' </summary>
    Private Sub DenoteNoContacts()
        ContactsGrid.Visible = False
        liMessage.Text = "<TR CELLPADDING=2 CELLSPACING=2><TD COLSPAN=7 ALIGN=""MIDDLE"" CLASS=ME_StandardText><BR>" & _
                                    oLanguageTokens.GetTokenValue("[ME_TXT-NoContacts]") & _
                          "</TD></TR>"

        ddlPages.Items.Clear()
        ddlPages.Items.Add("1")
        ddlPages.Enabled = False
        btnGoTo.Enabled = False
        liMessage.Visible = True
    End Sub

    ''' <summary>
    ''' Returns an onclick script that opens compose.aspx in a 640x450 window and ends with "return
    ''' false" to cancel the link's own navigation. Directory entries always open in View mode under
    ''' the "$DIRECTORY" folder; mailbox contacts open in Edit mode with the current folder. Page,
    ''' URI and SortMode are carried along so the compose page can lead back to this view.
    ''' </summary>
    Public Function GetContactEditURL(ByVal sContactID As String) As String
        If mContactsSource = 1 Then
            'Depends on .DIRECTORY foldername. If this .DIRECTORY is renamed to something else. All bets are off. You've been warned

            Return "OpenNewWindow('compose.aspx?ID=" & sContactID & _
                                         "&Mode=View&Folder=" & Server.UrlEncode("$DIRECTORY") & _
                                         "&Page=" & ContactsGrid.CurrentPageIndex & _
                                         "&URI=" & Server.UrlEncode(Request("URI")) & _
                                         "&SortMode=" & ViewState("SortMode") & "',640,450);return false;"
        Else
            ' The contact ID is inserted as given, while the folder and URI are URL-encoded.
            Return "OpenNewWindow('compose.aspx?ID=" & sContactID & _
                                         "&Mode=Edit&Folder=" & Server.UrlEncode(RelativeFolderPath) & _
                                         "&Page=" & ContactsGrid.CurrentPageIndex & _
                                         "&URI=" & Server.UrlEncode(Request("URI")) & _
                                         "&SortMode=" & ViewState("SortMode") & "',640,450);return false;"
        End If
    End Function

    ''' <summary>
    ''' Same as GetContactEditURL, except that mailbox contacts also open in View mode. The two
    ''' branches differ only in the folder they pass.
    ''' </summary>
    Public Function GetContactViewURL(ByVal sContactID As String) As String
        If mContactsSource = 1 Then
            'Depends on .DIRECTORY foldername. If this .DIRECTORY is renamed to something else. All bets are off. You've been warned

            Return "OpenNewWindow('compose.aspx?ID=" & sContactID & _
                                         "&Mode=View&Folder=" & Server.UrlEncode("$DIRECTORY") & _
                                         "&Page=" & ContactsGrid.CurrentPageIndex & _
                                         "&URI=" & Server.UrlEncode(Request("URI")) & _
                                         "&SortMode=" & ViewState("SortMode") & "',640,450);return false;"
        Else
            Return "OpenNewWindow('compose.aspx?ID=" & sContactID & _
                                         "&Mode=View&Folder=" & Server.UrlEncode(RelativeFolderPath) & _
                                         "&Page=" & ContactsGrid.CurrentPageIndex & _
                                         "&URI=" & Server.UrlEncode(Request("URI")) & _
                                         "&SortMode=" & ViewState("SortMode") & "',640,450);return false;"
        End If
    End Function

    ''' <summary>
    ''' Splits on both slash styles and rejects any non-empty segment that trims to nothing after
    ''' removing spaces and dots, such as ".", ".." or " . ". Empty segments from a leading or
    ''' doubled separator are allowed, so "\Contacts" passes.
    ''' </summary>
    Private Function IsRelativeFolderPath(ByVal sPath As String) As Boolean
        For Each sPart As String In sPath.Split(New Char() {"\"c, "/"c})
            If sPart.Length > 0 And sPart.Trim(New Char() {" "c, "."c}).Length = 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' The four standard folder names are mapped to their token keys. Any other name is passed to
    ''' GetTokenValue unchanged.
    ''' </summary>
    Private Function GetLanguageTokenValue(ByVal sToken As String) As String
        Dim sTokenValue As String

        Select Case sToken
            Case "Deleted Items"
                sTokenValue = "[ME_TXT-DeletedItems]"
            Case "Drafts"
                sTokenValue = "[ME_TXT-Drafts]"
            Case "Inbox"
                sTokenValue = "[ME_TXT-Inbox]"
            Case "Sent Items"
                sTokenValue = "[ME_TXT-SentItems]"
        End Select

        If Len(sTokenValue) > 0 Then
            Return oLanguageTokens.GetTokenValue(sTokenValue)
        Else
            Return oLanguageTokens.GetTokenValue(sToken)
        End If
    End Function

    ''' <summary>
    ''' For each ticked row it deletes the message whose ID is held in the row's liMessageID
    ''' literal, in the selected mailbox and current folder. The list is rebuilt only if at least
    ''' one row had an ID. This works on postback without DV because the grid rows are restored from
    ''' view state.
    ''' </summary>
    Public Sub DeleteSelectedContacts(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ThisItem As DataGridItem
        Dim ChkBox As CheckBox
        Dim ThisRow As DataGridItem

        Dim bContactsDeleted As Boolean
        For Each ThisItem In ContactsGrid.Items
            ChkBox = ThisItem.FindControl("SelectThis")

            ' ChkBox.Parent is the table cell and its parent is the grid row, which holds the
            ' hidden ID literal.
            If ChkBox.Checked Then
                'Retrieve the DataGridItem for this contact entry
                ThisRow = CType(ChkBox.Parent.Parent, DataGridItem)
                'MessageID is stored in hidden literal control
                Dim lt As Literal = CType(ThisRow.FindControl("liMessageID"), Literal)
                ' The ID was rendered with apostrophes encoded as &#39;. Restoring them gives back
                ' the raw message ID.
                Dim sMessageID As String = Replace(lt.Text, "&#39;", "'")

                If Len(sMessageID) > 0 Then
                    Dim m As CylaTia.Messages.MailMessage
                    m = New CylaTia.Messages.MailMessage
                    m.Postoffice = mSelectedPostoffice
                    m.UserName = mSelectedMailbox
                    m.RelativeFolderPath = RelativeFolderPath
                    m.MessageID = sMessageID

                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        m.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    ' The return code is not checked. The root path is still saved back to the
                    ' session, and the row counts as deleted.
                    Dim ret As Integer = m.DeleteMessage()
                    Session("POSTOFFICE_ROOT_PATH") = m.PostofficeRootPath
                    m = Nothing
                    bContactsDeleted = True
                End If
            End If
        Next

        If bContactsDeleted Then
            ' Passing False keeps the current page. RebindData steps back one page if deletions
            ' removed the last page.
            RebindData(gContactsSource, False)
        End If
    End Sub

    ''' <summary>
    ''' The dropdown shows 1-based page numbers and selects the one matching the 0-based
    ''' CurrentPageIndex. For example, index 2 selects "3".
    ''' </summary>
    Private Sub PopulatePagesList()
        ddlPages.Items.Clear()
        For i As Integer = 1 To ContactsGrid.PageCount
            ddlPages.Items.Add(i)

            If ContactsGrid.CurrentPageIndex = i - 1 Then
                ddlPages.SelectedValue = i
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ceiling of rows over page size, computed from the grid's DataSource table. For example, 20
    ''' rows at 10 per page gives 2, and 25 rows gives 25 \ 10 + 1 = 3.
    ''' </summary>
    Private Function GetGridPageCount() As Integer
        Dim rowCount As Integer = CType(ContactsGrid.DataSource(), DataView).Table.Rows.Count

        If rowCount = 0 Then
            Return 0
        ElseIf rowCount Mod ContactsGrid.PageSize = 0 Then
            Return rowCount / ContactsGrid.PageSize
        ElseIf rowCount Mod ContactsGrid.PageSize > 0 Then
            Return rowCount \ ContactsGrid.PageSize + 1
        End If
    End Function

    ''' <summary>
    ''' Reloads rows from the given source (0 for mailbox contacts, otherwise the directory),
    ''' reapplies the sort saved in view state and rebinds the grid and pager. The page index set by
    ''' the caller is kept, except that switching source resets it to 0 and an index past the new
    ''' last page steps back one.
    ''' </summary>
    Private Sub RebindData(ByVal Source As Long, ByVal bOtherContactsSource As Boolean)
        Dim c As New CylaTia.MailboxContact.Contacts
        Dim dir As New CylaTia.Directory

        c = New CylaTia.MailboxContact.Contacts
        c.Postoffice = mSelectedPostoffice
        c.UserName = mSelectedMailbox
        c.RelativeFolderPath = RelativeFolderPath
        c.Password = gPassword
        c.RecordsPerPage = gContactsPerPage

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            c.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        If Source = 0 Then
            DV = c.ListContacts() 'Retrieve this page
            Session("POSTOFFICE_ROOT_PATH") = c.PostofficeRootPath
            ContactsGrid.Columns(0).Visible = True

        Else
            dir = New CylaTia.Directory
            dir.Account = mSelectedPostoffice
            DV = dir.ListDirectory()
            ContactsGrid.Columns(0).Visible = False
        End If

        If IsNothing(DV) Then  'Check for end of file
            DenoteNoContacts()
            AddLinks()
            Exit Sub
        End If

        ContactsGrid.DataSource = DV

        ' Without a saved sort, descending full name is used here, while the first load in
        ' Page_Load defaults to ascending.
        If Not ViewState("SortMode") Is Nothing Then
            DV.Sort = ViewState("SortMode")
        Else
            DV.Sort = "FullName Desc"
        End If

        ViewState("SortMode") = DV.Sort
        'get new page count
        Dim MessagePageCount As Integer = GetPageCountFromDataView()

        If bOtherContactsSource Then
            ContactsGrid.CurrentPageIndex = 0
        ElseIf MessagePageCount > 0 And MessagePageCount - 1 < ContactsGrid.CurrentPageIndex Then
            ContactsGrid.CurrentPageIndex = ContactsGrid.CurrentPageIndex - 1
        End If

        ' The pager controls are enabled again here because DenoteNoContacts may have disabled
        ' them on an earlier request.
        If MessagePageCount >= 1 Then
            ContactsGrid.PageSize = gContactsPerPage
            ContactsGrid.DataBind()
            ContactsGrid.Visible = True

            ddlPages.Enabled = True
            btnGoTo.Enabled = True

            liMessage.Visible = False

            PopulatePagesList()
        Else
            DenoteNoContacts()
        End If

        AddLinks()
    End Sub

    ''' <summary>
    ''' Converts the 1-based dropdown value to a 0-based page index before rebinding.
    ''' </summary>
    Private Sub ddlPages_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlPages.SelectedIndexChanged
        ContactsGrid.CurrentPageIndex = CDbl(ddlPages.SelectedValue) - 1
        RebindData(mContactsSource, False)
    End Sub

    ''' <summary>
    ''' Handles the grid's built-in pager; NewPageIndex is already 0-based.
    ''' </summary>
    Private Sub ContactsGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles ContactsGrid.PageIndexChanged
        ContactsGrid.CurrentPageIndex = e.NewPageIndex
        RebindData(mContactsSource, False)
    End Sub

    ''' <summary>
    ''' Does the same as choosing a page in ddlPages, for when the dropdown does not post back on
    ''' its own.
    ''' </summary>
    Private Sub btnGoTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGoTo.Click
        ContactsGrid.CurrentPageIndex = CDbl(ddlPages.SelectedValue) - 1
        RebindData(mContactsSource, False)
    End Sub

    ''' <summary>
    ''' Clicking the column that is currently ascending switches it to descending. Any other case,
    ''' including the first sort or a different column, sorts ascending. For example, with "FullName
    ''' Asc" saved, clicking FullName gives "FullName Desc", and clicking EMailAddress gives
    ''' "EMailAddress Asc".
    ''' </summary>
    Public Sub ContactsGrid_SortCommand(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles ContactsGrid.SortCommand
        Dim sSortModeString As String

        If ViewState("SortMode") Is Nothing Then 'First time default to Ascending
            sSortModeString = e.SortExpression & " Asc"
        ElseIf ViewState("SortMode") = e.SortExpression & " Asc" Then
            sSortModeString = e.SortExpression & " Desc"
        Else
            sSortModeString = e.SortExpression & " Asc"
        End If

        ' DV is Nothing on every postback, so the data is reloaded here from the current source
        ' before the sort can be applied.
        If DV Is Nothing Then
            If mContactsSource = 0 Then
                Dim c As New CylaTia.MailboxContact.Contacts
                c.Postoffice = mSelectedPostoffice
                c.UserName = mSelectedMailbox
                c.RelativeFolderPath = RelativeFolderPath
                c.Password = gPassword
                c.RecordsPerPage = gContactsPerPage

                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    c.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If

                DV = c.ListContacts()
                Session("POSTOFFICE_ROOT_PATH") = c.PostofficeRootPath
                ContactsGrid.Columns(0).Visible = True
            Else
                Dim dir As New CylaTia.Directory
                dir.Account = mSelectedPostoffice
                DV = dir.ListDirectory()
                ContactsGrid.Columns(0).Visible = False
            End If
            ContactsGrid.DataSource = DV
        End If

        DV.Sort = sSortModeString

        ' The grid is rebound at the current page index. The pager list is not rebuilt here,
        ' because the page count does not change.
        ContactsGrid.PageSize = gContactsPerPage
        ContactsGrid.DataBind()

        ViewState("SortMode") = sSortModeString
    End Sub

    ''' <summary>
    ''' Adds hover highlighting to data rows. On mouse-out each row gets back its alternating style,
    ''' ME_List1 or ME_List0.
    ''' </summary>
    Private Sub grd_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grd.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            e.Item.Attributes.Add("onmouseover", "this.className='ME_RowSelect'")

            If e.Item.ItemType = ListItemType.AlternatingItem Then
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List1'")
            Else
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List0'")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same hover behaviour as grd_ItemDataBound, applied to the contacts grid.
    ''' </summary>
    Private Sub ContactsGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles ContactsGrid.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            e.Item.Attributes.Add("onmouseover", "this.className='ME_RowSelect'")

            If e.Item.ItemType = ListItemType.AlternatingItem Then
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List1'")
            Else
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List0'")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns an up or down arrow image only for the column being sorted, otherwise Nothing. The
    ''' order must be exactly "ASC" to show the up arrow.
    ''' </summary>
    Private Function ShowSortDetails(ByVal FieldName, ByVal SortField, ByVal SortOrder)
        If FieldName = SortField Then
            If SortOrder = "ASC" Then
                Return ("<img src='" & Session("skin") & "arrowup.gif'>")
            Else
                Return ("<img src='" & Session("skin") & "arrowdown.gif'>")
            End If
        End If

    End Function

    ''' <summary>
    ''' Any value other than "ASC", including an empty value, toggles to "ASC".
    ''' </summary>
    Private Function ToggleSortOrder(ByVal CurrentOrder)
        If CurrentOrder = "ASC" Then
            Return ("DESC")
        Else
            Return ("ASC")
        End If
    End Function

    ''' <summary>
    ''' Builds a sortable header cell whose click submits to list.asp. It passes the URL-encoded ID,
    ''' the field tag, the reversed sort order and the page number read from a client-side element
    ''' named Page.
    ''' </summary>
    Private Function ShowFieldHeader(ByVal Width, ByVal MessageID, ByVal FieldLabel, ByVal SortField, ByVal SortOrder, ByVal FieldTag, ByVal Align)
        Return ("<TH STYLE='cursor:pointer' width=" & Width & " align=""" & Align & """><a href='#' class=ME_ColHeader title='Sort by " & FieldLabel & _
                "' onclick=""SubmitAction('list.asp?ID=" & Server.UrlEncode(MessageID) & _
                "&SortField=" & FieldTag & "&SortOrder=" & ToggleSortOrder(SortOrder) & _
                "&Page=' + Page.value);return false;"">" & FieldLabel & "</a>" & _
                ShowSortDetails(FieldTag, SortField, SortOrder) & _
                "</TH>")
    End Function

    ''' <summary>
    ''' Empty or Nothing content becomes a non-breaking space, so the table cell still renders.
    ''' </summary>
    Private Function ShowItem(ByVal Contents)
        If Len(Contents) = 0 Then
            Return ("&nbsp;")
        Else
            Return (Contents)
        End If

    End Function

    ''' <summary>
    ''' Read by Page_Load to decide whether to emit a charset meta tag.
    ''' </summary>
    Public Property FrmMailboxCharSet() As String
        Get
            Return mFrmMailboxCharSet
        End Get
        Set(ByVal Value As String)
            mFrmMailboxCharSet = Value
        End Set
    End Property

    ''' <summary>
    ''' Must run after the grid's final page index and sort are set, because every link carries
    ''' them. TS (the current UTC file time) makes each compose URL unique, so a cached form is not
    ''' reused.
    ''' </summary>
    Private Sub AddLinks()

        ' When new windows are allowed, the add link opens a 570x450 popup; otherwise it is a
        ' plain HREF in the same window. The add icon always uses the popup.
        If bAllowNewWindows Then
            lbtAddContact.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=Add&TS=" & Now.ToFileTimeUtc() & _
                                                    "&Page=" & ContactsGrid.CurrentPageIndex & _
                                                    "&URI=" & Server.UrlEncode(Request("URI")) & _
                                                    "&SortMode=" & ViewState("SortMode") & "',570,450)")
        Else
            lbtAddContact.Attributes.Add("HREF", "compose.aspx?Mode=Add&TS=" & Now.ToFileTimeUtc() & _
                                                    "&Page=" & ContactsGrid.CurrentPageIndex & _
                                                    "&URI=" & Server.UrlEncode(Request("URI")) & _
                                                    "&SortMode=" & ViewState("SortMode"))
        End If
        lbtImportContacts.Attributes.Add("HREF", "import.aspx?Page=" & ContactsGrid.CurrentPageIndex)


        imgAddContact.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=Add&TS=" & Now.ToFileTimeUtc() & _
                                                "&Page=" & ContactsGrid.CurrentPageIndex & _
                                                "&URI=" & Server.UrlEncode(Request("URI")) & _
                                                "&SortMode=" & ViewState("SortMode") & "',570,450)")
        ' Import opens in a window named 'Messages' and carries the URI value as well as the page.
        imgImportContacts.Attributes.Add("onclick", "window.open('import.aspx?Page=" & ContactsGrid.CurrentPageIndex & "&URI=" & Server.UrlEncode(Request("URI")) & "', 'Messages', '', true)")

        ' The delete icon posts back as the lbtDeleteSelected link button, so both trigger the
        ' same server-side delete.
        imgDeleteSelected.Attributes.Add("onclick", "javascript:__doPostBack('lbtDeleteSelected','')")

    End Sub

    ''' <summary>
    ''' Stores the new choice and switches source. True makes RebindData start at page 0, because
    ''' the old index may not exist in the other list.
    ''' </summary>
    Private Sub dlSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dlSource.SelectedIndexChanged
        Session("ContactsSource") = dlSource.SelectedValue

        If dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]") Then
            mContactsSource = 1
        Else
            mContactsSource = 0
        End If

        RebindData(mContactsSource, True)

    End Sub

    ''' <summary>
    ''' Counts rows in the underlying table and rounds up. For example, 21 rows at 10 per page gives
    ''' Ceiling(2.1) = 3. With no view loaded it gives 0, which makes RebindData show the empty
    ''' state.
    ''' </summary>
    Private Function GetPageCountFromDataView() As Integer
        If Not DV Is Nothing Then
            Return System.Math.Ceiling(DV.Table.Rows.Count / gContactsPerPage)
        Else
            Return 0
        End If
    End Function
End Class
End Namespace
