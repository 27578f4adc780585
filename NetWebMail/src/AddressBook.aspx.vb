Imports System.Web.UI.WebControls
Public Class AddressBook
    Inherits System.Web.UI.Page
    Public oWebmailOptions As CylaTia.Options

    Public sTarget, gAddresses As String
    ''' <summary>
    ''' Loaded at the start of every Page_Load, which runs before control event handlers, so
    ''' dlSource_SelectedIndexChanged compares against the same localized strings.
    ''' </summary>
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

    Protected WithEvents lbDirectoryEntries As System.Web.UI.WebControls.ListBox
    Protected WithEvents lbCurrentRecipients As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnRemove As System.Web.UI.WebControls.Button
    Protected WithEvents btnTest As System.Web.UI.WebControls.Button
    Protected WithEvents dlSource As System.Web.UI.WebControls.DropDownList

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These four settings tell browsers and proxies not to cache the page, so both lists are
        ' rebuilt on every request.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()
        Dim oRegistry As New CylaTia.RegistryAccess
        ' The token map is chosen per language: the registry's application directory, then a fixed
        ' file name with Session("lang") inserted before the .map extension.
        Dim sTokenFile As String = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sTokenFile)


        oWebmailOptions = New CylaTia.Options
        If Not Page.IsPostBack Then
            ' initialise session variables
            Session("skin") = Request("Skin")
            sTarget = Request("Target")
            ' always show contacts
            dlSource.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]"), oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")))
            ' The global address list item is added only when the Directory option for this
            ' account and user equals 1.
            If oWebmailOptions.GetOptionValue("Directory", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                dlSource.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]"), oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]")))
            End If
            ' Changing the source runs the client-side storeAddresses() function; on the postback
            ' the recipients are rebuilt from the hdnAddresses form field by LoadStoredAddresses.
            dlSource.Attributes.Add("onchange", "storeAddresses();")

            If Request("Source") = "Contacts" Then
                dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")
            End If
            ' Without a Source of Contacts the dropdown still holds Contacts as its first item,
            ' which a DropDownList reports as selected by default.
            If dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]") Then
                ShowContacts()
            ElseIf dlSource.SelectedValue = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]") Then
                ShowDirectory()
            End If
            ' Parse command line string that contains semicolon
            LoadCurrentAddresses()

            oWebmailOptions = Nothing
        End If
    End Sub

    Private Sub LoadCurrentAddresses()
        ' CurrentAddresses is a semicolon-separated list; for example "a@x;b@y" adds two items,
        ' while "a@x" has no semicolon and is added whole.
        If Len(Request("CurrentAddresses")) > 0 Then
            Dim sCurrentAddress As String = Request("CurrentAddresses")

            ' IndexOf must be above 0, so a string starting with a semicolon is added as one item,
            ' and a trailing semicolon produces an empty last item that is added as well.
            If sCurrentAddress.IndexOf(";") > 0 Then
                Dim Emails As [String]() = sCurrentAddress.Split(";"c)
                Dim eachEmail As [String]
                For Each eachEmail In Emails
                    lbCurrentRecipients.Items.Add(eachEmail)
                Next
            Else
                lbCurrentRecipients.Items.Add(sCurrentAddress) ' load it out
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on postback after Page_Load and reloads the left list for the chosen source; the
    ''' LoadStoredAddresses call inside each Show method restores the recipients posted so far.
    ''' </summary>
    Private Sub dlSource_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dlSource.SelectedIndexChanged
        If dlSource.SelectedItem.Value = oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]") Then
            ShowContacts()
        ElseIf dlSource.SelectedItem.Value = oLanguageTokens.GetTokenValue("[ME_TXT-GlobalAddressList]") Then
            ShowDirectory()
        End If
    End Sub

    Private Sub ShowDirectory()
        Dim DirectoryDS As DataSet
        Dim dView As DataView

        lbDirectoryEntries.Items.Clear()

        ' Restores the recipients posted in hdnAddresses before the directory list is rebound.
        LoadStoredAddresses()

        ' Load a DataSet with the directory entries
        DirectoryDS = GetDirectoryEntriesDS()
        If IsNothing(DirectoryDS) = False Then
            ' Load a DataView from the DataSet
            dView = New DataView(DirectoryDS.Tables(0))
            ' Setup the Sort property with the Field Name.
            dView.Sort = DirectoryDS.Tables(0).Columns(0).ColumnName  ' Sort by Display
            ' Bind the ListBox to the DataView object.
            lbDirectoryEntries.DataTextField = DirectoryDS.Tables(0).Columns(0).ColumnName
            ' Column 0 of the table holds the display name and column 1 the address, so entries
            ' are sorted and shown by name while the address becomes each item's value.
            lbDirectoryEntries.DataValueField = DirectoryDS.Tables(0).Columns(1).ColumnName
            lbDirectoryEntries.DataSource = dView
            lbDirectoryEntries.DataBind()

            ' Destroy objects.
            DirectoryDS = Nothing
            dView = Nothing
        End If
    End Sub

    Private Function ShowContacts() As String
        Dim oContacts As New CylaTia.MailboxContact.Contacts
        Dim dView As DataView
        Dim ds As DataSet

        oContacts.Postoffice = Session("AUTH_ACCOUNT")
        oContacts.UserName = Session("AUTH_USERNAME")
        oContacts.RelativeFolderPath = "\Contacts"
        oContacts.RecordsPerPage = 300
        oContacts.SortOrder = "+ FULLNAME"
        ' A root path cached in the session is passed in, and after ListContacts the object's
        ' value is written back, so later requests here and in PreviewContact reuse it.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oContacts.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        dView = oContacts.ListContacts
        Session("POSTOFFICE_ROOT_PATH") = oContacts.PostofficeRootPath

        LoadStoredAddresses()

        If Not IsNothing(dView) Then
            lbDirectoryEntries.Items.Clear()
            ' GetAddressesDS turns the contact view into a table whose column 0 is the display
            ' text and column 1 the value, bound the same way as in ShowDirectory.
            ds = oContacts.GetAddressesDS(dView) ' dview comes back sorted
            dView = New DataView(ds.Tables(0))
            dView.Sort = ds.Tables(0).Columns(0).ColumnName  ' Sort by Display
            lbDirectoryEntries.DataSource = dView
            lbDirectoryEntries.DataTextField = ds.Tables(0).Columns(0).ColumnName
            lbDirectoryEntries.DataValueField = ds.Tables(0).Columns(1).ColumnName
            lbDirectoryEntries.DataBind()

            ' Destroy objects.
            ds = Nothing
            dView = Nothing
        End If
    End Function

    Private Sub LoadStoredAddresses()
        Dim sAddress As String
        Dim sAddresses As String()

        If Len(Request.Form("hdnAddresses")) > 0 Then
            Dim sCurrentAddresses As String = Request.Form("hdnAddresses")
            If sCurrentAddresses.IndexOf(";") > 0 Then
                sAddresses = Split(sCurrentAddresses, ";")
                For Each sAddress In sAddresses
                    lbCurrentRecipients.Items.Add(sAddress)
                Next
                sAddresses = Nothing
            Else
                lbCurrentRecipients.Items.Add(sCurrentAddresses) 'load it out
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a two-column table (Display, Value) from the directory search and always returns a
    ''' DataSet; when nothing is found its table is empty.
    ''' </summary>
    Private Function GetDirectoryEntriesDS() As DataSet
        Dim i, intAtPosition As Integer
        Dim dsDirectory As DataSet
        Dim dtDirectory As DataTable
        Dim drRow As DataRow
        Dim sAddress As String

        Dim oDirectory As New CylaTia.Directory
        ' These properties are the search input; the same values are set again before each
        ' FindNextDirectory call.
        oDirectory.Account = Session("AUTH_ACCOUNT")
        oDirectory.DirectoryEntryID = ""
        oDirectory.DisplayName = ""
        oDirectory.MailAddress = ""
        oDirectory.DirectoryLocatorID = ""
        oDirectory.EntryType = -1

        dtDirectory = New DataTable("DirectoryEntries")
        dtDirectory.Columns.Add("Display", GetType(String))
        dtDirectory.Columns.Add("Value", GetType(String))
        ' A return of 1 means an entry was found, and each entry's name and address are then read
        ' from the same object's properties.
        If oDirectory.FindFirstDirectory() = 1 Then
            Do
                drRow = dtDirectory.NewRow
                i = i + 1

                ' Addresses wrapped in square brackets lose everything up to the first colon and
                ' the closing bracket; for example "[a:b@c]" has length 7 and its colon at 3, so
                ' Mid takes 7-4=3 characters from position 4, giving "b@c". Bracketed values
                ' without a colon are kept unchanged.
                If Left(oDirectory.MailAddress, 1) = "[" And Right(oDirectory.MailAddress, 1) = "]" Then    ' Remove the domain prefix/suffix
                    intAtPosition = InStr(1, oDirectory.MailAddress, ":")
                    If intAtPosition > 0 Then
                        sAddress = Mid(oDirectory.MailAddress, intAtPosition + 1, Len(oDirectory.MailAddress) - (intAtPosition + 1))
                    Else
                        sAddress = oDirectory.MailAddress
                    End If
                Else
                    sAddress = oDirectory.MailAddress
                End If

                drRow(0) = oDirectory.DisplayName
                drRow(1) = sAddress

                dtDirectory.Rows.Add(drRow)

                ' The search fields are reset before the next lookup. Because And does not
                ' short-circuit, FindNextDirectory is still called once i reaches 300, but the
                ' loop then stops, so at most 300 rows are added.
                oDirectory.Account = Session("AUTH_ACCOUNT")
                oDirectory.DirectoryEntryID = ""
                oDirectory.DisplayName = ""
                oDirectory.MailAddress = ""
                oDirectory.DirectoryLocatorID = ""
                oDirectory.EntryType = -1
            Loop While oDirectory.FindNextDirectory() = 1 And i < 300
        End If

        ' Create a System.Data.DataSet
        dsDirectory = New DataSet()

        ' Add the populated DataTable to the DataSet.
        dsDirectory.Tables.Add(dtDirectory)

        ' Destroy objects.
        oDirectory = Nothing
        Return dsDirectory
    End Function


End Class
