' Reads stored mail files from a post-office folder tree and handles basic mailbox actions on
' them. GetMessageSummary scans only the header block of a message file into the object's summary
' fields. FindNextboundary reads one MIME part at a time from an open reader: first the part's
' headers, then its body up to the next boundary line. It tracks the current and parent boundary
' through ByRef arguments, so callers must pass the same variables back on each call. The delete
' routines map a folder path to a directory under MAILROOT or PUBROOT, remove or move the files,
' and then invalidate the cached folder-size files.
Imports System.IO

Namespace Messages


Partial Public Class MailMessage

    ''' <summary>
    ''' Pulls one parameter value, such as boundary or charset, out of a block of header text. Three
    ''' patterns are tried in turn: a quoted value (label="..."), then label= up to the next ";",
    ''' then label= up to the line end. The header text is lowercased before searching, but
    ''' HeaderLabel is not, so callers must pass a lowercase label. Because the text is lowercased,
    ''' the returned value is lowercase too.
    ''' </summary>
    Private Function GetHeaderSubItem(ByVal BoundaryHeaders As String, ByVal HeaderLabel As String) As String
        Dim StartStr As String
        Dim EndStr As String
        Dim SearchStr As String
        Dim iPosn As Integer
        Dim ListDelim As String

        SearchStr = LCase(BoundaryHeaders)

        StartStr = HeaderLabel & "=" & Chr(34)
        EndStr = Chr(34)

        ' For example, a header containing Boundary="AbC" is searched as boundary="abc" and yields
        ' abc.
        GetHeaderSubItem = GetSubString(SearchStr, StartStr, EndStr)
        If GetHeaderSubItem = "" Then
            SearchStr = LCase(BoundaryHeaders)
            StartStr = HeaderLabel & "="
            EndStr = ";"
            GetHeaderSubItem = GetSubString(SearchStr, StartStr, EndStr)
            If GetHeaderSubItem = "" Then

                SearchStr = LCase(BoundaryHeaders)
                StartStr = HeaderLabel & "="
                EndStr = vbCrLf
                ' This third pattern finds a value that ends its line with no ";" after it.
                ' Callers append a CRLF to the header text so that a value on the last line still
                ' has an end marker.
                GetHeaderSubItem = GetSubString(SearchStr, StartStr, EndStr)
            Else


                ' A ";" search can run past the end of the value's own line when the next ";" is
                ' on a later line. The match is therefore passed to GetListItem with a CRLF
                ' delimiter and position 1.
                ListDelim = vbCrLf
                iPosn = 1
                GetHeaderSubItem = GetListItem(GetHeaderSubItem, ListDelim, iPosn)

            End If

        End If
    End Function


    ''' <summary>
    ''' Every result comes back through the ByRef arguments. bAttachment is a string that holds
    ''' "True" or "False" (CStr of a Boolean), not a Boolean. On return, sNextBoundary holds the
    ''' boundary of the next part, and sExtraLine holds the boundary line that stopped the read.
    ''' </summary>
    Private Function FindNextboundary(ByRef FilePointer As StreamReader, _
                                      ByRef sContent As String, _
                                      ByRef sContentType As String, _
                                      ByRef sContentDisposition As String, _
                                      ByRef sNextBoundary As String, _
                                      ByRef sCharset As String, _
                                      ByRef sEncoding As String, _
                                      ByRef IsNestedHeader As Boolean, _
                                      ByRef sExtraLine As String, _
                                      ByRef bCopyFile As Boolean, _
                                      ByRef OutfilePointer As StreamWriter, _
                                      ByRef bAttachment As String, _
                                      ByRef sParentMIMEBoundary As String)

        ' When set, the body lines are still read (and copied if copying is on) up to the
        ' boundary, but they are not added to sContent.
        Dim iSkipBecauseAttachment As Boolean

        Dim TestStr As String
        Dim BoundaryStr As String

        Dim TimeOut As Single
        Dim MaxMessageCalcTime As Single

        Dim LineStr As String
        Dim SectionHeaders As String
        Dim EndOfSectionHeaders As Boolean
        Dim UpcasedLineStr As String
        Dim AttachmentStr As String
        Dim HeaderLine As String

        MaxMessageCalcTime = GetMaxMessageCalcTime()

        iSkipBecauseAttachment = False

        sContent = ""
        sContentDisposition = ""
        sEncoding = ""
        EndOfSectionHeaders = False
        SectionHeaders = ""

        ' The headers of a part end at the first empty line. Lines before it are joined with CRLF.
        ' If the stream ends first, no blank line is seen and nothing is copied.
        Do Until EndOfSectionHeaders Or FilePointer.Peek = -1
            LineStr = FilePointer.ReadLine

            If Len(LineStr) > 0 Then
                If Len(SectionHeaders) = 0 Then
                    SectionHeaders = LineStr

                Else
                    SectionHeaders = SectionHeaders & vbCrLf & LineStr

                End If
            Else
                EndOfSectionHeaders = True
                If bCopyFile Then
                    ' WriteLine after the added CRLF also writes the blank separator line to the
                    ' copy.
                    OutfilePointer.WriteLine(SectionHeaders & vbCrLf)
                End If
            End If
        Loop
        ' With no headers at all, sContentType is never assigned, so it keeps whatever value the
        ' caller passed in.
        If Len(SectionHeaders) > 0 Then
            ' Get the Content-Type header

            UpcasedLineStr = "Content-Type: "
            HeaderLine = ";"

            ' GetSubString is called on the original-case headers here, so the label must match
            ' "Content-Type: " exactly.
            sContentType = LCase(GetSubString(SectionHeaders, UpcasedLineStr, HeaderLine))


            ' An empty result or one that contains CRLF means no ";" followed the type on its own
            ' line. The value is then read again, up to the line end, so that "Content-Type:
            ' text/plain" with no parameters gives text/plain.
            If Len(sContentType) = 0 Or InStr(1, sContentType, vbCrLf) > 0 Then
                TestStr = SectionHeaders & vbCrLf
                UpcasedLineStr = "Content-Type: "
                HeaderLine = vbCrLf

                sContentType = LCase(GetSubString(TestStr, UpcasedLineStr, HeaderLine))
            End If

            BoundaryStr = GetHeaderSubItem(LCase(SectionHeaders) & vbCrLf, "boundary")


            ' A part that declares its own boundary starts a nested level. The boundary in use
            ' until now is saved as the parent, so the closing boundary in the body loop can
            ' restore it.
            If Len(BoundaryStr) > 0 Then
                If BoundaryStr <> sNextBoundary Then
                    sParentMIMEBoundary = sNextBoundary
                End If
                sNextBoundary = BoundaryStr
            End If

        End If
        ' The part is classified only while bAttachment is not already "True". If it arrives as
        ' "True", this block is skipped and iSkipBecauseAttachment stays False.
        If bAttachment <> "True" Then
            ' An embedded message counts as an attachment, and its text is not collected.
            If LCase(sContentType) = "message/rfc822" Then

                bAttachment = CStr(True)
                iSkipBecauseAttachment = True

            Else
                TestStr = SectionHeaders & vbCrLf
                UpcasedLineStr = "Content-Disposition: "
                HeaderLine = vbCrLf

                AttachmentStr = GetSubString(TestStr, UpcasedLineStr, HeaderLine)

                ' The "attachment" match ignores case and can appear anywhere in the
                ' Content-Disposition value. For example, "Attachment; filename=x" gives "True".
                bAttachment = CStr(InStr(1, AttachmentStr, "attachment", vbTextCompare) > 0)

                If bAttachment <> "True" Then
                    Select Case LCase(sContentType)
                        Case Is = "text/plain"

                        Case Is = "text/html"

                        ' With an empty type and no headers, SectionHeaders is set to a single
                        ' space. This lets the body loop's Len(SectionHeaders) > 0 test pass, so a
                        ' headerless part is still gathered as content.
                        Case Is = ""
                            If Len(SectionHeaders) = 0 Then
                                SectionHeaders = " "
                            End If
                        Case Is = "multipart/alternative"
                            If Len(SectionHeaders) = 0 Then
                                SectionHeaders = " "
                            End If
                        Case Is = "multipart/related"
                            If Len(SectionHeaders) = 0 Then
                                SectionHeaders = " "
                            End If
                        Case Is = "multipart/report"
                            If Len(SectionHeaders) = 0 Then
                                SectionHeaders = " "
                            End If

                        ' Any type that is not text or one of the listed multipart types is
                        ' treated as an attachment, and its body is skipped.
                        Case Else
                            bAttachment = CStr(True)
                            iSkipBecauseAttachment = True
                    End Select
                Else
                    iSkipBecauseAttachment = True
                End If
            End If
        End If

        TestStr = SectionHeaders & vbCrLf
        UpcasedLineStr = "Content-Transfer-Encoding: "
        HeaderLine = vbCrLf

        ' The encoding is returned as written in the header and is not lowercased.
        sEncoding = GetSubString(TestStr, UpcasedLineStr, HeaderLine)


        sCharset = GetHeaderSubItem(LCase(SectionHeaders) & vbCrLf, "charset")

        ' Timer gives seconds since midnight. The gap from this start value is compared against
        ' MaxMessageCalcTime on each collected line.
        TimeOut = Timer

        Do While FilePointer.Peek <> -1
            LineStr = FilePointer.ReadLine
            If bCopyFile Then
                OutfilePointer.WriteLine(LineStr)
            End If

            ' Without a boundary, every remaining line of the stream belongs to this part.
            If Len(sNextBoundary) > 0 Then
                ' The closing form "--b--" must be tested first, because it also starts with "--b"
                ' and would otherwise match the plain separator. Both tests ignore case and must
                ' match at column 1. A closing boundary ends the nested level, so sNextBoundary
                ' falls back to the saved parent.
                If InStr(1, LineStr, "--" & sNextBoundary & "--", vbTextCompare) = 1 Then
                    sNextBoundary = sParentMIMEBoundary
                    Exit Do
                ElseIf InStr(1, LineStr, "--" & sNextBoundary, vbTextCompare) = 1 Then
                    Exit Do
                End If
            End If


            If Not iSkipBecauseAttachment And Len(SectionHeaders) > 0 Then


                ' Only text/plain, text/html and untyped parts are collected. Lines are joined
                ' with CRLF, with no leading separator before the first line.
                Select Case LCase(sContentType)
                    Case Is = "text/plain"
                        If Len(sContent) = 0 Then
                            sContent = LineStr

                        Else
                            sContent = sContent & vbCrLf & LineStr

                        End If
                    Case Is = "text/html"
                        If Len(sContent) = 0 Then
                            sContent = LineStr

                        Else
                            sContent = sContent & vbCrLf & LineStr

                        End If
                    Case Is = ""
                        If Len(sContent) = 0 Then
                            sContent = LineStr

                        Else
                            sContent = sContent & vbCrLf & LineStr
                        End If


                End Select


                ' After the time limit is exceeded, the read is logged once and the skip flag is
                ' set. The rest of the part is still read to its boundary, so the stream ends up
                ' at the right place for the next call.
                If Timer - TimeOut > MaxMessageCalcTime Then
                    On Error Resume Next
                    Console.WriteLine("ME Webmail message read timeout. PO:" & Me.Postoffice & " MB:" & UserName & " ID:" & Me.MessageID, 1)
                    iSkipBecauseAttachment = True

                End If

            End If


        Loop
        ' After the loop, LineStr is the boundary line that ended it, or the last line read if the
        ' stream ran out.
        sExtraLine = LineStr

    End Function

    ''' <summary>
    ''' Resets every summary field to empty, zero or False before a new message is read, so no
    ''' values from an earlier message are left behind.
    ''' </summary>
    Public Function ClearMessageDetails()
        Me.ToRecipients = ""
        Me.CCRecipients = ""
        Me.BCCRecipients = ""
        Me.FromRecipients = ""
        Me.ReplyTo = ""
        Me.Size = 0
        Me.Subject = ""
        Me.Body = ""
        Me.Importance = ""
        Me.FlagStatus = ""
        Me.Attachment = False
        Me.MessageDate = ""
        Me.Received = ""
        Me.Recipient = ""
        Me.MessageHeader = ""
        Me.CharSet = ""
    End Function

    ''' <summary>
    ''' Fills the summary fields from the header block of the message file named by MessageID. The
    ''' message body is not read. Returns True when the file exists and was scanned. Returns False,
    ''' the default, when any path part contains "..", when the file is missing, or when an error
    ''' occurs.
    ''' </summary>
    Public Function GetMessageSummary() As Boolean

        Dim HeaderLine As String

        Dim MailboxPath As String
        Dim MessagePath As String

        Dim FilePtr As StreamReader
        Dim HeaderToken As String
        Dim ReceivedBlockFound As Boolean


        Dim sTmp As String


        If InStr(1, Me.Postoffice, "..") <> 0 Then Exit Function
        If InStr(1, UserName, "..") <> 0 Then Exit Function
        If InStr(1, Me.RelativeFolderPath, "..") <> 0 Then Exit Function
        If InStr(1, Me.MessageID, "..") <> 0 Then Exit Function

        LogAction(8, "MESSAGE-GETSUMMARY", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)
        ' This handler covers only the steps before the file is opened. The later On Error Resume
        ' Next replaces it, so errors after that point are caught by the Err.Number test inside
        ' the loop.
        On Error GoTo Problem

        ClearMessageDetails()

        ' The message is unread ("0") unless an X-READ header of exactly 1 is found.
        Me.FlagStatus = "0"
        ReceivedBlockFound = False

        MailboxPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath

        MessagePath = MailboxPath & "\" & MessageID
        Me.Attachment = False

        If System.IO.File.Exists(MessagePath) Then

            On Error Resume Next
            Dim fio As FileInfo
            fio = New FileInfo(MessagePath)

            ' Size is the length of the whole file in bytes, not just the headers.
            Me.Size = fio.Length

            FilePtr = New StreamReader(MessagePath, System.Text.Encoding.Default)

            HeaderLine = FilePtr.ReadLine
            Me.MessageHeader = HeaderLine

            ' The loop never advances by itself. Each Case branch reads the next line, and each
            ' line read is appended to MessageHeader. The loop stops at the header-end line or
            ' when nothing is left to read after the current line.
            Do Until EndOfHeader(HeaderLine) Or FilePtr.Peek = -1


                ' Under Resume Next, a failed read leaves Err set. The check at the top of the
                ' next pass closes the file and reports failure.
                If Err.Number <> 0 Then
                    GetMessageSummary = False
                    FilePtr.Close()
                    Exit Function
                End If

                ' The token includes the colon, so Mid from Len(token)+1 gives the rest of the
                ' line, including any leading space.
                HeaderToken = GetHeaderToken(HeaderLine)

                Select Case UCase(HeaderToken)
                    Case Is = "TO:"
                        ' Read the data from the TO: header
                        Me.Recipient = Mid$(HeaderLine, Len(HeaderToken) + 1)
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                        ' Continuation lines begin with a tab or space. Each one is trimmed, its
                        ' tabs are removed, and it is appended with no separator. For example,
                        ' "To: a@x," followed by "\tb@y" becomes " a@x,b@y".
                        Do While (Left(HeaderLine, 1) = vbTab Or Left(HeaderLine, 1) = " ") And Not EndOfHeader(HeaderLine) And FilePtr.Peek <> -1
                            Me.Recipient = Me.Recipient & Replace(Trim(HeaderLine), vbTab, "")
                            HeaderLine = FilePtr.ReadLine
                            Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                        Loop
                        Me.ToRecipients = Me.Recipient
                    Case Is = "CC:"
                        Me.CCRecipients = Mid$(HeaderLine, Len(HeaderToken) + 1)
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                        Do While (Left(HeaderLine, 1) = vbTab Or Left(HeaderLine, 1) = " ") And Not EndOfHeader(HeaderLine) And FilePtr.Peek <> -1
                            Me.CCRecipients = Me.CCRecipients _
                                            & Replace(Trim(HeaderLine), vbTab, "")
                            HeaderLine = FilePtr.ReadLine
                            Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                        Loop
                    Case Is = "SUBJECT:"
                        ' Each piece of the subject is MIME-decoded and then HTML-encoded before
                        ' it is stored, so Subject is ready to display as HTML.
                        Me.Subject = HTMLEncode(DecodeMIMEHeader(Mid$(HeaderLine, Len(HeaderToken) + 1), ""))
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                        Do While (Left(HeaderLine, 1) = vbTab Or Left(HeaderLine, 1) = " ") And Not EndOfHeader(HeaderLine) And FilePtr.Peek <> -1
                            Me.Subject = Me.Subject & HTMLEncode(DecodeMIMEHeader(Replace(Trim(HeaderLine), vbTab, ""), ""))
                            HeaderLine = FilePtr.ReadLine
                            Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                        Loop
                    Case Is = "IMPORTANCE:"
                        Me.Importance = Mid$(HeaderLine, Len(HeaderToken) + 1)
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                    Case Is = "X-READ:"
                        If Trim(Mid$(HeaderLine, Len(HeaderToken) + 1)) = "1" Then
                            Me.FlagStatus = "1"
                        Else
                            Me.FlagStatus = "0"
                        End If
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                    Case Is = "CONTENT-TYPE:"
                        sTmp = Mid$(HeaderLine, Len(HeaderToken) + 1)
                        ' A message is flagged as having an attachment when its top-level type is
                        ' multipart/mixed or any application/ type. Other multipart types do not
                        ' set the flag.
                        Me.Attachment = InStr(1, sTmp, "multipart/mixed", vbTextCompare) > 0
                        If Me.Attachment = False Then
                            Me.Attachment = InStr(1, sTmp, "application/", vbTextCompare) > 0
                        End If
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                    Case Is = "FROM:"
                        Me.FromRecipients = DecodeMIMEHeader(Mid$(HeaderLine, Len(HeaderToken) + 1), "")
                        Me.FromRecipients = SplitAddresses(Me.FromRecipients)
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                    Case Is = "DATE:"
                        Me.MessageDate = Mid$(HeaderLine, Len(HeaderToken) + 1)
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                    ' Later Received headers are not folded, so their continuation lines go
                    ' through the Case Else branch.
                    Case Is = "RECEIVED:"
                        ' Only the first Received header, the top-most, is kept in Received. Later
                        ' ones go only into the header text.
                        If Not ReceivedBlockFound Then
                            Me.Received = Mid$(HeaderLine, Len(HeaderToken) + 1)
                            HeaderLine = FilePtr.ReadLine
                            Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                            Do While (Left(HeaderLine, 1) = vbTab Or Left(HeaderLine, 1) = " ") And Not EndOfHeader(HeaderLine) And FilePtr.Peek <> -1
                                Me.Received = Me.Received & Replace(Trim(HeaderLine), vbTab, "")
                                HeaderLine = FilePtr.ReadLine
                                Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                            Loop
                            ReceivedBlockFound = True
                        Else
                            HeaderLine = FilePtr.ReadLine
                            Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                        End If

                    Case Else
                        HeaderLine = FilePtr.ReadLine
                        Me.MessageHeader = Me.MessageHeader & vbCrLf & HeaderLine
                End Select
            Loop
            On Error Resume Next
            ' Without any Received header, the Date header value is used instead.
            If Len(Me.Received) = 0 Then
                Me.Received = Me.MessageDate
            End If

            FilePtr.Close()
            FilePtr = Nothing
            fio = Nothing
            GetMessageSummary = True
        Else
            GetMessageSummary = False
        End If

        LogAction(8, "COMPLETED-MESSAGE-GETSUMMARY", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)
        Exit Function

