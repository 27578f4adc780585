' Shows a paged, sortable grid of the signed-in user's contacts in one mailbox folder, and deletes
' the contacts ticked in it. Page_Load checks the session, loads language tokens, picks and checks
' the folder path from the ID request value, and fetches the list from the contacts component. It
' binds the grid only on a first request; on a postback, binding is left to the page, sort and
' delete handlers, most of which go through RebindData. The sort string is carried between
' requests in ViewState under SortMode. The postoffice root path is kept in Session and written
' back after every component call, so later calls reuse it.
Option Strict Off

Imports System
Imports System.Web.UI

Imports System.Drawing
Imports System.Web
Imports System.Web.UI.WebControls

Imports CylaTia.MailboxContact
Imports CylaTia.Messages

Public Class listContact
    Inherits System.Web.UI.Page
    Protected WithEvents grd As DataGrid
    Protected WithEvents ContactsGrid As DataGrid

    Public RelativeFolderPath As String

    Public gPostOffice As String
    Public gUsername As String
    Public gPassword As String

    Public SortOrder As String
    Public AdvancedBrowser As String

    Protected WithEvents ltHeader As System.Web.UI.WebControls.Literal

    Protected WithEvents ddlPages As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnGoTo As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Set to 10 in Page_Load and handed to the contacts component as RecordsPerPage; the grid's
    ''' own page arithmetic uses ContactsGrid.PageSize instead.
    ''' </summary>
    Public ContactsPerPage As Integer
    Public MessageReadWidth As Integer
    Public MessageAttachmentWidth As Integer
    Public FullNameWidth As String
    Public DisplayNameWidth As Integer
    Public EMailAddressWidth As Integer
    Public VCARDIDWidth As Integer

    Protected WithEvents liMessage As System.Web.UI.WebControls.Literal

    Public DS As DataSet
    Public DV As DataView            '**Web control to hold data

    Public Const SORT_ASC As String = "Asc"
    Public Const SORT_DESC As String = "Desc"

    ''' <summary>
    ''' Backing field for FrmMailboxCharSet; when non-empty, Page_Load writes a charset meta tag
    ''' into ltHeader.
    ''' </summary>
    Private mFrmMailboxCharSet As String

    Public oLanguageTokens As CylaTia.LanguageTokens

    Protected WithEvents liRelativeFolder As System.Web.UI.WebControls.Literal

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '**Check to see if we have timed out.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oWebPath As CylaTia.WebPath
            Dim sRedirectPath As String
            oWebPath = New CylaTia.WebPath
            sRedirectPath = oWebPath.GetFormsWebPath(Request)
            If Not IsNothing(sRedirectPath) Then
                oWebPath = Nothing
                Response.Redirect(sRedirectPath & "Timeout.aspx")
            End If
        End If

        Dim sInstallPath As String
        Dim oReg As New CylaTia.RegistryAccess
        Dim sLangFile As String

        sInstallPath = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory")
        ' With lang "en" this builds "<install dir>\Webmail-default.net-tokens-en.map".
        sLangFile = sInstallPath & "\Webmail-default.net-tokens-" & Session("lang") & ".map"

        oLanguageTokens = New CylaTia.LanguageTokens(sLangFile)

        AdvancedBrowser = CStr(True)

        '**Page cache settings
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        'Set Mailbox Read Character Set
        If Len(FrmMailboxCharSet) > 0 Then
            ltHeader.Text &= "<meta http-equiv=""Content-Type"" content=""text/html; charset=" & FrmMailboxCharSet & """>"
        End If

        gPostOffice = CStr(Session("POSTOFFICE"))
        gUsername = CStr(Session("AUTH_USERNAME"))
        gPassword = CStr(Session("AUTH_PASSWORD"))

        ContactsPerPage = 10

        MessageReadWidth = 30
        MessageAttachmentWidth = 30
        FullNameWidth = "*"
        DisplayNameWidth = 200
        EMailAddressWidth = 200
        VCARDIDWidth = 100

        '**Get the folder name
        If Len(Request("ID")) <= 0 Then
            RelativeFolderPath = "\Contacts"
        Else
            RelativeFolderPath = (Server.UrlDecode(Request("ID")))
            If Not IsContainedFolderPath(RelativeFolderPath) Then
                RelativeFolderPath = "\Contacts"
            End If
        End If
        ' Mid from position 2 drops the leading backslash, so "\Contacts" is looked up as the
        ' token "Contacts".
        liRelativeFolder.Text = "\" & GetLanguageTokenValue(Mid(RelativeFolderPath, 2))

        Dim oContact As New CylaTia.MailboxContact.Contacts
        oContact.Postoffice = gPostOffice
        oContact.UserName = gUsername
        oContact.RelativeFolderPath = RelativeFolderPath
        oContact.Password = gPassword

        ' A root path found on an earlier request is reused, and the component's value is stored
        ' back after listing.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        oContact.RecordsPerPage = ContactsPerPage

        DV = oContact.ListContacts()
        ContactsGrid.DataSource = DV


        Session("POSTOFFICE_ROOT_PATH") = oContact.PostofficeRootPath

        ' On a postback the grid is not bound here, because the page index, sort or deletion comes
        ' from the event handlers that run after Load.
        If Not Page.IsPostBack Then
            ' The SortMode request value goes straight into DataView.Sort, for example "FullName
            ' Desc", and is kept in ViewState for RebindData and the sort handler.
            If Len(Request("SortMode")) > 0 Then
                DV.Sort = Request("SortMode")
            Else
                DV.Sort = "FullName Asc"
            End If
            ViewState.Item("SortMode") = DV.Sort

            ContactsGrid.DataBind()

            If ContactsGrid.Items.Count = 0 Then
                ' No items found in the grid
                DenoteNoContacts()
            Else
                PopulatePagesList()
            End If
        End If

        ' Deletion runs after the list is loaded and ends with RebindData, which redraws the grid
        ' from a fresh list.
        If Request.Form("Action") = "Delete" Then
            DeleteSelectedContacts()
        End If

        oContact = Nothing

    End Sub

    ''' <summary>
    ''' Splits on both slash kinds and rejects a segment made only of dots and spaces that holds
    ''' "..": "\Contacts\..\Inbox" gives False, while "\a..b" and "\." give True.
    ''' </summary>
    Private Function IsContainedFolderPath(ByVal sPath As String) As Boolean
        Dim sPart As String
        For Each sPart In sPath.Split(New Char() {"\"c, "/"c})
            If sPart.IndexOf("..") >= 0 AndAlso sPart.Trim(New Char() {" "c, "."c}).Length = 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The four built-in folder names map to fixed token keys, and any other name is itself used as
    ''' the key; the return variable stays empty when no case matches, so Len picks the branch.
    ''' "Sent Items" becomes "[ME_TXT-SentItems]" and then that token's text.
    ''' </summary>
    Private Function GetLanguageTokenValue(ByVal sToken As String) As String
        Select Case sToken
            Case "Deleted Items"
                GetLanguageTokenValue = "[ME_TXT-DeletedItems]"
            Case "Drafts"
                GetLanguageTokenValue = "[ME_TXT-Drafts]"
            Case "Inbox"
                GetLanguageTokenValue = "[ME_TXT-Inbox]"
            Case "Sent Items"
                GetLanguageTokenValue = "[ME_TXT-SentItems]"
        End Select
        If Len(GetLanguageTokenValue) > 0 Then
            GetLanguageTokenValue = oLanguageTokens.GetTokenValue(GetLanguageTokenValue)
        Else
            GetLanguageTokenValue = oLanguageTokens.GetTokenValue(sToken)
        End If
    End Function

    Private Sub DeleteSelectedContacts()
        ' Runs through the items checking for a checkbox which is checked.

        Dim itm As DataGridItem
        Dim chk As CheckBox
        Dim TR As DataGridItem
        Dim oMessageID As Literal

        Dim sMessageID As String

        Dim retVal As Integer


        ' Each grid row is expected to hold a SelectThis checkbox and a liMessageID literal.
        For Each itm In ContactsGrid.Items
            chk = CType(itm.FindControl("SelectThis"), CheckBox)
            If chk.Checked Then
                ' The checkbox's parent is the table cell, and the cell's parent is the grid row.
                TR = CType(chk.Parent.Parent, DataGridItem)
                oMessageID = CType(TR.FindControl("liMessageID"), Literal)

                ' Apostrophes in the stored ID text appear as &#39;; turning them back gives the
                ' component the raw ID, and an empty ID is skipped.
                sMessageID = Replace(oMessageID.Text, "&#39;", "'")
                If Len(sMessageID) > 0 Then

                    Dim oMessage As CylaTia.Messages.MailMessage
                    ' Each contact is removed through the message component, addressed by folder
                    ' path and message ID.
                    oMessage = New CylaTia.Messages.MailMessage
                    oMessage.Postoffice = gPostOffice
                    oMessage.UserName = gUsername
                    oMessage.RelativeFolderPath = RelativeFolderPath
                    oMessage.MessageID = sMessageID

                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    retVal = oMessage.DeleteMessage()
                    Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath

                    oMessage = Nothing
                End If
            End If
        Next

        ' The list is rebound once after all deletions, not per contact.
        RebindData()

    End Sub

    ''' <summary>
    ''' Dropdown labels are 1-based while the grid index is 0-based: with 3 pages at index 1 the
    ''' items are 1, 2, 3 and "2" is selected.
    ''' </summary>
    Private Sub PopulatePagesList()
        ddlPages.Items.Clear()
        Dim idx As Integer
        For idx = 1 To ContactsGrid.PageCount
            ddlPages.Items.Add(CStr(idx))
            If ContactsGrid.CurrentPageIndex = idx - 1 Then ddlPages.SelectedValue = CStr(idx)
        Next

    End Sub

    ''' <summary>
    ''' Counts the rows of the underlying table rather than of the view, and returns 0 for no rows.
    ''' With a page size of 10, 20 rows give 2 and 21 rows give 2 + 1 = 3.
    ''' </summary>
    Private Function GetGridPageCount() As Integer
        ' The data source must be a DataView, as both Page_Load and RebindData set it.
        Dim recCount As Integer = CType(ContactsGrid.DataSource, DataView).Table.Rows.Count

        If recCount = 0 Then Return 0
        If recCount Mod ContactsGrid.PageSize = 0 Then
            Return CType(recCount / ContactsGrid.PageSize, Integer)
        ElseIf recCount Mod ContactsGrid.PageSize > 0 Then
            Return recCount \ ContactsGrid.PageSize + 1
        End If
    End Function

    ''' <summary>
    ''' Re-reads the contact list so that deletions show, reapplies the sort kept in ViewState
    ''' (falling back to "FullName Desc"), and keeps the page index in range before binding.
    ''' </summary>
    Private Sub RebindData()
        Dim oContacts As New CylaTia.MailboxContact.Contacts

        oContacts = New CylaTia.MailboxContact.Contacts
        oContacts.Postoffice = gPostOffice
        oContacts.UserName = gUsername
        oContacts.RelativeFolderPath = RelativeFolderPath
        oContacts.Password = gPassword

        oContacts.RecordsPerPage = ContactsPerPage

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oContacts.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        DV = oContacts.ListContacts()
        ContactsGrid.DataSource = DV

        Session("POSTOFFICE_ROOT_PATH") = oContacts.PostofficeRootPath

        If Not ViewState.Item("SortMode") Is Nothing Then
            DV.Sort = CStr(ViewState.Item("SortMode"))
        Else
            DV.Sort = "FullName Desc"
        End If

        ViewState.Item("SortMode") = DV.Sort

        ' When the current page no longer exists, the index steps back one page: with a page size
        ' of 10, deleting the 11th row while on index 1 leaves 1 page, and 0 < 1 moves the index
        ' to 0.
        If GetGridPageCount() > 0 And GetGridPageCount() - 1 < ContactsGrid.CurrentPageIndex Then
            ContactsGrid.CurrentPageIndex = ContactsGrid.CurrentPageIndex - 1
        ElseIf GetGridPageCount() = 0 Then
            ' With no rows left, the no-contacts message row is written before binding.
            liMessage.Text = "<TR CELLPADDING=2 CELLSPACING=2><TD COLSPAN=7 ALIGN=""MIDDLE"" CLASS=ME_StandardText><BR>" & oLanguageTokens.GetTokenValue("[ME_TXT-NoContacts]") & "</TD></TR>"
        End If

        ' A page index still past the end would make the bind fail, which is why the index is
        ' corrected first.
        ContactsGrid.DataBind()

        If ContactsGrid.Items.Count = 0 Then
            ' No items found in the grid
            DenoteNoContacts()
        Else
            PopulatePagesList()
        End If

    End Sub

    ''' <summary>
    ''' Hides the grid, shows a localized no-contacts row, and leaves a single disabled page "1" so
    ''' the pager controls still render.
    ''' </summary>
    Private Sub DenoteNoContacts()
        ContactsGrid.Visible = False
        liMessage.Text = "<TR CELLPADDING=2 CELLSPACING=2><TD COLSPAN=7 ALIGN=""MIDDLE"" CLASS=ME_StandardText><BR>" & oLanguageTokens.GetTokenValue("[ME_TXT-NoContacts]") & "</TD></TR>"
        ddlPages.Items.Clear()
        ddlPages.Items.Add("1")
        ddlPages.Enabled = False
        btnGoTo.Enabled = False
    End Sub

    Private Sub ddlPages_SelectedIndexChanged(ByVal sender As System.Object, _
      ByVal e As System.EventArgs) Handles ddlPages.SelectedIndexChanged

        ' The dropdown value is a 1-based page number, so "3" selects index 2.
        ContactsGrid.CurrentPageIndex = CDbl(ddlPages.SelectedValue) - 1
        RebindData()

    End Sub

    ''' <summary>
    ''' NewPageIndex comes from the grid's pager links and is already 0-based.
    ''' </summary>
    Private Sub ContactsGrid_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles ContactsGrid.PageIndexChanged
        ContactsGrid.CurrentPageIndex = e.NewPageIndex
        RebindData()
    End Sub

    Private Sub btnGoTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGoTo.Click
        ContactsGrid.CurrentPageIndex = CDbl(ddlPages.SelectedValue) - 1
        RebindData()
    End Sub

    Public Sub ContactsGrid_SortCommand(ByVal sender As System.Object, _
      ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) _
      Handles ContactsGrid.SortCommand

        '*Get sort info, store in view state
        Dim SortString As String

        ' The same column clicked again toggles its order: "FullName Asc" in ViewState becomes
        ' "FullName Desc", while clicking a different column starts at Asc.
        If ViewState.Item("SortMode") Is Nothing Then
            '*Default ascending on first click
            SortString = e.SortExpression & " Asc"
        ElseIf ViewState.Item("SortMode") = e.SortExpression & " Asc" Then
            '*Subsequent sorts toggle
            SortString = e.SortExpression & " Desc"
        Else
            SortString = e.SortExpression & " Asc"
        End If

        ' DV is the list Page_Load fetched on this postback, so the new sort applies to fresh
        ' data.
        DV.Sort = SortString
        ContactsGrid.DataBind()

        '*Store new sort for next sort
        ViewState.Item("SortMode") = SortString

    End Sub

    ''' <summary>
    ''' Only data rows get the hover handlers; header, footer and pager rows keep their own classes,
    ''' and the mouse-out class restores the alternating row style.
    ''' </summary>
    Private Sub grd_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles grd.ItemDataBound

        'Highlights the row on mouse move
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            e.Item.Attributes.Add("onmouseover", "this.className='ME_RowSelect'")
            If e.Item.ItemType = ListItemType.AlternatingItem Then
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List1'")
            Else
                e.Item.Attributes.Add("onmouseout", "this.className='ME_List0'")
            End If
        End If
    End Sub

    Private Sub ContactsGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles ContactsGrid.ItemDataBound

        'Highlights the row on mouse move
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
    ''' The order must be exactly "ASC" for the up arrow; for any field other than the sorted one,
    ''' the function returns Nothing, which adds nothing when concatenated.
    ''' </summary>
    Private Function ShowSortDetails(ByVal FieldName, ByVal SortField, ByVal SortOrder)
        If FieldName = SortField Then
            If SortOrder = "ASC" Then
                ShowSortDetails = "<img src='" & Session("skin") & "arrowup.gif'>"
            Else
                ShowSortDetails = "<img src='" & Session("skin") & "arrowdown.gif'>"
            End If
        End If
    End Function

    ''' <summary>
    ''' Anything other than exactly "ASC", including an empty or lower-case value, toggles to "ASC".
    ''' </summary>
    Private Function ToggleSortOrder(ByVal CurrentOrder)
        '**Toggles for the required sort order (opposite from the current)
        If CurrentOrder = "ASC" Then
            ToggleSortOrder = "DESC"
        Else
            ToggleSortOrder = "ASC"
        End If
    End Function


    ''' <summary>
    ''' Builds a sortable column header whose link calls the client SubmitAction with the encoded
    ''' folder ID, the field tag, the opposite sort order, and the page number read from the
    ''' client-side Page element.
    ''' </summary>
    Private Function ShowFieldHeader(ByVal Width, ByVal MessageID, ByVal FieldLabel, ByVal SortField, ByVal SortOrder, ByVal FieldTag, ByVal Align)
        ShowFieldHeader = "<TH STYLE='cursor:pointer' width=" & Width & " align=""" & Align & """><a href='#' class=ME_ColHeader title='Sort by " & FieldLabel & "' onclick=""SubmitAction('list.asp?ID=" & Server.UrlEncode(CStr(MessageID)) & "&SortField=" & FieldTag & "&SortOrder=" & ToggleSortOrder(SortOrder) & "&Page=' + Page.value);return false;"">" & FieldLabel & "</a>" & ShowSortDetails(FieldTag, SortField, SortOrder) & "</TH>"
    End Function

    ''' <summary>
    ''' An empty value becomes a non-breaking space so that the table cell still renders with its
    ''' borders.
    ''' </summary>
    Private Function ShowItem(ByVal Contents)
        If Len(Contents) = 0 Then
            ShowItem = "&nbsp;"
        Else
            ShowItem = Contents
        End If
    End Function

    Public Property FrmMailboxCharSet() As String
        Get
            FrmMailboxCharSet = mFrmMailboxCharSet
        End Get
        Set(ByVal Value As String)
            mFrmMailboxCharSet = Value
        End Set
    End Property
End Class
