Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The options pages: settings, password, POP retrieval, redirection, auto-response and filters.
''' Each test saves through a page and reads the page again; the record files it changes are put
''' back afterwards.
''' </summary>
Public Class OptionsTests
    Implements IDisposable

    Private ReadOnly m_Browser As New Browser
    ''' <summary>
    ''' Holds one ChangedData for each record file a test may rewrite; Dispose disposes them all so
    ''' that the files are put back after the test.
    ''' </summary>
    Private ReadOnly m_Data As New List(Of Site.ChangedData)

    Public Sub New()
        For Each sFile As String In New String() {"options.txt", "mailboxes.txt", "logins.txt"}
            ' Empty text to find and to put in changes nothing yet; the entries are here only so
            ' that each file is put back in Dispose.
            m_Data.Add(New Site.ChangedData("records/" & sFile, "", ""))
        Next
        For Each sFile As String In New String() {"popretrievers.txt", "filters.txt", "criteria.txt", "tasks.txt"}
            ' These records are deleted rather than put back, so every test starts with no POP
            ' accounts, filters, criteria or tasks.
            IO.File.Delete(IO.Path.Combine(Site.DataFolder, "records", sFile))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Data.ForEach(Sub(d) d.Dispose())
    End Sub

    Private Function Post(ByVal Url As String, ByVal Fields As Dictionary(Of String, String)) As String
        Return m_Browser.Submit(Url, Fields)
    End Function

    ''' <summary>
    ''' Finds the input tag by name, then its value attribute, HTML-decoded; a missing input or
    ''' value gives "".
    ''' </summary>
    Private Function Value(ByVal Name As String) As String
        Dim oInput As Match = Regex.Match(m_Browser.Page, "<input[^>]*name=""" & Name & """[^>]*>")
        Return Net.WebUtility.HtmlDecode(Regex.Match(oInput.Value, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Relies on the page writing checked="checked" directly after the name attribute; any other
    ''' order counts as unchecked.
    ''' </summary>
    Private Function Checked(ByVal Name As String) As Boolean
        Return Regex.IsMatch(m_Browser.Page, "<input[^>]*name=""" & Name & """ checked=""checked""")
    End Function

    Private Function Selected(ByVal Name As String) As String
        ' Takes the first option in the named select that is marked selected="selected" before its
        ' value; with none marked it returns "".
        Dim oList As Match = Regex.Match(m_Browser.Page, "<select name=""" & Name & """.*?</select>", RegexOptions.Singleline)
        Return Regex.Match(oList.Value, "selected=""selected"" value=""([^""]*)""").Groups(1).Value
    End Function

    Private Function TextArea(ByVal Name As String) As String
        ' Skips leading whitespace and reads up to the first "<", so the text must not contain
        ' one.
        Return Net.WebUtility.HtmlDecode(Regex.Match(m_Browser.Page, "<textarea[^>]*name=""" & Name & """[^>]*>\s*([^<]*)<").Groups(1).Value)
    End Function

    <Fact>
    Public Sub SettingsAreSavedAndTheListPagesAtTheChosenSize()
        Const Page As String = "enterprise/lang/EN/Forms/Settings.aspx"
        m_Browser.LogIn("enterprise")
        m_Browser.Request(Page)
        ' Every setting is changed at once, including five messages per page, which the list check
        ' below relies on.
        Post(Page, New Dictionary(Of String, String) From {{"txtFriendlyName", "Demo User"}, {"dlDefaultAddress", "demo@example.com"},
            {"dlCharSet", "ISO-8859-1"}, {"dlTimeZone", "Tokyo Standard Time"}, {"chkAutoSignature", "on"}, {"txtAutoSignature", "Regards, Demo"},
            {"ddlMessageFormat", "HTML-FTB"}, {"txtNumberOfMessagesDisplayed", "5"}, {"chkMoveDeletedMessages", "on"}, {"chkClearDeletedItems", "on"},
            {"btnSubmit", "Update"}})
        Assert.Contains("Details updated successfully.", m_Browser.Page)

        m_Browser.Request(Page)
        Assert.Equal("Demo User", Value("txtFriendlyName"))
        Assert.Equal("demo@example.com", Selected("dlDefaultAddress"))
        Assert.Equal("ISO-8859-1", Selected("dlCharSet"))
        Assert.Equal("Tokyo Standard Time", Selected("dlTimeZone"))
        Assert.True(Checked("chkAutoSignature"))
        Assert.Equal("Regards, Demo", TextArea("txtAutoSignature"))
        Assert.Equal("HTML-FTB", Selected("ddlMessageFormat"))
        Assert.Equal("5", Value("txtNumberOfMessagesDisplayed"))
        Assert.True(Checked("chkMoveDeletedMessages"))
        Assert.True(Checked("chkClearDeletedItems"))
        ' chkAllowNewWindows was not posted, and an unposted checkbox is saved as off.
        Assert.False(Checked("chkAllowNewWindows"))

        Site.ClearMailbox()
        ' Seven messages at five per page, so page 1 of the list must show exactly five rows.
        For i As Integer = 1 To 7
            Site.PutMessage("Inbox", "From: ann@example.com" & vbLf & "Subject: Message " & i & vbLf & "Date: Tue, 5 Mar 2024 10:00:00 +0000" & vbLf & vbLf & "Text" & vbLf)
        Next
        m_Browser.Request("enterprise/lang/EN/Forms/MAI/list.aspx")
        Assert.Equal(5, Regex.Matches(m_Browser.Page, "target=""PreviewPane"">").Count)
        Site.ClearMailbox()
    End Sub

    <Fact>
    Public Sub ChangingOnlyTheDisplayNameKeepsTheDefaultCharacterSet()
        Const Forms As String = "enterprise/lang/EN/Forms/"
        ' demo2's Drafts folder lies beside the sample mailbox folder.
        Dim sDrafts As String = IO.Path.Combine(Site.MailboxFolder, "..", "demo2", "Drafts")
        m_Browser.LogIn("enterprise", "demo2@example.com", "demo2")
        m_Browser.Request(Forms & "Settings.aspx")
        ' The page size is posted back unchanged; only the display name differs from what was
        ' already saved.
        Dim oForm As New Dictionary(Of String, String) From {{"txtFriendlyName", "Demo Two"}, {"txtNumberOfMessagesDisplayed", Value("txtNumberOfMessagesDisplayed")}, {"btnSubmit", "Update"}}
        For Each sList As String In New String() {"dlDefaultAddress", "dlCharSet", "dlTimeZone", "ddlMessageFormat"}
            ' As a browser does: the selected option, else the first.
            oForm(sList) = If(Selected(sList) <> "", Selected(sList), Regex.Match(m_Browser.Page, "name=""" & sList & """[^>]*>\s*<option value=""([^""]*)""").Groups(1).Value)
        Next
        Post(Forms & "Settings.aspx", oForm)
        Assert.Contains("Details updated successfully.", m_Browser.Page)

        m_Browser.Request(Forms & "MAI/compose.aspx?Mode=Add")
        Post(Forms & "MAI/compose.aspx?Mode=Add", New Dictionary(Of String, String) From {{"__EVENTTARGET", "lbtSaveAsDraft"}, {"__EVENTARGUMENT", ""},
            {"ddlMsgFrom", "demo2@example.com"}, {"ddlPriority", "3"}, {"txtMsgTo", "ann@example.com"}, {"txtMsgBody", "Café"}})
        ' Single requires exactly one draft, the one just saved.
        Dim sDraft As String = IO.File.ReadAllText(IO.Directory.GetFiles(sDrafts, "*.MAI").Single())
        ' The drafts are deleted before the assertions, so a failed check still leaves the folder
        ' empty for other tests.
        Array.ForEach(IO.Directory.GetFiles(sDrafts), Sub(f) IO.File.Delete(f))
        Assert.Contains("charset=""UTF-8""", sDraft)
        ' The draft keeps UTF-8 as its charset, and é is written quoted-printable as its two UTF-8
        ' bytes.
        Assert.Contains("Caf=C3=A9", sDraft)
    End Sub

    <Fact>
    Public Sub PasswordChangeChecksTheOldOneAndTheConfirmation()
        Const Page As String = "enterprise/lang/EN/Forms/MailOptions.aspx"
        m_Browser.LogIn("enterprise")
        m_Browser.Request(Page)
        ' A wrong old password, then a mismatched confirmation, are each refused before a correct
        ' change is accepted.
        Post(Page, New Dictionary(Of String, String) From {{"LoginPassword", "wrong"}, {"NewLoginPassword", "new1"}, {"ConfirmNewLoginPassword", "new1"}, {"btnSubmit", "Change"}})
        Assert.Contains("the old password is probably wrong", m_Browser.Page)
        Post(Page, New Dictionary(Of String, String) From {{"LoginPassword", "demo"}, {"NewLoginPassword", "new1"}, {"ConfirmNewLoginPassword", "new2"}, {"btnSubmit", "Change"}})
        Assert.Contains("do not match", m_Browser.Page)
        Post(Page, New Dictionary(Of String, String) From {{"LoginPassword", "demo"}, {"NewLoginPassword", "new1"}, {"ConfirmNewLoginPassword", "new1"}, {"btnSubmit", "Change"}})
        Assert.Contains("Password changed successfully.", m_Browser.Page)

        Dim oNext As New Browser
        ' A fresh Browser checks the stored logon: the old password now fails and the new one
        ' works. logins.txt is put back in Dispose.
        oNext.LogIn("enterprise", Password:="demo")
        Assert.EndsWith("Failure.aspx", oNext.Location)
        oNext.LogIn("enterprise", Password:="new1")
        Assert.EndsWith("Forms/default.aspx", oNext.Location)
    End Sub

    <Theory>
    <InlineData("default")>
    <InlineData("enterprise")>
    Public Sub POPRetrievalAccountIsAddedEditedAndDeleted(ByVal Family As String)
        Dim sPage As String = Site.FormsUrl(Family) & "POPCOptions.aspx"
        m_Browser.LogIn(Family)
        m_Browser.Request(sPage)
        ' The first Add only opens the empty form; the posts after it carry the account's fields.
        Post(sPage, New Dictionary(Of String, String) From {{"btnAction", "Add"}})
        Post(sPage, New Dictionary(Of String, String) From {{"btnAction", "Add"}, {"txtMailServer", ""}, {"txtPort", "110"}, {"txtUsername", "remote"}, {"txtPassword", "pw"}})
        Assert.Contains("You must enter a mail server name or IP address.", m_Browser.Page)
        Post(sPage, New Dictionary(Of String, String) From {{"btnAction", "Add"}, {"txtMailServer", "pop.example.net"}, {"txtPort", "995"},
            {"txtUsername", "remote"}, {"txtPassword", "pw"}, {"chkAPOPAuth", "on"}, {"chkEnabled", "on"}})
        Assert.Contains("<td>pop.example.net</td><td>995</td><td>remote</td><td>Enabled</td>", m_Browser.Page)

        m_Browser.Request(sPage)
        ' The grid's Edit button has a generated name, so it is found by its value, and its name
        ' is posted as a field.
        Post(sPage, New Dictionary(Of String, String) From {{Regex.Match(m_Browser.Page, "name=""(\w+)"" value=""Edit""").Groups(1).Value, "Edit"}})
        Assert.Equal("pop.example.net", Value("txtMailServer"))
        Assert.Equal("995", Value("txtPort"))
        Assert.Equal("pw", Value("txtPassword"))
        Assert.True(Checked("chkAPOPAuth"))
        ' chkEnabled is not posted, so the updated account is listed as Disabled.
        Post(sPage, New Dictionary(Of String, String) From {{"btnAction", "Update"}, {"txtMailServer", "mail.example.org"}, {"txtPort", "110"},
            {"txtUsername", "remote2"}, {"txtPassword", "pw2"}, {"chkDownldNew", "on"}})

        m_Browser.Request(sPage)
        Assert.Contains("<td>mail.example.org</td><td>110</td><td>remote2</td><td>Disabled</td>", m_Browser.Page)
        ' Delete on the row opens a confirmation, and the second post, with btnAction Delete,
        ' carries out the removal.
        Post(sPage, New Dictionary(Of String, String) From {{Regex.Match(m_Browser.Page, "name=""(\w+)"" value=""Delete""").Groups(1).Value, "Delete"}})
        Post(sPage, New Dictionary(Of String, String) From {{"btnAction", "Delete"}})
        m_Browser.Request(sPage)
        Assert.Contains("There are no POP retrieval settings for this mailbox.", m_Browser.Page)
    End Sub

    <Fact>
    Public Sub RedirectionIsSetWithACopyAndCleared()
        Const Page As String = "enterprise/lang/EN/Forms/Redirection.aspx"
        m_Browser.LogIn("enterprise")
        m_Browser.Request(Page)
        ' An address that is not valid is refused with an SMTP error.
        Post(Page, New Dictionary(Of String, String) From {{"chkRedirect", "on"}, {"txtRedirect", "not an address"}, {"btnUpdate", "Update"}})
        Assert.Contains("Your SMTP address is not valid.", m_Browser.Page)
        Post(Page, New Dictionary(Of String, String) From {{"chkRedirect", "on"}, {"chkKeepCopy", "on"}, {"txtRedirect", "me@example.org"}, {"btnUpdate", "Update"}})

        m_Browser.Request(Page)
        Assert.True(Checked("chkRedirect"))
        Assert.True(Checked("chkKeepCopy"))
        Assert.Equal("me@example.org", Value("txtRedirect"))
        ' Both checkboxes are left out, so redirection and keeping a copy are both saved as off.
        Post(Page, New Dictionary(Of String, String) From {{"txtRedirect", "me@example.org"}, {"btnUpdate", "Update"}})

        m_Browser.Request(Page)
        Assert.False(Checked("chkRedirect"))
        Assert.False(Checked("chkKeepCopy"))
    End Sub

    <Theory>
    <InlineData("default")>
    <InlineData("enterprise")>
    Public Sub AutoResponseIsTurnedOnReadBackAndTurnedOff(ByVal Family As String)
        Dim sPage As String = Site.FormsUrl(Family) & "AutoResponse.aspx"
        m_Browser.LogIn(Family)
        m_Browser.Request(sPage)
        Post(sPage, New Dictionary(Of String, String) From {{"chkEnableAutoResponse", "on"}, {"txtSubject", "Away"}, {"txtAutoResponse", "Back on Monday."}, {"btnSubmit", "Update"}})

        m_Browser.Request(sPage)
        Assert.True(Checked("chkEnableAutoResponse"))
        Assert.Equal("Away", Value("txtSubject"))
        Assert.Equal("Back on Monday.", TextArea("txtAutoResponse"))
        ' Leaving out chkEnableAutoResponse turns the response off while the subject and text are
        ' still posted.
        Post(sPage, New Dictionary(Of String, String) From {{"txtSubject", "Away"}, {"txtAutoResponse", "Back on Monday."}, {"btnSubmit", "Update"}})

        m_Browser.Request(sPage)
        Assert.False(Checked("chkEnableAutoResponse"))
    End Sub

    <Fact>
    Public Sub FilterIsAddedEditedTurnedOnAndDeleted()
        Const Forms As String = "enterprise/lang/EN/Forms/"
        m_Browser.LogIn("enterprise")
        m_Browser.Request(Forms & "Filtering.aspx")
        ' Add leads to FilterDetails.aspx, which the following posts go to.
        Post(Forms & "Filtering.aspx", New Dictionary(Of String, String) From {{"btnAdd", "Add"}})
        ' A postback on ddlActions with MOVE rebuilds the details page for that action before the
        ' full form is posted.
        Post(Forms & "FilterDetails.aspx", New Dictionary(Of String, String) From {{"__EVENTTARGET", "ddlActions"}, {"__EVENTARGUMENT", ""}, {"ddlActions", "MOVE"}})
        Post(Forms & "FilterDetails.aspx", New Dictionary(Of String, String) From {{"txtDescription", "From the boss"}, {"chkMsgFromStatus", "on"},
            {"txtMsgFrom", "boss@example.com"}, {"chkMsgSubjectStatus", "on"}, {"txtMsgSubject", "urgent"}, {"ddlActions", "MOVE"}, {"ddlFolder", "Drafts"}, {"btnAction", "Add"}})
        ' The new filter is found in the list by its description; its value, which starts with
        ' FLT, is the ID that later posts use.
        Dim sFilterID As String = Regex.Match(m_Browser.Page, "<option value=""(FLT\w+)"">From the boss</option>").Groups(1).Value
        Assert.NotEmpty(sFilterID)

        Post(Forms & "Filtering.aspx", New Dictionary(Of String, String) From {{"lbxFilters", sFilterID}, {"btnEdit", "Edit"}})
        Assert.Equal("From the boss", Value("txtDescription"))
        Assert.True(Checked("chkMsgFromStatus"))
        Assert.Equal("boss@example.com", Value("txtMsgFrom"))
        Assert.True(Checked("chkMsgSubjectStatus"))
        Assert.Equal("urgent", Value("txtMsgSubject"))
        Assert.Equal("MOVE", Selected("ddlActions"))
        Assert.Equal("Drafts", Selected("ddlFolder"))
        ' chkMsgSubjectStatus is not posted, so Apply saves the subject condition as off while the
        ' text stays.
        Post(Forms & "FilterDetails.aspx", New Dictionary(Of String, String) From {{"txtDescription", "From the big boss"}, {"chkMsgFromStatus", "on"},
            {"txtMsgFrom", "boss@example.com"}, {"txtMsgSubject", "urgent"}, {"ddlActions", "MOVE"}, {"ddlFolder", "Sent Items"}, {"btnAction", "Apply"}})
        Post(Forms & "Filtering.aspx", New Dictionary(Of String, String) From {{"lbxFilters", sFilterID}, {"btnEdit", "Edit"}})
        Assert.Equal("From the big boss", Value("txtDescription"))
        Assert.False(Checked("chkMsgSubjectStatus"))
        Assert.Equal("Sent Items", Selected("ddlFolder"))

        m_Browser.Request(Forms & "Filtering.aspx")
        ' Enabling filtering affects the whole mailbox, as the message on the reloaded page shows.
        Post(Forms & "Filtering.aspx", New Dictionary(Of String, String) From {{"btnActivate", "Enable filtering"}})
        m_Browser.Request(Forms & "Filtering.aspx")
        Assert.Contains("Filtering is currently enabled.", m_Browser.Page)

        Post(Forms & "Filtering.aspx", New Dictionary(Of String, String) From {{"lbxFilters", sFilterID}, {"btnDelete", "Delete"}})
        ' As with POP accounts, Delete opens FilterDetails, and the second Delete there removes
        ' the filter.
        Post(Forms & "FilterDetails.aspx", New Dictionary(Of String, String) From {{"btnAction", "Delete"}})
        Assert.DoesNotContain(sFilterID, m_Browser.Page)
    End Sub

End Class
