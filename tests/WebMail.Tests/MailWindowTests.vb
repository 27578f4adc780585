Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The mail window: folder pane, message list, reading a message. Each test writes its own
''' messages into the sample mailbox.
''' </summary>
Public Class MailWindowTests

    ''' <summary>
    ''' MAI is a relative path for the default family, so every test in this class that uses it must
    ''' log in as default.
    ''' </summary>
    Private Const MAI As String = "default/lang/EN/Forms/MAI/"
    Private ReadOnly m_Browser As New Browser

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts from an empty sample mailbox.
    ''' </summary>
    Public Sub New()
        Site.ClearMailbox()
    End Sub

    ''' <summary>
    ''' Builds a one-part message from Ann Smith. Read "0" leaves it unread, and Day sets the day of
    ''' the month so that messages can differ in date.
    ''' </summary>
    Private Shared Function Message(ByVal Subject As String, Optional ByVal Read As String = "0", Optional ByVal Day As Integer = 5) As String
        Return "From: ""Ann Smith"" <ann@example.com>" & vbLf & "To: demo@example.com" & vbLf & "Subject: " & Subject & vbLf & _
            "Date: Tue, " & Day & " Mar 2024 10:00:00 +0000" & vbLf & "X-Read: " & Read & vbLf & vbLf & "Text of " & Subject & vbLf
    End Function

    ''' <summary>
    ''' A multipart/alternative message with plain and HTML parts in quoted-printable UTF-8, and
    ''' with encoded words in From and Subject; the preview test expects all of them decoded.
    ''' </summary>
    Private Shared ReadOnly QuotedPrintableMessage As String = _
        "From: =?utf-8?Q?Bj=C3=B6rn?= <bjorn@example.com>" & vbLf & "To: demo@example.com" & vbLf & "Subject: =?utf-8?B?Q2Fmw6kgbWVudQ==?=" & vbLf & _
        "Date: Wed, 6 Mar 2024 09:00:00 +0000" & vbLf & "MIME-Version: 1.0" & vbLf & "Content-Type: multipart/alternative; boundary=""alt""" & vbLf & "X-Read: 0" & vbLf & vbLf & _
        "--alt" & vbLf & "Content-Type: text/plain; charset=""utf-8""" & vbLf & "Content-Transfer-Encoding: quoted-printable" & vbLf & vbLf & "Caf=C3=A9 opens at nine" & vbLf & _
        "--alt" & vbLf & "Content-Type: text/html; charset=""utf-8""" & vbLf & "Content-Transfer-Encoding: quoted-printable" & vbLf & vbLf & "<p>Caf=C3=A9 opens at <b>nine</b></p>" & vbLf & _
        "--alt--" & vbLf

    ''' <summary>
    ''' A multipart/related message whose HTML refers to cid:logo1, answered by a Base64 image part
    ''' with Content-ID &lt;logo1&gt;.
    ''' </summary>
    Private Shared ReadOnly InlineImageMessage As String = _
        "From: bob@example.com" & vbLf & "To: demo@example.com" & vbLf & "Subject: Logo" & vbLf & "Date: Mon, 4 Mar 2024 08:00:00 +0000" & vbLf & _
        "MIME-Version: 1.0" & vbLf & "Content-Type: multipart/related; boundary=""rel""" & vbLf & "X-Read: 0" & vbLf & vbLf & _
        "--rel" & vbLf & "Content-Type: text/html" & vbLf & vbLf & "<img src=""cid:logo1"">" & vbLf & _
        "--rel" & vbLf & "Content-Type: image/gif; name=""logo.gif""" & vbLf & "Content-ID: <logo1>" & vbLf & "Content-Transfer-Encoding: base64" & vbLf & vbLf & _
        "R0lGODlhAQABAIAAAP///wAAACwAAAAAAQABAAACAkQBADs=" & vbLf & "--rel--" & vbLf

    Private Function Subjects() As String()
        Return Regex.Matches(m_Browser.Page, "target=""PreviewPane"">([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Posts the list as a link postback on the named control; it returns the new page, which also
    ''' becomes m_Browser.Page.
    ''' </summary>
    Private Function PostBack(ByVal Target As String) As String
        Return m_Browser.Submit(MAI & "list.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", Target}, {"__EVENTARGUMENT", ""}})
    End Function

    ''' <summary>
    ''' Posts the list with the row of the given subject checked and the given fields.
    ''' </summary>
    Private Function PostSelected(ByVal Subject As String, ByVal Fields As Dictionary(Of String, String)) As String
        ' Finds the row checkbox, a name ending in SelectThis, that comes nearest before the
        ' subject's link. The lazy run that may not contain SelectThis stops it from reaching back
        ' to an earlier row. Subject is used as a pattern, so callers pass plain words.
        Dim oRow As Match = Regex.Match(m_Browser.Page, "name=""([^""]+SelectThis)""(?:(?!SelectThis).)*?>" & Subject & "</a>", RegexOptions.Singleline)
        Assert.True(oRow.Success, Subject)
        ' The caller's dictionary gets the checkbox added with the "on" value that a browser sends
        ' for a ticked box.
        Fields(oRow.Groups(1).Value) = "on"
        Return m_Browser.Submit(MAI & "list.aspx", Fields)
    End Function

    ''' <summary>
    ''' Returns only the file names, so they can be compared with the names PutMessage returns.
    ''' </summary>
    Private Shared Function FolderFiles(ByVal Folder As String) As String()
        Return IO.Directory.GetFiles(IO.Path.Combine(Site.MailboxFolder, Folder), "*.MAI").Select(Function(f) IO.Path.GetFileName(f)).ToArray()
    End Function

    <Theory>
    <InlineData("default", "folders.aspx", ">Inbox</a> (2)")>
    <InlineData("enterprise", "Folders2.aspx", "<B>Inbox (2)</B>")>
    Public Sub FolderPaneListsFoldersWithUnreadCounts(ByVal Family As String, ByVal Pane As String, ByVal Inbox As String)
        ' Two of the three Inbox messages are unread, so both panes must show a count of 2.
        Site.PutMessage("Inbox", Message("One"))
        Site.PutMessage("Inbox", Message("Two"))
        Site.PutMessage("Inbox", Message("Three", "1"))
        m_Browser.LogIn(Family)
        m_Browser.Request(Site.FormsUrl(Family) & Pane)

        Assert.Contains(Inbox, m_Browser.Page)
        For Each sFolder As String In New String() {"Drafts", "Sent Items", "Deleted Items"}
            Assert.Contains(sFolder, m_Browser.Page)
        Next
    End Sub

    <Fact>
    Public Sub ListSortsBySubjectBothWaysAndPages()
        ' Seventeen messages, "Subject A" to "Subject Q", with day i. Only the seventeenth gets a
        ' multipart/mixed Content-Type, inserted before X-Read, so it is the one row with an
        ' attachment icon.
        For i As Integer = 1 To 17
            Site.PutMessage("Inbox", Message("Subject " & Chr(64 + i), , i).Replace("X-Read:", If(i = 17, "Content-Type: multipart/mixed; boundary=b" & vbLf & "X-Read:", "X-Read:")))
        Next
        m_Browser.LogIn("default")
        m_Browser.Request(MAI & "list.aspx")
        ' The default page size is 15, so page 1 holds 15 of the 17 messages.
        Assert.Equal(15, Subjects().Length)
        ' The default order is newest first, and Subject Q has the latest day.
        Assert.Equal("Subject Q", Subjects()(0))
        ' Row text is flattened to one line. Sender, subject, shown time and size must come in
        ' that order within a single row, and the shown time is an hour after the header's 10:00
        ' UTC.
        Assert.Matches("Ann Smith(?:(?!</tr>).)*Subject Q(?:(?!</tr>).)*17 Mar 2024 11:00(?:(?!</tr>).)*0KB", m_Browser.Page.Replace(vbLf, " "))
        Assert.Equal(1, Regex.Matches(m_Browser.Page, "<img[^>]*PaperClip.gif[^>]*alt=""Attachment""").Count)

        ' The sort link may be rendered with encoded or with plain quotes. Each form has its own
        ' group, and whichever group matched gives the event target.
        Dim sSortSubject As String = Regex.Match(m_Browser.Page, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">Subject<|__doPostBack\('([^']+)',''\)"">Subject<").Groups.Cast(Of Group).Skip(1).First(Function(g) g.Success).Value
        PostBack(sSortSubject)
        ' The first click on Subject sorts ascending, so A comes first; the second click reverses
        ' this.
        Assert.Equal("Subject A", Subjects()(0))
        PostBack(sSortSubject)
        Assert.Equal("Subject Q", Subjects()(0))
        ' Descending, page 1 holds Q down to C, so page 2 holds the remaining two, B and A.
        PostBack("lnkNext")
        Assert.Equal(New String() {"Subject B", "Subject A"}, Subjects())
    End Sub

    <Fact>
    Public Sub SearchFindsTheMessagesWithTheSubject()
        Site.PutMessage("Inbox", Message("Apple pie"))
        Site.PutMessage("Inbox", Message("Banana bread"))
        m_Browser.LogIn("default")
        m_Browser.Request(MAI & "list.aspx")
        ' The search term is lower case but matches "Banana bread"; only that message is listed.
        m_Browser.Submit(MAI & "list.aspx", New Dictionary(Of String, String) From {{"txtSearchString", "banana"}, {"ddlSearchLocation", "3"}, {"btnSearch", "Search"}})

        Assert.Equal(New String() {"Banana bread"}, Subjects())
    End Sub

    <Fact>
    Public Sub SelectedMessagesAreDeletedMovedAndPurged()
        Dim sApple As String = Site.PutMessage("Inbox", Message("Apple"))
        Dim sBanana As String = Site.PutMessage("Inbox", Message("Banana"))
        m_Browser.LogIn("default")

        m_Browser.Request(MAI & "list.aspx")
        ' Delete moves the file, under the same name, into Deleted Items.
        PostSelected("Apple", New Dictionary(Of String, String) From {{"Action", "Delete"}})
        Assert.Equal(New String() {sBanana}, FolderFiles("Inbox"))
        Assert.Equal(New String() {sApple}, FolderFiles("Deleted Items"))

        m_Browser.Request(MAI & "list.aspx")
        ' The move target is given as a folder path from the root, here \Drafts.
        PostSelected("Banana", New Dictionary(Of String, String) From {{"ddlTargetFolders", "\Drafts"}, {"btnMove", "Move"}})
        Assert.Empty(FolderFiles("Inbox"))
        Assert.Equal(New String() {sBanana}, FolderFiles("Drafts"))

        ' The PurgeFolder command in the query empties Deleted Items when the list is requested.
        m_Browser.Request(MAI & "list.aspx?ID=%5CDeleted%20Items&Cmd=PurgeFolder")
        Assert.Empty(FolderFiles("Deleted Items"))
        ' The purged list posts back to its own address: a message deleted since stays.
        Dim sCherry As String = Site.PutMessage("Deleted Items", Message("Cherry"))
        m_Browser.PostBack(New Dictionary(Of String, String))
        Assert.Equal(New String() {sCherry}, FolderFiles("Deleted Items"))
    End Sub

    <Fact>
    Public Sub PreviewAndReadShowTheDecodedMessageAndMarkItRead()
        Dim sCafe As String = Site.PutMessage("Inbox", QuotedPrintableMessage)
        Dim sPlain As String = Site.PutMessage("Inbox", Message("Plain hello"))
        m_Browser.LogIn("default")

        m_Browser.Request(MAI & "preview.aspx?ID=" & sCafe & "&Folder=%5CInbox")
        ' The page is HTML-decoded first, since accented letters may be written as entities.
        Dim sPage As String = Net.WebUtility.HtmlDecode(m_Browser.Page)
        Assert.Contains("Café menu", sPage)
        Assert.Contains("Björn", sPage)
        Assert.Contains("Café opens at nine", sPage)
        ' Previewing marks the message read by rewriting X-Read in the stored file.
        Assert.Contains("X-Read: 1", IO.File.ReadAllText(IO.Path.Combine(Site.MailboxFolder, "Inbox", sCafe)))

        m_Browser.Request(MAI & "read.aspx?ID=" & sPlain & "&Folder=%5CInbox")
        Assert.Contains("Plain hello", m_Browser.Page)
        Assert.Contains("Text of Plain hello", m_Browser.Page)
        Assert.Contains("X-Read: 1", IO.File.ReadAllText(IO.Path.Combine(Site.MailboxFolder, "Inbox", sPlain)))

        ' A Base64 body in its own charset; a header of more than 200 fields is kept whole.
        Dim sLatin As String = Site.PutMessage("Inbox", "Subject: Latin" & vbLf & "Content-Type: text/plain; charset=""iso-8859-1""" & vbLf & "Content-Transfer-Encoding: base64" & vbLf & _
            "X-Read: 0" & vbLf & String.Concat(Enumerable.Range(1, 205).Select(Function(i) "X-Field-" & i & ": " & i & vbLf)) & vbLf & _
            Convert.ToBase64String(Text.Encoding.GetEncoding("iso-8859-1").GetBytes("Caf" & ChrW(233) & " au lait")) & vbLf)
        m_Browser.Request(MAI & "preview.aspx?ID=" & sLatin & "&Folder=%5CInbox")
        Assert.Contains("Café au lait", Net.WebUtility.HtmlDecode(m_Browser.Page))
        Assert.Contains("X-Field-205: 205", IO.File.ReadAllText(IO.Path.Combine(Site.MailboxFolder, "Inbox", sLatin)))
    End Sub

    <Fact>
    Public Sub HeadersPrintPreviewAndInlineContent()
        Dim sLogo As String = Site.PutMessage("Inbox", InlineImageMessage)
        m_Browser.LogIn("default")

        m_Browser.Request(MAI & "Headers.aspx?ID=" & sLogo & "&Folder=%5CInbox")
        ' Headers.aspx shows the raw header HTML-encoded, so its quotes appear as &quot;.
        Assert.Contains("Content-Type: multipart/related; boundary=&quot;rel&quot;", m_Browser.Page)
        m_Browser.Request(MAI & "printpreview.aspx?ID=" & sLogo & "&Folder=%5CInbox")
        Assert.Contains("Logo", m_Browser.Page)
        Assert.Contains("bob@example.com", m_Browser.Page)
        ' GetContent looks up the part by its Content-ID, without angle brackets, and returns its
        ' decoded bytes, so the page starts with the GIF signature.
        m_Browser.Request(MAI & "GetContent.aspx?ID=" & sLogo & "&FLD=%5CInbox&CID=logo1")
        Assert.StartsWith("GIF89a", m_Browser.Page)
    End Sub

    <Theory>
    <InlineData("default")>
    <InlineData("enterprise")>
    Public Sub ActionReportsTheNewMessageCount(ByVal Family As String)
        Site.PutMessage("Inbox", Message("One"))
        Site.PutMessage("Inbox", Message("Two"))
        Site.PutMessage("Inbox", Message("Three", "1"))
        m_Browser.LogIn(Family)
        m_Browser.Request(Site.FormsUrl(Family) & "Action.aspx")

        ' Action.aspx reports the unread count, 2 of the three messages, followed by a comma or a
        ' semicolon.
        Assert.Matches("= 2[,;]", m_Browser.Page)
    End Sub

End Class
