' Reads one stored message file and fills this message object's header fields, address lists,
' charset and display Body from it. Header lines are read one field at a time until the end of the
' header, and folded continuation lines are joined to the field above them. The body is then
' gathered according to the top-level Content-Type. For text/html and text/plain the body is taken
' whole. For multipart types it is taken part by part through FindNextboundary. For any other type
' it is taken line by line with uuencode detection. When MarkAsRead is set and the header lacks
' "X-Read: 1", the body lines are also copied to a side file after the updated header, and a
' rename sequence swaps that file in. Last, Base64 or quoted-printable text is decoded and Body is
' built through FilterHTML, HilightLinks or StripTags, depending on HTMLFormattingEnabled.
Imports System.Text
Imports System.IO
Imports System.Net.Mail
Imports System.Web.HttpContext
Imports CylaTia.Framework


Namespace Messages

Partial Public Class MailMessage
    ''' <summary>
    ''' Returns True once the message file exists and has been read. It returns False when a path
    ''' part contains "..", when the file is missing, or when an error reaches ReadError. Passing
    ''' False for DecodeQuotedPrintable leaves quoted-printable text undecoded in Body.
    ''' </summary>
    Function GetMessage(Optional ByVal DecodeQuotedPrintable As Boolean = True) As Boolean
        'Retrieve the message - we will return success - false meaning the 
        'message is not available...

        If (InStr(1, Me.Postoffice, "..") <> 0) Then
            ' Exit Function here leaves the default return value False and writes no log entry.
            ' The three checks below work the same way, so a name part containing ".." stops the
            ' call before any path is built from it.
            Exit Function
        End If

        If (InStr(1, UserName, "..") <> 0) Then
            Exit Function
        End If

        If (InStr(1, RelativeFolderPath, "..") <> 0) Then
            Exit Function
        End If

        If (InStr(1, MessageID, "..") <> 0) Then
            Exit Function
        End If

        ' Updated is reset so it reads True only when this call rewrote the file with a new X-Read
        ' flag.
        Updated = False

        LogAction(5, "MESSAGE-READ", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID)

        ' This handler covers only the steps up to the file check. Once the file exists, On Error
        ' Resume Next replaces it, so later errors are skipped rather than sent to ReadError.
        On Error GoTo ReadError


        Dim lMessageBody As String
        Dim lPlainTextBody As String
        Dim lsBoundary As String
        Dim lplainBoundary As String
        Dim lAttachBoundary As String
        Dim lDecodedString As String
        Dim lsLine As String
        Dim lbIsMimeEncodedBody As Boolean
        Dim lHTMLIsEncoded As Boolean
        Dim lsPath As String
        Dim lsDataLine As String
        Dim lsContentTypeLine As String
        Dim lsDisposition As String
        Dim lsTextEncoding As String
        Dim lsEncoding As String
        Dim lsLineContentType As String
        Dim lsLineCharSet As String
        Dim lsLineEncoding As String
        Dim lTestStream As System.IO.StreamWriter
        Dim lPath As String
        Dim lStartTime As Single

        lStartTime = DateAndTime.Timer
        lHTMLIsEncoded = False
        Dim lsContentType As String
        Dim lbIsQuotedPrintableTextPlain As Boolean = False
        Me.MessageHeader = ""
        Me.CharSet = ""
        ' Any RelativeFolderPath that begins with "\PUBLIC" in any case maps under PUBROOT. Mid
        ' from position 8 keeps the text after that 7-character prefix, so "\Public\News"
        ' contributes "\News".
        If InStr(1, RelativeFolderPath.ToUpper(), "\PUBLIC") = 1 Then
            If (RelativeFolderPath.ToUpper() = "\PUBLIC") Then
                lsPath = Me.GetPostofficeRootPath & "\PUBROOT"
            Else
                lsPath = Me.GetPostofficeRootPath & "\PUBROOT\" & Mid(RelativeFolderPath, 8)
            End If
            ' Public folder messages are never marked read, so the rewrite branch further down is
            ' not taken for them.
            Me.MarkAsRead = 0
        Else
            lsPath = Me.GetPostofficeRootPath & "\MAILROOT\" & UserName & RelativeFolderPath
        End If
        Dim lsMessagePath As String = lsPath & "\" & MessageID
        ' During the swap after reading, the original file is parked as "_<id>D". The rewritten
        ' copy is written to "_<id>".
        Dim lsLockPath As String = lsPath & "\_" & MessageID & "D"
        Attachment = False
        lbIsMimeEncodedBody = False
        Dim lIsPlainBase64Encoded As Boolean = False
        Dim lReleaseLock As Boolean
        ' A missing file skips all parsing and returns False. The completion entry is still
        ' logged.
        If File.Exists(lsMessagePath) = True Then
            On Error Resume Next
            Dim lfsi As New IO.FileInfo(lsMessagePath)
            Me.Size = lfsi.Length

            ' The file is read in the system default code page. Charset-specific conversion
            ' happens later through LocalizeStringToByteArray with CharSet.
            Dim lStream As StreamReader = New StreamReader(lsMessagePath, System.Text.Encoding.Default)
            Dim lsTok As String

            Dim lDataLine As String = lStream.ReadLine()
            ' MessageHeader keeps the raw header text. Every header line read is appended with
            ' vbCrLf, including the line that ends the header, and this text is what gets written
            ' back when the message is marked read.
            Me.MessageHeader = lDataLine

            Dim liCount As Integer = 1
            'Get the complete message
            While Not (EndOfHeader(lDataLine) = True Or lStream.Peek() = -1)
                ' The Case labels compare against tokens ending in a colon, so Mid from
                ' Len(lsTok)+1 yields the value right after the field name. For example, "Subject:
                ' Hi" gives " Hi", with its leading space.
                lsTok = GetHeaderToken(lDataLine)

                Select Case UCase(lsTok)
                    ' Each named case reads ahead. It fetches the next line and appends the text
                    ' after the first character of every line that begins with a tab or space,
                    ' which is a folded continuation. The loop stops with lDataLine already
                    ' holding the next field, so the outer While tests that line without reading
                    ' again.
                    Case "TO:" : Me.Recipient = Mid(lDataLine, Len(lsTok) + 1)
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            Me.Recipient &= Mid(lDataLine, 2)
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    Case "CC:" : Me.CCRecipients = Mid(lDataLine, Len(lsTok) + 1)
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            Me.CCRecipients &= Mid(lDataLine, 2)
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    Case "BCC:" : Me.BCCRecipients = Mid(lDataLine, Len(lsTok) + 1)
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            Me.BCCRecipients &= Mid(lDataLine, 2)
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    ' Subject is MIME-decoded, HTML-encoded and trimmed. Continuation pieces are
                    ' decoded and encoded but not trimmed.
                    Case "SUBJECT:" : Me.Subject = Trim(HTMLEncode(DecodeMIMEHeader(Mid(lDataLine, Len(lsTok) + 1))))
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            Me.Subject &= HTMLEncode(DecodeMIMEHeader(Mid(lDataLine, 2)))
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    ' Double quotes are removed only from the first From line, not from its
                    ' continuations.
                    Case "FROM:" : Me.FromRecipients = Replace(Trim(DecodeMIMEHeader(Mid(lDataLine, Len(lsTok) + 1))), Chr(34), "")
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            Me.FromRecipients &= DecodeMIMEHeader(Mid(lDataLine, 2))
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    Case "CONTENT-DISPOSITION:" : lsDisposition = Mid(lDataLine, Len(lsTok) + 1)
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            lsDisposition &= Mid(lDataLine, 2)
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    Case "CONTENT-TYPE:" : lsContentTypeLine = Mid(lDataLine, Len(lsTok) + 1)
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            lsContentTypeLine &= Mid(lDataLine, 2)
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    Case "DATE:" : Me.MessageDate = Mid(lDataLine, Len(lsTok) + 1)
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                        While (Left(lDataLine, 1) = vbTab Or Left(lDataLine, 1) = " ") And Not EndOfHeader(lDataLine) And Not lStream.Peek() = -1
                            Me.MessageDate &= Mid(lDataLine, 2)
                            lDataLine = lStream.ReadLine()
                            Me.MessageHeader &= vbCrLf & lDataLine
                        End While

                    ' Unlisted fields advance just one line. Their folded continuation lines come
                    ' back through the loop as separate entries, fall into this case too, and
                    ' count toward liCount.
                    Case Else : lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                End Select


                liCount += 1
                ' liCount counts header fields, not lines. After 200 fields the rest of the header
                ' is not parsed, but its lines are still added to MessageHeader, which is written
                ' back when the message is marked read.
                If liCount > 200 Then
                    While Not EndOfHeader(lDataLine)
                        lDataLine = lStream.ReadLine()
                        Me.MessageHeader &= vbCrLf & lDataLine
                    End While
                End If
            End While

            'Parse our addresses...
            On Error Resume Next

            ' SplitAddresses yields a tab-separated list, as the Split on vbTab below relies on.
            ' Each entry then contributes its alias part and its address part to two comma-joined
            ' lists.
            Me.ToRecipients = SplitAddresses(Recipient)

            Dim lRecipients() As String
            Dim lsAddressMaps As String
            ' The mailbox's address maps are checked case-insensitively for "[SMTP:addr],". A To
            ' address goes into ReplyToEmail only if it is a valid SMTP address that has no such
            ' map entry for this mailbox.
            lsAddressMaps = GetMailboxAddressMaps(Me.Postoffice, UserName)
            lRecipients = Split(Me.ToRecipients, vbTab)
            Dim i As Integer
            For i = 0 To UBound(lRecipients)
                If Len(Me.ToRecipientsAlias) = 0 Then
                    Me.ToRecipientsAlias = GetAddressAliasPart(lRecipients(i))
                Else
                    Me.ToRecipientsAlias = Me.ToRecipientsAlias & ", " & GetAddressAliasPart(lRecipients(i))
                End If
            Next i

            lRecipients = Split(Me.ToRecipients, vbTab)


            Dim lsEmailPart As String
            For i = 0 To UBound(lRecipients)
                lsEmailPart = GetAddressPart(lRecipients(i))

                If Len(Me.ToRecipientsEmail) = 0 Then
                    Me.ToRecipientsEmail = lsEmailPart
                Else
                    Me.ToRecipientsEmail = Me.ToRecipientsEmail & ", " & lsEmailPart
                End If

                If ValidSMTPAddress(lsEmailPart) = True And InStr(1, lsAddressMaps, "[SMTP:" & lsEmailPart & "],", CompareMethod.Text) = 0 Then
                    If Len(Me.ReplyToEmail) = 0 Then
                        Me.ReplyToEmail = lsEmailPart
                    Else
                        Me.ReplyToEmail = Me.ReplyToEmail & ", " & lsEmailPart
                    End If
                End If

            Next

            ' HTML encoding is applied only after the alias and address parts have been taken from
            ' the raw text.
            Me.ToRecipients = HTMLEncode(Me.ToRecipients)

            Me.CCRecipients = SplitAddresses(CCRecipients)

            lRecipients = Split(Me.CCRecipients, vbTab)
            For i = 0 To UBound(lRecipients)

                If Len(Me.CCRecipientsAlias) = 0 Then
                    Me.CCRecipientsAlias = GetAddressAliasPart(lRecipients(i))
                Else
                    Me.CCRecipientsAlias = Me.CCRecipientsAlias & ", " & GetAddressAliasPart(lRecipients(i))
                End If
            Next i

            lRecipients = Split(Me.CCRecipients, vbTab)
            For i = 0 To UBound(lRecipients)
                If Len(Me.CCRecipientsEmail) = 0 Then
                    Me.CCRecipientsEmail = GetAddressPart(lRecipients(i))
                Else
                    Me.CCRecipientsEmail = Me.CCRecipientsEmail & ", " & GetAddressPart(lRecipients(i))
                End If
            Next i


            Me.CCRecipients = HTMLEncode(Me.CCRecipients)

            'Parse our headers
            Me.Importance = GetHeaderItem(MessageHeader, "Importance: ", vbCrLf)
            ' GetHeaderItem reads from the first occurrence of the prefix up to the next vbCrLf in
            ' the raw header. FlagStatus therefore reflects the stored X-Read value before any
            ' change made below.
            Me.FlagStatus = GetHeaderItem(MessageHeader, "X-Read: ", vbCrLf)

            lsContentType = GetHeaderValue(Me.MessageHeader, "Content-Type")


            ' The search runs on the lowercased header, so CharSet comes out lowercase. For
            ' example, charset="UTF-8" gives "utf-8". The first "charset=" anywhere in the header
            ' wins, and the quoted form is tried before the unquoted one.
            Me.CharSet = GetSubString(LCase(MessageHeader), "charset=" & Chr(34), Chr(34))
            If Len(Me.CharSet) = 0 Then
                ' The unquoted form runs to the end of the line, so text such as "; format=flowed"
                ' after the charset stays in the value.
                Me.CharSet = GetSubString(LCase(MessageHeader), "charset=", vbCrLf)
            End If
            ' The prefix match is case-sensitive and takes the first occurrence in the header.
            ' lsTextEncoding drives quoted-printable handling for the single-part cases.
            lsTextEncoding = Trim(GetSubString(MessageHeader, "Content-Transfer-Encoding: ", vbCrLf))
            Me.FromRecipientsEmail = GetAddressPart(Me.FromRecipients)
            Me.FromRecipientsAlias = GetAddressAliasPart(Me.FromRecipients)

            Me.FromRecipients = HTMLEncode(Trim(Me.FromRecipientsAlias))

            ' MessageDate is taken again from the raw header, replacing the value gathered in the
            ' field loop.
            Me.MessageDate = GetHeaderItem(MessageHeader, "Date: ", vbCrLf)
            Me.ReplyTo = GetAddressPart(GetHeaderItem(MessageHeader, "Reply-To: ", vbCrLf))

            ' Without a Reply-To header, replies go to the sender's address.
            If Len(Me.ReplyTo) = 0 Then
                Me.ReplyTo = Me.FromRecipientsEmail
            End If

            Me.FromRecipients = HTMLEncode(Me.FromRecipients)

            lReleaseLock = False

            ' There are three cases. With no X-Read header, "X-Read: 1" is appended. With an
            ' X-Read header that is not "X-Read: 1", "X-Read: 0" is replaced. If the message is
            ' already read, nothing is rewritten. lReleaseLock records that a rewrite is under way
            ' for the rest of the method.
            If Me.MarkAsRead Then
                On Error Resume Next
                If InStr(1, MessageHeader, "X-Read: ", CompareMethod.Text) <= 0 Then
                    Me.MessageHeader += "X-Read: 1" & vbCrLf
                    lReleaseLock = True
                ElseIf InStr(1, MessageHeader, "X-Read: 1", CompareMethod.Text) <= 0 Then
                    Me.MessageHeader = Replace(Me.MessageHeader, "X-Read: 0", "X-Read: 1")
                    lReleaseLock = True
                Else
                    lReleaseLock = False
                End If

                If lReleaseLock = True Then
                    lPath = lsPath & "\_" & MessageID
                    Err.Clear()
                    ' Err.Clear runs first, so the Err.Number test before the rename only sees
                    ' errors from the rewrite onward. The side file uses the same default encoding
                    ' as the reader, so copied lines keep their bytes.
                    lTestStream = New System.IO.StreamWriter(lPath, False, Encoding.Default)
                    lTestStream.WriteLine(MessageHeader)

                End If
            End If
            'Now Parse our content type
            Select Case Trim(LCase(lsContentType))
                ' A single-part HTML message takes every remaining line as its body. When
                ' rewriting, each line is copied to the side file as it is read.
                Case "text/html"
                    lsEncoding = GetSubString(MessageHeader, "Content-Transfer-Encoding: ", vbCrLf)

                    If LCase(lsEncoding) = "base64" Then
                        lbIsMimeEncodedBody = True
                    End If
                    If (LCase(lsTextEncoding) = "quoted-printable") Then
                        lHTMLIsEncoded = True
                    End If

                    While lStream.Peek <> -1
                        lDataLine = lStream.ReadLine
                        If (lReleaseLock = True) Then
                            lTestStream.WriteLine(lDataLine)
                        End If
                        lMessageBody &= lDataLine & vbCrLf
                    End While

                ' A single-part plain message takes every remaining line as its plain body. The
                ' Base64 and quoted-printable flags decide how that text is decoded further down.
                Case "text/plain"
                    lsEncoding = GetSubString(MessageHeader, "Content-Transfer-Encoding: ", vbCrLf)

                    If LCase(lsEncoding) = "base64" Then
                        lIsPlainBase64Encoded = True
                    End If
                    If (LCase(lsTextEncoding) = "quoted-printable") Then
                        lbIsQuotedPrintableTextPlain = True
                    End If

                    While lStream.Peek <> -1
                        lDataLine = lStream.ReadLine
                        If (lReleaseLock = True) Then
                            lTestStream.WriteLine(lDataLine)
                        End If
                        lPlainTextBody &= lDataLine & vbCrLf
                    End While

                Case "multipart/alternative", "multipart/mixed", "multipart/report", "multipart/related", "multipart/signed"
                    If (LCase(lsTextEncoding) = "quoted-printable") Then
                        lHTMLIsEncoded = True
                    End If

                    ' The boundary is read from the lowercased header, so it is lowercase. The
                    ' match below uses CompareMethod.Text, which ignores case. An unquoted value
                    ' is cut at ";", so "boundary=abc; type=x" gives "abc".
                    lsBoundary = GetSubString(LCase(MessageHeader), "boundary=" & Chr(34), Chr(34))

                    If Len(lsBoundary) = 0 Then
                        lsBoundary = GetSubString(LCase(MessageHeader), "boundary=", vbCrLf)
                        If InStr(lsBoundary, ";") > 0 Then lsBoundary = Left(lsBoundary, InStr(lsBoundary, ";") - 1)
                    End If

                    lsEncoding = GetSubString(MessageHeader, "Content-Transfer-Encoding: ", vbCrLf)

                    If lsEncoding = "base64" Then
                        lbIsMimeEncodedBody = True
                    End If

                    Dim lCounter As Integer = 0

                    ' This loop skips the preamble up to the first line that starts with "--" plus
                    ' the boundary. Skipped lines are still copied when rewriting.
                    While lStream.Peek <> -1
                        lDataLine = lStream.ReadLine
                        If (lReleaseLock = True) Then
                            lTestStream.WriteLine(lDataLine)
                        End If
                        If InStr(1, lDataLine, "--" & lsBoundary, CompareMethod.Text) = 1 Then
                            Exit While
                        End If
                    End While
                    Dim lEOF As Boolean = False
                    lAttachBoundary = lsBoundary

                    lplainBoundary = lsBoundary
                    Dim lhaveHTML As Boolean = False
                    Dim lHavePlainText As Boolean = False
                    While lEOF = False And lStream.Peek() <> -1
                        lDecodedString = ""
                        lsLine = ""
                        lsLineContentType = ""
                        lsLineCharSet = ""
                        lsLineEncoding = ""
                        lsDataLine = ""

                        ' FindNextboundary reads the next part. It returns the part's decoded
                        ' text, content type, charset and encoding, and it sets Attachment. It
                        ' receives the rewrite flag and writer, so the part's lines can reach the
                        ' side file.
                        Me.FindNextboundary(lStream, lDecodedString, lsLineContentType, lsLine, lAttachBoundary, lsLineCharSet, lsLineEncoding, True, lsDataLine, lReleaseLock, lTestStream, Attachment, lplainBoundary)
                        ' The first non-empty text/plain part becomes the plain body. The last
                        ' text/html part becomes the HTML body. Other part types fill the plain
                        ' body only while neither body has content. For example, an alternative
                        ' message with a plain part and then an HTML part yields both bodies.
                        Select Case lsLineContentType
                            Case "text/plain"
                                If Not lHavePlainText Then
                                    lHavePlainText = Len(lPlainTextBody) > 0
                                End If
                                If Not lHavePlainText Then
                                    lPlainTextBody = lDecodedString
                                    If (LCase(lsLineEncoding) = "quoted-printable") Then
                                        lbIsQuotedPrintableTextPlain = True
                                    End If
                                    If LCase(lsLineEncoding) = "base64" Then
                                        lIsPlainBase64Encoded = True
                                    End If
                                    CharSet = lsLineCharSet
                                End If

                            Case "text/html"
                                lMessageBody = lDecodedString
                                If (LCase(lsLineEncoding) = "quoted-printable") Then
                                    lHTMLIsEncoded = True
                                End If
                                If LCase(lsLineEncoding) = "base64" Then
                                    lbIsMimeEncodedBody = True
                                End If
                                CharSet = lsLineCharSet

                            Case Else
                                If Not lhaveHTML Then
                                    lhaveHTML = Len(lPlainTextBody) > 0 Or Len(lMessageBody) > 0
                                End If

                                If Not lhaveHTML Then
                                    lPlainTextBody = lDecodedString
                                    If (LCase(lsLineEncoding) = "quoted-printable") Then
                                        lbIsQuotedPrintableTextPlain = True
                                    End If
                                    If (LCase(lsLineEncoding) = "base64") Then
                                        lbIsMimeEncodedBody = True
                                    End If
                                    CharSet = lsLineCharSet
                                End If
                        End Select
                        ' Once a part is flagged as an attachment, part scanning stops. Lines
                        ' after it are read only when the file is being rewritten.
                        If Attachment = True Then
                            lEOF = True
                        End If

                    End While

                    ' The rest of the file is copied so the side file is complete before it
                    ' replaces the original.
                    If lReleaseLock Then
                        While lStream.Peek <> -1
                            lDataLine = lStream.ReadLine()
                            lTestStream.WriteLine(lDataLine)
                        End While
                    End If
                Case Else
                    Dim lbBinaryAttachment As Boolean = False
                    Dim lbBinaryAttachmentRead As Boolean = False

                    'If the content type is application we'll assume its an attachment

                    If LCase(lsContentType) Like "application/*" Then
                        Attachment = True
                        lbBinaryAttachment = True
                    End If

                    If LCase(lsContentType) Like "image/*" Then
                        Attachment = True
                        lbBinaryAttachment = True
                    End If

                    Dim lReadTimeout As Single
                    Dim lReadTimeCheck As Single
                    ' When reading the plain body takes longer than GetMaxMessageCalcTime seconds
                    ' by Timer, lbBinaryAttachment is set. After that, lines are still read, and
                    ' copied when rewriting, but no longer appended.
                    lReadTimeout = GetMaxMessageCalcTime()
                    lReadTimeCheck = DateAndTime.Timer

                    While lStream.Peek() <> -1
                        lDataLine = lStream.ReadLine()
                        If (lReleaseLock = True) Then
                            lTestStream.WriteLine(lDataLine)
                        End If

                        'Check whether its UTF-8 encoded or not and localize if necessary
                        'UTF-8 flag for a tag that is quoted-printable encoded
                        If LCase(lsTextEncoding) = "quoted-printable" Then
                            ' Quoted-printable text is decoded line by line here and converted
                            ' through CharSet.
                            lDataLine = MakeUTF8ResponseString(LocalizeStringToByteArray(CharSet, QuotedPrintableDecode(lDataLine, False)), "")
                        End If

                        If UCase(Left(lDataLine, 6)) = "BEGIN " Then
                            'Uh-Oh-its a binary attachment
                            'Here we need to check for the end-boundary as well
                            'Well-no boundary-it'll be from BEGIN 644 to END
                            If IsNumeric(Mid(lDataLine, 7, 3)) = True Then
                                lbBinaryAttachment = True
                                lbBinaryAttachmentRead = True
                                Attachment = True
                            End If
                        Else
                            'We don't save any attachment for HTML view
                            If Not lbBinaryAttachment Then

                                'This code is mixed between vbCrLf and vbLf - just because there is
                                'So much processing issues in CylaTia to change it to just have vbCrLf
                                lPlainTextBody &= lDataLine & vbCrLf


                                If Attachment = False Then
                                    If DateAndTime.Timer - lReadTimeCheck > lReadTimeout Then
                                        On Error Resume Next
                                        Console.WriteLine("ME Webmail message read timeout. PO:" & Me.Postoffice & " MB:" & UserName & " ID:" & MessageID, 1)
                                        lbBinaryAttachment = True
                                    End If
                                End If
                            End If
                        End If

                        'It will return as UUencoded, however, and no harm should be done
                        If lbBinaryAttachmentRead Then
                            ' After a line starting with "END", appending resumes for any plain
                            ' text that follows the uuencoded block.
                            If UCase(Left(lDataLine, 3)) = "END" Then
                                lbBinaryAttachment = False
                            End If
                        End If
                    End While
            End Select

            ' The reader is closed before the rename below, which moves this same file.
            lStream.Close()
            lStream = Nothing
            lfsi = Nothing

            If lReleaseLock = True Then
                lTestStream.Close()
                lTestStream = Nothing
                ' The original is renamed to "_<id>D", then the new copy to "<id>". The parked
                ' original is deleted only if both renames raised no error; otherwise it stays
                ' under "_<id>D". Err.Number keeps any skipped error until it is cleared, so this
                ' test covers the whole rewrite.
                If Err.Number = 0 Then
                    Rename(lsMessagePath, lsLockPath)
                    Rename(lPath, lsMessagePath)
                    If Err.Number = 0 Then Kill(lsLockPath)
                End If

                Dim lResult As Integer
                ' The folder is flagged as changed after a rewrite. Updated is set even when
                ' flagging fails, and the failure is only logged.
                lResult = MakeFolderDirty(Me.Postoffice, UserName, "", RelativeFolderPath)
                Updated = True

                If lResult <> 0 Then
                    LogAction(11, "MESSAGE_READ-ERROR", Me.Postoffice, UserName, "Error " & lResult & " occurred when attempting to create a dirty folder notification flag:" & RelativeFolderPath & "\" & MessageID)
                End If

            End If
            ' The result is True from here on, even if errors were skipped under Resume Next
            ' during the read.
            GetMessage = True


            'Strip the trailing CrLfCrLf
            If Right(lPlainTextBody, 4) = vbCrLf & vbCrLf Then
                ' Dropping the last two characters turns one double line ending into a single one.
                ' For example, "Hi" followed by two CRLFs keeps one CRLF.
                lPlainTextBody = Left(lPlainTextBody, Len(lPlainTextBody) - 2)
            End If
            If Right(lMessageBody, 4) = vbCrLf & vbCrLf Then
                lMessageBody = Left(lMessageBody, Len(lMessageBody) - 2)
            End If


            ' Base64 is decoded after the trim, in the message's charset as quoted-printable text is.
            ' Convert.FromBase64String ignores the line breaks. If the text is not valid Base64, the
            ' error is skipped under Resume Next and the encoded text stays.
            If lIsPlainBase64Encoded Then
                lPlainTextBody = MakeUTF8ResponseString(LocalizeStringToByteArray(CharSet, System.Convert.FromBase64String(lPlainTextBody)), "")
            End If


            If lbIsMimeEncodedBody Then
                lMessageBody = MakeUTF8ResponseString(LocalizeStringToByteArray(CharSet, System.Convert.FromBase64String(lMessageBody)), "")
            End If

            ' With HTML formatting on, an HTML body goes through FilterHTML. lHTMLIsEncoded tells
            ' FilterHTML whether to decode quoted-printable, unless DecodeQuotedPrintable is
            ' False. Without an HTML body, the plain text gets its links highlighted.
            If HTMLFormattingEnabled Then
                If Len(lMessageBody) = 0 Then
                    If lbIsQuotedPrintableTextPlain = True Then
                        If DecodeQuotedPrintable = False Then
                            Me.Body = HilightLinks(lPlainTextBody)
                        Else
                            Me.Body = HilightLinks(MakeUTF8ResponseString(LocalizeStringToByteArray(CharSet, QuotedPrintableDecode(lPlainTextBody, False)), ""))
                        End If
                    Else
                        Me.Body = HilightLinks(lPlainTextBody)
                    End If
                Else
                    If DecodeQuotedPrintable = False Then
                        Me.Body = modProcessHTMLMail.FilterHTML(lMessageBody, False, Me.MessageID, Me.RelativeFolderPath, Me.CharSet, Me.gGetContentPagePath)
                    Else
                        Me.Body = modProcessHTMLMail.FilterHTML(lMessageBody, lHTMLIsEncoded, Me.MessageID, Me.RelativeFolderPath, Me.CharSet, Me.gGetContentPagePath)
                    End If
                End If
            Else
                'Handle quoted-printable
                If Len(lPlainTextBody) > 0 And lPlainTextBody <> vbCrLf Then

                    ' The plain body is preferred whenever it holds more than a lone CRLF. The
                    ' HTML body is only stripped of tags when the plain body is empty or just a
                    ' CRLF.
                    If (lbIsQuotedPrintableTextPlain = True) Then
                        If DecodeQuotedPrintable = False Then
                            Me.Body = HilightLinks(lPlainTextBody)
                        Else
                            Me.Body = HilightLinks(MakeUTF8ResponseString(LocalizeStringToByteArray(CharSet, QuotedPrintableDecode(lPlainTextBody, False)), ""))
                        End If
                    Else
                        Me.Body = HilightLinks(lPlainTextBody)
                    End If

                Else
                    'If we erred here, cause its a quoted printable message-just display the html version
                    If Len(lMessageBody) > 0 Then
                        'Means we'll want to do something different for a reply
                        If ComposeMode = True Then
                            'Here we want to check first that the result will
                            'be OK after Quoted Printable decoding
                            If lHTMLIsEncoded Then
                                If DecodeQuotedPrintable = False Then
                                    Me.Body = StripTags(lPlainTextBody, True)
                                Else
                                    Me.Body = StripTags(MakeUTF8ResponseString(LocalizeStringToByteArray(CharSet, QuotedPrintableDecode(lMessageBody, False)), ""), True)
                                End If
                            Else
                                ' ComposeMode decides the second StripTags argument: True in this
                                ' branch and False in the branch below.
                                Me.Body = StripTags(lMessageBody, True)
                            End If
                        Else
                            If lHTMLIsEncoded Then
                                If DecodeQuotedPrintable = False Then
                                    Me.Body = StripTags(lPlainTextBody, False)
                                Else
                                    Me.Body = StripTags(MakeUTF8ResponseString(LocalizeStringToByteArray(CharSet, QuotedPrintableDecode(lMessageBody, False)), ""), False)
                                End If
                            Else
                                Me.Body = StripTags(lMessageBody, False)
                            End If
                        End If

                    End If
                End If
            End If
        Else
            ' This is reached only when the message file does not exist.
            GetMessage = False
        End If

        ' The completion entry is logged for both an existing and a missing file. It is not logged
        ' on the ReadError path.
        LogAction(12, "COMPLETED-MESSAGE-READ", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID)
        Exit Function
ReadError:
        ' Only errors raised before the file check arrive here, because Resume Next is in force
        ' for the rest of the read.
        LogAction(11, "MESSAGE_READ-ERROR", Me.Postoffice, UserName, Err.Description & ":" & RelativeFolderPath & "\" & MessageID)
        GetMessage = False
        Exit Function
    End Function

End Class
End Namespace
