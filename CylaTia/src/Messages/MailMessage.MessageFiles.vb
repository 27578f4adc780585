' Reads and rewrites the message files kept under each user's MAILROOT folder in the postoffice.
' Compose_RemoveAttachment streams a message into a sibling temp file, drops the MIME part whose
' filename or name matches, and then swaps the temp file in. CopyForwardFile writes a new message
' whose headers are cut down to Content-Type and MIME-Version, puts the instance's Body in the
' first part and follows it with the original's other parts. GetMessageDetails loads header values
' into the instance's properties. The path-based methods need Postoffice, UserName,
' RelativeFolderPath and MessageID set first, and both rewriting methods leave the boundary they
' used in the shared MIMEBoundary member.
Imports System.IO

Imports CylaTia.Administration

Namespace Messages
Partial Public Class MailMessage

#Region " GetMessageDetails "
    ''' <summary>
    ''' Never assigns its return value, so it returns 0 on every path. The part to drop is matched
    ''' case-insensitively against FileName. The match uses either an attachment disposition with
    ''' the same filename, or a name parameter with the same value.
    ''' </summary>
    Function Compose_RemoveAttachment(ByVal FileName As String) As Integer

        Dim FileLine As String
        Dim MsgBoundary As Integer
        Dim CompleteFile As String
        Dim FullPath As String
        Dim FromBoundary As Boolean
        Dim FileStream As StreamReader
        Dim DoCopy As Boolean
        Dim TempFileName As String

        Dim ContentDisposition As String
        Dim FileAttachment As String
        Dim Name As String
        Dim UFBS As Boolean

        ' Any ".." in a path piece ends the call before logging or touching files, so the built
        ' path cannot climb out of the user's MAILROOT folder.
        If InStr(1, Postoffice, "..") <> 0 Then Exit Function
        If InStr(1, UserName, "..") <> 0 Then Exit Function
        If InStr(1, RelativeFolderPath, "..") <> 0 Then Exit Function
        If InStr(1, MessageID, "..") <> 0 Then Exit Function

        Call LogAction(12, "START", Postoffice, UserName, "Compose_RemoveAttachment::" & RelativeFolderPath & "\" & MessageID, 0, 0)

        ' From here on no failure raises. The Err.Number tests before the rewrite and before the
        ' file swap are the only places errors change the flow.
        On Error Resume Next



        If Len(RelativeFolderPath) <= 0 Then

            FullPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Inbox\" & MessageID
            ' The temp file sits beside the message under the same name plus "D", so "abc.MAI" is
            ' rewritten into "abc.MAID".
            TempFileName = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Inbox\" & MessageID & "D"
        Else
            If Not System.IO.Directory.Exists(GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath) Then
                System.IO.Directory.CreateDirectory(GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath)
            End If
            FullPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & MessageID
            TempFileName = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & MessageID & "D"
        End If

        On Error Resume Next

        ' Err is not cleared before this open, so an earlier failure such as the directory
        ' creation also skips the whole rewrite.
        FileStream = New StreamReader(FullPath, System.Text.Encoding.Default)
        If Err.Number = 0 Then

            Dim FileWriter As New StreamWriter(TempFileName, False, System.Text.Encoding.Default)
            Dim FoundBoundary As Boolean = False

            ' Copies header lines up to the first blank line. That blank line is consumed here but
            ' not written; the first pass of the main loop writes it, because FileLine starts as
            ' "" there.
            Do While Not FoundBoundary And Not FileStream.Peek = -1
                FileLine = FileStream.ReadLine

                If Len(FileLine) <= 0 Then
                    FoundBoundary = True
                Else
                    FileWriter.WriteLine(FileLine)

                    ' The search is case-insensitive and every header line holding boundary=
                    ' overwrites the last. MIMEBoundary is a class member that is not cleared
                    ' here, so without a match it keeps whatever an earlier call left. Example:
                    ' boundary="abc"; x yields abc.
                    MsgBoundary = InStr(1, FileLine, "boundary=", CompareMethod.Text)
                    If MsgBoundary > 0 Then

                        ' A quoted value ends at its closing quote. An unquoted value ends at the
                        ' next ";" or at the end of the line.
                        MIMEBoundary = Mid(FileLine, MsgBoundary + Len("boundary="))
                        If Left(MIMEBoundary, 1) = """" Then
                            MIMEBoundary = Mid(MIMEBoundary, 2)
                            If InStr(1, MIMEBoundary, """") > 0 Then MIMEBoundary = Left(MIMEBoundary, InStr(1, MIMEBoundary, """") - 1)
                        Else
                            If InStr(1, MIMEBoundary, ";") > 0 Then MIMEBoundary = Left(MIMEBoundary, InStr(1, MIMEBoundary, ";") - 1)
                            MIMEBoundary = Trim(MIMEBoundary)
                        End If
                    End If
                End If
            Loop

            ' The fixed fallback makes sure the closing marker written at the end has a value even
            ' when the header declared no boundary.
            If Len(MIMEBoundary) <= 0 Then MIMEBoundary = "----=_NextPart_0012_01C1656E.6C709510"

            FileLine = ""
            FromBoundary = False
            ' Each pass first writes the line read on the pass before, unless it belongs to a
            ' dropped part. It then reads the next line and tests it for a boundary.
            Do While True

                If Not FromBoundary Then FileWriter.WriteLine(FileLine)

                FileLine = FileStream.ReadLine
                ' The test matches "--" plus the boundary anywhere in the line and ignores case,
                ' so the closing marker "--b--" also counts as a boundary line.
                UFBS = InStr(1, FileLine, "--" & MIMEBoundary, CompareMethod.Text) > 0

                ' Ordinary body lines need no action here; the write at the top of the next pass
                ' handles them.
                If Not UFBS And Not FileStream.Peek = -1 Then

                Else
                    ' At a boundary line with more input left, the part's header lines are
                    ' gathered into CompleteFile, each ending in CRLF, up to the blank line. That
                    ' blank line stays in FileLine and is written on the next pass if the part is
                    ' kept.
                    If FileStream.Peek <> -1 Then

                        FoundBoundary = False
                        CompleteFile = ""

                        Do While Not FoundBoundary And Not FileStream.Peek = -1
                            FileLine = FileStream.ReadLine
                            If Len(FileLine) <= 0 Then
                                FoundBoundary = True
                            Else
                                CompleteFile = CompleteFile & FileLine & vbCrLf
                            End If
                        Loop

                        'First check the content disposition
                        ContentDisposition = ""
                        FileAttachment = ""
                        ' Takes the disposition value up to ";" (for example "attachment"). If
                        ' there is no ";", the fallback reads the lowercased headers to the end of
                        ' the line.
                        ContentDisposition = GetSubString(CompleteFile, "Content-Disposition: ", ";")
                        If Len(ContentDisposition) = 0 Then
                            ContentDisposition = GetSubString(LCase(CompleteFile), "Content-Disposition: ", vbCrLf)
                        End If

                        ' Get the attachment name
                        FileAttachment = GetSubString(LCase(CompleteFile), "filename=""", """")
                        If Len(FileAttachment) = 0 Then
                            FileAttachment = GetSubString(LCase(CompleteFile), "filename=", vbCrLf)
                        End If

                        ' Because filename="x" contains name="x", Name picks up the file name
                        ' whenever no separate name parameter comes earlier in the headers.
                        Name = GetSubString(LCase(CompleteFile), "name=""", """")
                        If Len(Name) = 0 Then
                            Name = GetSubString(LCase(CompleteFile), "name=", vbCrLf)
                        End If

                        ' now see if this is the one I want to 
                        ' remove
                        DoCopy = False
                        ' FileAttachment and Name are already lowercased. A FileName of
                        ' "Report.PDF" therefore matches filename="report.pdf". A matching name
                        ' drops the part whatever its disposition.
                        If LCase(ContentDisposition) = "attachment" And LCase(FileAttachment) = LCase(FileName) Then
                            DoCopy = True
                        ElseIf LCase(Name) = LCase(FileName) Then
                            DoCopy = True
                        End If

                        ' A dropped part sets FromBoundary, which stops the write at the top of
                        ' the loop until the next boundary line. A kept part has its boundary and
                        ' headers written back here, and its body lines follow through that write.
                        If DoCopy Then
                            ' don't add this bit on
                            FromBoundary = True
                        Else
                            ' add the attachment
                            FileWriter.WriteLine("--" & MIMEBoundary)
                            FileWriter.Write(CompleteFile)
                            FromBoundary = False
                        End If
                    End If

                    ' The final line of the file is never written by the loop. A closing marker
                    ' there, or any last line, is replaced by the marker written after the loop.
                    If FileStream.Peek = -1 Then
                        Exit Do
                    End If
                End If
            Loop

            ' Add the ending boundary and finish
            FileWriter.WriteLine("--" & MIMEBoundary & "--")
            FileStream.Close()
            FileWriter.Close()

            ' Replace the original file with the newly written one
            If Err.Number = 0 Then
                Kill(FullPath)

                FileCopy(TempFileName, FullPath)
                If Err.Number = 0 Then Kill(TempFileName)
            End If
        End If

        ' Logged even when the message could not be opened and nothing was rewritten.
        Call LogAction(12, "COMPLETED", Postoffice, UserName, "Compose_RemoveAttachment::" & RelativeFolderPath & "\" & MessageID, 0, 0)

    End Function

    Function Compose_ClearAttachments() As Integer

        Exit Function

    End Function


    Function GetUniqueMessageID() As String
        ' Builds a fresh message file name from getGUID with the .MAI extension.
        GetUniqueMessageID = getGUID() & ".MAI"
    End Function

    Function GetQueueDirectory() As String
        GetQueueDirectory = GetConnectorRootDirectory()
    End Function

    Function GetMailRoot() As String
        ' The user's mailbox root, without RelativeFolderPath or the Inbox folder.
        GetMailRoot = GetPostofficeRootPath() & "\MAILROOT\" & UserName
    End Function

    ''' <summary>
    ''' Returns 0 on success because the result is left unassigned. Any exception returns 1 and is
    ''' logged; with overwrite set to False, an existing destination is one such failure.
    ''' </summary>
    Function CopyFile(ByRef SourceFile As String, ByRef DestinationFile As String) As Integer


        On Error GoTo ErrorHandler

        System.IO.File.Copy(SourceFile, DestinationFile, False)
        Exit Function

ErrorHandler:
        CopyFile = 1
        Call LogAction(11, "MESSAGE-COPY_FILE_ERROR", Postoffice, UserName, "Source: " & SourceFile & " Destination: " & DestinationFile, 0, 0)
    End Function


#End Region

#Region " GetMessageDetails "

    ''' <summary>
    ''' Writes DestinationFile as a multipart message whose first part is the instance's Body. Only
    ''' Content-Type and MIME-Version headers survive from the source. Returns 1 on any exception.
    ''' Returns 0 on success and also when the header scan hits its limit, because that exit leaves
    ''' the result unassigned.
    ''' </summary>
    Function CopyForwardFile(ByRef SourceFile As String, ByRef DestinationFile As String) As Integer

        Call LogAction(12, "START", "SYSTEM", "NONE", "CopyForwardFile::" & SourceFile, 0, 0)

        ' Caps the header loop at 200 passes. Each pass consumes at least one line, so a header
        ' block with no blank line cannot run the scan forever.
        Const MAX_ITERATIONS As Integer = 200

        Dim FoundMIMEHeader As Boolean
        Dim FoundStartHeader As Boolean
        Dim FCount As Long
        Dim TempString As String
        Dim FileCharset As String, UserMailbox As Mailbox
        Dim FoundContentBoundary As Boolean
        Dim EndOfHTMLCode As Boolean
        Dim NewBoundry As String
        Dim NewContentType As String
        Dim IsHTML As Boolean

        On Error GoTo ErrorHandler

        ' Both streams use Encoding.Default, so text is read and written back in the same code
        ' page.
        Dim FileStream As New StreamReader(SourceFile, System.Text.Encoding.Default)
        Dim FileWriter As New StreamWriter(DestinationFile, False, System.Text.Encoding.Default)

        Dim LineRead As String
        LineRead = FileStream.ReadLine
        FCount = 1
        FoundContentBoundary = False
        FoundStartHeader = False
        FoundMIMEHeader = False
        EndOfHTMLCode = False
        IsHTML = False
        Dim IsMulti As Boolean = False
        ' MIMEBoundary is not cleared on entry, so the Len tests below also see a value left by an
        ' earlier call. NewBoundry is used only when no boundary is known.
        NewBoundry = GetNewMIMEBoundary()

        ' Each case must leave LineRead on the next unprocessed line. GetHeaderToken returns the
        ' text up to and including the colon, so "Content-Type: x" is compared as "CONTENT-TYPE:".
        Do While Not EndOfHeader(LineRead) And Not FileStream.Peek = -1
            Select Case UCase(GetHeaderToken(LineRead))

                Case "CONTENT-TYPE:"
                    FoundStartHeader = True
                    Dim StartTag As String = LineRead

                    LineRead = FileStream.ReadLine
                    ' Folds continuation lines, which start with a tab or space, into StartTag
                    ' joined by CRLF. This lets a boundary parameter on a following line be found.
                    Do While (Left(LineRead, 1) = vbTab Or Left(LineRead, 1) = " ") And Not EndOfHeader(LineRead) And Not FileStream.Peek = -1
                        StartTag = StartTag & vbCrLf & LineRead
                        LineRead = FileStream.ReadLine
                    Loop

                    ' NewContentType holds the first line after the folded header, not a type. It
                    ' is put back into LineRead at the end of this case so the outer loop handles
                    ' that line next.
                    NewContentType = LineRead
                    LineRead = StartTag
                    ' Extracts the media type. "Content-Type: text/html; charset=x" gives
                    ' "text/html"; without a ";" the value runs to the end of the line.
                    TempString = GetSubString(LineRead & vbCrLf, "Content-Type: ", ";")
                    If Len(TempString) = 0 Then
                        TempString = GetSubString(LineRead & vbCrLf, "Content-Type: ", vbCrLf)
                    End If

                    ' does the content type have a mime boundary in it
                    If InStr(1, LineRead, "boundary=", CompareMethod.Text) And (Not FoundContentBoundary) Then

                        MIMEBoundary = GetSubString(LineRead, "boundary=""", """")
                        If Len(MIMEBoundary) = 0 Then
                            MIMEBoundary = GetSubString(LineRead & vbCrLf, "boundary=", vbCrLf)
                            If InStr(MIMEBoundary, ";") > 0 Then MIMEBoundary = Left(MIMEBoundary, InStr(MIMEBoundary, ";") - 1)
                            If Len(MIMEBoundary) > 0 Then FoundContentBoundary = True
                        Else
                            FoundContentBoundary = True
                        End If
                    End If

                    'Check if we should put the attachements in
                    'If the original message content type is html
                    'I assume that the enduser wants to write the message in plain text
                    If Len(ContentType) = 0 And UCase(Trim(TempString)) = "TEXT/HTML" Then
                        FileWriter.WriteLine("Content-Type: multipart/mixed;")
                        IsHTML = True
                    ElseIf UCase(TempString) = "MULTIPART/ALTERNATIVE" Then
                        If Len(MIMEBoundary) > 0 Then
                            FileWriter.WriteLine("Content-Type: multipart/mixed; boundary=""" & MIMEBoundary & """")
                        Else
                            FileWriter.WriteLine("Content-Type: multipart/mixed;")
                        End If
                        IsMulti = True
                    Else
                        If Len(MIMEBoundary) = 0 Then
                            FileWriter.WriteLine("Content-Type: multipart/mixed;")
                        Else
                            FileWriter.WriteLine(LineRead)
                        End If
                    End If

                    ' Example: a text/plain original with no boundary comes out as "Content-Type:
                    ' multipart/mixed;" followed by a tab-indented boundary="..." line holding the
                    ' new boundary.
                    If Len(MIMEBoundary) = 0 Then
                        ' there is no mime boundary.  Need to add a suitable boundary in
                        MIMEBoundary = NewBoundry

                        ' append the mimeboundary to the content type so that the mail client understands what it is
                        FileWriter.WriteLine(vbTab & "boundary=""" & NewBoundry & """")

                    End If

                    LineRead = NewContentType

                Case "MIME-VERSION:"
                    ' MIME-Version and its continuation lines are copied unchanged. LineRead is
                    ' left on the first line after them.
                    FoundMIMEHeader = True
                    FileWriter.WriteLine(LineRead)

                    ' Check if there are subcomponents
                    LineRead = FileStream.ReadLine
                    Do While (Left(LineRead, 1) = vbTab Or Left(LineRead, 1) = " ") And Not EndOfHeader(LineRead) And Not FileStream.Peek = -1

                        FileWriter.WriteLine(LineRead)
                        LineRead = FileStream.ReadLine
                    Loop


                ' Every other header, such as From, To or Subject, is dropped from the output.
                Case Else
                    ' This is an unknown header.  Try and skip it
                    LineRead = FileStream.ReadLine
            End Select

            FCount = FCount + 1
            If FCount > MAX_ITERATIONS Then
                FileStream.Close()
                FileWriter.Close()
                Exit Function
            End If
        Loop

        ' did we get a content type?
        If Not FoundStartHeader Then
            ' With no Content-Type header at all, a mixed type with the new boundary is added.
            ' FoundContentBoundary stays False, so the single-part branch below is used.
            MIMEBoundary = NewBoundry
            FileWriter.WriteLine("Content-Type: multipart/mixed; boundary=""" & MIMEBoundary & """")
        End If

        If Not FoundMIMEHeader Then FileWriter.WriteLine("MIME-Version: 1.0")

        ' add the last read line to the file
        FileWriter.WriteLine(LineRead)

        ' This is the HTML version of the code.  It does not have an existing 
        ' mime boundary.  We need to have some sort of multipart code
        If Not FoundContentBoundary Then
            ' With no usable boundary in the source, the output holds just one part with Body and
            ' the closing marker. No line of the original body is copied.
            FileWriter.WriteLine("--" & MIMEBoundary)

            ' Writing the encoding header with a trailing CRLF gives the blank line that ends the
            ' part's headers. With IsHTML set, Body goes out untouched under text/plain; otherwise
            ' its tags are stripped.
            If HTMLFormattingEnabled Then
                FileWriter.WriteLine("Content-Type: text/html")
                FileWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                FileWriter.WriteLine(QuotedPrintableSplitBody(Body, WrapLine))
            Else
                FileWriter.WriteLine("Content-Type: text/plain")
                FileWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                If IsHTML Then
                    FileWriter.WriteLine(QuotedPrintableSplitBody(Body, WrapLine))
                Else
                    FileWriter.WriteLine(QuotedPrintableSplitBody(StripTags(Body, True), WrapLine))
                End If
            End If
            FileWriter.WriteLine("--" & MIMEBoundary & "--")
        Else
            ' just read the next line.  the mimeboundary is contained in the 
            ' content type line

            ' Keep iterating until we reach the mime boundary. This is in case
            ' there is an unexpected mimeheader, extra content-type headers, 
            ' or any other bullshit

            Do While InStr(1, LineRead, "--" & MIMEBoundary, CompareMethod.Text) <= 0 And Not FileStream.Peek = -1
                LineRead = FileStream.ReadLine
                FileWriter.WriteLine(LineRead)
            Loop

            ' Collect the headers of the first part
            Dim AttachmentHeader As String
            Dim EndOfPartHeader As Boolean
            AttachmentHeader = ""
            EndOfPartHeader = False

            ' Gathers the first part's header lines, each with CRLF, but does not write them. A
            ' line that is only CRLF after the append was blank and ends the headers.
            Do Until EndOfPartHeader Or FileStream.Peek = -1
                LineRead = FileStream.ReadLine
                LineRead = LineRead & vbCrLf
                If InStr(1, LineRead, vbCrLf) <> 1 Then
                    AttachmentHeader = AttachmentHeader & LineRead
                Else
                    EndOfPartHeader = True
                End If
            Loop

            ' Get the charset of the document
            ' I'm going to use a hack and user the mailbox routine to get the charset
            UserMailbox = New Mailbox

            UserMailbox.Postoffice = Postoffice
            UserMailbox.Mailbox = UserName


            FileCharset = UserMailbox.GetCharset
            UserMailbox = Nothing


            Dim LineCount As Long

            ' The first part's headers are lowercased, so this finds a nested multipart boundary
            ' in lowercase. The whole nested part is skipped up to its closing marker and replaced
            ' by a new text part with a freshly written Content-type header.
            TempString = GetSubString(LCase(AttachmentHeader), "boundary=""", """")
            If Len(TempString) > 0 Then
                ' skip past the lines until I reach the boundary
                Do Until InStr(1, LineRead, "--" & TempString & "--", CompareMethod.Text) > 0 Or FileStream.Peek = -1
                    LineRead = FileStream.ReadLine
                Loop

                ' write the html start of the html file
                If Len(FileCharset) = 0 Then
                    ' write the html start of the html file
                    If Len(ContentType) > 0 Then
                        FileWriter.WriteLine("Content-type: " & ContentType & ";")
                    Else
                        If HTMLFormattingEnabled Then
                            FileWriter.WriteLine("Content-type: text/html;")
                        Else
                            FileWriter.WriteLine("Content-type: text/plain;")
                        End If
                    End If
                Else
                    If Len(ContentType) > 0 Then
                        FileWriter.WriteLine("Content-type: " & ContentType & "; charset=""" & FileCharset & """")
                    Else
                        If HTMLFormattingEnabled Then
                            FileWriter.WriteLine("Content-type: text/html; charset=""" & FileCharset & """")
                        Else
                            FileWriter.WriteLine("Content-type: text/plain; charset=""" & FileCharset & """")
                        End If
                    End If
                End If
            Else
                ' may be html
                If HTMLFormattingEnabled Then

                    ' In the HTML branch a missing mailbox charset is labelled UTF-8, matching the
                    ' default encoding used for Body.
                    If Len(FileCharset) = 0 Then
                        FileWriter.WriteLine("Content-type: text/html; charset=""UTF-8""")
                    Else
                        FileWriter.WriteLine("Content-type: text/html; charset=""" & FileCharset & """")
                    End If
                Else
                    ' Need to parse the text/html and replace with text/plain until I reach the boundary

                    LineCount = InStr(1, AttachmentHeader, "Content-Disposition: attachment", CompareMethod.Text)

                    If LineCount > 0 Then
                        FileWriter.WriteLine("Content-Type: text/plain")
                        FileWriter.WriteLine("")
                        FileWriter.WriteLine("")
                        FileWriter.WriteLine("--" & MIMEBoundary)
                        ' AttachmentHeader already ends in CRLF, so WriteLine adds the blank line
                        ' that ends the part headers before the attachment's body lines.
                        FileWriter.WriteLine(AttachmentHeader)

                        ' I'm assuming there are no headers in the message if it contains a 
                        ' content-disposition line. 
                        While FileStream.Peek <> -1

                            LineRead = FileStream.ReadLine

                            FileWriter.WriteLine(LineRead)

                        End While

                        FileWriter.Close()
                        FileStream.Close()

                        FileStream = Nothing
                        FileWriter = Nothing
                        CopyForwardFile = 0

                        Exit Function
                    End If

                    ' copied in from the mailbox version.
                    LineCount = InStr(1, AttachmentHeader, "text/html", CompareMethod.Text)
                    If LineCount > 0 Then
                        AttachmentHeader = Replace(AttachmentHeader, "text/html", "text/plain", 1, 1, CompareMethod.Text)
                    End If

                    LineCount = InStr(1, AttachmentHeader, "Content-Transfer-Encoding: quoted-printable", CompareMethod.Text)
                    If LineCount > 0 Then
                        AttachmentHeader = Replace(AttachmentHeader, "Content-Transfer-Encoding: quoted-printable", "", 1, 1, CompareMethod.Text)
                    End If

                    LineCount = InStr(1, AttachmentHeader, "Content-Transfer-Encoding: base64", CompareMethod.Text)

                    If LineCount > 0 Then
                        LineCount = InStr(1, AttachmentHeader, "text/plain", CompareMethod.Text)
                        If LineCount > 0 Then
                            AttachmentHeader = Replace(AttachmentHeader, "Content-Transfer-Encoding: base64", "", 1, 1, CompareMethod.Text)
                        End If
                    End If


                    FileWriter.WriteLine(AttachmentHeader)

                End If
            End If

            ' The trailing CRLF plus WriteLine ends the new part's headers before the encoded
            ' body.
            FileWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)

            Dim BodyAsByteArray() As Byte
            Dim QuotedPrintableBody As String


            ' Body is converted to bytes in the mailbox charset, or UTF-8 when none is set, before
            ' quoted-printable encoding. An unknown charset name makes GetEncoding throw, which
            ' lands in the error handler and returns 1.
            If Len(FileCharset) = 0 Then
                BodyAsByteArray = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(Body)
            Else
                BodyAsByteArray = System.Text.Encoding.GetEncoding(FileCharset).GetBytes(Body)
            End If

            QuotedPrintableBody = QuotedPrintableEncode(BodyAsByteArray)

            ' This time we're doing it quoted-printable
            FileWriter.WriteLine(QuotedPrintableSplitBody(QuotedPrintableBody, WrapLine))

            ' I'm at the first line of the original message just after the content type.
            ' read until I reach the boundary
            Do Until InStr(1, LineRead, "--" & MIMEBoundary, CompareMethod.Text) > 0 Or FileStream.Peek = -1
                LineRead = FileStream.ReadLine
            Loop

            ' had it been a multipart/alternative message
            If IsMulti Then
                ' add the last mimeboundary to finish off original mail file
                FileWriter.WriteLine(vbCrLf & LineRead & "--")

                ' read until I reach the html/text correct boundary
                Do Until InStr(1, LineRead, "--" & MIMEBoundary & "--", CompareMethod.Text) > 0 Or FileStream.Peek = -1
                    LineRead = FileStream.ReadLine
                Loop

            Else
                ' just carry on writing this line
                FileWriter.WriteLine(vbCrLf & LineRead)

            End If

            Do While Not FileStream.Peek = -1
                LineRead = FileStream.ReadLine
                FileWriter.WriteLine(LineRead)
            Loop
        End If


        FileWriter.Close()
        FileStream.Close()

        FileStream = Nothing
        FileWriter = Nothing

        CopyForwardFile = 0

        ' Only this path, the normal completion, logs COMPLETED. The early returns log nothing.
        Call LogAction(12, "COMPLETED", "SYSTEM", "NONE", "CopyForwardFile::" & SourceFile, 0, 0)

        Exit Function
' Sets 1, logs, and closes whichever streams were opened. Resume Next keeps a failing Close from
' raising again inside the handler.
ErrorHandler:
        CopyForwardFile = 1
        Call LogAction(11, "MESSAGE-COPY_FORWARD_FILE_ERROR", Postoffice, UserName, "Source: " & SourceFile & " Destination: " & DestinationFile, 0, 0)
        On Error Resume Next
        If Not FileStream Is Nothing Then FileStream.Close()
        If Not FileWriter Is Nothing Then FileWriter.Close()
    End Function

    ''' <summary>
    ''' Fills the header properties from the message file and Size from its length. Header names
    ''' must start at column 1 and match case exactly, so "Cc: " is not read as CC. A later repeat
    ''' of a header overwrites an earlier one, and folded continuation lines are ignored.
    ''' </summary>
    Sub GetMessageDetails()

        ' // Get the main properties out of a message file

        Dim FileLine As String
        Dim FoundHeader As Boolean
        Dim LineCount As Integer

        ' // Ensure security and that the user hasn't been 
        ' // up to anything naughty
        If InStr(1, Postoffice, "..") <> 0 Then Exit Sub
        If InStr(1, UserName, "..") <> 0 Then Exit Sub
        If InStr(1, RelativeFolderPath, "..") <> 0 Then Exit Sub
        If InStr(1, MessageID, "..") <> 0 Then Exit Sub

        Call LogAction(7, "MESSAGE-GETDETAILS", Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)

        On Error Resume Next

        Dim fullpath As String

        If Len(RelativeFolderPath) <= 0 Then
            fullpath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Inbox\" & MessageID
        Else
            fullpath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & MessageID
        End If

        Dim FileInfo As New System.IO.FileInfo(fullpath)
        Size = FileInfo.Length

        Dim FileStream As New StreamReader(fullpath, System.Text.Encoding.Default)
        ' The fields are reset so values from a previously read message do not remain. Received is
        ' cleared but never set by this loop.
        FlagStatus = ""
        Importance = ""
        ToRecipients = ""
        CCRecipients = ""
        BCCRecipients = ""
        FromRecipients = ""
        Attachment = False
        Subject = ""
        MessageDate = ""
        Received = ""
        FoundHeader = False
        LineCount = 0
        Do While Not FoundHeader And Not FileStream.Peek = -1


            FileLine = FileStream.ReadLine

            ' // set a limit on the number of lines processed
            LineCount = LineCount + 1
            ' After 200 lines the method stops and keeps whatever fields were read so far, without
            ' logging completion.
            If LineCount > 200 Then
                FileStream.Close()
                Exit Sub
            End If

            If InStr(1, FileLine, "Importance: ") = 1 Then
                Importance = GetListItem(FileLine, ": ", 2)
            End If

            If InStr(1, FileLine, "To: ") = 1 Then
                ToRecipients = GetListItem(FileLine, ": ", 2)
            End If

            If InStr(1, FileLine, "CC: ") = 1 Then
                CCRecipients = GetListItem(FileLine, ": ", 2)
            End If


            If InStr(1, FileLine, "From: ") = 1 Then
                FromRecipients = GetListItem(FileLine, ": ", 2)
            End If


            If InStr(1, FileLine, "Content-Type: ") = 1 Then
                ' // Set the attachment flag to true if it's a MIME type of 
                ' // content instead of text                
                Attachment = Not (LCase(Trim(Split(GetListItem(FileLine, ": ", 2), ";")(0))) = "text/plain")
            End If

            If InStr(1, FileLine, "X-Read: ") = 1 Then
                FlagStatus = GetListItem(FileLine, ": ", 2)
            End If

            If InStr(1, FileLine, "Subject: ") = 1 Then
                ' Subject keeps everything after its prefix, so "Subject: Re: hi" gives "Re: hi".
                Subject = Mid(FileLine, Len("Subject: ") + 1)
            End If

            If InStr(1, FileLine, "Date: ") = 1 Then
                MessageDate = GetListItem(FileLine, ": ", 2)
            End If

            ' // Nearly all mail clients use the blank line to 
            ' // seperate the header from the message
            If Len(FileLine) <= 0 Then
                ' The first empty line ends the header scan; body lines are never examined.
                FoundHeader = True
            End If
        Loop


        FileStream.Close()
        FileStream = Nothing
        FileInfo = Nothing
        Call LogAction(12, "COMPLETED-MESSAGE-GETDETAILS", Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)

    End Sub

    ''' <summary>
    ''' Returns the text up to and including the first colon, so "Content-Type: text/html" gives
    ''' "Content-Type:". A line with no colon, or one that starts with a colon, leaves Token as
    ''' Nothing.
    ''' </summary>
    Function GetHeaderToken(ByVal HeaderLine As String) As String

        ' // The header tokens are always the first part of the line 
        ' // seperated to the configuration information by a ":"
        ' // Therefore I can break off the first component 
        ' // every time
        Dim StartPos As Integer
        Dim Token As String

        StartPos = InStr(1, HeaderLine, ":")
        If StartPos > 1 Then
            Token = Mid(HeaderLine, 1, StartPos)
        End If
        GetHeaderToken = Token

    End Function

    Function EndOfHeader(ByRef FileLine As String) As Boolean

        ' Len of Nothing is 0, so the Nothing that ReadLine returns at end of input also counts as
        ' the end of the header.
        EndOfHeader = Len(FileLine) <= 0

    End Function


    ''' <summary>
    ''' In ComposeMode the text is returned unchanged. Otherwise angle brackets are escaped and CRLF
    ''' becomes &lt;BR&gt;, so "a&lt;b&gt;" followed by CRLF and "c" becomes
    ''' "a&amp;lt;b&amp;gt;&lt;BR&gt;c".
    ''' </summary>
    Private Function HTMLFormatBody(ByVal BodyText As String) As String

        ' If the message is being composed.  Do no modification
        ' to the message

        If ComposeMode Then
            HTMLFormatBody = BodyText
        Else

            'format the old message to include it and to be in html
            BodyText = Replace(BodyText, "<", "&lt;")
            BodyText = Replace(BodyText, ">", "&gt;")
            HTMLFormatBody = Replace(BodyText, vbCrLf, "<BR>")
        End If

    End Function

    ''' <summary>
    ''' Same escaping as HTMLFormatBody, but applied whatever ComposeMode holds.
    ''' </summary>
    Private Function HTMLFormatBodyForEdit(ByVal BodyText As String) As String
        BodyText = Replace(BodyText, "<", "&lt;")
        BodyText = Replace(BodyText, ">", "&gt;")
        HTMLFormatBodyForEdit = Replace(BodyText, vbCrLf, "<BR>")
    End Function

#End Region

End Class
End Namespace
