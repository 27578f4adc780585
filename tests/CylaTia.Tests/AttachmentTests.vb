Imports System.Data
Imports System.Web
Imports Xunit
Imports CylaTia.Messages

' The native stand-ins read WEBMAIL_DATA, which CalendarTests points elsewhere: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What lies behind the attachment pages' licence check, called directly: the upload into a draft
''' as ListAttachments does it, removing an attachment, sending, and the download and inline
''' content of a received message's parts. The mail store is a folder of its own; the queue is the
''' data folder's, read through its registry and the built libraries, as ./test sets them.
''' </summary>
Public Class AttachmentTests
    Implements IDisposable

    Private ReadOnly m_Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "attachments-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Bytes() As Byte = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()

    Public Sub New()
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(IO.Path.Combine(sFolder, "start"))
            sFolder = IO.Path.GetDirectoryName(sFolder.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Environment.SetEnvironmentVariable("WEBMAIL_DATA", IO.Path.Combine(sFolder, "var", "data"))
        IO.Directory.CreateDirectory(m_Root & "/MAILROOT/jo/Drafts")
        IO.Directory.CreateDirectory(m_Root & "/MAILROOT/jo/Inbox")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(m_Root, True)
    End Sub

    Private Function NewMessage(ByVal Folder As String, ByVal ID As String) As MailMessage
        NewMessage = New MailMessage
        NewMessage.Postoffice = "example.com"
        NewMessage.UserName = "jo"
        NewMessage.PostofficeRootPath = m_Root
        NewMessage.RelativeFolderPath = Folder
        NewMessage.MessageID = ID
    End Function

    Private Shared Function Rows(ByVal oMessage As MailMessage) As String()
        Return oMessage.GetAttachments().Tables(0).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    ''' <summary>
    ''' The response a page hands to the back end, keeping the bytes and the Content-Type it sends.
    ''' </summary>
    Private Class Worker
        Inherits Hosting.SimpleWorkerRequest
        Public ReadOnly Body As New IO.MemoryStream
        Public ContentType As String

        Public Sub New()
            MyBase.New("/", IO.Path.GetTempPath(), "page", "", New IO.StringWriter)
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal Data() As Byte, ByVal Length As Integer)
            Body.Write(Data, 0, Length)
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal Index As Integer, ByVal Value As String)
            If Index = HeaderContentType Then ContentType = Value
        End Sub
    End Class

    Private Function Download(ByVal Name As String, ByVal Seq As Integer) As Byte()
        Dim oWorker As New Worker
        Dim oResponse As HttpResponse = New HttpContext(oWorker).Response
        Dim oAttachment As New Message.Attachment With {.Postoffice = "example.com", .UserName = "jo", .PostofficeRootPath = m_Root, _
            .RelativeFolderPath = "\Inbox", .MessageID = "R.MAI", .SequenceID = CStr(Seq), .AttachmentFileName = Name}
        oAttachment.GetAttachment(oResponse)
        oResponse.Flush()
        Return oWorker.Body.ToArray()
    End Function

    <Fact>
    Public Sub AttachingTwoFilesAndRemovingOneLeavesTheOtherAndSendsIt()
        Dim oDraft As MailMessage = NewMessage("\Drafts", "D.MAI")
        IO.File.WriteAllText(m_Root & "/MAILROOT/jo/Drafts/D.MAI", "To: ann@example.com" & vbCrLf & "From: jo@example.com" & vbCrLf & "Subject: Figures" & vbCrLf & _
            "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed;" & vbCrLf & vbTab & "boundary=""----=_NextPart_1""" & vbCrLf & vbCrLf & _
            "------=_NextPart_1" & vbCrLf & "Content-type: text/plain; charset=""utf-8""" & vbCrLf & vbCrLf & "See attached." & vbCrLf & vbCrLf & "------=_NextPart_1--" & vbCrLf)

        ' Each upload as ListAttachments saves it: into the Drafts folder as myupload.ams.
        For Each sName As String In New String() {"table.bin", "notes.txt"}
            Dim oUpload As New CylaTia.FileUpload
            Dim sFile As String = ""
            oUpload.Path = oDraft.GetMailRoot() & "\Drafts"
            oUpload.FileName = "myupload.ams"
            Assert.True(oUpload.ResolveFileName(sFile))
            IO.File.WriteAllBytes(sFile, If(sName = "notes.txt", Text.Encoding.ASCII.GetBytes("kept"), m_Bytes))
            Assert.Equal(1, NewMessage("\Drafts", "D.MAI").Compose_AddAttachment("application/octet-stream", oUpload.Path, "myupload.ams", sName, sName))
        Next
        Assert.False(IO.File.Exists(m_Root & "/MAILROOT/jo/Drafts/myupload.ams"))
        Assert.Equal(New String() {"application/octet-stream||table.bin|1", "application/octet-stream||notes.txt|1"}, Rows(oDraft))

        oDraft.Compose_RemoveAttachment("table.bin")
        Dim sText As String = IO.File.ReadAllText(m_Root & "/MAILROOT/jo/Drafts/D.MAI")
        Assert.Equal(New String() {"application/octet-stream||notes.txt|1"}, Rows(oDraft))
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(sText, "^------=_NextPart_1(--)?\r?$", Text.RegularExpressions.RegexOptions.Multiline).Count)
        Assert.EndsWith("a2VwdA==" & vbLf & vbLf & "------=_NextPart_1--" & vbLf, sText.Replace(vbCrLf, vbLf))

        oDraft.ResolvedRecipients = "[SMTP:ann@example.com]"
        Assert.Equal(1, oDraft.SendMessage())
        Dim sQueued As String = oDraft.GetQueueDirectory().Replace("\", "/") & "/SF/Inbound/"
        Try
            Assert.Contains("filename=""notes.txt""" & vbLf & vbLf & "a2VwdA==", IO.File.ReadAllText(sQueued & "Messages/D.MAI").Replace(vbCrLf, vbLf))
            Assert.False(IO.File.Exists(m_Root & "/MAILROOT/jo/Drafts/D.MAI"))
        Finally
            IO.File.Delete(sQueued & "Messages/D.MAI")
            IO.File.Delete(sQueued & "D.MAI")
        End Try
    End Sub

    Private Sub PutReceivedMessage()
        IO.File.WriteAllText(m_Root & "/MAILROOT/jo/Inbox/R.MAI", "From: ann@example.com" & vbCrLf & "To: jo@example.com" & vbCrLf & "Subject: Files" & vbCrLf & _
            "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/mixed; boundary=""mix""" & vbCrLf & vbCrLf & _
            "--mix" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "Three files." & vbCrLf & _
            "--mix" & vbCrLf & "Content-Type: application/octet-stream; name=""table.bin""" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & _
            "Content-Disposition: attachment; filename=""table.bin""" & vbCrLf & vbCrLf & Convert.ToBase64String(m_Bytes, Base64FormattingOptions.InsertLineBreaks) & vbCrLf & _
            "--mix" & vbCrLf & "Content-Type: text/plain; name=""menu.txt""" & vbCrLf & "Content-Transfer-Encoding: quoted-printable" & vbCrLf & _
            "Content-Disposition: attachment; filename=""menu.txt""" & vbCrLf & vbCrLf & "Caf=E9 opens at nine,=" & vbCrLf & " closes at six" & vbCrLf & "Tea =3D 2" & vbCrLf & _
            "--mix" & vbCrLf & "Content-Type: application/octet-stream; name=""high.bin""" & vbCrLf & "Content-Transfer-Encoding: x-uuencode" & vbCrLf & _
            "Content-Disposition: attachment; filename=""high.bin""" & vbCrLf & vbCrLf & "begin 644 high.bin" & vbCrLf & "$_X```0``" & vbCrLf & "`" & vbCrLf & "end" & vbCrLf & _
            "--mix" & vbCrLf & "Content-Type: image/gif; name=""p.gif""" & vbCrLf & "Content-ID: <p1>" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & _
            "R0lGODlhAQABAIAAAP///wAAACwAAAAAAQABAAACAkQBADs=" & vbCrLf & "--mix--" & vbCrLf, Text.Encoding.ASCII)
    End Sub

    <Fact>
    Public Sub ReceivedPartsDecodeToTheirBytesAndNames()
        PutReceivedMessage()

        Assert.Equal(New String() {"application/octet-stream||table.bin|1", "text/plain||menu.txt|1", "application/octet-stream||high.bin|1", "image/gif|p1|p.gif|1"}, _
            Rows(NewMessage("\Inbox", "R.MAI")))
        Assert.Equal(m_Bytes, Download("table.bin", 1))
        Assert.Equal(Text.Encoding.GetEncoding(28591).GetBytes("Caf" & ChrW(&HE9) & " opens at nine, closes at six" & vbCrLf & "Tea = 2"), Download("menu.txt", 1))
        Assert.Equal(New Byte() {255, 128, 0, 1}, Download("high.bin", 1))
    End Sub

    <Fact>
    Public Sub InlineContentKeepsItsWholeContentType()
        PutReceivedMessage()
        Dim oWorker As New Worker
        Dim oResponse As HttpResponse = New HttpContext(oWorker).Response
        Dim oAttachment As New Message.Attachment With {.Postoffice = "example.com", .UserName = "jo", .PostofficeRootPath = m_Root, _
            .RelativeFolderPath = "\Inbox", .MessageID = "R.MAI", .ContentID = "p1"}

        Assert.True(oAttachment.GetContent(oResponse))
        oResponse.Flush()
        Assert.Equal("image/gif; name=""p.gif""", oWorker.ContentType)
        Assert.Equal("GIF89a", Text.Encoding.ASCII.GetString(oWorker.Body.ToArray(), 0, 6))
    End Sub

End Class
