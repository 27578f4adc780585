Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Compose and send: the compose window of both families, its Send (Resolve.aspx), drafts,
''' replies, the HTML editors, the message options tab and the spell-check popup.
''' </summary>
Public Class ComposeTests

    ''' <summary>
    ''' The path inserted between a family name ("default" or "enterprise") and a mail form's file
    ''' name.
    ''' </summary>
    Private Const MAI As String = "/lang/EN/Forms/MAI/"
    Private Shared ReadOnly Queue As String = Site.QueueFolder
    ''' <summary>
    ''' xUnit creates a new instance of this class for each test, so each test gets a fresh browser
    ''' with no cookies.
    ''' </summary>
    Private ReadOnly m_Browser As New Browser

    ''' <summary>
    ''' Runs before each test, because xUnit creates a new instance for each test. Emptying the
    ''' mailbox and the queue is what lets the tests below use Single() and exact file counts.
    ''' </summary>
    Public Sub New()
        Site.ClearMailbox()
        Site.ClearQueue()
    End Sub

    ''' <summary>
    ''' A received message with LF line endings that has a Cc, priority 1 and a read-receipt
    ''' request. The reply, forward and options-tab tests rely on these headers.
    ''' </summary>
    Private Shared ReadOnly Original As String = "From: ""Ann Smith"" <ann@example.com>" & vbLf & "To: demo@example.com" & vbLf & _
        "Cc: bob@example.com" & vbLf & "Subject: Lunch" & vbLf & "Date: Tue, 5 Mar 2024 10:00:00 +0000" & vbLf & "X-Priority: 1" & vbLf & _
        "Disposition-Notification-To: <ann@example.com>" & vbLf & "X-Read: 0" & vbLf & vbLf & "Shall we meet at noon?" & vbLf

    ''' <summary>A queue or mail file, with its lines ending in LF.</summary>
    Private Shared Function ReadFile(ByVal ParamArray Path() As String) As String
        ' Stripping CR turns CRLF into LF, so the asserts can use vbLf whatever line endings the
        ' site wrote.
        Return IO.File.ReadAllText(IO.Path.Combine(Path)).Replace(vbCr, "")
    End Function

    Private Shared Function Files(ByVal Folder As String) As String()
        ' Lists only the .MAI file names at the top level of the folder. The queue's Messages
        ' subfolder is not searched, so only control files are counted there.
        Return IO.Directory.GetFiles(Folder, "*.MAI").Select(Function(f) IO.Path.GetFileName(f)).ToArray()
    End Function

    ''' <summary>
    ''' Field of the page last read: a text box's value, a drop-down's selected (else first) option.
    ''' </summary>
    Private Function Field(ByVal Name As String) As String
        Dim sPage As String = m_Browser.Page
        ' An empty text box is rendered without a value attribute, so that attribute is optional
        ' in the match.
        Dim oMatch As Match = Regex.Match(sPage, "<input type=""text"" (?:value=""([^""]*)"" )?name=""" & Name & """")
        ' For a drop-down, the options that are not marked selected are skipped up to the one
        ' rendered with selected="selected", and that option's value is taken.
        If Not oMatch.Success Then oMatch = Regex.Match(sPage, "name=""" & Name & """[^>]*>\s*(?:<option value[^>]*>[^<]*</option>\s*)*<option (?:selected=""selected"" )?value=""([^""]*)""")
        ' ASP.NET writes a line break right after the opening textarea tag, so that break is
        ' skipped before the captured body.
        If Not oMatch.Success Then oMatch = Regex.Match(sPage, "<textarea[^>]*name=""" & Name & """[^>]*>\r?\n([^<]*)</textarea>")
        ' Values in the markup are HTML-encoded. When nothing matched, Groups(1).Value is an empty
        ' string, so a missing field reads as "".
        Return Net.WebUtility.HtmlDecode(oMatch.Groups(1).Value)
    End Function

    ''' <summary>
    ''' Opens compose.aspx and posts its form back as a browser does, with the given fields
    ''' changed, through the link button Target.
    ''' </summary>
    Private Function Compose(ByVal Family As String, ByVal Query As String, ByVal Fields As Dictionary(Of String, String), Optional ByVal Target As String = "lbtSend") As String
        ' The GET has to come first: Field reads the page it returns, and that page is the form
        ' that the postback submits.
        m_Browser.Request(Family & MAI & "compose.aspx?" & Query)
        ' __EVENTTARGET names the link button, which makes ASP.NET raise that button's click on
        ' the postback.
        Dim oForm As New Dictionary(Of String, String) From {{"__EVENTTARGET", Target}, {"__EVENTARGUMENT", ""}}
        ' These fields keep the values the page showed, such as a prefilled reply subject or a
        ' signature, unless Fields changes them.
        For Each sName As String In New String() {"ddlMsgFrom", "ddlPriority", "txtMsgTo", "txtMsgCc", "txtMsgBcc", "txtMsgSubject", "txtMsgBody"}
            oForm(sName) = Field(sName)
        Next
        ' The caller's fields override these values or add new ones, such as chkNotify or an HTML
        ' editor's own field.
        For Each oField In Fields
            oForm(oField.Key) = oField.Value
        Next
        Return m_Browser.PostBack(oForm)
    End Function

    <Fact>
    Public Sub SendQueuesTheMessageWithoutBccAndKeepsACopy()
        Site.PutMessage("Inbox", "Subject: Apple" & vbLf & "Date: Mon, 4 Mar 2024 08:00:00 +0000" & vbLf & vbLf & "a" & vbLf)
        Site.PutMessage("Inbox", "Subject: Banana" & vbLf & "Date: Tue, 5 Mar 2024 08:00:00 +0000" & vbLf & vbLf & "b" & vbLf)
        m_Browser.LogIn("default")
        Compose("default", "Mode=Add", New Dictionary(Of String, String) From {{"txtMsgTo", "ann@example.com"}, {"txtMsgCc", "bob@example.com"},
            {"txtMsgBcc", "carl@example.com"}, {"txtMsgSubject", "Hello"}, {"txtMsgBody", "Hi there"}, {"ddlPriority", "1"}, {"chkNotify", "on"}})

        ' Single() holds because the constructor emptied the queue. The control file sits at the
        ' queue root, and the message of the same name sits in its Messages folder.
        Dim sID As String = Files(Queue).Single()
        Dim sControl As String = ReadFile(Queue, sID)
        Dim sMessage As String = ReadFile(Queue, "Messages", sID)
        ' The control file's recipient list includes the Bcc address, so the Bcc recipient still
        ' gets the mail.
        Assert.Contains("Recipients=[SMTP:ann@example.com];[SMTP:bob@example.com];[SMTP:carl@example.com]" & vbLf, sControl)
        Assert.Contains("Sender=[SMTP:demo@example.com]", sControl)
        Assert.Contains("CC: bob@example.com", sMessage)
        ' The Bcc address appears nowhere in the message itself, so the other recipients cannot
        ' see it.
        Assert.DoesNotContain("carl@", sMessage)
        ' Priority 1 adds X-MSMail-Priority High, and the Notify box adds a read-receipt request
        ' to the sender's own address.
        Assert.Contains("X-Priority: 1" & vbLf & "X-MSMail-Priority: High" & vbLf & "Disposition-Notification-To: <demo@example.com>", sMessage)
        Assert.Contains("Hi there", sMessage)
        ' The copy in Sent Items has the same file name as the queued message.
        Assert.Equal(New String() {sID}, Files(IO.Path.Combine(Site.MailboxFolder, "Sent Items")))
        Assert.Empty(Files(IO.Path.Combine(Site.MailboxFolder, "Drafts")))
        ' The Inbox list that Send ends on (newest first) posts back to itself: sorted by subject.
        Assert.Matches("PreviewPane"">Banana<.*PreviewPane"">Apple<", m_Browser.Page.Replace(vbLf, " "))
        ' Finds the __doPostBack target of the Subject header link; the quotes around it are
        ' rendered as &#39;.
        Dim sSortSubject As String = Regex.Match(m_Browser.Page, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">Subject<").Groups(1).Value
        m_Browser.PostBack(New Dictionary(Of String, String) From {{"__EVENTTARGET", sSortSubject}, {"__EVENTARGUMENT", ""}})
        ' After the postback the list is in ascending subject order, the reverse of the
        ' newest-first order checked above.
        Assert.Matches("PreviewPane"">Apple<.*PreviewPane"">Banana<", m_Browser.Page.Replace(vbLf, " "))
    End Sub

    <Fact>
    Public Sub UnresolvedRecipientIsReportedAndNothingIsQueued()
        m_Browser.LogIn("enterprise")
        ' "bob" has no domain, so resolving the recipients fails.
        Compose("enterprise", "Mode=Add", New Dictionary(Of String, String) From {{"txtMsgTo", "ann@example.com"}, {"txtMsgCc", "bob"}, {"txtMsgSubject", "Hello"}})

        Assert.Contains("Could not resolve the recipients or attendees.", m_Browser.Page)
        ' A failed resolve stops the whole send: nothing is queued and nothing is copied to Sent
        ' Items.
        Assert.Empty(Files(Queue))
        Assert.Empty(Files(IO.Path.Combine(Site.MailboxFolder, "Sent Items")))
    End Sub

    <Fact>
    Public Sub QuotedFriendlyNameIsResolvedToItsAddress()
        m_Browser.LogIn("enterprise")
        ' The quoted display name and the angle brackets are stripped, leaving only the address in
        ' the envelope.
        Compose("enterprise", "Mode=Add", New Dictionary(Of String, String) From {{"txtMsgTo", """Ann Smith"" <ann@example.com>"}, {"txtMsgSubject", "Hello"}})

        Assert.Contains("Recipients=[SMTP:ann@example.com]" & vbLf, ReadFile(Queue, Files(Queue).Single()))
    End Sub

    <Theory>
    <InlineData("default", "ofrmReply", "Re: Lunch", "ann@example.com", "")>
    <InlineData("enterprise", "ofrmReplyToAll", "Re: Lunch", "ann@example.com", "bob@example.com")>
    <InlineData("default", "ofrmForward", "FW: Lunch", "", "")>
    Public Sub ReadWindowRepliesAndForwardsWithTheOriginalQuoted(ByVal Family As String, ByVal Form As String, ByVal Subject As String, ByVal SendTo As String, ByVal CopyTo As String)
        Dim sID As String = Site.PutMessage("Inbox", Original)
        m_Browser.LogIn(Family)
        m_Browser.Request(Family & MAI & "read.aspx?Mode=Read&Folder=%5CInbox&ID=" & sID)
        ' The read page offers reply and forward as GET forms to compose.aspx with a hidden Mode
        ' field. Both the action and the mode are taken from the page, so the test follows what
        ' the page offers.
        Dim oForm As Match = Regex.Match(m_Browser.Page, "<form name=""" & Form & """ id=""\w+"" action=""(compose.aspx)"" method=""get""><input type=""hidden"" name=""Mode"" value=""(\w+)"">")
        Assert.True(oForm.Success, Form)

        ' Rebuilds the URL that submitting that GET form would request, adding the folder and
        ' message ID.
        m_Browser.Request(Family & MAI & oForm.Groups(1).Value & "?Mode=" & oForm.Groups(2).Value & "&Folder=%5CInbox&ID=" & sID)
        Assert.Equal(Subject, Field("txtMsgSubject"))
        Assert.Equal(SendTo, Field("txtMsgTo"))
        Assert.Equal(CopyTo, Field("txtMsgCc"))
        ' The body quotes the original under a separator, with the From line rewritten as name
        ' [mailto:address]; (?:.|\n) lets the match cross lines up to the subject and the text.
        Assert.Matches("----- Original Message -----\r?\nFrom: Ann Smith \[mailto:ann@example.com\](?:.|\n)*Subject: Lunch\r?\n\r?\nShall we meet at noon\?", Field("txtMsgBody"))
    End Sub

    <Fact>
    Public Sub EachReplyAllIsQueuedAsAMessageOfItsOwn()
        Dim sID As String = Site.PutMessage("Inbox", Original)
        m_Browser.LogIn("enterprise")
        ' An empty Fields dictionary sends the reply exactly as the compose page prefilled it.
        Compose("enterprise", "Mode=ReplyAll&Folder=%5CInbox&ID=" & sID, New Dictionary(Of String, String))
        Compose("enterprise", "Mode=ReplyAll&Folder=%5CInbox&ID=" & sID, New Dictionary(Of String, String))

        ' Two files prove that the second reply got its own file and did not overwrite the first.
        Assert.Equal(2, Files(Queue).Length)
    End Sub

    <Fact>
    Public Sub DraftIsSavedFoundInDraftsReopenedAndSent()
        m_Browser.LogIn("default")
        ' Posting through lbtSaveAsDraft stores the message in Drafts instead of sending it.
        Compose("default", "Mode=Add", New Dictionary(Of String, String) From {{"txtMsgTo", "ann@example.com"}, {"txtMsgSubject", "Plans"},
            {"txtMsgBody", "First draft"}, {"ddlPriority", "5"}}, "lbtSaveAsDraft")
        Dim sID As String = Files(IO.Path.Combine(Site.MailboxFolder, "Drafts")).Single()
        Assert.Empty(Files(Queue))
        ' The Drafts folder is passed as the list's ID, and the draft shows there as a link with
        ' its subject.
        m_Browser.Request("default" & MAI & "list.aspx?ID=%5CDrafts")
        Assert.Contains(">Plans</a>", m_Browser.Page)

        ' Opening the draft with Mode=Compose and sending it with a new body queues it under the
        ' draft's own ID, keeps its subject and priority 5, and removes it from Drafts.
        Compose("default", "Mode=Compose&Folder=%5CDrafts&ID=" & sID, New Dictionary(Of String, String) From {{"txtMsgBody", "Final text"}})

        Assert.Equal(New String() {sID}, Files(Queue))
        Dim sMessage As String = ReadFile(Queue, "Messages", sID)
        Assert.Contains("Subject: Plans", sMessage)
        Assert.Contains("X-Priority: 5", sMessage)
        Assert.Contains("Final text", sMessage)
        Assert.Empty(Files(IO.Path.Combine(Site.MailboxFolder, "Drafts")))
    End Sub

    <Theory>
    <InlineData("HTML-PinEdit", "__pinEditor_State")>
    <InlineData("HTML-FTB", "freeTextBox")>
    Public Sub HtmlBodyFromTheEditorIsSentAsHtml(ByVal Format As String, ByVal EditorField As String)
        ' The options record sets the MsgFormat option of example.com/demo to the editor under
        ' test while the Using block is open.
        Using New Site.ChangedData("records/options.txt", "", "2" & vbTab & "example.com/demo" & vbTab & "MsgFormat" & vbTab & Format & vbLf)
            m_Browser.LogIn("enterprise")
            ' With an HTML editor, the body is posted in the editor's own field instead of
            ' txtMsgBody.
            Compose("enterprise", "Mode=Add", New Dictionary(Of String, String) From {{"txtMsgTo", "ann@example.com"}, {"txtMsgSubject", "Rich"},
                {EditorField, "<p>Hello <b>world</b></p>"}})
        End Using

        Dim sMessage As String = ReadFile(Queue, "Messages", Files(Queue).Single())
        ' The editor's markup goes out unchanged as a text/html part marked quoted-printable.
        Assert.Matches("Content-type: text/html;.*\nContent-Transfer-Encoding: quoted-printable\n\n<p>Hello <b>world</b></p>", sMessage)
    End Sub

    <Fact>
    Public Sub ComposeOffersTheMappedAddressesAndAppendsTheSignature()
        ' The address map gives the mailbox a second address. The options turn the automatic
        ' signature on, set its text, and make the mapped address the default sender.
        Using oMaps As New Site.ChangedData("records/addressmaps.txt", "", "example.com" & vbTab & "[SMTP:sales@example.com]" & vbTab & "[SF:example.com/demo]" & vbTab & vbLf), _
              oOptions As New Site.ChangedData("records/options.txt", "", "2" & vbTab & "example.com/demo" & vbTab & "WebMail-AutoSignature" & vbTab & "1" & vbLf & _
                "2" & vbTab & "example.com/demo" & vbTab & "WebMail-Signature" & vbTab & "Best, Demo" & vbLf & _
                "2" & vbTab & "example.com/demo" & vbTab & "DefaultAddress" & vbTab & "sales@example.com" & vbLf)
            m_Browser.LogIn("default")
            ' Only this GET needs the changed records; the asserts below read the page it already
            ' returned.
            m_Browser.Request("default" & MAI & "compose.aspx?Mode=Add")
        End Using

        ' The mapped address is offered after the login's own address and is selected, because
        ' DefaultAddress names it.
        Assert.Matches("<option value=""demo@example.com"">demo@example.com</option>\s*<option selected=""selected"" value=""sales@example.com"">", m_Browser.Page)
        Assert.Equal("sales@example.com", Field("ddlMsgFrom"))
        Assert.Contains("Best, Demo", Field("txtMsgBody"))
    End Sub

    <Fact>
    Public Sub ReadWindowOptionsTabShowsPriorityAndReadReceipt()
        Dim sID As String = Site.PutMessage("Inbox", Original)
        m_Browser.LogIn("enterprise")
        m_Browser.Request("enterprise" & MAI & "read.aspx?Mode=Read&Folder=%5CInbox&ID=" & sID)
        ' The Options tab calls SubmitToPage with the URL of MessageOptions.aspx; the ampersands
        ' in that URL are HTML-encoded, hence the decoding below.
        Dim sOptions As String = Regex.Match(m_Browser.Page, "SubmitToPage\('(MessageOptions\.aspx\?[^']*)'\)").Groups(1).Value
        Assert.NotEqual("", sOptions)

        m_Browser.Request("enterprise" & MAI & Net.WebUtility.HtmlDecode(sOptions))
        ' X-Priority 1 in the original selects High, and Disposition-Notification-To ticks the
        ' read-receipt box.
        Assert.Contains("<option value=""1"" SELECTED >High</option>", m_Browser.Page)
        Assert.Contains("name=""READ-RECEIPT"" CHECKED >", m_Browser.Page)
        Assert.Contains("action=""compose.aspx""", m_Browser.Page)
    End Sub

    <Fact>
    Public Sub SpellCheckOffersSuggestionsForAMisspeltWord()
        m_Browser.LogIn("default")
        m_Browser.Request("default" & MAI & "compose.aspx?Mode=Add")
        Assert.Contains("popUpCheckSpellingrapidSpellWebLauncher(", m_Browser.Page)

        ' The text to check, the field it came from and the language are posted straight to the
        ' popup, as its launcher would post them.
        m_Browser.Request("default" & MAI & "popuprs.aspx", New Dictionary(Of String, String) From {{"RSText", "Hello wrld"}, {"RSField", "txtMsgBody"},
            {"RSLanguage", "USEnglish"}, {"RSWarnDuplicates", "1"}})
        ' A misspelt word gets a select whose first option keeps the word as typed; "world" is
        ' among the suggestions. RSWord0 is the first word reported.
        Assert.Matches("<b>wrld</b></td><td><select name=""RSWord0""><option value=""wrld"">wrld \(keep\)</option>(?:<option[^>]*>[^<]*</option>)*<option value=""world"">", m_Browser.Page)
        Assert.DoesNotContain("<b>Hello</b>", m_Browser.Page)
    End Sub

End Class
