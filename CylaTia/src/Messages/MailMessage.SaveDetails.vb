Imports System
Imports System.Web.Mail
Imports System.Web.UI
Imports System.IO
Imports CylaTia.Indexes
Imports System.Text
Imports System.Security.Cryptography

Namespace Messages
Partial Public Class MailMessage

#Region " Internal Variables "

#End Region

#Region " Save Option "

    'Save the Specified Message to the Specified Folder
    Public Function Compose_SaveMessageDetails(Optional ByVal bQuotedPrintableEncode As Boolean = True) As Integer

        ' These four values are joined into the file path below, so a ".." could point the path
        ' outside the mailbox folder; in that case the function exits before logging or touching
        ' the disk, with its Integer result left at 0.
        If InStr(1, Me.Postoffice, "..") <> 0 Then Exit Function
        If InStr(1, Me.UserName, "..") <> 0 Then Exit Function
        If InStr(1, Me.RelativeFolderPath, "..") <> 0 Then Exit Function
        If InStr(1, Me.MessageID, "..") <> 0 Then Exit Function

        Dim oReader As StreamReader
        Dim oWriter As StreamWriter

        Dim sContentType, sBoundary, sMessageBoundary, sLine, sHeader As String
        Dim tempString As String

        Dim bReadEOFHeader, bHeaderAdded As Boolean
        Dim bReadToBCC, bReadToCC As Boolean
        Dim bToAdded, bHasDate, bHasSubject, bFromAdded As Boolean

        Dim FileName, FileNameD As String

        Dim bReadToMBOX As Boolean
        Dim bUseMBoundary, bHasMContentType As Boolean
        Dim sNMBA, sNMBoundary, sNMAlternativeBoundary As String

        bToAdded = False
        bFromAdded = False
        bReadToCC = False
        bReadToBCC = False
        bHasSubject = False
        bHasDate = False

        bHasMContentType = False

        ' From here, errors do not stop the method. The open-file test below depends on this,
        ' because a failed StreamReader constructor only sets Err.
        On Error Resume Next

        ' An empty folder defaults to "\Drafts". The ".." checks above ran before this, on the
        ' value the caller supplied.
        If Len(Me.RelativeFolderPath) <= 0 Then Me.RelativeFolderPath = "\Drafts"
        LogAction(12, "START", Me.Postoffice, Me.UserName, "Compose_SaveMessageDetails::" & Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)

        ' The path is built as user & folder, so the folder needs a leading backslash; e.g. "Sent"
        ' becomes "\Sent", giving ...\MAILROOT\bob\Sent\<MessageID> for user bob.
        If Left(Me.RelativeFolderPath, 1) <> "\" Then
            Me.RelativeFolderPath = "\" & Me.RelativeFolderPath
        End If

        Dim oHeader As New Mailbox

        oHeader.Postoffice = Me.Postoffice
        oHeader.Mailbox = Me.UserName
        ' This charset is used for the body bytes before encoding, for the encoded Subject and for
        ' every charset="..." parameter written below.
        Dim sCharset As String = oHeader.GetCharset

        ' FileNameD is the temporary output for the rewrite branch; it takes FileName's place only
        ' after the whole copy has been written.
        FileName = GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & Me.RelativeFolderPath & "\" & Me.MessageID
        FileNameD = GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & Me.RelativeFolderPath & "\" & Me.MessageID & "D"

        Dim MessageBody As Byte()

        If Not System.IO.Directory.Exists(GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & Me.RelativeFolderPath) Then
            System.IO.Directory.CreateDirectory(GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & Me.RelativeFolderPath)
        End If
        MakeFolderDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPath)

        ' Body is overwritten with its quoted-printable form, so every later write of Me.Body,
        ' including the StripTags and HTMLFormatBodyBR variants, works on encoded text, and the
        ' member stays changed after the call.
        If bQuotedPrintableEncode Then
            MessageBody = System.Text.Encoding.GetEncoding(sCharset).GetBytes(Me.Body)
            Me.Body = QuotedPrintableEncode(MessageBody)
        End If

        ' Err is cleared so that a nonzero Err.Number afterwards can only come from this open; any
        ' failure to open, not just a missing file, selects the new-message branch.
        Err.Clear()
        oReader = New StreamReader(FileName, Encoding.Default)

        If Err.Number <> 0 Then
            ' Only this branch switches to GoTo LogError; the rewrite branch below keeps running
            ' under Resume Next.
            On Error GoTo LogError

            sMessageBoundary = GetNewMIMEBoundary()

            ' There is no existing file to keep here, so the message is written straight to
            ' FileName, and False overwrites anything present.
            oWriter = New StreamWriter(FileName, False, System.Text.Encoding.Default)

            'Write Standard Header Lines
            oWriter.WriteLine("To: " & StripHeaderLineBreaks(Me.ToRecipients))
            If Len(Trim(Me.FromRecipientsAlias)) > 0 Then
                oWriter.WriteLine("From: """ & Trim(StripHeaderLineBreaks(Me.FromRecipientsAlias)) & """ " & StripHeaderLineBreaks(Me.FromRecipients))
            Else
                oWriter.WriteLine("From: " & Trim(StripHeaderLineBreaks(Me.FromRecipients)))
            End If


            If Len(Me.CCRecipients) > 0 Then
                oWriter.WriteLine("CC: " & StripHeaderLineBreaks(Me.CCRecipients))
            End If
            ' In a new message BCC is written even when empty, unlike the rewrite branch, which
            ' adds it only when set.
            oWriter.WriteLine("BCC: " & StripHeaderLineBreaks(Me.BCCRecipients))
            oWriter.WriteLine("Subject: " & EncodeMIMEHeader(Me.Subject, sCharset))
            oWriter.WriteLine("Date: " & FormatUserMailTime(Now, Me.UserName, Me.Postoffice, Me.TimezoneOffset))
            ' GetUniqueMessageID and the local domain name form a fresh Message-ID each time a new
            ' file is created.
            oWriter.WriteLine("Message-ID: <" & GetUniqueMessageID() & "@" & GetLocalDomainName("") & ">")
            oWriter.WriteLine("MIME-Version: 1.0")

            ' The boundary parameter goes on a tab-indented continuation line of the same
            ' Content-Type header.
            oWriter.WriteLine("Content-Type: multipart/mixed;")
            oWriter.WriteLine("" & vbTab & "boundary=""" & sMessageBoundary & """")

            oWriter.WriteLine("X-Mailer: CylaTia WebMail.NET")
            oWriter.WriteLine("X-MimeOLE: Produced By CylaTia WebMail.NET V2.0.0.0")
            oWriter.WriteLine("X-Read: " & StripHeaderLineBreaks(Me.FlagStatus))
            oWriter.WriteLine("")

            ' The preamble is followed by the opening delimiter of the single body part.
            oWriter.WriteLine("This is a multi-part message in MIME format.")
            oWriter.WriteLine("")
            oWriter.WriteLine("--" & sMessageBoundary)

            ' Part type: with no charset, Me.ContentType or text/plain without a charset
            ' parameter; with a charset, Me.ContentType, or text/html versus text/plain chosen by
            ' HTMLFormattingEnabled.
            If Len(sCharset) = 0 Then
                If Len(Me.ContentType) > 0 Then
                    oWriter.WriteLine("Content-type: " & StripHeaderLineBreaks(Me.ContentType) & ";")
                Else
                    oWriter.WriteLine("Content-type: text/plain;")
                End If

            Else
                If Len(Me.ContentType) > 0 Then
                    oWriter.WriteLine("Content-type: " & StripHeaderLineBreaks(Me.ContentType) & "; charset=""" & sCharset & """")
                Else
                    If Me.HTMLFormattingEnabled Then
                        oWriter.WriteLine("Content-type: text/html; charset=""" & sCharset & """")
                    Else
                        oWriter.WriteLine("Content-type: text/plain; charset=""" & sCharset & """")
                    End If

                End If
            End If

            ' The extra vbCrLf plus WriteLine's own newline leave the blank line that ends the
            ' part header; without encoding, an empty WriteLine provides that blank line by
            ' itself.
            If bQuotedPrintableEncode Then
                oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
            Else
                oWriter.WriteLine("")
            End If
            oWriter.WriteLine(QuotedPrintableSplitBody(Me.Body, Me.WrapLine))
            ' The closing delimiter "--boundary--" ends the multipart body, and the file is
            ' complete.
            oWriter.WriteLine(vbCrLf & "--" & sMessageBoundary & "--")
            oWriter.Close()
        Else

            ' Rewrite branch: the old file is read line by line and the new content goes to the
            ' "D" file, so the original is untouched until the final Kill and Rename.
            oWriter = New StreamWriter(FileNameD, False, System.Text.Encoding.Default)
            bReadEOFHeader = False

            bUseMBoundary = False
            bReadToMBOX = False

            ' The loop covers only the top-level header block; it stops at the first empty line or
            ' at end of file.
            While Not bReadEOFHeader And Not oReader.Peek = -1

                ' When a continuation scan has already read ahead, sLine holds the next
                ' unprocessed header line, so it is reused instead of being skipped.
                If bReadToMBOX Then
                    bReadToMBOX = False
                Else
                    sLine = oReader.ReadLine()
                End If

                ' An empty line (or Nothing, whose Len is 0) marks the end of the header block.
                If Len(sLine) <= 0 Then
                    bReadEOFHeader = True
                Else

                    ' Each recognised header is replaced by a value built from the object's
                    ' members; everything in Case Else is copied through.
                    Select Case UCase(GetListItem(sLine, ": ", 1))

                        Case "TO"

                            tempString = Mid(sLine, Len("To:") + 1)

                            ' The original To lines go into MessageHeader, while the file receives
                            ' Me.ToRecipients instead.
                            MessageHeader = MessageHeader & vbCrLf & sLine

                            sLine = oReader.ReadLine
                            ' Folded continuation lines, which start with a tab or space, belong
                            ' to the same To header and are consumed here so they are not copied.
                            While (Left(sLine, 1) = vbTab Or Left(sLine, 1) = " ") And Not EndOfHeader(sLine) And Not oReader.Peek = -1
                                tempString = tempString & Replace(Trim(sLine), vbTab, "")
                                MessageHeader = MessageHeader & vbCrLf & sLine

                                sLine = oReader.ReadLine
                                bReadToMBOX = True

                            End While
                            ' Set even when no continuation was found, because sLine already holds
                            ' the next header line.
                            bReadToMBOX = True

                            oWriter.WriteLine("To: " & StripHeaderLineBreaks(Me.ToRecipients))
                            bToAdded = True

                        Case "FROM"

                            ' The old From line is discarded and rebuilt from the alias and
                            ' address members.
                            If Len(Trim(Me.FromRecipientsAlias)) > 0 Then
                                oWriter.WriteLine("From: """ & Trim(StripHeaderLineBreaks(Me.FromRecipientsAlias)) & """ " & StripHeaderLineBreaks(Me.FromRecipients))
                            Else
                                oWriter.WriteLine("From: " & StripHeaderLineBreaks(Me.FromRecipients))
                            End If
                            bFromAdded = True

                        Case "CC"

                            ' Continuation lines of the old CC are skipped. If CCRecipients is now
                            ' empty, no CC line is written, so the header disappears from the
                            ' file.
                            sLine = oReader.ReadLine
                            While (Left(sLine, 1) = vbTab Or Left(sLine, 1) = " ") And Not EndOfHeader(sLine) And Not oReader.Peek = -1
                                sLine = oReader.ReadLine
                            End While
                            bReadToMBOX = True
                            If Len(Me.CCRecipients) > 0 Then
                                oWriter.WriteLine("CC: " & StripHeaderLineBreaks(Me.CCRecipients))
                            End If
                            bReadToCC = True

                        Case "BCC"

                            ' Subject, Date and X-Read below are rewritten the same way, from the
                            ' object's members; Date is the current time in the user's timezone.
                            oWriter.WriteLine("BCC: " & StripHeaderLineBreaks(Me.BCCRecipients))
                            bReadToBCC = True

                        Case "SUBJECT"

                            oWriter.WriteLine("Subject: " & EncodeMIMEHeader(Me.Subject, sCharset))
                            bHasSubject = True

                        Case "DATE"

                            oWriter.WriteLine("Date: " & FormatUserMailTime(Now, Me.UserName, Me.Postoffice, Me.TimezoneOffset))
                            bHasDate = True

                        Case "X-READ"

                            oWriter.WriteLine("X-Read: " & StripHeaderLineBreaks(Me.FlagStatus))

                        Case "CONTENT-TYPE"

                            ' sContentType is the media type, e.g. "Content-Type: text/html;
                            ' charset=x" gives "text/html". A line with no ";" falls back to the
                            ' text up to the appended vbCrLf.
                            sContentType = GetSubString(sLine & vbCrLf, "Content-Type: ", ";")

                            If Len(sContentType) = 0 Then
                                sContentType = GetSubString(sLine & vbCrLf, "Content-Type: ", vbCrLf)
                            End If

                            ' The boundary may be quoted or bare on the Content-Type line. The bare
                            ' form ends at the next ";" or at the end of the line, so CRLF is
                            ' appended first to give the search an end marker.
                            If InStr(1, sLine, "boundary=", CompareMethod.Text) And Not bUseMBoundary Then
                                sBoundary = GetSubString(sLine, "boundary=""", """")
                                If Len(sBoundary) = 0 Then
                                    sBoundary = GetSubString(sLine & vbCrLf, "boundary=", vbCrLf)
                                    If InStr(sBoundary, ";") > 0 Then sBoundary = Left(sBoundary, InStr(sBoundary, ";") - 1)
                                    If Len(sBoundary) > 0 Then
                                        bUseMBoundary = True
                                    End If
                                Else
                                    bUseMBoundary = True
                                End If
                            End If

                            ' For a multipart/alternative target, the folded lines of this header
                            ' are read here too, so a boundary on a continuation line is still
                            ' found before they are dropped.
                            If UCase(Me.ContentType) = "MULTIPART/ALTERNATIVE" Then

                                sLine = oReader.ReadLine
                                While (Left(sLine, 1) = vbTab Or Left(sLine, 1) = " ") And Not EndOfHeader(sLine) And Not oReader.Peek = -1
                                    If InStr(1, sLine, "boundary=", CompareMethod.Text) And Not bUseMBoundary Then
                                        If Len(sBoundary) = 0 Then
                                            sBoundary = GetSubString(sLine, "boundary=""", """")
                                            If Len(sBoundary) = 0 Then
                                                sBoundary = GetSubString(sLine & vbCrLf, "boundary=", vbCrLf)
                                                If InStr(sBoundary, ";") > 0 Then sBoundary = Left(sBoundary, InStr(sBoundary, ";") - 1)
                                                If Len(sBoundary) > 0 Then
                                                    bUseMBoundary = True
                                                End If
                                            Else
                                                bUseMBoundary = True
                                            End If
                                        End If
                                    End If
                                    sLine = oReader.ReadLine
                                End While
                                bReadToMBOX = True

                            End If

                            ' A stored HTML type with no explicit ContentType stays text/html. An
                            ' alternative target is written as multipart/mixed, keeping the found
                            ' boundary or making a new one. Otherwise the member's type or the
                            ' original line is used.
                            If Len(Me.ContentType) = 0 And UCase(Trim(sContentType)) = "TEXT/HTML" Then
                                oWriter.WriteLine("Content-Type: text/html;")
                            ElseIf UCase(Me.ContentType) = "MULTIPART/ALTERNATIVE" Then
                                If Len(sBoundary) <= 0 Then
                                    sBoundary = GetNewMIMEBoundary()
                                End If
                                If Len(sBoundary) > 0 Then
                                    oWriter.WriteLine("Content-Type: multipart/mixed; boundary=""" & sBoundary & """")
                                Else
                                    oWriter.WriteLine("Content-Type: multipart/mixed;")
                                End If
                                bHasMContentType = True
                            ElseIf Len(Me.ContentType) > 0 Then
                                If UCase(Me.ContentType) = "MULTIPART/ALTERNATIVE" Then
                                    If Len(sBoundary) <= 0 Then
                                        sBoundary = GetNewMIMEBoundary()
                                    End If
                                    oWriter.WriteLine("Content-Type: multipart/mixed; boundary=""" & sBoundary & """")
                                Else
                                    oWriter.WriteLine("Content-Type: " & StripHeaderLineBreaks(Me.ContentType) & ";")
                                End If
                            Else
                                oWriter.WriteLine(sLine)
                            End If

                        ' The Reply-To line is matched but nothing is written, so it is left out
                        ' of the rewritten header.
                        Case "REPLY-TO"

                        Case Else

                            ' This catches a boundary parameter on a folded line of an earlier
                            ' Content-Type. The line is lowercased first, but later searches use
                            ' CompareMethod.Text, so the lowercase boundary still matches the
                            ' original delimiters.
                            If InStr(1, sLine, "boundary=", CompareMethod.Text) And Not bUseMBoundary Then
                                sBoundary = GetSubString(LCase(sLine), "boundary=""", """")
                                If Len(sBoundary) = 0 Then sBoundary = GetSubString(LCase(sLine) & vbCrLf, "boundary=", vbCrLf)
                                If InStr(sBoundary, ";") > 0 Then sBoundary = Left(sBoundary, InStr(sBoundary, ";") - 1)
                                bUseMBoundary = True
                                ' For an alternative target the old boundary line is not copied,
                                ' because a complete Content-Type was already written above.
                                If UCase(Me.ContentType) <> "MULTIPART/ALTERNATIVE" Then
                                    oWriter.WriteLine(sLine)
                                End If
                            Else
                                oWriter.WriteLine(sLine)
                            End If

                    End Select

                End If

            End While

            ' Headers that did not appear in the old file are appended after the copied ones,
            ' still inside the header block because no blank line has been written yet.
            If Not bToAdded Then
                oWriter.WriteLine("To: " & StripHeaderLineBreaks(Me.ToRecipients))
            End If

            If Not bFromAdded Then
                If Len(Trim(Me.FromRecipientsAlias)) > 0 Then
                    oWriter.WriteLine("From: """ & Trim(StripHeaderLineBreaks(Me.FromRecipientsAlias)) & """ " & StripHeaderLineBreaks(Me.FromRecipients))
                Else
                    oWriter.WriteLine("From: " & StripHeaderLineBreaks(Me.FromRecipients))
                End If
            End If

            If Not bReadToCC And Len(Me.CCRecipients) > 0 Then
                oWriter.WriteLine("CC: " & StripHeaderLineBreaks(Me.CCRecipients))
            End If

            ' Here BCC is added only when it has a value.
            If Not bReadToBCC And Len(Me.BCCRecipients) > 0 Then
                oWriter.WriteLine("BCC: " & StripHeaderLineBreaks(Me.BCCRecipients))
            End If

            If Not bHasSubject Then
                oWriter.WriteLine("Subject: " & EncodeMIMEHeader(Me.Subject, sCharset))
            End If

            If Not bHasDate Then
                oWriter.WriteLine("Date: " & FormatUserMailTime(Now, Me.UserName, Me.Postoffice, Me.TimezoneOffset))
            End If

            ' No boundary was found, so the old file is treated as a single-part message and its
            ' whole body is replaced.
            If Not bUseMBoundary Then

                ' This is an exact lower-case match, unlike the UCase comparisons in the header
                ' loop.
                If Me.ContentType = "multipart/alternative" Then

                    ' The empty line ends the top-level header. sBoundary is the one written into
                    ' the multipart/mixed Content-Type during the header loop.
                    oWriter.WriteLine("")
                    oWriter.WriteLine("This is a multi-part message in MIME format.")
                    oWriter.WriteLine(vbCrLf & "--" & sBoundary)
                    oWriter.WriteLine("Content-Type: text/plain")

                    ' If the stored body was HTML, the plain part gets the body with tags removed;
                    ' otherwise the HTML part is the body run through HTMLFormatBodyBR.
                    If sContentType = "text/html" Then

                        If bQuotedPrintableEncode Then
                            oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                        Else
                            oWriter.WriteLine("")
                        End If
                        oWriter.WriteLine(QuotedPrintableSplitBody(StripTags(Me.Body, True), Me.WrapLine))

                        oWriter.WriteLine(vbCrLf & "--" & sBoundary)
                        oWriter.WriteLine("Content-Type: text/html")
                        If bQuotedPrintableEncode Then
                            oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                        Else
                            oWriter.WriteLine("")
                        End If
                        oWriter.WriteLine(QuotedPrintableSplitBody(Me.Body, Me.WrapLine))

                    Else

                        If bQuotedPrintableEncode Then
                            oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                        Else
                            oWriter.WriteLine("")
                        End If
                        oWriter.WriteLine(QuotedPrintableSplitBody(Me.Body, Me.WrapLine))
                        oWriter.WriteLine(vbCrLf & "--" & sBoundary)

                        oWriter.WriteLine("Content-Type: text/html")
                        If bQuotedPrintableEncode Then
                            oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                        Else
                            oWriter.WriteLine("")
                        End If
                        oWriter.WriteLine(HTMLFormatBodyBR(QuotedPrintableSplitBody(Me.Body, Me.WrapLine)))
                    End If

                    oWriter.WriteLine(vbCrLf & "--" & sBoundary & "--")

                Else
                    ' Here the encoding line joins the top-level header, and its extra vbCrLf
                    ' creates the blank line before the body.
                    If bQuotedPrintableEncode Then
                        oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                    Else
                        oWriter.WriteLine("")
                    End If
                    oWriter.WriteLine(QuotedPrintableSplitBody(Me.Body, Me.WrapLine))

                End If
            Else

                ' Multipart path: the empty line ends the top-level header, and the loop copies
                ' the preamble up to and including the first "--boundary" line.
                oWriter.WriteLine("")

                Do Until (InStr(1, sLine, "--" & sBoundary, CompareMethod.Text)) > 0 Or oReader.Peek = -1
                    sLine = oReader.ReadLine
                    oWriter.WriteLine(sLine)
                Loop

                sHeader = ""
                bHeaderAdded = False

                ' The first part's header lines are collected in sHeader, each with its CRLF
                ' restored, until the empty line that ends that header.
                Do Until bHeaderAdded Or oReader.Peek = -1

                    sLine = oReader.ReadLine
                    sLine = sLine & vbCrLf

                    ' With vbCrLf appended, only an empty line gives InStr = 1; e.g.
                    ' "Content-Type: text/plain" & vbCrLf gives a position past 1.
                    If InStr(1, sLine, vbCrLf) <> 1 Then
                        sHeader = sHeader & sLine
                        ' The body was already encoded at the top, so clearing the flag only stops
                        ' a second Content-Transfer-Encoding line, since the copied sHeader
                        ' already has one.
                        If InStr(LCase(sLine), "content-transfer-encoding: quoted-printable") > 0 And Me.ContentType <> "multipart/alternative" Then
                            bQuotedPrintableEncode = False
                        End If
                    Else
                        bHeaderAdded = True
                    End If

                Loop

                ' An alternative target gets a new inner boundary; sNMBA is the suffix ";" CRLF
                ' tab boundary="..." appended to the part's Content-type line.
                If Me.ContentType = "multipart/alternative" Then
                    sNMAlternativeBoundary = GetNewMIMEBoundary()
                    sNMBA = ";" & vbCrLf & vbTab & "boundary=""" & sNMAlternativeBoundary & """"
                Else
                    sNMAlternativeBoundary = ""
                    sNMBA = ""
                End If

                ' A boundary inside the first part's header means that part is itself multipart.
                ' It is found in lowercased text, and the search below ignores case.
                sNMBoundary = GetSubString(LCase(sHeader), "boundary=""", """")

                If Len(sNMBoundary) > 0 Then


                    ' The nested multipart's content is skipped up to its closing "--boundary--"
                    ' line, and a fresh Content-type header is written in its place.
                    Do Until InStr(1, sLine, "--" & sNMBoundary & "--", CompareMethod.Text) > 0 Or oReader.Peek = -1
                        sLine = oReader.ReadLine
                    Loop

                    If Len(sCharset) = 0 Then
                        If Len(Me.ContentType) > 0 Then
                            oWriter.WriteLine("Content-type: " & StripHeaderLineBreaks(Me.ContentType) & sNMBA & ";")
                        Else
                            oWriter.WriteLine("Content-type: text/plain;")
                        End If
                    Else
                        If Len(Me.ContentType) > 0 Then

                            If Me.ContentType = "multipart/alternative" Then
                                oWriter.WriteLine("Content-type: " & Me.ContentType & sNMBA & ";")
                            Else
                                oWriter.WriteLine("Content-type: " & StripHeaderLineBreaks(Me.ContentType) & sNMBA & "; charset=""" & sCharset & """")
                            End If

                        Else
                            If Me.HTMLFormattingEnabled Then
                                oWriter.WriteLine("Content-type: text/html; charset=""" & sCharset & """")
                            Else
                                oWriter.WriteLine("Content-type: text/plain; charset=""" & sCharset & """")
                            End If

                        End If
                    End If

                ElseIf Me.ContentType = "multipart/alternative" Then

                    ' The first part was not multipart, but the target is alternative, so a new
                    ' multipart/alternative header carrying sNMBA replaces the old part header.
                    If Len(sCharset) = 0 Then
                        If Len(Me.ContentType) > 0 Then
                            oWriter.WriteLine("Content-type: " & Me.ContentType & sNMBA & ";")
                        Else
                            oWriter.WriteLine("Content-type: text/plain;")
                        End If
                    Else
                        If Len(Me.ContentType) > 0 Then
                            oWriter.WriteLine("Content-type: " & Me.ContentType & sNMBA & "; charset=""" & sCharset & """")
                        Else
                            If Me.HTMLFormattingEnabled Then
                                oWriter.WriteLine("Content-type: text/html; charset=""" & sCharset & """")
                            Else
                                oWriter.WriteLine("Content-type: text/plain; charset=""" & sCharset & """")
                            End If

                        End If
                    End If

                Else


                    ' Otherwise the old part header is kept. Write, not WriteLine, is used because
                    ' sHeader already ends each line with CRLF.
                    If Right(sHeader, 4) = vbCrLf & vbCrLf Then
                        oWriter.Write(Left(sHeader, Len(sHeader) - 2))
                    Else
                        oWriter.Write(sHeader)
                    End If

                End If

                ' For an alternative target, the first part becomes a plain-text part with tags
                ' removed and an HTML part, separated by the new inner boundary and closed with
                ' "--inner--".
                If Me.ContentType = "multipart/alternative" Then
                    oWriter.WriteLine(vbCrLf & "--" & sNMAlternativeBoundary)
                    If Len(sCharset) = 0 Then
                        oWriter.WriteLine("Content-type: text/plain;")
                    Else
                        oWriter.WriteLine("Content-type: text/plain; charset=""" & sCharset & """")
                    End If

                    If bQuotedPrintableEncode Then
                        oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                    Else
                        oWriter.WriteLine("")
                    End If

                    oWriter.WriteLine(QuotedPrintableSplitBody(StripTags(Me.Body, True), Me.WrapLine))

                    oWriter.WriteLine(vbCrLf & "--" & sNMAlternativeBoundary)

                    If Len(sCharset) = 0 Then
                        oWriter.WriteLine("Content-type: text/html;")
                    Else
                        oWriter.WriteLine("Content-type: text/html; charset=""" & sCharset & """")
                    End If

                    If bQuotedPrintableEncode Then
                        oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                    Else
                        oWriter.WriteLine("")
                    End If

                    oWriter.WriteLine(QuotedPrintableSplitBody(Me.Body, Me.WrapLine))
                    oWriter.WriteLine(vbCrLf & "--" & sNMAlternativeBoundary & "--")
                Else
                    ' Otherwise the new body goes directly under the first part's header.
                    If bQuotedPrintableEncode Then
                        oWriter.WriteLine("Content-Transfer-Encoding: quoted-printable" & vbCrLf)
                    Else
                        oWriter.WriteLine("")
                    End If
                    oWriter.WriteLine(QuotedPrintableSplitBody(Me.Body, Me.WrapLine))
                End If

                'Just Read The Entire Body of the Message From F Boundary to M Boundary
                Do Until InStr(1, sLine, "--" & sBoundary, CompareMethod.Text) > 0 Or oReader.Peek = -1
                    ' The old text of the first part is discarded by reading forward to the next
                    ' outer delimiter, which may open another part or close the message.
                    sLine = oReader.ReadLine
                Loop


                'Write The Final Boundary In The Message
                oWriter.WriteLine(vbCrLf & sLine)

                'Write The Remaining Message Contents
                Do While oReader.Peek <> -1

                    ' Everything after that delimiter, such as later attachment parts, is copied
                    ' unchanged.
                    sLine = oReader.ReadLine()
                    oWriter.WriteLine(sLine)
                Loop


            End If

            ' Both streams must be closed before the original can be deleted and the "D" file
            ' renamed to its name.
            oHeader = Nothing
            oReader.Close()
            oWriter.Close()

            Kill(FileName)
            Rename(FileNameD, FileName)


        End If

        ' The rewrite branch also reaches this log, because its errors are passed over by Resume
        ' Next rather than sent to LogError.
        LogAction(12, "COMPLETED", Me.Postoffice, Me.UserName, "Compose_SaveMessageDetails::" & Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)

        Exit Function

LogError:
        ' Only errors from the new-message branch arrive here; they are logged under SYSTEM with
        ' Err's number and description.
        LogAction(11, "ERROR", "SYSTEM", "NONE", "Compose_SaveMessageDetails:: (" & Err.Number & ") " & Err.Description, 0, 0)

    End Function

    'Keep a header value on a single line
    Private Function StripHeaderLineBreaks(ByVal sValue As String) As String
        ' A missing value becomes "", so callers can concatenate the result without a null check.
        If sValue Is Nothing Then Return ""
        ' CR and LF are each replaced by a space, so "a@x" & vbCrLf & "b@y" becomes "a@x  b@y" and
        ' cannot start a new header line.
        Return sValue.Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

#End Region

End Class
End Namespace
