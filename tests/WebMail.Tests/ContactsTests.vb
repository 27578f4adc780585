Imports System.Collections.Generic
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Contacts: the vCards of the sample mailbox's Contacts folder, the directory (global address
''' list) and the address book picker of compose. Each test starts with an empty Contacts folder.
''' </summary>
Public Class ContactsTests

    ''' <summary>
    ''' The paths of the two families' contact forms, relative to the site.
    ''' </summary>
    Private Const VCF As String = "default/lang/EN/Forms/VCF/"
    Private Const EVCF As String = "enterprise/lang/EN/Forms/VCF/"
    Private ReadOnly m_Browser As New Browser

    ''' <summary>
    ''' Runs before each test, because xUnit creates a new instance for each test. It creates the
    ''' Contacts folder when it is missing and deletes every file in it, so each test starts with no
    ''' contacts.
    ''' </summary>
    Public Sub New()
        Dim sFolder As String = IO.Path.Combine(Site.MailboxFolder, "Contacts")
        IO.Directory.CreateDirectory(sFolder)
        For Each sFile As String In IO.Directory.GetFiles(sFolder)
            IO.File.Delete(sFile)
        Next
    End Sub

    ''' <summary>
    ''' Adds a contact through the default family's compose form and returns the page.
    ''' </summary>
    Private Function AddContact(ByVal Email As String, ByVal Name As String, ByVal Phone As String) As String
        ' Loads the form first, then posts its fields to the same URL with the Save button, so the
        ' contact is created as a user would create it.
        m_Browser.Request(VCF & "compose.aspx?Mode=Add&TS=1")
        Return m_Browser.Submit(VCF & "compose.aspx?Mode=Add&TS=1", New Dictionary(Of String, String) From {
            {"TXT_EMAIL", Email}, {"TXT_FULLNAME", Name}, {"TXT_PHONEW", Phone}, {"ButtonSave", "Save"}})
    End Function

    Private Function Rows() As String()
        ' Takes each list row (class ME_List followed by a digit), turns its tags into spaces,
        ' collapses whitespace and trims, so a row compares as plain text such as name, address
        ' and phone. Singleline lets .*? cross line breaks, and being lazy it stops at the first
        ' </tr>.
        Return Regex.Matches(m_Browser.Page, "<tr class=""ME_List\d"".*?</tr>", RegexOptions.Singleline).Cast(Of Match).Select(Function(m) Regex.Replace(Regex.Replace(m.Value, "<[^>]+>", " "), "\s+", " ").Trim()).ToArray()
    End Function

    <Fact>
    Public Sub AddListViewEditAndDeleteAContact()
        m_Browser.LogIn("default")
        ' On success the save page closes its popup window by script.
        Assert.Contains("self.close()", AddContact("ann@example.org", "Ann Smith", "555-1000"))

        m_Browser.Request(VCF & "list.aspx")
        Assert.Equal(New String() {"Ann Smith ann@example.org 555-1000"}, Rows())

        ' A contact's ID is its file name, the e-mail address plus ".VCF", with the @ URL-encoded.
        m_Browser.Request(VCF & "preview.aspx?ID=ann%40example.org.VCF&Folder=%5CContacts")
        Assert.Contains("<td>Ann Smith</td>", m_Browser.Page)
        Assert.Contains("MAI/compose.aspx?MsgTo=ann@example.org", m_Browser.Page)

        Dim sEdit As String = VCF & "compose.aspx?ID=ann%40example.org.VCF&Mode=Edit&Folder=%5CContacts"
        m_Browser.Request(sEdit)
        Assert.Contains("name=""TXT_FULLNAME"" class=""ME_Input"" value=""Ann Smith""", m_Browser.Page)
        ' Only the phone changes. The list still has a single row, so the edit replaced the
        ' contact rather than adding a second one.
        m_Browser.Submit(sEdit, New Dictionary(Of String, String) From {
            {"TXT_EMAIL", "ann@example.org"}, {"TXT_FULLNAME", "Ann Smith"}, {"TXT_PHONEW", "555-2000"}, {"ButtonSave", "Save"}})
        m_Browser.Request(VCF & "list.aspx")
        Assert.Equal(New String() {"Ann Smith ann@example.org 555-2000"}, Rows())

        ' The row's check box has a generated name ending in SelectThis, so the name is read from
        ' the page before the delete is posted.
        Dim sBox As String = Regex.Match(m_Browser.Page, "name=""([^""]+SelectThis)""").Groups(1).Value
        m_Browser.Submit(VCF & "list.aspx", New Dictionary(Of String, String) From {{"Action", "Delete"}, {sBox, "on"}})
        Assert.Empty(Rows())
        Assert.Contains("There are no contacts.", m_Browser.Page)
        Assert.False(IO.File.Exists(IO.Path.Combine(Site.MailboxFolder, "Contacts", "ann@example.org.VCF")))
    End Sub

    <Fact>
    Public Sub TheEnterpriseListThatSaveReturnsDeletesTheContact()
        m_Browser.LogIn("enterprise")
        m_Browser.Request(EVCF & "compose.aspx?Mode=Add&Folder=%5CContacts")
        ' The enterprise form posts back with its own field names; the page it returns is the
        ' contact list, which Rows reads directly.
        m_Browser.PostBack(New Dictionary(Of String, String) From {{"txtEmail", "ann@example.org"}, {"txtFullName", "Ann Smith"}, {"btnSave", "Save"}})
        Assert.Equal("Ann Smith ann@example.org Edit", Rows().Single())

        Dim sBox As String = Regex.Match(m_Browser.Page, "name=""([^""]+SelectThis)""").Groups(1).Value
        ' The delete goes through the lbtDeleteSelected link button with the row's box ticked, on
        ' the list page that the save returned.
        m_Browser.PostBack(New Dictionary(Of String, String) From {{"__EVENTTARGET", "lbtDeleteSelected"}, {"__EVENTARGUMENT", ""}, {sBox, "on"}})
        Assert.Equal(200, m_Browser.Status)
        Assert.Empty(Rows())
        Assert.False(IO.File.Exists(IO.Path.Combine(Site.MailboxFolder, "Contacts", "ann@example.org.VCF")))
    End Sub

    <Fact>
    Public Sub ThePanesContactsLinkTurnsTheToolbarToContacts()
        Const Forms As String = "default/lang/EN/Forms/"
        m_Browser.LogIn("default")
        m_Browser.Request(Forms & "folders.aspx")
        ' The Inbox link loads the message list and also switches the top frame's toolbar to the
        ' mail view.
        Assert.Contains("href=""MAI/list.aspx?ID=%5cInbox"" target=""Messages"" onclick=""window.parent.right.frames[0].location='top.aspx?View=MAI'""", m_Browser.Page)
        Dim sToolbar As String = Regex.Match(m_Browser.Page, "href=""VCF/list.aspx"" target=""Messages"" onclick=""window.parent.right.frames\[0\].location='([^']*)'""").Groups(1).Value
        Assert.Equal("top.aspx?View=VCF", sToolbar)

        m_Browser.Request(Forms & sToolbar)
        ' The Compose link calls OpenNewWindow; &#39; is the rendered quote, and the capture ends
        ' at the first encoded ampersand, before any further arguments.
        Dim sCompose As String = Regex.Match(m_Browser.Page, "id=""hlCompose"" onclick=""OpenNewWindow\(&#39;([^&]*)&amp;").Groups(1).Value
        Assert.Equal("VCF/compose.aspx?Mode=Add", sCompose)
        m_Browser.Request(Forms & sCompose)
        Assert.Contains("name=""TXT_FULLNAME""", m_Browser.Page)
    End Sub

    <Fact>
    Public Sub ASecondContactWithTheSameAddressIsRefused()
        m_Browser.LogIn("default")
        AddContact("ann@example.org", "Ann Smith", "555-1000")

        ' Adding a contact for an address that already has one shows a warning, and the form shows
        ' the stored name, not the name passed in the query.
        m_Browser.Request(VCF & "compose.aspx?Mode=Add&ID=ann%40example.org.VCF&Email=ann%40example.org&FullName=Ann+Jones")

        Assert.Contains("A contact already exists for this e-mail address. You can update it below.", m_Browser.Page)
        Assert.Contains("value=""Ann Smith""", m_Browser.Page)
    End Sub

    <Fact>
    Public Sub TheGlobalAddressListShowsTheDirectory()
        ' A tab-separated directory record adds a user with an SMTP address and an office phone
        ' number.
        Using New Site.ChangedData("records/directory.txt", "", "example.com" & vbTab & "zed" & vbTab & "Zed Zee" & vbTab & "1" & vbTab & "[SF:example.com/zed]" & vbTab & "[SMTP:zed@example.com]" & vbTab & "PR_OFFICE_TELEPHONE_NUMBER=555-9000" & vbLf)
            m_Browser.LogIn("enterprise")
            m_Browser.Request(EVCF & "list.aspx")
            ' Posting dlSource as the event target, with its new value, switches the list to the
            ' directory.
            m_Browser.Submit(EVCF & "list.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", "dlSource"}, {"dlSource", "Global Address List"}})

            Assert.Equal(New String() {"Sample user demo@example.com Edit", "Zed Zee zed@example.com 555-9000 Edit"}, Rows())
            ' Directory entries have no check boxes, so they cannot be selected for deletion.
            Assert.DoesNotContain("SelectThis", m_Browser.Page)

            ' A directory entry is read with the $DIRECTORY folder (URL-encoded) and the user's
            ' name as its ID.
            m_Browser.Request(EVCF & "ReadContact.aspx?ID=zed&Folder=%24DIRECTORY")
            Assert.Contains("<td>Zed Zee</td>", m_Browser.Page)
            Assert.Contains("<td>555-9000</td>", m_Browser.Page)
        End Using
    End Sub

    <Fact>
    Public Sub ImportingACsvListsItsContacts()
        m_Browser.LogIn("enterprise")
        m_Browser.Request(EVCF & "import.aspx")

        ' The comma in "Cook, Carl" is inside quotes, so it must stay part of the name and not
        ' split the field.
        PostFile(EVCF & "import.aspx", "txtFile", "people.csv", _
            """Name"",""E-mail Address"",""Business Phone""" & vbCrLf & _
            """Cook, Carl"",""carl@example.org"",""555-4000""" & vbCrLf & _
            """Dora Dee"",""dora@example.org"",""555-5000""" & vbCrLf)

        m_Browser.Request(EVCF & "list.aspx")
        Assert.Equal(New String() {"Cook, Carl carl@example.org 555-4000 Edit", "Dora Dee dora@example.org 555-5000 Edit"}, Rows())
        ' A page number past the last page shows the last page.
        m_Browser.Request(EVCF & "list.aspx?Page=2")
        Assert.Equal(2, Rows().Length)
    End Sub

    <Theory>
    <InlineData("default")>
    <InlineData("enterprise")>
    Public Sub TheAddressBookListsTheContacts(ByVal Family As String)
        ' The contact is added under the default family and then read through each family, so both
        ' use the same Contacts folder.
        m_Browser.LogIn("default")
        AddContact("ann@example.org", "Ann Smith", "555-1000")
        m_Browser.LogIn(Family)

        ' The query passes the skin path, the compose field to fill, the source list, and the
        ' addresses already in that field.
        m_Browser.Request(Family & "/lang/EN/Forms/MAI/AddressBook.aspx?Skin=%2FMEWebMail%2F" & Family & "%2Fskins%2F" & Family & "%2F&Target=txtMsgTo&Source=Contacts&CurrentAddresses=bob%40example.org")

        Assert.Contains("<option value=""ann@example.org"">Ann Smith</option>", m_Browser.Page)
        ' The address passed in CurrentAddresses appears as the first entry of the
        ' current-recipients list.
        Assert.Matches("id=""lbCurrentRecipients""[^>]*>\s*<option value=""bob@example.org"">", m_Browser.Page)
    End Sub

    ''' <summary>
    ''' Posts the form of the page last read, its hidden fields and one file, as multipart/form-data.
    ''' </summary>
    Private Sub PostFile(ByVal Url As String, ByVal Field As String, ByVal FileName As String, ByVal Content As String)
        ' A GUID makes a boundary string that the content is not expected to contain.
        Dim sBoundary As String = "----" & Guid.NewGuid().ToString("N")
        Dim oBody As New Text.StringBuilder
        ' Copies the page's hidden inputs, such as the view state, with their values HTML-decoded;
        ' the pattern expects name, id and value in that order.
        For Each oMatch As Match In Regex.Matches(m_Browser.Page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            oBody.Append("--" & sBoundary & vbCrLf & "Content-Disposition: form-data; name=""" & oMatch.Groups(1).Value & """" & vbCrLf & vbCrLf & WebUtility.HtmlDecode(oMatch.Groups(2).Value) & vbCrLf)
        Next
        ' The file part comes last, followed by the closing boundary with its trailing "--".
        oBody.Append("--" & sBoundary & vbCrLf & "Content-Disposition: form-data; name=""" & Field & """; filename=""" & FileName & """" & vbCrLf & "Content-Type: text/csv" & vbCrLf & vbCrLf & Content & vbCrLf & "--" & sBoundary & "--" & vbCrLf)

        ' Url is resolved against the site's base URL.
        Dim oRequest As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(Site.Url), Url)), HttpWebRequest)
        Dim bBody() As Byte = Text.Encoding.UTF8.GetBytes(oBody.ToString())
        oRequest.Method = "POST"
        ' Using the browser's cookie container sends the logged-in session with the upload.
        oRequest.CookieContainer = m_Browser.Cookies
        oRequest.ContentType = "multipart/form-data; boundary=" & sBoundary
        Using oStream As IO.Stream = oRequest.GetRequestStream()
            oStream.Write(bBody, 0, bBody.Length)
        End Using
        ' The upload is only checked for a 200 status; the import's effect is checked afterwards
        ' through the list page.
        Using oResponse As HttpWebResponse = CType(oRequest.GetResponse(), HttpWebResponse)
            Assert.Equal(HttpStatusCode.OK, oResponse.StatusCode)
        End Using
    End Sub

End Class
