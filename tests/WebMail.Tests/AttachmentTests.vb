Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The attachments tab of compose and of the read window, and the download page. Upload and
''' download stop at the licence check, whose stand-in always refuses.
''' </summary>
Public Class AttachmentTests

    Private Const MAI As String = "/lang/EN/Forms/MAI/"
    ''' <summary>
    ''' Shared by every test and emptied in the constructor, so the queue holds only what the test
    ''' sends.
    ''' </summary>
    Private Shared ReadOnly Queue As String = Site.QueueFolder
    Private ReadOnly m_Browser As New Browser

    ''' <summary>
    ''' The draft uses LF line endings. One attachment has a Content-Disposition and filename, the
    ''' other is an inline image with only a Content-ID and a name; both are expected in the lists.
    ''' </summary>
    Private Shared ReadOnly Draft As String = "To: ann@example.com" & vbLf & "From: demo@example.com" & vbLf & "Subject: Files" & vbLf & "MIME-Version: 1.0" & vbLf & _
        "Content-Type: multipart/mixed; boundary=""b1""" & vbLf & "X-Read: 1" & vbLf & vbLf & _
        "--b1" & vbLf & "Content-Type: text/plain" & vbLf & vbLf & "See attached." & vbLf & _
        "--b1" & vbLf & "Content-Type: text/plain; name=""notes.txt""" & vbLf & "Content-Disposition: attachment; filename=""notes.txt""" & vbLf & _
        "Content-Transfer-Encoding: base64" & vbLf & vbLf & "SGVsbG8gbm90ZXM=" & vbLf & _
        "--b1" & vbLf & "Content-Type: image/gif; name=""p.gif""" & vbLf & "Content-ID: <p1>" & vbLf & "Content-Transfer-Encoding: base64" & vbLf & vbLf & _
        "R0lGODlhAQABAIAAAP///wAAACwAAAAAAQABAAACAkQBADs=" & vbLf & "--b1--" & vbLf

    Public Sub New()
        Site.ClearMailbox()
        Site.ClearQueue()
    End Sub

    ''' <summary>
    ''' Reads the compose form's action and HTML-decodes it so "&amp;amp;" becomes "&amp;". It then
    ''' posts the compose fields with __EVENTTARGET set, as a link-button postback would.
    ''' </summary>
    Private Function PostCompose(ByVal Target As String) As String
        Dim sAction As String = Regex.Match(m_Browser.Page, "<form name=""frmCompose""[^>]*action=""([^""]*)""").Groups(1).Value
        Return m_Browser.Submit("default" & MAI & Net.WebUtility.HtmlDecode(sAction), New Dictionary(Of String, String) From {
            {"__EVENTTARGET", Target}, {"__EVENTARGUMENT", ""}, {"ddlMsgFrom", "demo@example.com"}, {"ddlPriority", "3"}, {"txtMsgTo", "ann@example.com"},
            {"txtMsgSubject", "Files"}, {"txtMsgBody", "See attached."}})
    End Function

    <Fact>
    Public Sub DraftAttachmentsAreListedUploadIsRefusedAndTheSentMessageCarriesThem()
        Dim sID As String = Site.PutMessage("Drafts", Draft)
        m_Browser.LogIn("default")
        m_Browser.Request("default" & MAI & "compose.aspx?Mode=Compose&Folder=%5CDrafts&ID=" & sID)
        ' Compose lists the attachments in the order of the message, naming the image by its
        ' Content-Type name.
        Assert.Matches("<option[^>]*>notes.txt</option>\s*<option[^>]*>p.gif</option>", m_Browser.Page)

        PostCompose("lbtAttachmentsTop")
        Assert.Contains(">notes.txt</a>", m_Browser.Page)
        Assert.Contains(">p.gif</a>", m_Browser.Page)
        ' The attachments form must carry the draft's ID, so uploads would go to that draft.
        Dim sAction As String = Regex.Match(m_Browser.Page, "<form name=""frmAttachments""[^>]*action=""(ListAttachments\.aspx\?[^""]*)""").Groups(1).Value
        Assert.Contains("ID=" & sID, sAction)
        m_Browser.Submit("default" & MAI & Net.WebUtility.HtmlDecode(sAction), New Dictionary(Of String, String))
        Assert.Contains("alert(""Uploading attachments is disabled because the license is not valid."")", m_Browser.Page)

        ' Compose is loaded again before sending, since the browser is now on the attachments
        ' page.
        m_Browser.Request("default" & MAI & "compose.aspx?Mode=Compose&Folder=%5CDrafts&ID=" & sID)
        PostCompose("lbtSend")
        ' The queued message file is named by the draft's ID and keeps the attachment as it was
        ' encoded in the draft.
        Dim sMessage As String = IO.File.ReadAllText(IO.Path.Combine(Queue, "Messages", sID))
        Assert.Contains("filename=""notes.txt""", sMessage)
        Assert.Contains("SGVsbG8gbm90ZXM=", sMessage)
    End Sub

    <Fact>
    Public Sub ReadWindowAttachmentsTabListsThemAndDownloadIsRefused()
        Dim sID As String = Site.PutMessage("Inbox", Draft)
        m_Browser.LogIn("enterprise")
        m_Browser.Request("enterprise" & MAI & "read.aspx?Mode=Read&Folder=%5CInbox&ID=" & sID)
        ' The attachments tab is not a plain link; its URL sits inside a SubmitToPage script call.
        Dim sTab As String = Regex.Match(m_Browser.Page, "SubmitToPage\('(listAttachments\.aspx\?[^']*)'\)").Groups(1).Value
        Assert.NotEqual("", sTab)

        m_Browser.Request("enterprise" & MAI & sTab)
        Dim sDownload As String = Regex.Match(m_Browser.Page, "href=""(GetAttachment\.aspx\?[^""]*)""[^>]*>notes.txt</a>").Groups(1).Value
        Assert.NotEqual("", sDownload)
        m_Browser.Request("enterprise" & MAI & Net.WebUtility.HtmlDecode(sDownload))
        Assert.Contains("alert(""Downloading attachments is disabled because the license is not valid."")", m_Browser.Page)
        ' The refused download must not return the attachment's decoded text.
        Assert.DoesNotContain("Hello notes", m_Browser.Page)
    End Sub

End Class
