Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The attachments page of a message being composed and the download page, in both families. The
''' licence stand-in refuses attachments, so an upload or a download answers with its refusal.
''' </summary>
Public Class AttachmentTests

    Private ReadOnly m_Browser As New Browser

    Private Shared ReadOnly Draft As String = _
        "From: demo@example.com" & vbLf & "To: ann@example.com" & vbLf & "Subject: Figures" & vbLf & "MIME-Version: 1.0" & vbLf & _
        "Content-Type: multipart/mixed;" & vbLf & vbTab & "boundary=""----=_NextPart_1""" & vbLf & "X-Read: 1" & vbLf & vbLf & _
        "------=_NextPart_1" & vbLf & "Content-type: text/plain; charset=""utf-8""" & vbLf & vbLf & "See attached." & vbLf & _
        "------=_NextPart_1" & vbLf & "Content-Type: application/pdf; name=""report.pdf""" & vbLf & "Content-Transfer-Encoding: base64" & vbLf & _
        "Content-Disposition: attachment; filename=""report.pdf""" & vbLf & vbLf & "JVBERi0=" & vbLf & "------=_NextPart_1--" & vbLf

    Public Sub New()
        Site.ClearMailbox()
    End Sub

    <Theory>
    <InlineData("default")>
    <InlineData("enterprise")>
    Public Sub ADraftsAttachmentsAreListedAndAnUploadIsRefused(ByVal Family As String)
        Dim sID As String = Site.PutMessage("Drafts", Draft)
        Dim sUrl As String = Site.FormsUrl(Family) & "MAI/ListAttachments.aspx?ID=" & sID & "&Folder=%5CDrafts"
        m_Browser.LogIn(Family)

        m_Browser.Request(sUrl)
        Assert.Equal(200, m_Browser.Status)
        Assert.Contains(">report.pdf</a>", m_Browser.Page)
        Assert.Contains("(application/pdf)", m_Browser.Page)
        Assert.Contains("type=""file""", m_Browser.Page)

        Assert.Contains("alert(""Uploading attachments is disabled because the license is not valid."")", m_Browser.PostFile(sUrl, "txtFile", "notes.txt", "hello"))
        Assert.DoesNotContain("notes.txt", IO.File.ReadAllText(IO.Path.Combine(Site.MailboxFolder, "Drafts", sID)))
    End Sub

    <Theory>
    <InlineData("default")>
    <InlineData("enterprise")>
    Public Sub ADownloadIsRefused(ByVal Family As String)
        Dim sID As String = Site.PutMessage("Inbox", Draft)
        m_Browser.LogIn(Family)

        m_Browser.Request(Site.FormsUrl(Family) & "MAI/listAttachments.aspx?Mode=Read&ID=" & sID & "&Folder=%5CInbox")
        Dim sLink As String = Regex.Match(m_Browser.Page, "href=""(GetAttachment\.aspx[^""]*)""").Groups(1).Value
        Assert.Contains("FileName=report.pdf", sLink)

        m_Browser.Request(Site.FormsUrl(Family) & "MAI/" & WebUtility.HtmlDecode(sLink))
        Assert.Contains("alert(""Downloading attachments is disabled because the license is not valid."");", m_Browser.Page)
        Assert.DoesNotContain("%PDF", m_Browser.Page)
    End Sub

End Class
