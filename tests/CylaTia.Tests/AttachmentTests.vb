Imports System.Data
Imports System.Web
Imports System.Web.Hosting
Imports Xunit
Imports CylaTia.Messages

''' <summary>
''' What lies behind the attachment licence check: the upload's save name, adding and removing
''' attachments of a draft, and decoding the attachments of a received message.
''' </summary>
Public Class AttachmentTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own mail root under the temp folder, with a fresh name each time, and
    ''' Dispose deletes the whole tree.
    ''' </summary>
    Private ReadOnly m_Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "mailroot-" & Guid.NewGuid().ToString("N"))

    ''' <summary>A request whose response bytes are kept, as the web server would send them.</summary>
    Private Class ResponseBytes
        Inherits SimpleWorkerRequest
        Public ReadOnly Data As New IO.MemoryStream

        Public Sub New()
            MyBase.New("/", IO.Path.GetTempPath(), "GetAttachment.aspx", "", New IO.StringWriter)
        End Sub

        ''' <summary>
        ''' The bytes the response sends go into Data instead of the text writer passed to the base
        ''' constructor.
        ''' </summary>
        Public Overrides Sub SendResponseFromMemory(ByVal Buffer() As Byte, ByVal Length As Integer)
            Data.Write(Buffer, 0, Length)
        End Sub
    End Class

    Public Sub New()
        ' These folders match the paths that Message writes into: MAILROOT, then the user, then
        ' the folder.
        IO.Directory.CreateDirectory(m_Root & "/MAILROOT/jo/Inbox")
        IO.Directory.CreateDirectory(m_Root & "/MAILROOT/jo/Drafts")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(m_Root, True)
    End Sub

    Private Function Message(ByVal Folder As String, ByVal ID As String, ByVal Text As String) As MailMessage
        ' The tests write their messages with LF line ends, and these are turned into CRLF in the
        ' stored file.
        IO.File.WriteAllText(m_Root & "/MAILROOT/jo/" & Folder & "/" & ID, Text.Replace(vbLf, vbCrLf))
        Message = New MailMessage
        Message.Postoffice = "example.com"
        Message.UserName = "jo"
        Message.PostofficeRootPath = m_Root
        ' The folder is given with a leading backslash, and the Attachment in Download uses the
        ' same form.
        Message.RelativeFolderPath = "\" & Folder
        Message.MessageID = ID
    End Function

    Private Function Names(ByVal oMessage As MailMessage) As String()
        ' Reads the file name column of each row of the first table, in row order, so the asserts
        ' also check the order of the attachments.
        Return oMessage.GetAttachments().Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ContentDepositionFileName"))).ToArray()
    End Function

    ''' <summary>Runs GetAttachment (or GetContent when ContentID is given) and returns the bytes sent and the content type.</summary>
    Private Function Download(ByVal ID As String, ByVal FileName As String, Optional ByVal ContentID As String = "") As Tuple(Of Byte(), String)
        Dim oRequest As New ResponseBytes
        Dim oContext As New HttpContext(oRequest)
        Dim oAttachment As New Message.Attachment
        oAttachment.Postoffice = "example.com"
        oAttachment.UserName = "jo"
        oAttachment.PostofficeRootPath = m_Root
        oAttachment.RelativeFolderPath = "\Inbox"
        oAttachment.MessageID = ID
        oAttachment.SequenceID = "1"
        ' An empty ContentID selects a download by file name; otherwise the part is looked up by
        ' its Content-ID.
        If ContentID = "" Then
            oAttachment.AttachmentFileName = FileName
            oAttachment.GetAttachment(oContext.Response)
        Else
            oAttachment.ContentID = ContentID
            oAttachment.GetContent(oContext.Response)
        End If
        ' Flushing pushes the buffered response through SendResponseFromMemory, and only after
        ' that does Data hold the bytes.
        oContext.Response.Flush()
        Return Tuple.Create(oRequest.Data.ToArray(), oContext.Response.ContentType)
    End Function

    <Fact>
    Public Sub TwoFilesAttachedToADraftAndOneRemovedLeaveTheOther()
        ' The draft starts as a multipart message with a text part only, and the two uploads are
        ' added as further parts.
        Dim oDraft As MailMessage = Message("Drafts", "D.MAI", "To: ann@example.com" & vbLf & "Subject: Files" & vbLf & "MIME-Version: 1.0" & vbLf & _
            "Content-Type: multipart/mixed;" & vbLf & vbTab & "boundary=""--=_b""" & vbLf & vbLf & "This is a multi-part message in MIME format." & vbLf & vbLf & _
            "----=_b" & vbLf & "Content-type: text/plain; charset=""utf-8""" & vbLf & vbLf & "Body text" & vbLf & vbLf & "----=_b--" & vbLf)
        For Each sName As String In New String() {"one.bin", "two.txt"}
            ' As ListAttachments saves an upload: the save name in the Drafts folder, then the attachment.
            Dim oUpload As New CylaTia.FileUpload
            Dim sFile As String = ""
            oUpload.Path = oDraft.GetMailRoot() & "\Drafts"
            oUpload.FileName = "myupload.ams"
            ' Both uploads resolve the same save name, which works because each saved file is gone
            ' once it has been attached.
            Assert.True(oUpload.ResolveFileName(sFile))
            IO.File.WriteAllBytes(sFile, If(sName = "one.bin", New Byte() {0, 1, 2, 255}, Text.Encoding.ASCII.GetBytes("two")))
            ' The name given in the last two arguments is the one the attachment is listed under.
            Assert.Equal(1, oDraft.Compose_AddAttachment("application/octet-stream", oUpload.Path, "myupload.ams", sName, sName))
            Assert.False(IO.File.Exists(sFile))
        Next
        Assert.Equal(New String() {"one.bin", "two.txt"}, Names(oDraft))

        oDraft.Compose_RemoveAttachment("one.bin")

        ' Carriage returns are removed so that the pattern can use \n for each line end.
        Dim sText As String = IO.File.ReadAllText(m_Root & "/MAILROOT/jo/Drafts/D.MAI").Replace(vbCr, "")
        Assert.Equal(New String() {"two.txt"}, Names(oDraft))
        ' The pattern shows the headers, the preamble and the text part unchanged, followed by one
        ' part for two.txt only, with its base64 body.
        Assert.Matches("^To: ann@example.com\n(?:.+\n)+\nThis is a multi-part message in MIME format.\n\n----=_b\nContent-type: text/plain; charset=""utf-8""\n\nBody text\n\n" & _
            "----=_b\nContent-Type: application/octet-stream; name=""two.txt""\n(?:.+\n)+\ndHdv\n\n----=_b--\n$", sText)
    End Sub

    <Fact>
    Public Sub ReceivedAttachmentsDecodeToTheirBytesAndNames()
        ' The parts cover base64 with an encoded-word name, quoted-printable, x-uuencode, and an
        ' inline image that has a Content-ID and no Content-Disposition.
        Dim oReceived As MailMessage = Message("Inbox", "M.MAI", "From: ann@example.com" & vbLf & "Subject: Parts" & vbLf & "MIME-Version: 1.0" & vbLf & "Content-Type: multipart/mixed; boundary=""b""" & vbLf & vbLf & _
            "--b" & vbLf & "Content-Type: text/plain" & vbLf & vbLf & "See attached." & vbLf & _
            "--b" & vbLf & "Content-Type: application/octet-stream; name=""=?utf-8?B?w6l0w6kuYmlu?=""" & vbLf & "Content-Disposition: attachment; filename=""=?utf-8?B?w6l0w6kuYmlu?=""" & vbLf & _
            "Content-Transfer-Encoding: base64" & vbLf & vbLf & "AAEC/w==" & vbLf & _
            "--b" & vbLf & "Content-Type: text/plain; name=""notes.txt""" & vbLf & "Content-Disposition: attachment; filename=""notes.txt""" & vbLf & _
            "Content-Transfer-Encoding: quoted-printable" & vbLf & vbLf & "caf=C3=A9 =3D=" & vbLf & " ok" & vbLf & "two lines" & vbLf & _
            "--b" & vbLf & "Content-Type: application/octet-stream; name=""high.bin""" & vbLf & "Content-Disposition: attachment; filename=""high.bin""" & vbLf & _
            "Content-Transfer-Encoding: x-uuencode" & vbLf & vbLf & "begin 644 high.bin" & vbLf & "$_X```0``" & vbLf & "`" & vbLf & "end" & vbLf & _
            "--b" & vbLf & "Content-Type: image/gif; name=""p.gif""" & vbLf & "Content-ID: <p1>" & vbLf & "Content-Transfer-Encoding: base64" & vbLf & vbLf & "R0lGODlh" & vbLf & _
            "--b--" & vbLf)
        ' A non-MIME message with a uuencoded begin/end block, which can still be downloaded by
        ' the name on its begin line.
        Message("Inbox", "U.MAI", "From: ann@example.com" & vbLf & "Subject: Old style" & vbLf & vbLf & "begin 644 cat.txt" & vbLf & "#0V%T" & vbLf & "`" & vbLf & "end" & vbLf)

        ' The encoded-word name is listed decoded, and p.gif is listed by the name in its
        ' Content-Type.
        Assert.Equal(New String() {"été.bin", "notes.txt", "high.bin", "p.gif"}, Names(oReceived))
        ' The download asks for the name in the raw encoded form in which it stands in the
        ' headers.
        Assert.Equal(New Byte() {0, 1, 2, 255}, Download("M.MAI", "=?utf-8?B?w6l0w6kuYmlu?=").Item1)
        ' The "=" at the end of the line is a soft break that joins " ok" onto it, so the only
        ' line break left is the CRLF before "two lines".
        Assert.Equal("café = ok" & vbCrLf & "two lines", Text.Encoding.UTF8.GetString(Download("M.MAI", "notes.txt").Item1))
        Assert.Equal(New Byte() {255, 128, 0, 1}, Download("M.MAI", "high.bin").Item1)
        Assert.Equal("Cat", Text.Encoding.ASCII.GetString(Download("U.MAI", "cat.txt").Item1))
        ' The Content-ID is passed without its angle brackets.
        Dim oInline As Tuple(Of Byte(), String) = Download("M.MAI", "", "p1")
        Assert.Equal("GIF89a", Text.Encoding.ASCII.GetString(oInline.Item1))
        ' The content type sent is the part's full Content-Type value, name parameter included.
        Assert.Equal("image/gif; name=""p.gif""", oInline.Item2)
    End Sub

End Class
