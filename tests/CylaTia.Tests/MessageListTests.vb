Imports System.Data
Imports Xunit
Imports CylaTia.Messages

Public Class MessageListTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own mail root, filled by the
    ''' constructor and deleted by Dispose.
    ''' </summary>
    Private ReadOnly m_Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "mailroot-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim sInbox As String = m_Root & "/MAILROOT/jo/Inbox"
        IO.Directory.CreateDirectory(sInbox)
        ' A is marked read with X-Read: 1 and dated in UTC.
        IO.File.WriteAllText(sInbox & "/A.MAI", "From: Ann <ann@example.com>" & vbCrLf & "To: jo@example.com" & vbCrLf & "Subject: Budget" & vbCrLf & _
            "Date: Tue, 5 Mar 2024 10:00:00 +0000" & vbCrLf & "X-Read: 1" & vbCrLf & vbCrLf & "hello world" & vbCrLf)
        ' B's sender is a MIME encoded word, its date carries a +0100 offset, and it is unread.
        IO.File.WriteAllText(sInbox & "/B.MAI", "From: =?utf-8?B?w4lsaWU=?= <elie@example.com>" & vbCrLf & "To: jo@example.com" & vbCrLf & "Subject: Agenda" & vbCrLf & _
            "Date: Wed, 6 Mar 2024 09:30:00 +0100" & vbCrLf & "X-Read: 0" & vbCrLf & vbCrLf & "the budget figures" & vbCrLf)
        ' C has no X-Read header, a boundary parameter on a tab-folded line, and an inner
        ' multipart/related part closed before the outer PDF part.
        IO.File.WriteAllText(sInbox & "/C.MAI", "From: bob@example.com" & vbCrLf & "To: jo@example.com" & vbCrLf & "Subject: Report" & vbCrLf & _
            "Date: Mon, 4 Mar 2024 08:00:00 +0000" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed;" & vbCrLf & vbTab & "boundary=""outer""" & vbCrLf & vbCrLf & _
            "--outer" & vbCrLf & "Content-Type: multipart/related; boundary=inner" & vbCrLf & vbCrLf & _
            "--inner" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<img src=""cid:logo1"">" & vbCrLf & _
            "--inner" & vbCrLf & "Content-Type: image/gif; name=""logo.gif""" & vbCrLf & "Content-ID: <logo1>" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "R0lGODlhAQABAAAAACw=" & vbCrLf & _
            "--inner--" & vbCrLf & vbCrLf & _
            "--outer" & vbCrLf & "Content-Type: application/pdf" & vbCrLf & "Content-Disposition: attachment;" & vbCrLf & " filename=""report.pdf""" & vbCrLf & vbCrLf & "JVBERi0=" & vbCrLf & _
            "--outer--" & vbCrLf)
        ' This file is not a .MAI message. The list assertions expect only A, B and C, so it must
        ' be skipped.
        IO.File.WriteAllText(sInbox & "/_C.MAID", "not a message")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(m_Root, True)
    End Sub

    Private Function GetList() As MailMessages
        GetList = New MailMessages
        GetList.Postoffice = "example.com"
        GetList.UserName = "jo"
        GetList.PostofficeRootPath = m_Root
    End Function

    ''' <summary>
    ''' Compares values by their string form, so dates and flags are checked as the text the view
    ''' holds.
    ''' </summary>
    Private Shared Function Column(ByVal oView As DataView, ByVal sName As String) As String()
        Return oView.Cast(Of DataRowView).Select(Function(r) CStr(r(sName))).ToArray()
    End Function

    <Fact>
    Public Sub ListSortsByColumnBothWays()
        Dim oView As DataView = GetList().ListMessages("Subject ASC")

        Assert.Equal(New String() {"Agenda", "Budget", "Report"}, Column(oView, "Subject"))
        ' Setting Sort on the returned DataView re-sorts it in place without reading the folder
        ' again.
        oView.Sort = "Received Desc"
        Assert.Equal(New String() {"B.MAI", "A.MAI", "C.MAI"}, Column(oView, "MessageID"))
        ' Received is held in UTC: B's 09:30 at +0100 becomes 08:30, which is why B sorts first.
        Assert.Equal(New String() {"2024-03-06T08:30:00", "2024-03-05T10:00:00", "2024-03-04T08:00:00"}, Column(oView, "Received"))
        ' C has no X-Read header and shows "0", the same as B's explicit X-Read: 0.
        Assert.Equal(New String() {"0", "1", "0"}, Column(oView, "Read Status"))
        Assert.Equal(New String() {"False", "False", "True"}, Column(oView, "Attachments"))
    End Sub

    <Fact>
    Public Sub FilterLooksInTheChosenField()
        ' The subject match ignores case, and "hello world" in A's body does not count for a
        ' subject search.
        Assert.Equal(New String() {"A.MAI"}, Column(GetList().ListFilteredMessages("budget", FilterFields.ecSubject), "MessageID"))
        Assert.Equal(New String() {"B.MAI"}, Column(GetList().ListFilteredMessages("BUDGET", FilterFields.ecMessageBody), "MessageID"))
        ' The From filter matches the decoded sender name, not the raw encoded word.
        Assert.Equal(New String() {"B.MAI"}, Column(GetList().ListFilteredMessages("Élie", FilterFields.ecFrom), "MessageID"))
        ' No match gives Nothing rather than an empty view.
        Assert.Null(GetList().ListFilteredMessages("nowhere", FilterFields.ecSubject))
    End Sub

    <Fact>
    Public Sub NewCountAndDisplayedDates()
        Dim oList As MailMessages = GetList()

        ' Two messages count as new: B, marked unread, and C, which has no X-Read header.
        Assert.Equal(2, oList.GetNewMessageCount())
        oList.TimezoneOffset = "-60"
        ' The offset is in minutes with the sign inverted, so "-60" is UTC+1 and the stored 10:00
        ' shows as 11:00.
        Assert.Equal("05 Mar 2024 11:00", oList.WebPrep_ReceivedDate("2024-03-05T10:00:00"))
        ' The displayed parts are parsed back into a Date as given, with no offset applied.
        Assert.Equal(New Date(2024, 3, 5, 11, 0, 0), oList.GetDateFromDateElements("05", "Mar", "2024", "11:00"))
        ' The decoded non-ASCII letter comes back as a numeric HTML character reference.
        Assert.Equal("&#201;lie", oList.WebPrep_AddressAlias("=?utf-8?B?w4lsaWU=?= <elie@example.com>"))
    End Sub

    <Fact>
    Public Sub AttachmentsOfNestedParts()
        Dim oMessage As New MailMessage
        oMessage.Postoffice = "example.com"
        oMessage.UserName = "jo"
        oMessage.PostofficeRootPath = m_Root
        oMessage.RelativeFolderPath = "\Inbox"
        oMessage.MessageID = "C.MAI"

        Dim oRows = oMessage.GetAttachments().Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        ' Each row holds content type, Content-ID without angle brackets, file name, and a final
        ' "1". Parts nested in multipart/related are found, and the PDF's name is read from a
        ' folded Content-Disposition line.
        Assert.Equal(New String() {"image/gif|logo1|logo.gif|1", "application/pdf||report.pdf|1"}, oRows)
    End Sub

End Class
