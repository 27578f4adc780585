Imports Xunit
Imports CylaTia.MailboxContact

''' <summary>
''' The vCard files of a mailbox's Contacts folder, as Contact writes and reads them.
''' </summary>
Public Class ContactsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh class instance, so each test has its own root folder, which Dispose
    ''' removes again.
    ''' </summary>
    Private ReadOnly m_Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "contacts-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If IO.Directory.Exists(m_Root) Then IO.Directory.Delete(m_Root, True)
    End Sub

    ''' <summary>
    ''' Writer and reader are built alike so that they address the same card file, the one named by
    ''' CardFile.
    ''' </summary>
    Private Function NewContact() As Contact
        NewContact = New Contact
        NewContact.Postoffice = "example.com"
        NewContact.UserName = "jo"
        NewContact.RelativeFolderPath = "\Contacts"
        NewContact.PostofficeRootPath = m_Root
        NewContact.MessageID = "ann@example.org.VCF"
    End Function

    ''' <summary>
    ''' The expected path has no post office in it, and the relative folder "\Contacts" becomes a
    ''' "/Contacts" subfolder of the mailbox.
    ''' </summary>
    Private ReadOnly Property CardFile() As String
        Get
            Return m_Root & "/MAILROOT/jo/Contacts/ann@example.org.VCF"
        End Get
    End Property

    <Fact>
    Public Sub ACardReadsBackAsItWasWritten()
        Dim oCard As Contact = NewContact()
        oCard.EMail = "ann@example.org"
        oCard.LastName = "Smith"
        oCard.FirstName = "Ann"
        oCard.MiddleName = "B"
        oCard.Title = "Dr"
        oCard.FullName = "Ann Smith"
        oCard.PhoneW = "555-1000"
        oCard.PhoneM = "555-3000"
        oCard.Business = "Acme"
        oCard.Department = "Sales"
        ' SaveContact reports success as 1, and the N line holds last, first, middle name and
        ' title in that order, separated by ";".
        Assert.Equal(1, oCard.SaveContact())
        Assert.Contains("N:Smith;Ann;B;Dr", IO.File.ReadAllLines(CardFile))

        Dim oRead As Contact = NewContact()
        Assert.True(oRead.GetContact())
        ' The home phone was never set, so it is expected to read back as an empty string and not
        ' as Nothing.
        Assert.Equal(New String() {"ann@example.org", "Smith", "Ann", "B", "Dr", "Ann Smith", "555-1000", "", "555-3000", "Acme", "Sales"}, _
            New String() {oRead.EMail, oRead.LastName, oRead.FirstName, oRead.MiddleName, oRead.Title, oRead.FullName, oRead.PhoneW, oRead.PhoneH, oRead.PhoneM, oRead.Business, oRead.Department})
    End Sub

    <Fact>
    Public Sub SavingAnExistingCardChangesItsFieldsAndKeepsItsOtherLines()
        ' The card is written by hand and includes a NOTE line that Contact has no field for.
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(CardFile))
        IO.File.WriteAllText(CardFile, "BEGIN:VCARD" & vbCrLf & "VERSION:2.1" & vbCrLf & "FN:Ann Smith" & vbCrLf & "TEL;WORK;VOICE:555-1000" & vbCrLf & _
            "NOTE:met in May" & vbCrLf & "EMAIL;PREF;INTERNET:ann@example.org" & vbCrLf & "END:VCARD" & vbCrLf)

        Dim oCard As Contact = NewContact()
        Assert.True(oCard.GetContact())
        oCard.PhoneW = "555-2000"
        Assert.Equal(1, oCard.SaveContact())

        ' Only the work phone value changes: every other line, including NOTE, keeps its text and
        ' its place.
        Assert.Equal("BEGIN:VCARD|VERSION:2.1|FN:Ann Smith|TEL;WORK;VOICE:555-2000|NOTE:met in May|EMAIL;PREF;INTERNET:ann@example.org|END:VCARD", _
            String.Join("|", IO.File.ReadAllLines(CardFile)))
        ' Saving must leave no extra file beside the card named as the card with a trailing "D".
        Assert.False(IO.File.Exists(CardFile & "D"))
    End Sub

    <Fact>
    Public Sub AMissingCardIsNotRead()
        ' A card file that does not exist makes GetContact return False rather than throw.
        Assert.False(NewContact().GetContact())
    End Sub

End Class
