Imports System.Web.UI.WebControls

Namespace Enterprise
Public Class AddressBook
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Shows the rows of the chosen address source, filled by ShowContacts or ShowDirectory, with
    ''' the display name as text and the address as value.
    ''' </summary>
    Protected WithEvents lbDirectoryEntries As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnTest As System.Web.UI.WebControls.Button
    Protected WithEvents dlSource As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Holds the recipients already picked, rebuilt on each request from the CurrentAddresses query
    ''' value or the posted hdnAddresses field.
    ''' </summary>
    Protected WithEvents lbCurrentRecipients As System.Web.UI.WebControls.ListBox

    Public oWebmailOptions As CylaTia.Options
    ''' <summary>
    ''' Set only on the first load, so on a postback it stays Nothing because page fields are not
    ''' kept between requests.
    ''' </summary>
    Public sTarget As String
    Public gAddresses As String
    Public oLanguageTokens As CylaTia.LanguageTokens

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
        Dim oRegistry As CylaTia.RegistryAccess
        Dim sLangFile As String

        ' These four headers stop the browser or proxies from reusing a cached copy, so the lists
        ' are always built from current data.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        oRegistry = New CylaTia.RegistryAccess
        ' The token file is picked per language, e.g. a session lang of "en" gives
        ' "...\Webmail-enterprise.net-tokens-en.map" under the registered application directory.
        sLangFile = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        ' Loaded on every request, postbacks included, because dlSource_SelectedIndexChanged
        ' compares item values against these token strings.
        oLanguageTokens = New CylaTia.LanguageTokens(sLangFile)

        If Not Page.IsPostBack Then
            Session("skin") = Request("Skin")
            sTarget = Request("Target")
            oWebmailOptions = New CylaTia.Options
            ' Text and value are both the translated caption, so the source is later recognised by
            ' comparing against the token value, not a fixed key.
            dlSource.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]"), oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")))
            ' The global list is offered only when the account's Directory option equals 1.
            If oWebmailOptions.GetOptionValue("Directory", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                dlSource.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]"), oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]")))
            End If
            dlSource.Attributes.Add("onchange", "storeAddresses();")
            If Request("Source") = "Contacts" Then
                dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")
            ElseIf oWebmailOptions.GetOptionValue("Directory", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]")
            End If
            If dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]") Then
                ShowContacts()
            ElseIf dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]") Then
                ShowDirectory()
            End If

            ' Runs after the source list is bound so both list boxes are filled before the first
            ' render.
            LoadCurrentAddresses()

            oWebmailOptions = Nothing
        End If
    End Sub

    Private Sub LoadCurrentAddresses()
        ' Process the current address list and place them into the select multiple list.

        Dim oArray() As String
        Dim sAddress As String
        Dim ostrAddress As String
        If Len(Request("CurrentAddresses")) > 0 Then
            ostrAddress = Request("CurrentAddresses")
            If ostrAddress.IndexOf(";") > 0 Then
                oArray = ostrAddress.Split(";")
                For Each sAddress In oArray
                    lbCurrentRecipients.Items.Add(sAddress)
                Next
            Else
                lbCurrentRecipients.Items.Add(ostrAddress)
            End If
        End If
    End Sub

    Private Sub dlSource_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dlSource.SelectedIndexChanged

        ' Compared by value because the items carry the translated captions set up in Page_Load.
        If dlSource.SelectedItem.Value = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]") Then
            ShowContacts()
        ElseIf dlSource.SelectedItem.Value = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]") Then
            ShowDirectory()
        End If

    End Sub

    Private Sub ShowDirectory()
        ' Cleared before binding so entries from the other source do not remain.
        lbDirectoryEntries.Items.Clear()

        'Store any items from the textarea into the ListBox
        LoadStoredAddresses()

        Dim oDirector As DataView
        Dim oDRs As DataSet = GetDirectoryEntriesDS()

        If Not IsNothing(oDRs) Then
            oDirector = New DataView(oDRs.Tables(0))
            ' Sorts by the first column, the display name built by GetDirectoryEntriesDS.
            oDirector.Sort = oDRs.Tables(0).Columns(0).ColumnName
            lbDirectoryEntries.DataTextField = oDRs.Tables(0).Columns(0).ColumnName
            ' The second column holds the address taken from the directory entry, which becomes
            ' each item's value.
            lbDirectoryEntries.DataValueField = oDRs.Tables(0).Columns(1).ColumnName
            lbDirectoryEntries.DataSource = oDirector
            lbDirectoryEntries.DataBind()
            oDRs = Nothing
            oDirector = Nothing
        End If

    End Sub

    Private Sub ShowContacts()

        Dim oContacts As CylaTia.MailboxContact.Contacts
        Dim oDRs As DataSet
        Dim oDVSorted As DataView
        Dim oDVs As DataView

        oContacts = New CylaTia.MailboxContact.Contacts
        oContacts.Postoffice = Session("AUTH_ACCOUNT")
        oContacts.UserName = Session("AUTH_USERNAME")
        oContacts.RelativeFolderPath = "\Contacts"
        ' Caps the contact list at 300 rows, the same ceiling GetDirectoryEntriesDS applies.
        oContacts.RecordsPerPage = 300
        oContacts.SortOrder = "+ FULLNAME"
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oContacts.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        oDVs = oContacts.ListContacts()
        Session("POSTOFFICE_ROOT_PATH") = oContacts.PostofficeRootPath

        'Store any items from the textarea into the ListBox
        LoadStoredAddresses()

        If Not IsNothing(oDVs) Then
            ' The list is cleared only when contacts come back, so a Nothing result leaves the
            ' previous entries visible.
            lbDirectoryEntries.Items.Clear()
            ' GetAddressesDS turns the contact view into a table whose first column is shown and
            ' second is used as the value.
            oDRs = oContacts.GetAddressesDS(oDVs)
            oDVSorted = New DataView(oDRs.Tables(0))
            oDVSorted.Sort = oDRs.Tables(0).Columns(0).ColumnName
            lbDirectoryEntries.DataSource = oDVSorted
            lbDirectoryEntries.DataTextField = oDRs.Tables(0).Columns(0).ColumnName
            lbDirectoryEntries.DataValueField = oDRs.Tables(0).Columns(1).ColumnName
            lbDirectoryEntries.DataBind()
            oDRs = Nothing
            oDVSorted = Nothing
        End If

    End Sub

    Private Sub LoadStoredAddresses()
        ' Check for any addresses stored and write them into the list
        Dim oArray() As String
        Dim ostrAddress As String

        ' Reads only the posted form field, so on a first GET request this adds nothing.
        If Len(Request.Form("hdnAddresses")) > 0 Then
            ostrAddress = Request.Form("hdnAddresses")
            If ostrAddress.IndexOf(";") > 0 Then
                oArray = Split(ostrAddress, ";")
                For Each ostrAddress In oArray
                    lbCurrentRecipients.Items.Add(ostrAddress)
                Next
                oArray = Nothing
            Else
                lbCurrentRecipients.Items.Add(ostrAddress)
            End If
        End If

    End Sub

    '*************************************************************************************************
    ' DESCRIPTION   : Return the directory entry items that have matched the search criteria
    '*************************************************************************************************

    Private Function GetDirectoryEntriesDS() As DataSet

        Dim lResult As Integer
        Dim lLoop As Integer
        Dim lPos As Integer
        Dim oDRs As DataSet
        Dim oDT As DataTable
        Dim oDR As DataRow
        Dim oDirectory As CylaTia.Directory
        Dim sAddress As String

        oDirectory = New CylaTia.Directory()
        oDirectory.Account = Session("AUTH_ACCOUNT")
        oDirectory.DirectoryEntryID = ""
        oDirectory.DisplayName = ""
        oDirectory.MailAddress = ""
        oDirectory.DirectoryLocatorID = ""
        oDirectory.EntryType = -1

        oDT = New DataTable("DirectoryEntries")
        oDT.Columns.Add("Display", GetType(String))
        oDT.Columns.Add("Value", GetType(String))
        lResult = oDirectory.FindFirstDirectory()
        ' A result of 1 means at least one entry was found; otherwise an empty two-column table is
        ' returned.
        If lResult = 1 Then
            Do
                oDR = oDT.NewRow()
                ' lLoop starts at 0, so it counts the rows added; the loop ends when no next entry
                ' is found or 300 rows are reached.
                lLoop = lLoop + 1
                'If there is a matching directory entry, then enumerate and add to the directory
                If Left(oDirectory.MailAddress, 1) = "[" And Strings.Right(oDirectory.MailAddress, 1) = "]" Then
                    lPos = InStr(1, oDirectory.MailAddress, ":")
                    If lPos > 0 Then
                        sAddress = Mid(oDirectory.MailAddress, lPos + 1, Len(oDirectory.MailAddress) - (lPos + 1))
                    Else
                        sAddress = oDirectory.MailAddress
                    End If
                Else
                    sAddress = oDirectory.MailAddress
                End If
                oDR.Item(0) = oDirectory.DisplayName
                oDR.Item(1) = sAddress
                oDT.Rows.Add(oDR)
                oDirectory.Account = Session("AUTH_ACCOUNT")
                oDirectory.DirectoryEntryID = ""
                oDirectory.DisplayName = ""
                oDirectory.MailAddress = ""
                oDirectory.DirectoryLocatorID = ""
                oDirectory.EntryType = -1
            Loop While oDirectory.FindNextDirectory() = 1 And lLoop < 300
        End If

        oDRs = New DataSet
        oDRs.Tables.Add(oDT)
        oDirectory = Nothing

        Return oDRs

    End Function

End Class
End Namespace