Problem:
        GetMessageSummary = False

        Dim Issue As String
        Issue = Err.Description

        LogAction(11, "MESSAGE-GETSUMMARY_ERROR", Me.Postoffice, UserName, Issue, 0, 0)


    End Function

    ''' <summary>
    ''' Deletes the single file MessageID from the folder. Returns 1 on success. Returns 0 on
    ''' failure, because False converts to 0, or on an early exit for a path containing "..".
    ''' </summary>
    Public Function DeleteMessage() As Integer

        If InStr(1, Me.Postoffice, "..") <> 0 Then Exit Function
        If InStr(1, UserName, "..") <> 0 Then Exit Function
        If InStr(1, RelativeFolderPath, "..") <> 0 Then Exit Function
        If InStr(1, MessageID, "..") <> 0 Then Exit Function

        On Error Resume Next
        LogAction(9, "MESSAGE-DELETE", Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)

        Dim MailboxPath As String
        ' Folders under \PUBLIC map to PUBROOT instead of the user's MAILROOT folder. Mid(..., 8)
        ' drops the seven characters of "\PUBLIC", so "\PUBLIC\Sales" keeps "\Sales".
        If InStr(1, UCase(RelativeFolderPath), "\PUBLIC") = 1 Then
            If UCase(RelativeFolderPath) = "\PUBLIC" Then
                MailboxPath = GetPostofficeRootPath() & "\PUBROOT"
            Else
                MailboxPath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPath, 8)
            End If
        Else
            MailboxPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath
        End If

        ' Under Resume Next, a failed Kill only sets Err. That is checked next to choose the
        ' result.
        Kill(MailboxPath & "\" & MessageID)
        If Err.Number <> 0 Then
            Console.WriteLine("CylaTia Webmail could not delete file:" & GetPostofficeRootPath() & _
                              "\MAILROOT\" & UserName & RelativeFolderPath & "\" & MessageID)
            LogAction(9, "MESSAGE-DELETE-FAILED", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)
            DeleteMessage = False
        Else

            LogAction(9, "MESSAGE-DELETE-SUCCEEDED", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)

            ' Marks the folder dirty and then removes the cached _DIRSIZE.TMP size files. Errors
            ' from missing size files are ignored, because the result is already set.
            MakeFolderDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPath) ' Root folder is the "RelativePath" item

            ' Delete any _DIRSIZE.TMP files if the operation has been successful
            Kill(GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\_DIRSIZE.TMP")
            ' Delete from inbox also
            If InStr(1, RelativeFolderPath, "inbox", vbTextCompare) <> 0 Then
                ' Any folder path that contains "inbox", in any case, also clears the INBOX size
                ' cache.
                Kill(GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\INBOX\_DIRSIZE.TMP")
            End If

            DeleteMessage = 1
        End If
        LogAction(12, "COMPLETED-MESSAGE-DELETE", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)

    End Function

    ''' <summary>
    ''' Empties the folder. Files in Deleted Items are erased outright. In any other folder, each
    ''' .MAI file is moved into the user's Deleted Items folder. The result is Err.Number = 0 stored
    ''' in an Integer, so it is -1 on success and 0 on failure.
    ''' </summary>
    Public Function DeleteMessages() As Integer
        Dim MailboxPath As String

        Dim FileNames As String

        If InStr(1, Me.Postoffice, "..") <> 0 Then Exit Function
        If InStr(1, UserName, "..") <> 0 Then Exit Function
        If InStr(1, RelativeFolderPath, "..") <> 0 Then Exit Function

        On Error Resume Next
        LogAction(9, "MESSAGE-MULTI-DELETE", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)

        If InStr(1, UCase(RelativeFolderPath), "\PUBLIC") = 1 Then
            If UCase(RelativeFolderPath) = "\PUBLIC" Then
                MailboxPath = GetPostofficeRootPath() & "\PUBROOT"
            Else
                MailboxPath = GetPostofficeRootPath() & "\PUBROOT\" & Mid(RelativeFolderPath, 8)
            End If
        Else
            MailboxPath = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath
        End If

        Select Case UCase(RelativeFolderPath)
            Case Is = "\DELETED ITEMS"
                ' Dir is checked first so that an empty folder does not make Kill raise an error
                ' and set Err.
                If Dir(MailboxPath & "\*.MAI") <> "" Then Kill(MailboxPath & "\*.MAI")
                FileNames = "*"
            Case Else
                Dim MailboxTo As String
                MailboxTo = GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\Deleted Items"
                Dim fld As String
                Dim Folders() As String
                Dim I As Integer
                ' Only files directly in the folder are listed. Subfolders are not visited. Under
                ' Resume Next, a failed Move leaves Err set and the loop goes on to the next file.
                Folders = System.IO.Directory.GetFiles(MailboxPath)

                For I = 0 To Folders.Length - 1
                    fld = Folders(I)
                    If fld Like "*.MAI" Then
                        System.IO.File.Move(fld, MailboxTo & "\" & System.IO.Path.GetFileName(fld))

                        If FileNames = "" Then
                            FileNames = System.IO.Path.GetFileName(fld)
                        Else
                            FileNames = FileNames & "," & System.IO.Path.GetFileName(fld)
                        End If
                    End If
                Next
        End Select
        ' Any error so far means the folder is not marked dirty and the size caches are kept.
        If Err.Number <> 0 Then

            Console.WriteLine("CylaTia Webmail could not delete files from:" & GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath)

        Else

            MakeFolderDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPath) ' Root folder is the "RelativePath" item
            ' Delete any _DIRSIZE.TMP files if the operation has been successful
            Kill(GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\_DIRSIZE.TMP")
            ' Delete from inbox also
            If InStr(1, RelativeFolderPath, "inbox", vbTextCompare) <> 0 Then
                Kill(GetPostofficeRootPath() & "\MAILROOT\" & UserName & "\INBOX\_DIRSIZE.TMP")
            End If
            ' As in DeleteMessage, a missing _DIRSIZE.TMP does not change the result.
            Err.Clear()

        End If
        ' In VB, True stored in an Integer gives -1, so success returns -1 here.
        DeleteMessages = Err.Number = 0
        LogAction(12, "DEBUG-MESSAGE-MULTI-DELETE", Me.Postoffice, UserName, RelativeFolderPath & "\" & MessageID, 0, 0)


    End Function

    ''' <summary>
    ''' Returns a fresh boundary string from GetBoundary, for use when a new multipart message is
    ''' built.
    ''' </summary>
    Public Function GetNewMIMEBoundary() As String
        Dim NewBoundary As String

        NewBoundary = GetBoundary()


        GetNewMIMEBoundary = NewBoundary
    End Function

    ''' <summary>
    ''' Turns each CRLF into &lt;BR&gt;. For example, "a" CRLF "b" becomes "a&lt;BR&gt;b". Lone CR
    ''' or LF characters are left as they are.
    ''' </summary>
    Public Function FormatStringAsHTML(ByVal InString As String) As String
        Dim HTMLStr As String

        HTMLStr = Replace(InString, vbCrLf, "<BR>")
        FormatStringAsHTML = HTMLStr

    End Function

    ''' <summary>
    ''' Turns each &lt;BR&gt; back into CRLF. The match is case-sensitive, so &lt;br&gt; is not
    ''' changed.
    ''' </summary>
    Public Function FormatHTMLAsString(ByVal InString As String) As String
        Dim HTMLStr As String

        HTMLStr = Replace(InString, "<BR>", vbCrLf)
        FormatHTMLAsString = HTMLStr

    End Function

    ''' <summary>
    ''' Trims the list, turns tabs into commas, and escapes the angle brackets. For example, "Ann
    ''' &lt;a@x&gt;" becomes "Ann &amp;lt;a@x&amp;gt;".
    ''' </summary>
    Public Function FormatAddressListAsHTML(ByVal AddressList As String) As String
        Dim sCCAddressList As String

        AddressList = Trim(AddressList)
        sCCAddressList = Replace(AddressList, Chr(9), ",")
        sCCAddressList = Replace(sCCAddressList, "<", "&lt;")
        sCCAddressList = Replace(sCCAddressList, ">", "&gt;")
        FormatAddressListAsHTML = sCCAddressList
    End Function

    ''' <summary>
    ''' Turns &amp;lt; and &amp;gt; back into angle brackets. Tabs are also turned into commas here,
    ''' so a list with tabs does not come back unchanged after a round trip through
    ''' FormatAddressListAsHTML.
    ''' </summary>
    Public Function FormatAddressListAsNormal(ByVal AddressList As String) As String
        Dim sCCAddressList As String

        AddressList = Trim(AddressList)
        sCCAddressList = Replace(AddressList, Chr(9), ",")
        sCCAddressList = Replace(sCCAddressList, "&lt;", "<")
        sCCAddressList = Replace(sCCAddressList, "&gt;", ">")
        FormatAddressListAsNormal = sCCAddressList
    End Function

End Class

End Namespace
