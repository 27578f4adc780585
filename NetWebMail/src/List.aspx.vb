Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for the page that lists one mailbox folder in a paged DataGrid. It also handles
''' sorting, searching, moving, deleting and purging, and page navigation. Page_Load prepares the
''' folder and binds the grid on first load. Later event handlers re-list through RebindData,
''' PopulateDataView or GetFilteredMessages and bind again. After every bind, the message IDs of the
''' visible rows are saved in ViewState so that checked rows can be mapped back to messages on the
''' next postback.
''' </summary>
Public Class List
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Character set reported by the signed-in user's mailbox. It is read once in Page_Load.
    ''' </summary>
    Private mFrmMailboxCharSet As String
    ''' <summary>
    ''' Set only when the request carries a URI that passes the read-access check. RebindData and
    ''' PopulateDataView then use this object in place of the one they build, so later listings stay
    ''' on the other mailbox's folder. It is a page field, so it lasts for one request only.
    ''' </summary>
    Private mConnectionMessages As CylaTia.Messages.MailMessages

#Region " Web Form Designer Generated Code "

    Protected WithEvents ddlTargetFolders As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlPages As System.Web.UI.WebControls.DropDownList
    Protected WithEvents grd As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnGoTo As System.Web.UI.WebControls.Button
    Protected WithEvents btnMove As System.Web.UI.WebControls.Button
    Protected WithEvents MessagesGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchString As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlSearchLocation As System.Web.UI.WebControls.DropDownList
    Protected WithEvents imgButAttachmentsHeader As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lnkPrev As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents tblMessages As System.Web.UI.WebControls.Table
    Protected WithEvents tblSearch As System.Web.UI.WebControls.Table
    Protected WithEvents litMessage As System.Web.UI.WebControls.Literal
    Protected WithEvents litDeleteAllButton As System.Web.UI.WebControls.Literal
    Protected WithEvents litRelativeFolder As System.Web.UI.WebControls.Literal
    Protected WithEvents litDiv As System.Web.UI.WebControls.Literal

    Public PageNumber As Integer
    Public SortOrder As String
    Public SortField As String
    Public CurrentPageNumber As Integer
    Private gPostoffice As String
    Private gUserName As String
    Private gPassword As String
    Public RelativeFolderPath As String
    Public NumPages As Integer
    Public PageNum As Integer
    Public DeleteItemIndex As Integer
    Public DeleteItemList As Integer
    Public NumDeleteItems As Integer
    Public Result As Integer
    ''' <summary>
    ''' The view bound to MessagesGrid. It is filled by Page_Load on first load and by RebindData,
    ''' PopulateDataView and GetFilteredMessages. The sort handlers fetch a new listing only while
    ''' it is still Nothing.
    ''' </summary>
    Public DV As DataView
    Public Cmd As String
    Public TargetFolderPath As String
    Public MoveItemList As String
    Public NumMoveItems As Integer
    Public MoveItemIndex As Integer
    Public MoveMessageID As String

    ' Preview image code
    Public gPreviewImgFile As String
    Public gAttachmentImgFile As String
    ' End of preview image code


    Public Const MESSAGE_READ_WIDTH As Short = 30
    ' 2012/06/14 change for email line width for bigger buttons
    Public Const MESSAGE_ATTACHMENT_WIDTH As Short = 30
    Public Const MESSAGE_FROM_WIDTH As Short = 180
    Public Const MESSAGE_SUBJECT_WIDTH As String = "*"
    Public Const MESSAGE_RECEIVED_WIDTH As Short = 80
    Public Const MESSAGE_SIZE_WIDTH As Short = 50
    ''' <summary>
    ''' Appended after a field name to form a DataView.Sort expression, e.g. "From" &amp; " " &amp;
    ''' SORT_ASC gives "From Asc". The sort handlers compare ViewState("SortMode") against exactly
    ''' this form.
    ''' </summary>
    Public Const SORT_ASC As String = "Asc"
    Public Const SORT_DESC As String = "Desc"

    ''' <summary>
    ''' Page size kept as a string. Page_Load sets it from the session, a per-user system option or
    ''' the application setting, and forces "10" when the value is 0 or less. The paging helpers
    ''' convert it with CDbl/CInt, so they rely on Page_Load having set it first.
    ''' </summary>
    Private gMessagesPerPage As String
    ''' <summary>
    ''' Zero-based index of the page shown. On first load it is copied from the grid; on a postback
    ''' it is read from the posted CurrentPageIndex value before the Prev/Next handlers use it.
    ''' </summary>
    Public CurrentPageIndex As Integer

    Public oUtilities As CylaTia.Utilities
    Public oLanguageTokens As CylaTia.LanguageTokens

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' While GetBindingMode returns 0 this is just the grid's own PageCount. The other branch
    ''' rounds rows divided by page size upward, e.g. 23 rows at 10 per page gives 3. It returns 0
    ''' when there is no view.
    ''' </summary>
    Private Function GetPageCount()

        If GetBindingMode() = 0 Then
            Return MessagesGrid.PageCount
        Else
            If Not (DV Is Nothing) Then
                Return Math.Ceiling(DV.Table.Rows.Count / CDbl(gMessagesPerPage))
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the rows left from the first index, capped at the page size. For example, with 23
    ''' rows and 10 per page, index 20 gives 3 and index 10 gives 10.
    ''' </summary>
    Public Function GetNumItemsToShow(ByVal NumRows As Integer, ByVal TopPageItemIndex As Integer) As Integer

        If NumRows - TopPageItemIndex < CDbl(gMessagesPerPage) Then
            Return NumRows - TopPageItemIndex
        Else
            Return CInt(gMessagesPerPage)
        End If

    End Function

    ''' <summary>
    ''' Converts a one-based page number to the zero-based index of its first row. For example, page
    ''' 3 at 10 per page gives 20; page 1, 0 or a negative number gives 0.
    ''' </summary>
    Public Function GetTopOfIndex(ByVal PageNumber As Integer) As Integer

        If PageNumber - 1 <= 0 Then
            Return 0
        Else
            Return (PageNumber - 1) * CDbl(gMessagesPerPage)
        End If
    End Function

    ''' <summary>
    ''' Called after each DataBind so that per-row state is not kept in the page's view state. The
    ''' row-to-message link survives the postback through ME_IDS instead.
    ''' </summary>
    Public Function DisableDataGridRowViewState(ByRef DG As DataGrid)
        'set viewstate to false for each datagrid row
        Dim dri As DataGridItem

        For Each dri In DG.Items
            dri.EnableViewState = False
        Next dri

    End Function

    ' Extract the MessageID from dataview and store in viewstate against the
    ' datagrid row ItemIndex
    Public Function SetDataGridRowIDsInViewState(ByRef DV As DataView) _
                As Object
        Dim IDList As String = ""
        Dim RowIndex As Integer
        Dim i As Integer
        Dim TopOfIndex
        Dim NumItemsToShow As Integer

        ' GetCurrentPageIndex is zero-based, and the +1 gives the page number GetTopOfIndex
        ' expects. For example, index 2 at 10 per page gives first row 20.
        TopOfIndex = (GetCurrentPageIndex() + 1)
        TopOfIndex = GetTopOfIndex(TopOfIndex)

        ' When the page starts beyond the last row, no IDs are collected and ME_IDS is stored as
        ' an empty string.
        If TopOfIndex > DV.Count - 1 Then
            TopOfIndex = 0
            NumItemsToShow = 0
        Else
            NumItemsToShow = GetNumItemsToShow(DV.Count, TopOfIndex)
        End If

        RowIndex = TopOfIndex

        ' IDs are read from DV in its current sort order. This must therefore run after DV.Sort is
        ' set and the grid is bound to the same view, so that the n-th ID matches grid ItemIndex
        ' n.
        For i = TopOfIndex To TopOfIndex + NumItemsToShow - 1
            If IDList = "" Then
                IDList = DV(i).Item("MessageID")
            Else
                ' IDs are joined with commas, so they split back one per row only if no MessageID
                ' contains a comma.
                IDList = IDList & "," & DV(i).Item("MessageID")
            End If
        Next i

        ' ViewState returns with the postback, so the delete and move handlers resolve the rows
        ' the user actually saw, even if the folder changed since then.
        ViewState("ME_IDS") = IDList
    End Function

    ''' <summary>
    ''' Splits ME_IDS and returns the entry at the row's ItemIndex. An empty list splits to one
    ''' empty string, which the callers skip through their Len check. An index past the list's end
    ''' throws.
    ''' </summary>
    Public Function GetSelectedMessageIDFromViewState(ByVal ItemIndex As Integer) As String

        Dim sList() As String

        sList = Split(ViewState("ME_IDS"), ",")
        Return sList(ItemIndex)
    End Function

    ''' <summary>
    ''' While GetBindingMode returns 0 it returns the grid's page index and keeps the
    ''' CurrentPageIndex field in step. The other branch takes the Page request value as one-based,
    ''' then the page dropdown's value. With neither, the result stays 0.
    ''' </summary>
    Public Function GetCurrentPageIndex() As Long

        If GetBindingMode() = 0 Then
            GetCurrentPageIndex = MessagesGrid.CurrentPageIndex
            CurrentPageIndex = MessagesGrid.CurrentPageIndex
        Else
            Dim PageNumber As Object
            PageNumber = Request.Item("Page")

            ' First check request is a page number
            If Len(PageNumber) > 0 And IsNumeric(PageNumber) = True Then
                CurrentPageIndex = PageNumber
                Return CInt(PageNumber) - 1
            ElseIf Len(ddlPages.SelectedValue) > 0 Then
                Return CInt(ddlPages.SelectedValue) - 1
            Else
                CurrentPageIndex = 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Fixed at 0, so GetPageCount and GetCurrentPageIndex follow the DataGrid's own paging.
    ''' </summary>
    Private Function GetBindingMode() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Control events such as button clicks and sort commands run after Load in the ASP.NET page
    ''' cycle. They therefore work on top of what this method sets up: folder, page size, sort,
    ''' first binding, the posted Delete action, purge and the navigation state. Leaving early at
    ''' the missing-folder check skips all binding.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Mb As CylaTia.Mailbox
        Dim MessageObjs As CylaTia.Messages.MailMessages
        Dim Options As New CylaTia.Options
        Dim WebPath As New CylaTia.WebPath()
        Dim RC As New CylaTia.Reconnect

        ' check for login
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim strPath As String = WebPath.GetFormsWebPath(Request)
            If Not IsNothing(strPath) Then
                WebPath = Nothing
                Response.Redirect(strPath & "Timeout.aspx")
            End If
        End If

        oUtilities = New CylaTia.Utilities

        oUtilities.Control_SetFocus(Page, txtSearchString)
        Dim lngGridHeight As Long

        ' The list height comes from the user's numeric option, otherwise from the application
        ' setting. The panel div is 50 smaller, e.g. 400 gives a height of 350.
        If IsNumeric(Options.GetOptionValue("MessageListSize", "", "")) Then
            lngGridHeight = Options.GetOptionValue("MessageListSize", "", "")

        Else
            lngGridHeight = Application("MessageListSize")
        End If


        litDiv.Text = "<div id=""DivMessagesPanel"" class=""ME_MessagesPanel"" style=""HEIGHT: " & CStr(lngGridHeight - 50) & """>"

        ' Pressing Enter in the search box posts back as btnSearch, so btnSearch_Click runs
        ' instead of a plain form submit.
        txtSearchString.Attributes.Add("onKeyPress", "javascript:if (event.keyCode == 13) __doPostBack('" & btnSearch.UniqueID & "','')")

        Dim Reg As New CylaTia.RegistryAccess
        ' The language token file is chosen from the application directory in the registry plus
        ' the session language code.
        Dim strLangFilePath As String = Reg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(strLangFilePath)

        Dim timeoutpage As String = WebPath.GetFormsWebPath(Request) & "Reconnect.aspx"
        ' Registers client script that warns before the session times out and leads to
        ' Reconnect.aspx.
        RC.KeepAlive(Page, Session.Timeout, timeoutpage, oLanguageTokens.GetTokenValue("[ME_TXT-YourSessionIsAboutToTimeOut...]"), Session("skin") & "newemail.wav")

        ' These headers ask browsers and proxies not to cache the list, so moving back or
        ' refreshing fetches the folder again.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        Mb = New CylaTia.Mailbox
        Mb.Postoffice = Session("AUTH_ACCOUNT")
        Mb.Mailbox = Session("AUTH_USERNAME")

        mFrmMailboxCharSet = Mb.GetCharset()

        ' Falls back to \Inbox when ID is missing or fails IsMailboxFolderPath. For example,
        ' "\Inbox\.." or "C:\x" both end up at \Inbox.
        If Len(Request("ID")) <= 0 OrElse Not IsMailboxFolderPath(Request("ID")) Then
            RelativeFolderPath = "\Inbox"
        Else
            RelativeFolderPath = Request("ID")
        End If

        ' Mid drops the leading backslash, so "\Sent Items" looks up "Sent Items" and is shown
        ' with its localized name.
        litRelativeFolder.Text = "\" & GetLanguageTokenValue(Mid(RelativeFolderPath, 2))

        ' Fills the move-target dropdown. The current folder is left out of it.
        Me.ListTargetFolders(RelativeFolderPath)

        ' If sent items folder selection we offer a purgeall button to purge the messages
        Select Case UCase(RelativeFolderPath)
            ' The comparison is upper-case, so any casing of these three folders gets the button.
            ' The button's URL carries Cmd=PurgeFolder, which is handled further down on a GET.
            Case "\SENT ITEMS", "\DRAFTS", "\DELETED ITEMS"
                ' Write out a purge all button
                litDeleteAllButton.Text = "<TD CLASS='ME_DropDownList' ALIGN='RIGHT'>" & _
                "<input class='ME_button' type='submit' onclick=""PurgeAll('List.aspx?ID=" & _
                Server.UrlEncode(Request("ID")) & "&Cmd=PurgeFolder');return false;"" " & _
                "value='" & oLanguageTokens.GetTokenValue("[ME_TXT-DeleteAll...]") & "'></TD>"
        End Select

        MessageObjs = New CylaTia.Messages.MailMessages

        MessageObjs.Postoffice = gPostoffice
        MessageObjs.UserName = gUserName
        MessageObjs.RelativeFolderPath = RelativeFolderPath
        MessageObjs.Password = gPassword

        ' A connection's URI (passed on by the enterprise right.aspx) lists, sorts and pages the
        ' shared folder of the other mailbox, checked as uscAccess.CheckAccess checks it.
        If Len(Request("URI")) > 0 Then
            Dim oSecurity As New CylaTia.Security
            oSecurity.CurrentPostoffice = Session("AUTH_ACCOUNT")
            oSecurity.CurrentUser = gUserName
            ' Response.Redirect ends the request, so a denied URI never reaches the mailbox and
            ' folder override below.
            If Not oSecurity.HasAccess(Request("URI"), "R") Then Response.Redirect(WebPath.GetFormsWebPath(Request) & "AccessDenied.aspx?URI=" & Server.UrlEncode(Request("URI")))
            MessageObjs.UserName = oSecurity.GetMailboxFromURI(Request("URI"))
            MessageObjs.RelativeFolderPath = "\" & oSecurity.GetResourceFromURI(Request("URI"))
            mConnectionMessages = MessageObjs
        End If

        ' GetCurrentFolder yields a file system path. When it does not exist, a message replaces
        ' the list and Load stops before page size, binding and actions are handled.
        If System.IO.Directory.Exists(MessageObjs.GetCurrentFolder) = False Then
            If RelativeFolderPath = "\Inbox" Then
                DenoteNoInbox()
            Else
                DenoteNoFolder()
            End If
            Exit Sub
        End If

        MessageObjs.RecordsPerPage = Application("MessagesPerPage")
        MessageObjs.TimezoneOffset = Session("offset")
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            MessageObjs.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        Err.Clear()

        If Err.Number <> 0 Then
            Response.Write(Err.Source)
            Response.Write("Error: Could not list messages in folder. Error (" & Err.Description & ")")
            Response.End()
        End If

        ' Column 4 shows the sender. In Sent Items it is headed and sorted as To instead.
        MessagesGrid.Columns.Item(4).HeaderText = Me.GetSenderHeaderText()
        MessagesGrid.Columns.Item(4).SortExpression = Me.GetSenderSortExpressionText()

        ' A page size cached in the session is used first. Otherwise the per-user system option is
        ' tried, then the application setting, and the result is cached in the session for later
        ' requests.
        If Len(Session("MessagesPerPage")) > 0 Then
            If IsNumeric(Session("MessagesPerPage")) Then
                gMessagesPerPage = CStr(CInt(Session("MessagesPerPage")))
            End If
        Else
            Dim PageSize As String
            PageSize = Options.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), _
                        "WebMail-MessagesPerPage")

            If Len(PageSize) > 0 Then
                If IsNumeric(PageSize) Then
                    gMessagesPerPage = CStr(CInt(PageSize))
                Else
                    gMessagesPerPage = Application("MessagesPerPage")
                End If
            Else
                gMessagesPerPage = Application("MessagesPerPage")
            End If
            Session("MessagesPerPage") = gMessagesPerPage
        End If

        ' Make sure the value for GridPageSize is not 0 or null else
        ' rows will not be displayed.
        If CDbl(gMessagesPerPage) <= 0 Then
            ' For example, a stored "0" or a negative size becomes "10". A grid with PageSize 0
            ' would show no rows.
            gMessagesPerPage = CStr(10)
        End If
        MessagesGrid.PageSize = CInt(gMessagesPerPage)

        ' Populate list of searchable locations
        Call PopulateSearchLocationList()

        ' Binding happens on the first GET, or on every request when the grid keeps no view state.
        ' On other postbacks the grid is rebuilt from view state and the handlers rebind.
        If Not Page.IsPostBack Or Not MessagesGrid.EnableViewState Then

            ' SortMode from the query string is used both as the listing argument and as DV.Sort,
            ' and defaults to "Received Desc". It is saved to ViewState so that RebindData and the
            ' sort toggles start from it.
            If Len(Request("SortMode")) > 0 Then
                DV = MessageObjs.ListMessages(Request("SortMode"))
            Else
                DV = MessageObjs.ListMessages("")
            End If

            MessagesGrid.DataSource = DV

            ' Each library object is seeded with the session's root path and then writes back the
            ' path it resolved, so later objects in this and later requests reuse it.
            Session("POSTOFFICE_ROOT_PATH") = MessageObjs.PostofficeRootPath

            If Not (IsNothing(DV)) Then
                If Len(Request("SortMode")) > 0 Then
                    DV.Sort = Request("SortMode")
                Else
                    DV.Sort = "Received Desc"
                End If
                ViewState("SortMode") = DV.Sort
            End If

            MessagesGrid.DataBind()

            ' Now set up the IDs in the viewstate for each item index
            Call SetDataGridRowIDsInViewState(DV)

            ' Remove unwanted Datagrid viewstate
            Call DisableDataGridRowViewState(MessagesGrid)

            Dim Page As String
            Page = Request.Item("Page")
            ' First check request is a page number
            If Len(Page) > 0 And IsNumeric(Page) = True Then
                If CInt(Page) < 0 Then
                    MessagesGrid.CurrentPageIndex = 0
                ElseIf MessagesGrid.PageCount - 1 >= CInt(Page) Then
                    MessagesGrid.CurrentPageIndex = CInt(Page)
                Else
                    MessagesGrid.CurrentPageIndex = System.Math.Max(MessagesGrid.PageCount - 1, 0)
                End If
                MessagesGrid.DataBind()

                ' Now set up the IDs in the viewstate for each item index
                Call SetDataGridRowIDsInViewState(DV)
                Call DisableDataGridRowViewState(MessagesGrid)
            End If
        End If

        ' A posted Delete moves the checked messages to \Deleted Items. Only inside Deleted Items
        ' (any casing) are they deleted for good. Either way the parent's folder pane is reloaded.
        Cmd = Request.Form("Action")

        Select Case Cmd
            Case "Delete"
                If UCase(RelativeFolderPath) <> "\DELETED ITEMS" Then
                    ' Delete items, move them into the deleted items folder
                    TargetFolderPath = "\Deleted Items"

                    Call MoveSelectedItemsTo(TargetFolderPath)
                Else
                    Call DeleteSelectedItems()
                End If
                Me.RefreshFolderList()
        End Select

        ' The purge link is a GET; a postback to the same address must not purge again.
        If Request("Cmd") = "PurgeFolder" And Not Page.IsPostBack Then
            Call DeleteAllMessages()
            ' Only a purge of Deleted Items reloads the folder pane.
            If UCase(RelativeFolderPath) = "\DELETED ITEMS" Then
                RefreshFolderList()
            End If
        End If

        If Not Page.IsPostBack Then
            ' Items.Count counts only the rows on the current page. Zero rows shows the
            ' no-messages state; otherwise the page dropdown is filled.
            If MessagesGrid.Items.Count = 0 Then
                ' Denote no mail
                DenoteNoMessages()
            Else
                Call PopulatePagesList()
            End If
        End If
        ' Refresh the folder list
        If Request("RefreshFolder") = "1" Then
            RefreshFolderList()
        End If

        'Change CurrentPageIndex to the currentpageindex in grid
        If (Not Page.IsPostBack) Then
            CurrentPageIndex = MessagesGrid.CurrentPageIndex
        Else
            CurrentPageIndex = Request("CurrentPageIndex")
        End If
        ' Runs last so that the Prev/Next links match the grid's final page index and page count.
        Call SetNavigationButtons()
    End Sub

    ''' <summary>
    ''' Rejects Nothing, any path with a colon, and any non-empty segment made only of spaces and
    ''' dots, splitting on both slash kinds. "\Inbox\Work" passes; "\..\x" and "\ . " fail. Empty
    ''' segments from leading or doubled slashes pass, and so does an empty string.
    ''' </summary>
    Private Function IsMailboxFolderPath(ByVal sPath As String) As Boolean
        Dim sPart As String

        If sPath Is Nothing Then
            Return False
        End If
        If sPath.IndexOf(":") >= 0 Then
            Return False
        End If
        For Each sPart In sPath.Split(New Char() {"\"c, "/"c})
            If sPart.Length > 0 AndAlso sPart.Trim(New Char() {" "c, "."c}).Length = 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Adds startup script that reloads the frame named left two parent levels up. The RefreshUsage
    ''' key means repeated calls in one request emit the script once.
    ''' </summary>
    Private Sub RefreshFolderList()

        Dim sScriptString As New System.Text.StringBuilder

        sScriptString.Append("<script language='JavaScript'>" & vbNewLine)
        sScriptString.Append("<!--" & vbNewLine)
        sScriptString.Append("window.parent.parent.left.location.reload();" & vbNewLine)
        sScriptString.Append("// -->" & vbNewLine)
        sScriptString.Append("</script>")

        If (Me.IsStartupScriptRegistered("RefreshUsage") = False) Then
            Me.RegisterStartupScript("RefreshUsage", sScriptString.ToString)
        End If

    End Sub

    ''' <summary>
    ''' The row spans all 7 grid columns. Toolbar and grid are disabled, and the preview frame is
    ''' reset to preview.aspx so it stops showing a message from the old list.
    ''' </summary>
    Private Sub DenoteNoMessages()

        litMessage.Text = "<TR CELLPADDING=""2"" CELLSPACING=""2"">" & _
                          "<TD COLSPAN=""7"" ALIGN=""MIDDLE"" CLASS=""ME_StandardText""><BR>" & _
                          oLanguageTokens.GetTokenValue("[ME_TXT-NoMessages]") & _
                          "</TD></TR>"

        litMessage.Visible = True
        Call DisableToolbarElements()
        Call RefreshPreview()

    End Sub

    Private Sub DenoteNoInbox()

        litMessage.Text = "<TR CELLPADDING=2 CELLSPACING=2>" & _
                          "<TD COLSPAN=7 ALIGN=""MIDDLE"" CLASS=ME_StandardText><BR>" & _
                          oLanguageTokens.GetTokenValue("[ME_TXT-UnableToLoadInbox]") & _
                          "</TD></TR>"

        litMessage.Visible = True
        Call DisableToolbarElements()
        Call RefreshPreview()

    End Sub

    ''' <summary>
    ''' Unlike DenoteNoMessages and DenoteNoInbox, this does not set litMessage.Visible and does not
    ''' reset the preview frame.
    ''' </summary>
    Private Sub DenoteNoFolder()

        litMessage.Text = "<TR CELLPADDING=2 CELLSPACING=2>" & _
                          "<TD COLSPAN=7 ALIGN=""MIDDLE"" CLASS=ME_StandardText><BR>" & _
                          oLanguageTokens.GetTokenValue("[ME_TXT-UnableToLoadFolder]") & _
                          "</TD></TR>"
        Call DisableToolbarElements()
    End Sub

    ''' <summary>
    ''' Leaves a single disabled page "1" and hides the grid, message table and search table.
    ''' btnSearch_Click shows the grid and message table again.
    ''' </summary>
    Private Sub DisableToolbarElements()

        ddlPages.Items.Clear()
        ddlPages.Items.Add("1")
        ddlPages.Enabled = False
        ddlTargetFolders.Enabled = False
        btnGoTo.Enabled = False
        btnMove.Enabled = False

        MessagesGrid.Visible = False
        tblMessages.Visible = False
        tblSearch.Visible = False

    End Sub

    ''' <summary>
    ''' Points the third frame of the parent window at preview.aspx. It is registered as a client
    ''' block under one key, so it is written once per request.
    ''' </summary>
    Private Sub RefreshPreview()

        Dim sScript As String
        sScript = "<script language=" & Chr(34) & "JavaScript" & Chr(34) & " type=" & _
                  Chr(34) & "text/javascript" & Chr(34) & ">" & vbNewLine
        sScript = sScript & "<!--" & vbNewLine
        sScript = sScript & "window.parent.frames[2].document.location='preview.aspx';" & vbNewLine
        sScript = sScript & "// -->" & vbNewLine
        sScript = sScript & "</script>"

        Me.RegisterClientScriptBlock("RefreshPreview", sScript)

    End Sub

    Private Sub PopulateSearchLocationList()
        ' Filled once, because the items survive postbacks in the dropdown's state. The first
        ' choice is To in Sent Items and From elsewhere. Values are FilterFields numbers that
        ' GetFilteredMessages passes on through CInt.
        If ddlSearchLocation.Items.Count = 0 Then
            If UCase(RelativeFolderPath) = "\SENT ITEMS" Then
                ddlSearchLocation.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-ToField]"), CStr(FilterFields.ecTo)))
            Else
                ddlSearchLocation.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-FromField]"), CStr(FilterFields.ecFrom)))
            End If
            ddlSearchLocation.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-SubjectField]"), CStr(FilterFields.ecSubject)))
            ddlSearchLocation.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-MessageBody]"), CStr(FilterFields.ecMessageBody)))
        End If
    End Sub

    ''' <summary>
    ''' The four special folder names map to their tokens, compared with exact casing, so "inbox"
    ''' would not match. Any other name is looked up as a token by itself.
    ''' </summary>
    Private Function GetLanguageTokenValue(ByVal sToken As String) As String

        Dim LanguageToken As String

        Select Case sToken

            Case "Deleted Items"
                LanguageToken = "[ME_TXT-DeletedItems]"
            Case "Drafts"
                LanguageToken = "[ME_TXT-Drafts]"
            Case "Inbox"
                LanguageToken = "[ME_TXT-Inbox]"
            Case "Sent Items"
                LanguageToken = "[ME_TXT-SentItems]"

        End Select

        If Len(LanguageToken) > 0 Then
            Return oLanguageTokens.GetTokenValue(LanguageToken)
        Else
            Return oLanguageTokens.GetTokenValue(sToken)
        End If

    End Function

    ''' <summary>
    ''' Re-lists the folder after a change of page, move or delete. A search text selects the
    ''' filtered listing; otherwise the listing uses the saved sort. Sort is restored, the page
    ''' index is corrected, then the grid, ME_IDS, navigation links and page dropdown are brought up
    ''' to date together.
    ''' </summary>
    Private Sub RebindData()

        Dim MessageObjs As New CylaTia.Messages.MailMessages
        MessageObjs.Postoffice = gPostoffice
        MessageObjs.UserName = gUserName
        MessageObjs.RelativeFolderPath = RelativeFolderPath
        MessageObjs.Password = gPassword

        MessageObjs.RecordsPerPage = Application("MessagesPerPage")
        MessageObjs.TimezoneOffset = Session("offset")
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            MessageObjs.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        ' The connection object replaces the one configured just above, so the settings written
        ' here do not apply to it. Page_Load has already set it up.
        If Not mConnectionMessages Is Nothing Then MessageObjs = mConnectionMessages

        If Len(txtSearchString.Text) > 0 Then
            DV = GetFilteredMessages(txtSearchString.Text)
        Else
            DV = MessageObjs.ListMessages(ViewState("SortMode"))
        End If

        MessagesGrid.DataSource = DV

        Session("POSTOFFICE_ROOT_PATH") = MessageObjs.PostofficeRootPath

        If Not (DV Is Nothing) Then

            If Not (ViewState("SortMode") Is Nothing) Then
                DV.Sort = ViewState("SortMode")
            Else
                DV.Sort = "Received Desc"
            End If
            ViewState("SortMode") = DV.Sort

            ' Check current page index against numpages
            ' First get number of rows (i.e. messages)
            If GetGridPageCount() > 0 And GetGridPageCount() - 1 < MessagesGrid.CurrentPageIndex Then
                MessagesGrid.CurrentPageIndex = MessagesGrid.CurrentPageIndex - 1
            ElseIf GetGridPageCount() = 0 Then
                Call DenoteNoMessages()
            End If

            MessagesGrid.DataBind()
            ' Now set up the IDs in the viewstate for each item index
            Call SetDataGridRowIDsInViewState(DV)
            ' Remove unwanted Datagrid viewstate
            Call DisableDataGridRowViewState(MessagesGrid)

            Call SetNavigationButtons()

            Me.CurrentPageIndex = MessagesGrid.CurrentPageIndex

            Me.PopulatePagesList()
        Else
            'Denote no messages to show
            Call DenoteNoMessages()
        End If

    End Sub

    ''' <summary>
    ''' Counts rows of the view's underlying table, not rows passing any row filter, and rounds up.
    ''' For example, 25 rows at 10 per page gives 25 \ 10 + 1 = 3, and 20 gives 2. Page_Load makes
    ''' sure PageSize is not 0.
    ''' </summary>
    Private Function GetGridPageCount() As Integer
        Dim x As Integer

        x = CType(MessagesGrid.DataSource, DataView).Table.Rows.Count
        If x = 0 Then
            Return 0
        ElseIf x Mod MessagesGrid.PageSize = 0 Then
            Return x / MessagesGrid.PageSize
        ElseIf x Mod MessagesGrid.PageSize > 0 Then
            Return (x \ MessagesGrid.PageSize) + 1
        End If

    End Function

    ''' <summary>
    ''' Adds one-based entries, 1 to PageCount, and selects the one matching the zero-based grid
    ''' index. With no pages the list is left empty.
    ''' </summary>
    Private Sub PopulatePagesList()
        Dim i As Integer
        ddlPages.Items.Clear()

        For i = 1 To MessagesGrid.PageCount
            ddlPages.Items.Add(CStr(i))
            If MessagesGrid.CurrentPageIndex = i - 1 Then
                ddlPages.SelectedValue = CStr(i)
            End If
        Next
    End Sub

    Sub MoveSelectedItems(ByVal sender As Object, ByVal e As EventArgs)
        ' Passes the chosen move-target folder value, parent path plus name, to
        ' MoveSelectedItemsTo.
        Call MoveSelectedItemsTo(ddlTargetFolders.SelectedValue.ToString)
    End Sub

    ''' <summary>
    ''' An invalid target only rebinds. Each row needs a SelectThis checkbox, since a missing one
    ''' leaves CurrentCheckBox Nothing and reading Checked throws. Checked rows are mapped to IDs
    ''' through ME_IDS and moved out of RelativeFolderPath under the signed-in user. The grid is
    ''' rebound once after all moves.
    ''' </summary>
    Private Sub MoveSelectedItemsTo(ByVal sTargetFolderPath As String)

        Dim CurrentItem As DataGridItem
        Dim CurrentCheckBox As CheckBox
        Dim CurrentRow As DataGridItem
        Dim MessageID As String
        Dim MM As CylaTia.Messages.MailMessage

        If Not IsMailboxFolderPath(sTargetFolderPath) Then
            Call RebindData()
            Exit Sub
        End If

        For Each CurrentItem In MessagesGrid.Items
            CurrentCheckBox = CType(CurrentItem.FindControl("SelectThis"), CheckBox)

            If CurrentCheckBox.Checked = True Then

                CurrentRow = CType(CurrentCheckBox.Parent.Parent, DataGridItem)
                MessageID = GetSelectedMessageIDFromViewState(CurrentItem.ItemIndex)

                If Len(MessageID) > 0 Then

                    MM = New CylaTia.Messages.MailMessage
                    MM.Postoffice = gPostoffice
                    MM.UserName = gUserName
                    MM.RelativeFolderPath = RelativeFolderPath
                    MM.MessageID = MessageID
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        MM.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If
                    ' Result keeps only the last call's return value.
                    Result = MM.MoveMessage(sTargetFolderPath)
                    Session("POSTOFFICE_ROOT_PATH") = MM.PostofficeRootPath
                    MM = Nothing

                End If
            End If
        Next

        Call RebindData()

    End Sub

    ''' <summary>
    ''' Same row-to-ID mapping as MoveSelectedItemsTo, but each checked message is deleted from
    ''' RelativeFolderPath, followed by one rebind.
    ''' </summary>
    Private Sub DeleteSelectedItems()

        Dim CurrentItem As DataGridItem
        Dim CurrentCheckBox As CheckBox
        Dim CurrentRow As DataGridItem
        Dim MessageID As String
        Dim MM As CylaTia.Messages.MailMessage

        For Each CurrentItem In MessagesGrid.Items

            CurrentCheckBox = CType(CurrentItem.FindControl("SelectThis"), CheckBox)

            If CurrentCheckBox.Checked = True Then

                CurrentRow = CType(CurrentCheckBox.Parent.Parent, DataGridItem)
                MessageID = GetSelectedMessageIDFromViewState(CurrentItem.ItemIndex)

                If Len(MessageID) > 0 Then

                    MM = New CylaTia.Messages.MailMessage
                    MM.Postoffice = gPostoffice
                    MM.UserName = gUserName
                    MM.RelativeFolderPath = RelativeFolderPath
                    MM.MessageID = MessageID
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        MM.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If
                    Result = MM.DeleteMessage()
                    Session("POSTOFFICE_ROOT_PATH") = MM.PostofficeRootPath
                    MM = Nothing
                End If
            End If
        Next

        Call RebindData()

    End Sub

    Private Sub ddlPages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlPages.SelectedIndexChanged
        ' The dropdown is one-based and the grid zero-based, so entry "3" shows index 2.
        MessagesGrid.CurrentPageIndex = ddlPages.SelectedValue - 1
        Call RebindData()
    End Sub

    Private Sub btnGoTo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGoTo.Click
        MessagesGrid.CurrentPageIndex = ddlPages.SelectedValue - 1
        Call RebindData()
    End Sub

    ''' <summary>
    ''' Deletes every message in RelativeFolderPath, which may be any folder that passed
    ''' IsMailboxFolderPath, then rebinds.
    ''' </summary>
    Private Sub DeleteAllMessages()

        Dim MM As CylaTia.Messages.MailMessage

        MM = New CylaTia.Messages.MailMessage
        MM.Postoffice = gPostoffice
        MM.UserName = gUserName
        MM.RelativeFolderPath = RelativeFolderPath
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            MM.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        Result = MM.DeleteMessages()
        Session("POSTOFFICE_ROOT_PATH") = MM.PostofficeRootPath
        MM = Nothing

        Call RebindData()

    End Sub

    ''' <summary>
    ''' Re-reads the credentials from the session and always fetches the folder tree, updating the
    ''' session root path. It adds items only while the dropdown is empty. Contacts, Calendar and
    ''' the current folder, matched on full upper-case path, are skipped. A single "No Folders" item
    ''' marks an empty result.
    ''' </summary>
    Private Sub ListTargetFolders(ByRef CurrentFolder As String)

        Dim DT As DataTable
        Dim MF As New CylaTia.MailFolders
        Dim DR As DataRow
        Dim DS As DataSet
        Dim CurrentFolderType As Integer
        Dim I As System.Web.UI.WebControls.ListItem
        Dim sFolderName As String

        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            MF.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        DS = MF.GetFolders(gPostoffice, gUserName, gPassword, "\")
        Session("POSTOFFICE_ROOT_PATH") = MF.PostofficeRootPath

        Dim ctr As Long

        If ddlTargetFolders.Items.Count > 0 Then
            Exit Sub
        End If

        For Each DR In DS.Tables("Folders").Rows
            sFolderName = UCase(DR("FolderParentRelativePath").ToString & DR("FolderName").ToString)
            If sFolderName <> "\CONTACTS" _
            AndAlso sFolderName <> "\CALENDAR" AndAlso _
           sFolderName <> UCase(RelativeFolderPath) Then
                ctr = ctr + 1
                I = New System.Web.UI.WebControls.ListItem
                I.Text = GetFolderDisplayName(DR("FolderName").ToString)
                I.Value = DR("FolderParentRelativePath").ToString & DR("FolderName").ToString
                ddlTargetFolders.Items.Add(I)
            End If
        Next DR

        If ctr <= 0 Then
            ' None of this folder types, denote
            I = New System.Web.UI.WebControls.ListItem
            I.Text = "No Folders"
            I.Value = "No Folders"
            ddlTargetFolders.Items.Add(I)
        End If

    End Sub

    ''' <summary>
    ''' The six special folders get their localized name when the token is non-empty. Other names
    ''' are returned unchanged.
    ''' </summary>
    Private Function GetFolderDisplayName(ByVal sPhysicalName As String) As String
        Select Case UCase(sPhysicalName)
            Case "INBOX"
                If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Inbox]")) > 0 Then
                    Return oLanguageTokens.GetTokenValue("[ME_TXT-Inbox]")
                End If
            Case "DELETED ITEMS"
                If Len(oLanguageTokens.GetTokenValue("[ME_TXT-DeletedItems]")) > 0 Then
                    Return oLanguageTokens.GetTokenValue("[ME_TXT-DeletedItems]")
                End If
            Case "SENT ITEMS"
                If Len(oLanguageTokens.GetTokenValue("[ME_TXT-SentItems]")) > 0 Then
                    Return oLanguageTokens.GetTokenValue("[ME_TXT-SentItems]")
                End If
            Case "DRAFTS"
                If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Drafts]")) > 0 Then
                    Return oLanguageTokens.GetTokenValue("[ME_TXT-Drafts]")
                End If
            Case "CONTACTS"
                If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")) > 0 Then
                    Return oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")
                End If
            Case "CALENDAR"
                If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Calendar]")) > 0 Then
                    Return oLanguageTokens.GetTokenValue("[ME_TXT-Calendar]")
                End If
            Case Else
                Return sPhysicalName
        End Select
    End Function

    ''' <summary>
    ''' Returns an up arrow for an exact "ASC" order, otherwise a down arrow. It returns Nothing
    ''' when FieldName is not the sort field.
    ''' </summary>
    Public Function ShowSortDetails(ByRef FieldName As String, ByRef SortField As String, ByRef SortOrder As String) As String

        ' Check if the field is the current field
        If FieldName = SortField Then
            ' Field matches is it sorted order ascending
            If SortOrder = "ASC" Then
                ShowSortDetails = "<img src='" & Session("skin") & "arrowup.gif'>"
            Else
                ShowSortDetails = "<img src='" & Session("skin") & "arrowdown.gif'>"
            End If
        End If

    End Function

    ''' <summary>
    ''' Moves the grd grid to the requested page and binds it again without re-listing.
    ''' </summary>
    Private Sub grd_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles grd.PageIndexChanged
        grd.CurrentPageIndex = e.NewPageIndex
        grd.DataBind()
    End Sub
    Private Sub MessagesGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles MessagesGrid.PageIndexChanged
        MessagesGrid.CurrentPageIndex = e.NewPageIndex
        Call RebindData()
    End Sub

    ''' <summary>
    ''' Rows highlight on hover and go back to ME_List1 for alternating rows and ME_List0 for other
    ''' rows. Header, footer and pager rows are left alone.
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
    ''' Adds the same hover behaviour as grd, plus the unread-row handling below.
    ''' </summary>
    Private Sub MessagesGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles MessagesGrid.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            e.Item.Attributes.Add("onmouseover", "this.className='ME_RowSelect'")
            If e.Item.ItemType = ListItemType.AlternatingItem Then
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List1'")
            Else
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List0'")
            End If

            Dim DRV As DataRowView
            ' Cast the data item back to a datarowview
            DRV = CType(e.Item.DataItem, DataRowView)
            Dim strImage As String
            ' Read Status "1" picks letter.gif and anything else picks openedletter.gif.
            ' GetPreviewImageFilename maps its flag the other way round.
            If DRV("Read Status") = "1" Then
                strImage = Session("skin") & "letter.gif"
            Else
                strImage = Session("skin") & "openedletter.gif"
            End If
            'Add the cell toggle code if the message is unopened
            If DRV("Read Status") = "0" Then
                Dim sAttribClick As String = "MarkAsUnread('" _
                & e.Item.Cells.Item(2).ClientID & "','" _
                & e.Item.Cells.Item(4).ClientID & "','" _
                & e.Item.Cells.Item(5).ClientID & "','" _
                & e.Item.Cells.Item(6).ClientID & "','" _
                & e.Item.Cells.Item(7).ClientID & "','" _
                & strImage & "')"

                e.Item.Cells.Item(1).Attributes.Add("ID", e.Item.Cells.Item(1).ClientID)
                e.Item.Cells.Item(1).Attributes.Add("onclick", sAttribClick)
                e.Item.Cells.Item(2).Attributes.Add("ID", e.Item.Cells.Item(2).ClientID)
                e.Item.Cells.Item(2).Attributes.Add("onclick", sAttribClick)
                e.Item.Cells.Item(3).Attributes.Add("ID", e.Item.Cells.Item(3).ClientID)
                e.Item.Cells.Item(3).Attributes.Add("onclick", sAttribClick)
                e.Item.Cells.Item(4).Attributes.Add("onclick", sAttribClick)
                e.Item.Cells.Item(4).CssClass = "ME_UnreadMessage"
                e.Item.Cells.Item(4).Attributes.Add("ID", e.Item.Cells.Item(4).ClientID)
                e.Item.Cells.Item(4).Attributes.Add("onclick", sAttribClick)
                e.Item.Cells.Item(5).CssClass = "ME_UnreadMessage"
                e.Item.Cells.Item(5).Attributes.Add("ID", e.Item.Cells.Item(5).ClientID)
                e.Item.Cells.Item(5).Attributes.Add("onclick", sAttribClick)
                e.Item.Cells.Item(6).CssClass = "ME_UnreadMessage"
                e.Item.Cells.Item(6).Attributes.Add("ID", e.Item.Cells.Item(6).ClientID)
                e.Item.Cells.Item(6).Attributes.Add("onclick", sAttribClick)
                e.Item.Cells.Item(7).CssClass = "ME_UnreadMessage"
                e.Item.Cells.Item(7).Attributes.Add("ID", e.Item.Cells.Item(7).ClientID)
                e.Item.Cells.Item(7).Attributes.Add("onclick", sAttribClick)
            End If
        End If
    End Sub

    ' Preview image code

    Public Function GetPreviewImageFilename(ByVal sFlagStatus As String) As String
        Dim strImage As String
        If sFlagStatus = "1" Then
            strImage = Session("skin") & "openedletter.gif"
        Else
            strImage = Session("skin") & "letter.gif"
        End If
        Return strImage

    End Function

    ''' <summary>
    ''' Returns the text "True" or "False" for the flag.
    ''' </summary>
    Public Function DisplayAttachmentImage(ByVal bStatus As Boolean) As String
        Dim strImage As String
        If bStatus = True Then
            strImage = "True"
        Else
            strImage = "False"
        End If
        Return strImage
    End Function

    Public Function GetSenderHeaderText() As String

        If UCase(RelativeFolderPath) = "\SENT ITEMS" Then
            Return oLanguageTokens.GetTokenValue("[ME_TXT-To]")
        Else
            Return oLanguageTokens.GetTokenValue("[ME_TXT-From]")
        End If

    End Function

    Public Function GetSenderSortExpressionText() As String

        If UCase(RelativeFolderPath) = "\SENT ITEMS" Then
            Return "To"
        Else
            Return "From"
        End If

    End Function

    ''' <summary>
    ''' Splits on single spaces and needs at least four parts, or indexing throws. Parts 0 to 2 go
    ''' in as day, month and year, and part 3 as the fourth argument.
    ''' </summary>
    Private Function CustomDateStringToVBDate(ByVal sDate As String) As Date

        ' Converts a custom language date time stamp into a date data type.
        ' Used for sorting in the display grid.

        Dim MM As New CylaTia.Messages.MailMessages
        Dim Elements() As String
        Dim sDay As String
        Dim sMonth As String
        Dim sYear As String

        Elements = Split(sDate, " ")
        sDay = Elements(0)
        sMonth = Elements(1)
        sYear = Elements(2)

        Return MM.GetDateFromDateElements(sDay, sMonth, sYear, Elements(3))
    End Function

    Public Function GetFormattedDate(ByVal sDate As String) As String

        ' "hh" is the 12-hour clock and no AM/PM marker is added.
        Return Me.CustomDateStringToVBDate(sDate).ToString("hh:mm MMM dd")

    End Function

    ''' <summary>
    ''' Clicking the field sorted "Asc" switches it to "Desc". Any other state, including a
    ''' different field or "Desc", gives "Asc". For example, "From Asc" becomes "From Desc", and
    ''' "Received Desc" followed by a Subject click becomes "Subject Asc".
    ''' </summary>
    Public Sub MessagesGrid_SortCommand(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles MessagesGrid.SortCommand
        Dim mMessages As CylaTia.Messages.MailMessages
        Dim sSortExpression As String

        mMessages = New CylaTia.Messages.MailMessages

        ' Get the current sort mode
        If ViewState("SortMode") Is Nothing Then
            sSortExpression = e.SortExpression & " " & SORT_ASC
        ElseIf ViewState("SortMode") = e.SortExpression & " " & SORT_ASC Then
            ' Reverse the sort mode
            sSortExpression = e.SortExpression & " " & SORT_DESC
        Else
            sSortExpression = e.SortExpression & " " & SORT_ASC
        End If

        ' On a normal postback DV is still Nothing here, so the listing is fetched again. The
        ' search result is used when search text exists. If an earlier step of this request
        ' already set DV, that view is re-sorted instead.
        If DV Is Nothing Then
            If Len(txtSearchString.Text) > 0 Then
                DV = GetFilteredMessages(txtSearchString.Text)
                MessagesGrid.DataSource = DV
            Else

                Call PopulateDataView(sSortExpression)
            End If
        End If

        If Not DV Is Nothing Then

            DV.Sort = sSortExpression

            MessagesGrid.DataBind()

            ' Now set up the IDs in the viewstate for each item index
            Call SetDataGridRowIDsInViewState(DV)
            ' Remove unwanted Datagrid viewstate
            Call DisableDataGridRowViewState(MessagesGrid)
        End If

        ' Saved even when nothing was bound, so the next click toggles from this expression.
        ViewState("SortMode") = sSortExpression

    End Sub

    ''' <summary>
    ''' Builds the listing object as RebindData does, including the connection override, and sets
    ''' the grid's data source without binding it.
    ''' </summary>
    Private Sub PopulateDataView(Optional ByVal SortOrder As String = "")

        Dim MessageObjs As New CylaTia.Messages.MailMessages

        MessageObjs.Postoffice = gPostoffice
        MessageObjs.UserName = gUserName
        MessageObjs.RelativeFolderPath = RelativeFolderPath
        MessageObjs.Password = gPassword
        MessageObjs.RecordsPerPage = Application("MessagesPerPage")
        MessageObjs.TimezoneOffset = Session("offset")
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            MessageObjs.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        If Not mConnectionMessages Is Nothing Then MessageObjs = mConnectionMessages
        DV = MessageObjs.ListMessages(SortOrder)
        Session("POSTOFFICE_ROOT_PATH") = MessageObjs.PostofficeRootPath
        MessagesGrid.DataSource = DV

    End Sub

    ''' <summary>
    ''' Shows the search result newest first from page 1, and shows the grid and message table again
    ''' in case DenoteNoMessages hid them.
    ''' </summary>
    Public Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        DV = GetFilteredMessages(txtSearchString.Text)

        If Not (DV Is Nothing) Then

            MessagesGrid.DataSource = DV

            DV.Sort = "Received Desc"
            ViewState("SortMode") = DV.Sort

            MessagesGrid.CurrentPageIndex = 0
            MessagesGrid.DataBind()

            ' Now set up the IDs in the viewstate for each item index
            Call SetDataGridRowIDsInViewState(DV)
            ' Remove unwanted Datagrid viewstate
            Call DisableDataGridRowViewState(MessagesGrid)

            MessagesGrid.Visible = True
            tblMessages.Visible = True
            litMessage.Text = ""

            Call PopulatePagesList()
        Else
            Call DenoteNoMessages()
        End If

        Call SetNavigationButtons()

    End Sub

    ''' <summary>
    ''' The search field code comes from ddlSearchLocation. Besides returning the view, this also
    ''' assigns the DV field. Session("Filter") keeps the search text when a view came back and is
    ''' cleared otherwise.
    ''' </summary>
    Private Function GetFilteredMessages(ByVal sFilterString As String) As DataView

        Dim MM As New CylaTia.Messages.MailMessages
        MM.Postoffice = gPostoffice
        MM.UserName = gUserName
        MM.Password = gPassword
        MM.RelativeFolderPath = RelativeFolderPath
        MM.TimezoneOffset = Session("offset")
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            MM.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        DV = MM.ListFilteredMessages(sFilterString, CInt(ddlSearchLocation.SelectedValue))
        Session("POSTOFFICE_ROOT_PATH") = MM.PostofficeRootPath

        If Not (IsNothing(DV)) Then
            Session("Filter") = txtSearchString.Text
        Else
            Session("Filter") = ""
        End If

        Return DV

    End Function

    ''' <summary>
    ''' The same Asc/Desc toggle as MessagesGrid_SortCommand, using the image button's CommandName
    ''' as the field.
    ''' </summary>
    Public Sub imgButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim MessageObject As CylaTia.Messages.MailMessages
        Dim theImgButton As ImageButton
        Dim SortMode As String

        MessageObject = New CylaTia.Messages.MailMessages
        theImgButton = CType(sender, ImageButton)
        Dim strShow As String

        ' Get the current sort mode
        If ViewState("SortMode") Is Nothing Then
            SortMode = theImgButton.CommandName & " " & SORT_ASC
        ElseIf ViewState("SortMode") = theImgButton.CommandName & " " & SORT_ASC Then
            ' Reverse the sort mode
            SortMode = theImgButton.CommandName & " " & SORT_DESC
        Else
            SortMode = theImgButton.CommandName & " " & SORT_ASC
        End If

        If DV Is Nothing Then

            If Len(txtSearchString.Text) > 0 Then
                DV = GetFilteredMessages(txtSearchString.Text)
                MessagesGrid.DataSource = DV
            Else
                PopulateDataView(SortMode)
            End If
        End If

        If Not DV Is Nothing Then

            DV.Sort = SortMode

            MessagesGrid.DataBind()

            ' Now set up the IDs in the viewstate for each item index
            Call SetDataGridRowIDsInViewState(DV)
            ' Remove unwanted Datagrid viewstate
            Call DisableDataGridRowViewState(MessagesGrid)
        End If

        ViewState("SortMode") = SortMode
    End Sub

    Public Function EscapeJS(ByRef InString As String) As String
        Dim OutString As String
        ' Replaces each apostrophe with backslash-apostrophe, e.g. it's becomes it\'s. No other
        ' character is changed.
        OutString = Replace(InString, "'", "\'")
        Return OutString
    End Function

    Public Function WebPrep_AddressAlias(ByVal sAddress As String) As String

        ' Each of these formatting helpers creates a new MailMessages object for every call.
        Dim MM As New CylaTia.Messages.MailMessages
        Return MM.WebPrep_AddressAlias(sAddress)

    End Function
    Public Function WebPrep_Subject(ByVal sSubject As String) As String

        Dim MM As New CylaTia.Messages.MailMessages
        Return MM.WebPrep_Subject(sSubject)

    End Function

    Public Function WebPrep_ReadStatus(ByVal sFlagStatus As String, ByVal sReadStatus As String) As String

        Dim MM As New CylaTia.Messages.MailMessages
        Return MM.WebPrep_ReadStatus(sFlagStatus, sReadStatus)

    End Function

    Public Function WebPrep_Size(ByVal sSize As String) As String
        On Error Resume Next
        ' Treats sSize as bytes. Math.Round rounds halves to even, so 1536 gives "2KB" and 2560
        ' also gives "2KB". Text that is not numeric makes CDbl fail; On Error Resume Next then
        ' skips the assignment and Nothing is returned.
        WebPrep_Size = CStr(Math.Round(CDbl(sSize) / 1024)) & "KB"
    End Function

    Public Function WebPrep_ReceivedDate(ByVal sDate As String) As String

        Dim MM As New CylaTia.Messages.MailMessages
        MM.TimezoneOffset = Session("offset")
        Return MM.WebPrep_ReceivedDate(sDate)

    End Function

    Public Sub PrevButtonClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Uses the CurrentPageIndex field, which Page_Load has already read from the posted value.
        ' RebindData steps back if the new index is past the last page.
        MessagesGrid.CurrentPageIndex = CurrentPageIndex - 1
        Call RebindData()
    End Sub

    Public Sub NextButtonClicked(ByVal sender As Object, ByVal e As EventArgs)
        MessagesGrid.CurrentPageIndex = CurrentPageIndex + 1
        Call RebindData()
    End Sub


    Private Sub SetNavigationButtons()

        ' A single page disables both links. The first of several pages enables only Next, the
        ' last enables only Prev, and pages in between enable both.
        If MessagesGrid.CurrentPageIndex = MessagesGrid.PageCount - 1 And MessagesGrid.CurrentPageIndex <= 0 Then
            lnkPrev.Enabled = False
            lnkNext.Enabled = False
        ElseIf MessagesGrid.CurrentPageIndex <= 0 Then
            lnkPrev.Enabled = False
            lnkNext.Enabled = True
        ElseIf MessagesGrid.CurrentPageIndex = MessagesGrid.PageCount - 1 Then
            lnkPrev.Enabled = True
            lnkNext.Enabled = False
        Else
            lnkPrev.Enabled = True
            lnkNext.Enabled = True
        End If

    End Sub

End Class
