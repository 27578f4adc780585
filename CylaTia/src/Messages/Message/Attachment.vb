Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Web

Namespace Messages.Message
''' <summary>
''' Finds one part of a stored mail message file and streams its decoded bytes into an HttpResponse,
''' and also offers Base64 encoding helpers. Callers set Postoffice, UserName, RelativeFolderPath,
''' MessageID and either AttachmentFileName or ContentID/ContentLocation, then call GetAttachment or
''' GetContent. Both reject path pieces containing "..", build the file path under the postoffice
''' root, read the header block and walk MIME boundaries kept in a string stack until a part
''' matches. Part header values are parked in class fields that DecodeBinHexAttachment and
''' UUDecodeAttachment read back. EncodeFromFile goes the other way, wrapping a file's Base64 at 76
''' characters.
''' </summary>
Public Class Attachment
    ''' <summary>
    ''' Line width used by Base64ToMIMEString when wrapping encoded text; k_lMaxBytesPerLine holds
    ''' the same 76 counted in UTF-16 bytes.
    ''' </summary>
    Private Const MIME_CHAR_LIMIT As Integer = 76
    Private Const ForWriting As Short = 2
    Private Const ForReading As Short = 1
    ''' <summary>
    ''' Declares kernel32's RtlMoveMemory under the name CopyMemory; every argument is passed as a
    ''' plain 32-bit integer taken as an address or a byte count, not as a managed array.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As Integer, ByVal Source As Integer, ByVal Length As Integer)
    Private psError As String
    ''' <summary>
    ''' Holds only the most recently read boundary; each value read is also pushed onto the method's
    ''' local boundary stack, which is what the line tests actually use.
    ''' </summary>
    Private ContentBoundary As String
    Private BoundaryContentDisposition As String
    ''' <summary>
    ''' Name of the part currently being examined, reset for each part: GetAttachment fills it from
    ''' the disposition filename or a Subject-based .eml name, GetContent from Content-ID or
    ''' filename, and UUDecodeAttachment overwrites it from "begin" lines. DecodeBinHexAttachment
    ''' compares it with the requested name, so it must be set before that call.
    ''' </summary>
    Private ContentDepositionFileName As String
    ''' <summary>
    ''' Transfer encoding of the last part examined, readable through
    ''' BoundaryContentTransferEncoding after a call returns.
    ''' </summary>
    Private mBoundaryContentTransferEncoding As String
    Private mContentType As String
    Private mPostOffice As String
    Private mUsername As String
    Private mRelativeFolderPath As String
    Private mMessageID As String
    Private mAttachmentFileName As String
    Private mEncodedAttachmentData As String
    ''' <summary>
    ''' Set to the matched part's sub-headers, or to the whole message header block in the
    ''' single-part branch, only when a part is found; otherwise it keeps whatever an earlier call
    ''' left.
    ''' </summary>
    Private mAttachmentHeaders As String
    ''' <summary>
    ''' When non-empty, GetPostofficeRootPath returns this value without consulting configuration;
    ''' when empty, the looked-up root is cached here.
    ''' </summary>
    Public PostofficeRootPath As String
    Public ContentID As String
    Public ContentLocation As String
    ''' <summary>
    ''' When numeric, picks the Nth part (counting from 1) that matches the requested name or id;
    ''' when empty or non-numeric the first match wins.
    ''' </summary>
    Public SequenceID As String
    Public ReadOnly Property AttachmentError() As String
        Get
            AttachmentError = psError
        End Get
    End Property
    ''' <summary>
    ''' Used both to look up the postoffice root and as the postoffice value in log entries.
    ''' </summary>
    Public Property Postoffice() As String
        Get
            Postoffice = mPostOffice
        End Get
        Set(ByVal Value As String)
            mPostOffice = Value
        End Set
    End Property
    Public WriteOnly Property UserName() As String
        Set(ByVal Value As String)
            mUsername = Value
        End Set
    End Property
    Public WriteOnly Property RelativeFolderPath() As String
        Set(ByVal Value As String)
            mRelativeFolderPath = Value
        End Set
    End Property
    ''' <summary>
    ''' File name of the message inside the resolved folder; it is appended as the last path
    ''' segment.
    ''' </summary>
    Public WriteOnly Property MessageID() As String
        Set(ByVal Value As String)
            mMessageID = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored name run through DecodeMIMEHeader, but every match in this
    ''' class uses the raw stored value, so callers must set the name exactly as it appears in the
    ''' part headers (case is ignored).
    ''' </summary>
    Public Property AttachmentFileName() As String
        Get
            Dim sResult As String
            Dim iPos As String
            sResult = DecodeMIMEHeader(mAttachmentFileName, iPos)
            AttachmentFileName = sResult
        End Get
        Set(ByVal Value As String)
            mAttachmentFileName = Value
        End Set
    End Property
    Public ReadOnly Property EncodedAttachmentData() As String
        Get
            EncodedAttachmentData = mEncodedAttachmentData
        End Get
    End Property
    ''' <summary>
    ''' Only meaningful after GetAttachment or GetContent returns True.
    ''' </summary>
    Public ReadOnly Property AttachmentHeaders() As String
        Get
            AttachmentHeaders = mAttachmentHeaders
        End Get
    End Property
    Public ReadOnly Property ContentType() As String
        Get
            ContentType = mContentType
        End Get
    End Property
    Public ReadOnly Property BoundaryContentTransferEncoding() As String
        Get
            BoundaryContentTransferEncoding = mBoundaryContentTransferEncoding
        End Get
    End Property
    ''' <summary>
    ''' Writes the requested attachment's decoded bytes to oResponse as they are decoded and returns
    ''' True once a matching part has been written; the path checks and the error handler leave it
    ''' False. Because output is written line by line, a failure midway leaves partial data already
    ''' sent to the response.
    ''' </summary>
    Public Function GetAttachment(ByRef oResponse As HttpResponse) As Boolean

        Dim iMessageLine As Integer
        Dim iMimeAttachmentCount As Integer
        Dim iTNEFAttachmentCount As Integer

        Dim sPostofficeRoot As String
        Dim sFullMessagePath As String
        Dim sMessage As String
        Dim sSearchFileName As String
        Dim sLineData As String

        Dim sMimeHeaders As String
        Dim sContentType As String
        Dim sAttachmentType As String
        Dim sContentTransferEncoding As String
        Dim sFilename As String
        Dim sQuotedPrintableLine As String

        Dim mbFoundAttachment As Boolean
        Dim mbBodySeparatorExists As Boolean
        Dim mbFound As Boolean
        Dim mbBodyExists As Boolean
        Dim mbIsUUEncoded As Boolean
        Dim mbIsMime As Boolean

        Dim sRecordBoundary As String
        Dim mFile As StreamReader
        Dim sMimeRecordData As String

        mbBodyExists = False

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, Postoffice, "..") <> 0) Then
            ' Each of the four caller-supplied path pieces is rejected if it contains "..", since
            ' all of them are concatenated into the file path; assigning Nothing to the Boolean
            ' result makes it False.
            GetAttachment = Nothing
            Exit Function
        End If

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, mUsername, "..") <> 0) Then
            GetAttachment = Nothing
            Exit Function
        End If

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, mRelativeFolderPath, "..") <> 0) Then
            GetAttachment = Nothing
            Exit Function
        End If

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, mMessageID, "..") <> 0) Then
            GetAttachment = Nothing
            Exit Function
        End If

        sPostofficeRoot = GetPostofficeRootPath()

        'now we have to parse the relative folder path and determine
        'if we are dealing with the public folder root or a user folder.
        If (InStr(1, UCase(mRelativeFolderPath), "\PUBLIC") = 1) Then
            'ok, a relative folder path of "\PUBLIC" means a public folder root.
            If UCase(mRelativeFolderPath) = "\PUBLIC" Then
                'now we know we are dealing with the root public folder.
                sFullMessagePath = sPostofficeRoot & "\PUBROOT"
            Else
                'this is a subfolder of the public root folder
                sFullMessagePath = sPostofficeRoot & "\PUBROOT\" & Mid(mRelativeFolderPath, 8)
            End If
        Else
            'must be a mailbox folder.
            sFullMessagePath = sPostofficeRoot & "\MAILROOT\" & mUsername & mRelativeFolderPath
        End If
        'add the message part of the file.
        sFullMessagePath = sFullMessagePath & "\" & mMessageID

        'now we can try to read the file.
        On Error GoTo 0
        ' Error trapping is switched off just before this line, so a missing or unreadable message
        ' file raises to the caller instead of reaching Error_Handler.
        mFile = New StreamReader(sFullMessagePath, System.Text.Encoding.Default)
        If (Err.Number = 0) Then
            ' From here any runtime error jumps to Error_Handler, which closes the file and logs
            ' the failure.
            On Error GoTo Error_Handler
            'the stream data is now held in mfile. start reading out data.
            mbBodySeparatorExists = False
            ' Reads header lines up to the first empty line, storing each with CRLF so later
            ' searches can use CRLF as an end marker; folded continuation lines stay separate
            ' lines.
            While (mbBodySeparatorExists = False) And (mFile.Peek <> -1)
                sMessage = mFile.ReadLine
                'test if this line is a separator line.
                If (Len(sMessage) > 0) Then
                    sMimeHeaders = sMimeHeaders & sMessage & vbCrLf
                Else
                    mbBodySeparatorExists = True
                End If
            End While
            ' The leading CRLF anchors the match to the start of a header line, so a name such as
            ' X-Content-Type: does not match; the value ends at the first ";".
            mContentType = GetSubString(sMimeHeaders, vbCrLf & "Content-Type: ", ";")

            mbIsUUEncoded = CBool(LCase(mContentType) <> "text/plain")
            mbIsMime = False
            ' Under Option Compare Text this InStr ignores case; a top-level attachment
            ' disposition sends a non-multipart message to the single-part branch whatever its
            ' type.
            If InStr(1, sMimeHeaders, "Content-Disposition: attachment") <> 0 Then
                mbIsMime = True
            End If

            If LCase(mContentType) Like "multipart/*" Then

                ' sRecordBoundary acts as a stack of every boundary seen, held in one string
                ' passed by reference; nothing in this method removes entries, so a line matching
                ' an outer boundary also ends an inner part.
                ContentBoundary = GetAttributeFromHeader(sMimeHeaders, "content-type:", "boundary")
                AddBoundaryToStack(ContentBoundary, sRecordBoundary)

                ' Only a boundary line starts part processing; preamble text and bodies of parts
                ' that did not match are read past here.
                While mFile.Peek <> -1
                    sMessage = mFile.ReadLine()
                    If BoundaryExistsInStack(sMessage, sRecordBoundary) = True Then
                        'we have found the boundary but we need to read the second subheader.
                        mbFoundAttachment = False
                        sContentType = ""
                        ' ReadLine strips the line terminator and one CRLF is added back, so an
                        ' empty line becomes exactly CRLF and InStr returns 1, ending the
                        ' sub-headers; any non-empty line gives a later position and is kept.
                        While (mbFoundAttachment = False) And (mFile.Peek <> -1)
                            sMessage = mFile.ReadLine() & vbCrLf
                            'check if this message got truncated because of length.
                            'this indicates the end of the subheaders.
                            If InStr(1, sMessage, vbCrLf) <> 1 Then
                                'test if this line is a separator line.
                                sContentType = sContentType & sMessage
                            Else
                                mbFoundAttachment = True
                            End If
                        End While

                        'check if this content type is a new boundary.
                        ContentBoundary = GetAttributeFromHeader(sContentType, "content-type:", "boundary")
                        ' A nested multipart part adds its own boundary, so its inner parts are
                        ' recognised by this same outer loop.
                        AddBoundaryToStack(ContentBoundary, sRecordBoundary)


                        ' A part whose headers run to the end of the file is not examined further.
                        If (mFile.Peek <> -1) Then
                            BoundaryContentDisposition = ""
                            ContentDepositionFileName = ""
                            BoundaryContentDisposition = GetSubString(sContentType, "Content-Disposition: ", ";")
                            ContentDepositionFileName = GetAttributeFromHeader(sContentType, "content-disposition:", "filename")
                            mBoundaryContentTransferEncoding = GetSubString(sContentType, "Content-Transfer-Encoding: ", vbCrLf)
                            Dim sBoundaryMimeFilename As String
                            ' The Content-Type name= parameter, used as a second way to match
                            ' parts that carry no disposition filename.
                            sBoundaryMimeFilename = GetAttributeFromHeader(sContentType, "content-type:", "name")

                            ' The type is read lowercased up to ";"; if it has no parameters, or
                            ' the ";" lies on a later line so the captured text spans a CRLF, it
                            ' is re-read up to the end of its own line, giving just "image/png"
                            ' for a bare "Content-Type: image/png".
                            sAttachmentType = GetSubString(LCase(sContentType), "content-type: ", ";")
                            If Len(sAttachmentType) = 0 Or InStr(1, sAttachmentType, vbCrLf) > 0 Then
                                sAttachmentType = GetSubString(LCase(sContentType), "content-type: ", vbCrLf)
                            End If

                            mbFoundAttachment = False
                            ' Left(...,14) compares only the media type, ignoring any parameters
                            ' after it.
                            If (LCase(Left(sAttachmentType, 14)) = "message/rfc822") Then

                                Dim mbSubjectFound As Boolean
                                Dim sSubjectName As String

                                ' Embedded messages have no file name of their own, so lines are
                                ' read and kept until a Subject: header; its text plus ".eml",
                                ' passed through ValidateSubjectAsFilename, names the part when no
                                ' disposition filename exists, e.g. "Subject: Q3 plan" becomes "Q3
                                ' plan.eml" before validation.
                                mbSubjectFound = False
                                While (Not mFile.Peek() = -1) And (Not mbSubjectFound)
                                    sLineData = mFile.ReadLine()
                                    ' The lines consumed while looking for the subject are joined
                                    ' with CRLF so they can be written ahead of the rest of the
                                    ' embedded message.
                                    If (Len(sMimeRecordData) > 0) Then
                                        sMimeRecordData = sMimeRecordData & vbCrLf & sLineData
                                    Else
                                        sMimeRecordData = sLineData
                                    End If
                                    If LCase(Left(sLineData, 8)) = "subject:" Then
                                        sSubjectName = ValidateSubjectAsFilename(Trim(Right(sLineData, Len(sLineData) - 8)) & ".eml")
                                        mbSubjectFound = True
                                    End If
                                End While
                                If Len(ContentDepositionFileName) = 0 Then
                                    ContentDepositionFileName = sSubjectName
                                End If
                                If LCase(ContentDepositionFileName) = LCase(mAttachmentFileName) Then
                                    'if we ever get here then we have found the mime file we are looking for.
                                    oResponse.BinaryWrite(System.Text.Encoding.ASCII.GetBytes(StrConv(sMimeRecordData & vbCrLf, VbStrConv.None, 0)))
                                    ' After the kept lines, every following line is written
                                    ' unchanged until a line matching any stacked boundary, which
                                    ' ends the part and the method.
                                    mbFound = False
                                    While (mbFound = False) And (mFile.Peek() <> -1)
                                        sMessage = mFile.ReadLine() & vbCrLf
                                        If BoundaryExistsInStack(sMessage, sRecordBoundary) = False Then
                                            ' StrConv with VbStrConv.None leaves the text as it
                                            ' is; Encoding.ASCII then gives one byte per character
                                            ' and replaces non-ASCII characters with "?".
                                            oResponse.BinaryWrite(System.Text.Encoding.ASCII.GetBytes(StrConv(sMessage, VbStrConv.None, 0)))
                                        Else
                                            mAttachmentHeaders = sContentType
                                            mbFound = True
                                            GetAttachment = True
                                            GoTo Error_Handler2
                                        End If
                                    End While
                                End If
                            ElseIf (LCase(Left(sAttachmentType, 23)) = "message/delivery-status") Then
                                ' Delivery-status parts carry no name, so each gets a synthetic
                                ' one from a running count: the first is ATT00001.dat and the
                                ' second ATT00002.dat, via format {0:d5}.
                                iMimeAttachmentCount = iMimeAttachmentCount + 1

                                ' Option Compare Text makes this comparison ignore case, so the
                                ' lowercased request still matches the upper-case "ATT" prefix.
                                If LCase(mAttachmentFileName) = "ATT" & String.Format("{0:d5}", iMimeAttachmentCount) & ".dat" Then
                                    'if we ever get here then we have found the mime file we are looking for.
                                    mbFound = False
                                    While (mbFound = False) And (mFile.Peek <> -1)
                                        sMessage = mFile.ReadLine() & vbCrLf
                                        If BoundaryExistsInStack(sMessage, sRecordBoundary) = False Then
                                            oResponse.BinaryWrite(System.Text.Encoding.ASCII.GetBytes(StrConv(sMessage, VbStrConv.None, 0)))
                                        Else
                                            mAttachmentHeaders = sContentType
                                            mbFound = True
                                            GetAttachment = True
                                            GoTo Error_Handler2
                                        End If
                                    End While
                                End If
                            ElseIf LCase(BoundaryContentDisposition) = "attachment" And _
                                    LCase(ContentDepositionFileName) = LCase(mAttachmentFileName) Then
                                ' A regular attachment matches when its disposition is attachment
                                ' and its disposition filename equals the request, ignoring case.
                                mbFoundAttachment = True
                            ElseIf Len(sAttachmentType) > 0 And Len(mBoundaryContentTransferEncoding) > 0 And _
                                    LCase(sBoundaryMimeFilename) = LCase(mAttachmentFileName) Then
                                ' Fallback match: the part needs a type, a transfer encoding and a
                                ' Content-Type name= equal to the request.
                                mbFoundAttachment = True
                            End If

                            If (mbFoundAttachment) Then
                                ' Counts matches so SequenceID can choose among parts with the
                                ' same name: with SequenceID "2" the first match (count 1) is
                                ' dropped and the second (count 2) is streamed.
                                iMessageLine = iMessageLine + 1
                                If (IsNumeric(SequenceID)) Then
                                    If (CInt(SequenceID) <> iMessageLine) Then
                                        mbFoundAttachment = False
                                    End If
                                End If
                            End If


                            If (mbFoundAttachment) Then
                                sFilename = sBoundaryMimeFilename
                                ' Re-read from the lowercased headers so the Select Case below
                                ' compares lowercase encoding names.
                                sContentTransferEncoding = GetSubString(LCase(sContentType), "content-transfer-encoding: ", vbCrLf)

                                mbFound = False
                                'check if this is a mac encoded binary.
                                If (sAttachmentType = "application/mac-binhex40") Then
                                    ' DecodeBinHexAttachment reads on from the current position to
                                    ' the end of the file and writes whatever it decodes,
                                    ' comparing against ContentDepositionFileName set above.
                                    Call DecodeBinHexAttachment(mFile, oResponse)
                                    mbFound = True
                                    GetAttachment = True
                                    GoTo Error_Handler2
                                Else
                                    Dim mbFirstPass As Boolean
                                    mbFirstPass = True
                                    While (mbFound = False) And (mFile.Peek <> -1)
                                        sLineData = mFile.ReadLine()
                                        ' Removes any trailing CR characters but keeps a line that
                                        ' is a single CR; the line then gets exactly one CRLF.
                                        While Right(sLineData, 1) = Chr(13)
                                            If Len(sLineData) = 1 Then Exit While
                                            sLineData = Left(sLineData, Len(sLineData) - 1)
                                        End While
                                        sMessage = sLineData & vbCrLf
                                        If BoundaryExistsInStack(LCase(sMessage), sRecordBoundary) = False Then
                                            Select Case LCase(sContentTransferEncoding)
                                                Case "quoted-printable"
                                                    ' Quoted-printable output lags one line: with lines
                                                    ' A, B and then the boundary, A is decoded and
                                                    ' written when B is read, and B is held until the
                                                    ' boundary so it can be written without its final
                                                    ' CRLF.
                                                    If mbFirstPass = False Then
                                                        oResponse.BinaryWrite(QuotedPrintableDecode(sQuotedPrintableLine, False))
                                                    End If
                                                    mbFirstPass = False
                                                    sQuotedPrintableLine = sMessage
                                                    mbBodyExists = True

                                                Case "7bit"
                                                    ' 7bit lines are written as ASCII bytes including
                                                    ' their CRLF.
                                                    oResponse.BinaryWrite(System.Text.Encoding.ASCII.GetBytes(sMessage))
                                                Case "8bit"
                                                    oResponse.BinaryWrite(System.Text.Encoding.ASCII.GetBytes(StrConv(sMessage, VbStrConv.None, 0)))
                                                Case "x-uuencode"
                                                    ' The current line is handed over as
                                                    ' UUDecodeAttachment's starting line; that routine
                                                    ' consumes the rest of the file.
                                                    Call UUDecodeAttachment(mFile, oResponse, sLineData)
                                                    mbFound = True
                                                    GetAttachment = True
                                                    GoTo Error_Handler2
                                                ' Each line is decoded on its own;
                                                ' Convert.FromBase64String skips the CRLF, but each
                                                ' line must hold whole 4-character groups, and a
                                                ' line that fails to convert makes Decode return
                                                ' Nothing.
                                                Case "base64"
                                                    If Len(sMessage) > 0 Then
                                                        oResponse.BinaryWrite(Decode(sMessage))
                                                    End If
                                                ' Any other or absent transfer encoding is also
                                                ' treated as Base64.
                                                Case Else
                                                    If Len(sMessage) > 0 Then
                                                        oResponse.BinaryWrite(Decode(sMessage))
                                                    End If
                                            End Select
                                        Else
                                            ' Only the quoted-printable case leaves a held line at
                                            ' the closing boundary; it is flushed through
                                            ' MakeResponseBuffer with its final CRLF removed when
                                            ' present.
                                            If mbBodyExists Then
                                                If Right(sQuotedPrintableLine, 2) = vbCrLf Then
                                                    oResponse.BinaryWrite(MakeResponseBuffer(QuotedPrintableDecode(Left(sQuotedPrintableLine, Len(sQuotedPrintableLine) - 2), False)))
                                                Else
                                                    If Len(sQuotedPrintableLine) > 0 Then
                                                        oResponse.BinaryWrite(MakeResponseBuffer(QuotedPrintableDecode(sQuotedPrintableLine, False)))
                                                    End If
                                                End If
                                            End If
                                            ' Success path for a multipart match: record the part
                                            ' headers, return True, and close the file via
                                            ' Error_Handler2.
                                            mAttachmentHeaders = sContentType
                                            mbFound = True
                                            GetAttachment = True
                                            GoTo Error_Handler2
                                        End If
                                    End While
                                End If
                            End If
                        End If
                    End If

                End While
            ElseIf (mbIsMime Or _
                    LCase(mContentType) Like "application/*" Or _
                    LCase(mContentType) Like "image/*") Then
                ' Single-part messages: the attachment details come from the message's own header
                ' block, searched as a whole.
                BoundaryContentDisposition = ""
                ContentDepositionFileName = ""
                'check the content type.
                BoundaryContentDisposition = GetSubString(sMimeHeaders, "Content-Disposition: ", ";")
                ' Filename and name are found here only in their quoted form, taken from the
                ' lowercased header block.
                ContentDepositionFileName = GetSubString(LCase(sMimeHeaders), "filename=""", """")
                mBoundaryContentTransferEncoding = GetSubString(sMimeHeaders, "Content-Transfer-Encoding: ", vbCrLf)
                'get the name.
                Dim sBoundaryMimeFilename As String
                sBoundaryMimeFilename = GetSubString(LCase(sMimeHeaders), "name=""", """")
                ' Captured to the end of the line, parameters included; it is only tested for
                ' being non-empty.
                sAttachmentType = GetSubString(sMimeHeaders, "Content-Type: ", vbCrLf)
                mbFoundAttachment = False
                If (LCase(BoundaryContentDisposition) = "attachment") And _
                    LCase(ContentDepositionFileName) = LCase(mAttachmentFileName) Then
                    mbFoundAttachment = True
                ElseIf Len(sAttachmentType) > 0 And Len(mBoundaryContentTransferEncoding) > 0 And _
                    LCase(sBoundaryMimeFilename) = LCase(mAttachmentFileName) Then
                    mbFoundAttachment = True
                End If

                ' With no boundaries, every remaining line to the end of the file is the
                ' attachment body; quoted-printable lines are decoded one at a time with their
                ' CRLF and anything else is treated as Base64.
                If (mbFoundAttachment) Then
                    'the name of the attachment is available in the content type.
                    'we need to locate that and hence retrieve the filename.
                    sFilename = sBoundaryMimeFilename
                    'find the type of List line we need to parse.
                    sContentTransferEncoding = GetSubString(LCase(sMimeHeaders), "content-transfer-encoding: ", vbCrLf)
                    While mFile.Peek <> -1
                        sLineData = mFile.ReadLine() & vbCrLf
                        Select Case LCase(sContentTransferEncoding)
                            Case "quoted-printable"
                                oResponse.BinaryWrite(MakeResponseBuffer(QuotedPrintableDecode(sLineData, False)))
                            Case Else
                                If Len(sLineData) > 0 Then
                                    oResponse.BinaryWrite(Decode(sLineData))
                                End If
                        End Select
                    End While
                    mAttachmentHeaders = sMimeHeaders
                    mbFound = True
                    GetAttachment = True
                    GoTo Error_Handler2
                End If
            Else

                'this is a uuencoded attachment, without attachment info.
                While mFile.Peek <> -1
                    ' Scans for uuencode "begin" lines in a message that declares no attachment
                    ' headers, checking every line until the end of the file.
                    sLineData = mFile.ReadLine()
                    sMessage = sLineData

                    mbIsUUEncoded = False
                    ' A header like "begin 644 report.pdf" passes: Mid(...,7,3) gives the numeric
                    ' "644" and Mid(...,11) gives "report.pdf".
                    If (Left(UCase(sMessage), 6) = "BEGIN ") Then
                        If (IsNumeric(Mid(sMessage, 7, 3))) Then
                            mbIsUUEncoded = True
                            ContentDepositionFileName = Mid(sMessage, 11)
                        End If
                    End If
                    ' The result is not set in this branch, so it stays False even when data was
                    ' written.
                    If (mbIsUUEncoded And LCase(mAttachmentFileName) = LCase(ContentDepositionFileName)) Then

                        'now check to find the "end of data" marker.
                        While mFile.Peek <> -1
                            sMessage = mFile.ReadLine()

                            ' CompareMethod.Text lets "END" or "end" at the start of a line end
                            ' the data; lines starting with a backtick encode zero bytes in
                            ' uuencode and are skipped.
                            If (InStr(1, sMessage, "end", CompareMethod.Text) <> 1) Then
                                'eliminate the fact that the last line of a uuencoded part is an empty line.
                                If Left(sMessage, 1) = "`" Then
                                Else
                                    ' The first character gives the decoded byte count as its code
                                    ' minus 32, so a line starting with "M" (77) carries 45 bytes;
                                    ' the rest of the line goes to DecodeString with that count.
                                    oResponse.BinaryWrite(System.Text.Encoding.GetEncoding(28591).GetBytes(StrConv(DecodeString(Mid(sMessage, 2), Asc(Left(sMessage, 1)) - 32), VbStrConv.None, 0)))
                                End If
                            Else
                                Exit While
                            End If
                        End While
                    End If
                End While
            End If
            ' Reached when nothing matched; the result stays False.
            mFile.Close()
        Else
            GetAttachment = True
        End If
        Exit Function
' Reached on runtime errors after the file opened; it closes the file, writes the error to the
' console and logs it, with errors in logging itself ignored, and the result stays False.
Error_Handler:
        mFile.Close()
        Dim sErrorLogMessage As String
        sErrorLogMessage = "CylaTia - Download error (" & Err.Number & "):" & Err.Description
        On Error Resume Next
        Console.WriteLine(sErrorLogMessage)
        LogAction(11, "ATTACHMENT-GET_ERROR", Postoffice, mUsername, "Message File: " & mMessageID, 0, 0)
        Exit Function
' Shared exit for every successful match; errors while closing are ignored.
Error_Handler2:
        On Error Resume Next
        mFile.Close()
        mFile = Nothing
    End Function

    ''' <summary>
    ''' Starting from the line the caller already read, scans every remaining line for uuencode
    ''' "begin" lines and decodes each one whose name matches the request until its "end" line. The
    ''' loop runs until ReadLine returns Nothing, so it consumes the rest of the file even after a
    ''' match; when oResponse is Nothing the lines are consumed but nothing is written.
    ''' </summary>
    Private Function UUDecodeAttachment(ByRef MessageFile As StreamReader, ByRef oResponse As HttpResponse, ByVal sMessage As String)

        Dim bIsUUEncoded As Boolean
        Dim mFile As StreamReader

        ' sMessage starts as the part's first line, which the caller has read.
        While Not (sMessage Is Nothing)
            bIsUUEncoded = False
            If (Left(UCase(sMessage), 6) = "BEGIN ") Then
                If (IsNumeric(Mid(sMessage, 7, 3))) Then
                    bIsUUEncoded = True
                    ' Overwrites the shared field that the comparison below uses.
                    ContentDepositionFileName = Mid(sMessage, 11)
                End If
            End If

            If bIsUUEncoded And LCase(mAttachmentFileName) = LCase(ContentDepositionFileName) Then

                'now check to find the "end of data" marker.
                While (MessageFile.Peek <> -1)
                    sMessage = MessageFile.ReadLine()
                    If (InStr(1, sMessage, "end", CompareMethod.Text) = 1) Then
                        Exit While
                    Else
                        'eliminate the fact that the last line of a uuencoded part is an empty line.
                        If Left(sMessage, 1) = "`" Then
                        Else
                            If Not (oResponse Is Nothing) Then
                                oResponse.BinaryWrite(System.Text.Encoding.GetEncoding(28591).GetBytes(StrConv(DecodeString(Mid(sMessage, 2), Asc(Left(sMessage, 1)) - 32), VbStrConv.None, 0)))
                            End If
                        End If
                    End If
                End While
            End If
            ' ReadLine returns Nothing once the stream is exhausted, which ends the outer loop.
            sMessage = MessageFile.ReadLine()
        End While

    End Function

    ''' <summary>
    ''' Scans forward for the BinHex 4.0 banner line, ignoring case and surrounding spaces; when
    ''' found and ContentDepositionFileName equals the request, it joins the following lines,
    ''' dropping a leading ":" on each and stopping at the line that ends in ":". Lines ":abc" and
    ''' "def:" give "abcdef", which is decoded by DecodeBinHexString and written as ASCII bytes.
    ''' Scanning continues to the end of the file.
    ''' </summary>
    Private Function DecodeBinHexAttachment(ByRef MessageFile As StreamReader, ByRef oResponse As HttpResponse)

        Dim sMessage As String
        Dim bBinHexEncoded As Boolean
        Dim mFile As StreamReader
        Dim strBinHex As String

        While (MessageFile.Peek <> -1)
            sMessage = MessageFile.ReadLine()
            bBinHexEncoded = False
            If (Trim(UCase(sMessage)) = "(THIS FILE MUST BE CONVERTED WITH BINHEX 4.0)") Then
                bBinHexEncoded = True
            End If

            If bBinHexEncoded And LCase(mAttachmentFileName) = LCase(ContentDepositionFileName) Then

                'now check to find the "end of data" marker.
                While (MessageFile.Peek <> -1)
                    sMessage = MessageFile.ReadLine()
                    If (Left(sMessage, 1) = ":") Then
                        sMessage = Mid(sMessage, 2)
                    End If

                    If Right(Trim(sMessage), 1) <> ":" Then
                        strBinHex = strBinHex & sMessage
                    Else
                        strBinHex = strBinHex & Left(sMessage, Len(sMessage) - 1) 'exclude out last colon
                        Exit While
                    End If
                End While
                If Not (oResponse Is Nothing) Then
                    oResponse.BinaryWrite(System.Text.Encoding.ASCII.GetBytes(StrConv(DecodeBinHexString(strBinHex, Len(strBinHex)), VbStrConv.None, 0)))
                End If
            End If
        End While

    End Function
    ''' <summary>
    ''' Streams an inline part referenced by Content-ID or Content-Location, such as an embedded
    ''' image, into oResponse and sets the response content type from the part. Unlike
    ''' GetAttachment, failure to open the file goes to Error_Handler, which logs and returns False.
    ''' True is returned only when a matching multipart part is ended by a boundary.
    ''' </summary>
    Public Function GetContent(ByRef oResponse As HttpResponse) As Boolean

        Dim iMessageLine As Integer

        Dim sPostofficeRoot As String
        Dim sFullMessagePath As String
        Dim sMessage As String
        Dim sSearchFileName As String
        Dim sLineData As String

        Dim sMimeHeaders As String
        Dim sContentType As String
        Dim sContentTransferEncoding As String
        Dim sBodyContentLocation As String
        Dim sFilename As String

        Dim mbFoundAttachment As Boolean
        Dim mbBodySeparatorExists As Boolean
        Dim mbFound As Boolean
        Dim mbBodyExists As Boolean
        Dim mbIsUUEncoded As Boolean

        Dim sRecordBoundary As String
        Dim mFile As StreamReader

        Dim iPos As Integer

        mbBodyExists = False

        sPostofficeRoot = GetPostofficeRootPath()

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, Postoffice, "..") <> 0) Then
            ' Same four ".." checks as GetAttachment; a rejected value returns False.
            GetContent = Nothing
            Exit Function
        End If

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, mUsername, "..") <> 0) Then
            GetContent = Nothing
            Exit Function
        End If

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, mRelativeFolderPath, "..") <> 0) Then
            GetContent = Nothing
            Exit Function
        End If

        'we need to validate that the filename is not trying to read and source by specifing folder path to go higher.
        If (InStr(1, mMessageID, "..") <> 0) Then
            GetContent = Nothing
            Exit Function
        End If


        'now we have to parse the relative folder path and determine
        'if we are dealing with the public folder root or a user folder.
        If (InStr(1, UCase(mRelativeFolderPath), "\PUBLIC") = 1) Then
            'ok, a relative folder path of "\PUBLIC" means a public folder root.
            If UCase(mRelativeFolderPath) = "\PUBLIC" Then
                'now we know we are dealing with the root public folder.
                sFullMessagePath = sPostofficeRoot & "\PUBROOT"
            Else
                'this is a subfolder of the public root folder
                sFullMessagePath = sPostofficeRoot & "\PUBROOT\" & Mid(mRelativeFolderPath, 8)
            End If
        Else
            'must be a mailbox folder.
            sFullMessagePath = sPostofficeRoot & "\MAILROOT\" & mUsername & mRelativeFolderPath
        End If
        'add the message part of the file.
        sFullMessagePath = sFullMessagePath & "\" & mMessageID

        ' Trapping starts before the file is opened, so a missing message file is logged and
        ' returns False instead of raising.
        On Error GoTo Error_Handler
        If UCase(Left(ContentLocation, 12)) = "MHTML:MID://" Then
            iPos = InStr(1, ContentLocation, "!")
            If (iPos > 0) Then
                ContentLocation = Mid(ContentLocation, iPos + 1)
            End If
        End If

        'now we can try to read the file.
        mFile = New StreamReader(sFullMessagePath, System.Text.Encoding.Default)
        If (Err.Number = 0) Then
            'the stream data is now held in mfile. start reading out data.
            mbBodySeparatorExists = False
            While (mbBodySeparatorExists = False) And (mFile.Peek <> -1)
                sMessage = mFile.ReadLine
                'test if this line is a separator line.
                If (Len(sMessage) > 0) Then
                    sMimeHeaders = sMimeHeaders & sMessage & vbCrLf
                Else
                    mbBodySeparatorExists = True
                End If
            End While
            ' No leading CRLF here, so the first "Content-Type: " anywhere in the header block is
            ' used.
            mContentType = GetSubString(sMimeHeaders, "Content-Type: ", ";")
            mbIsUUEncoded = CBool(LCase(mContentType) <> "text/plain")

            If LCase(mContentType) Like "multipart/*" Then
                ' Tries the quoted form first, then the unquoted value to the end of the line cut
                ' at the first ";", so boundary=abc;x yields "abc"; the value is taken from
                ' lowercased text.
                ContentBoundary = GetSubString(LCase(sMimeHeaders), "boundary=""", """")
                If Len(ContentBoundary) = 0 Then ContentBoundary = GetSubString(LCase(sMimeHeaders), "boundary=", vbCrLf)
                If InStr(ContentBoundary, ";") > 0 Then ContentBoundary = Left(ContentBoundary, InStr(ContentBoundary, ";") - 1)
                Call AddBoundaryToStack(ContentBoundary, sRecordBoundary)

                While mFile.Peek <> -1
                    sMessage = mFile.ReadLine()
                    If (BoundaryExistsInStack(sMessage, sRecordBoundary) = True) Then
                        'we have found the boundary but we need to read the second subheader.
                        mbFoundAttachment = False
                        sContentType = ""
                        While (mbFoundAttachment = False) And (mFile.Peek <> -1)
                            sMessage = mFile.ReadLine() & vbCrLf
                            ' Same empty-line test as in GetAttachment: a blank line becomes CRLF
                            ' at position 1 and ends the sub-headers.
                            If (InStr(1, sMessage, vbCrLf) = 1) Then
                                mbFoundAttachment = True
                            Else
                                sContentType = sContentType & sMessage
                            End If
                        End While

                        'do something about the subheaders.
                        ContentBoundary = GetSubString(LCase(sContentType), "boundary=""", """")
                        If Len(ContentBoundary) = 0 Then ContentBoundary = GetSubString(LCase(sContentType), "boundary=", vbCrLf)
                        If InStr(ContentBoundary, ";") > 0 Then ContentBoundary = Left(ContentBoundary, InStr(ContentBoundary, ";") - 1)
                        Call AddBoundaryToStack(ContentBoundary, sRecordBoundary)


                        If (mFile.Peek <> -1) Then
                            BoundaryContentDisposition = ""
                            ContentDepositionFileName = ""
                            ' In this method the field holds the part's Content-Type value, read
                            ' up to ";" or else to the end of the line; the matching below does
                            ' not use it.
                            BoundaryContentDisposition = GetSubString(sContentType, "Content-Type: ", ";")
                            If Len(BoundaryContentDisposition) = 0 Then BoundaryContentDisposition = GetSubString(sContentType, "Content-Type: ", vbCrLf)


                            ' Takes the Content-ID inside angle brackets, so "<img1@host>" yields
                            ' "img1@host", falling back to the quoted filename; the search runs on
                            ' the lowercased headers.
                            ContentDepositionFileName = GetSubString(LCase(sContentType), "Content-ID: <", ">")
                            If Len(ContentDepositionFileName) = 0 Then ContentDepositionFileName = GetSubString(LCase(sContentType), "filename=""", """")

                            mBoundaryContentTransferEncoding = GetSubString(sContentType, "Content-Transfer-Encoding: ", vbCrLf)

                            ' Location candidates in order: Content-Location, the quoted filename,
                            ' then the unquoted filename with one trailing ";" removed.
                            sBodyContentLocation = GetSubString(sContentType, "Content-Location: ", vbCrLf)
                            If (Len(sBodyContentLocation) = 0) Then
                                sBodyContentLocation = GetSubString(LCase(sContentType), "filename=""", """")
                                If (Len(sBodyContentLocation) = 0) Then
                                    sBodyContentLocation = GetSubString(LCase(sContentType), "filename=", vbCrLf)
                                    If (Len(sBodyContentLocation) = 0) Then
                                    ElseIf Right(sBodyContentLocation, 1) = ";" Then
                                        sBodyContentLocation = Left(sBodyContentLocation, Len(sBodyContentLocation) - 1)
                                    End If
                                End If
                            End If

                            Dim mimeFileName As String
                            mimeFileName = ""
                            ' The name parameter, quoted form first, else unquoted with a trailing
                            ' ";" removed; used as a last way to match ContentLocation.
                            mimeFileName = GetSubString(LCase(sContentType), "name=""", """")
                            If (Len(mimeFileName) = 0) Then
                                mimeFileName = GetSubString(LCase(sContentType), "name=", vbCrLf)
                                If Right(mimeFileName, 1) = ";" Then
                                    mimeFileName = Left(mimeFileName, Len(mimeFileName) - 1)
                                End If
                            End If

                            ' A part matches when ContentID equals its Content-ID, or
                            ' ContentLocation equals its location or, failing that, its name; an
                            ' empty ContentID or ContentLocation never matches because of the Len
                            ' checks.
                            mbFoundAttachment = False
                            If ((Len(ContentID) > 0) And (LCase(ContentDepositionFileName) = LCase(ContentID))) Then
                                mbFoundAttachment = True
                            End If
                            If ((Len(ContentLocation) > 0) And (LCase(sBodyContentLocation) = LCase(ContentLocation))) Then
                                mbFoundAttachment = True
                            End If
                            If mbFoundAttachment = False Then
                                If ((Len(ContentLocation) > 0) And (LCase(mimeFileName) = LCase(ContentLocation))) Then
                                    mbFoundAttachment = True
                                End If
                            End If

                            If (mbFoundAttachment) Then
                                ' SequenceID picks the Nth match here as in GetAttachment.
                                iMessageLine = iMessageLine + 1
                                If (IsNumeric(SequenceID)) Then
                                    If (CInt(SequenceID) <> iMessageLine) Then
                                        mbFoundAttachment = False
                                    End If
                                End If
                            End If

                            'now we can find out the information we need to process the message.
                            If (mbFoundAttachment) Then
                                Dim sBoundaryMimeFilename As String
                                Dim sAttachmentType As String
                                Dim sContentTransferType As String

                                sBoundaryMimeFilename = ""
                                sAttachmentType = ""
                                sContentTransferType = ""
                                sBoundaryMimeFilename = GetSubString(LCase(sContentType), "name=""", """")
                                ' Captured to the end of the line, so parameters on the same line
                                ' come along.
                                sAttachmentType = GetSubString(sContentType, "Content-Type: ", vbCrLf)
                                sContentTransferType = GetSubString(LCase(sContentType), "content-transfer-encoding: ", vbCrLf)
                                'This is a Base 64 Encoded Mime attachment.
                                'the name of the attachment is available in the content type.
                                'we need to locate that and hence retrieve the filename.

                                'set all the headers.
                                If Not (oResponse Is Nothing) Then
                                    ' RTrim and TrimEnd(";"c) strip only trailing spaces and
                                    ' semicolons: "image/png;" becomes "image/png", while
                                    ' "image/png; name=a.png" is sent whole.
                                    oResponse.ContentType = RTrim(sAttachmentType).TrimEnd(";"c)
                                End If
                                mbFound = False
                                ' Every body line up to the next stacked boundary is decoded as
                                ' Base64 whatever the part's transfer encoding, skipping lines
                                ' that are only CRLF; with oResponse Nothing the lines are read
                                ' but nothing is written and the result is still True.
                                While (mbFound = False) And (mFile.Peek <> -1)
                                    sLineData = mFile.ReadLine()


                                    While Right(sLineData, 1) = Chr(13)
                                        If (Len(sLineData) = 1) Then
                                            Exit While
                                        Else
                                            sLineData = Left(sLineData, Len(sLineData) - 1)
                                        End If
                                    End While

                                    sMessage = sLineData & vbCrLf
                                    If (BoundaryExistsInStack(sMessage, sRecordBoundary) = False) Then
                                        If (oResponse Is Nothing) Then
                                        Else
                                            If ((Len(sMessage) > 0) And (sMessage <> vbCrLf)) Then
                                                oResponse.BinaryWrite(Decode(sMessage))
                                            End If
                                        End If
                                    Else
                                        mAttachmentHeaders = sContentType
                                        mbFound = True
                                        GetContent = True
                                        GoTo Error_Handler2
                                    End If
                                End While
                            End If
                        End If
                    End If
                End While
            ElseIf (LCase(mContentType) Like "image/*") Then
                ' A top-level image message is decoded line by line as Base64 to the end of the
                ' file; the result is not set True in this branch.
                While mFile.Peek <> -1
                    sMessage = mFile.ReadLine() & vbCrLf
                    If Not (oResponse Is Nothing) Then
                        oResponse.BinaryWrite(Decode(sMessage))
                    End If
                End While
            End If

            ' Reached when no multipart part matched or after the image branch.
            mFile.Close()
        Else
            GetContent = False
        End If
        Exit Function

Error_Handler:
        ' mFile is Nothing when the failure came before or during opening the file.
        If Not (mFile Is Nothing) Then
            mFile.Close()
        End If
        LogAction(11, "ATTACHMENT-CONTENT_GET_ERROR", Postoffice, mUsername, "Message File: " & mMessageID, 0, 0)
        Exit Function
Error_Handler2:
        On Error Resume Next
        mFile.Close()
        mFile = Nothing
    End Function
    ''' <summary>
    ''' Thin wrapper that returns Decode's result unchanged.
    ''' </summary>
    Private Function Base64Decode(ByVal InString As String) As Byte()
        Return Decode(InString)
    End Function
    ''' <summary>
    ''' Returns the whole file Base64-encoded and wrapped at 76 characters per line with CRLF; on
    ''' any error it logs the file name and returns an empty string.
    ''' </summary>
    Public Function EncodeFromFile(ByRef sFileName As String) As String
        Dim tFile As Short
        Dim bytContents() As Byte
        Dim bytesRead As Long
        Dim fileLength As Long

        Dim sBase64 As String

        Dim aStream As FileStream
        'read all the btes from the file.
        'convert the bytes to base 64 encoding.
        'return
        'read file into file data array of bytes.

        On Error GoTo ErrorTrap

        aStream = New FileStream(sFileName, FileMode.Open, FileAccess.Read)

        ' ReDim takes an upper bound, so a 10-byte file gets indices 0 to 10; the extra zero byte
        ' is never encoded because the conversion below passes bytContents.Length - 1, which is
        ' 10.
        ReDim bytContents(aStream.Length)


        bytesRead = aStream.Read(bytContents, 0, aStream.Length)

        aStream.Close()

        'now convert the filedata to a base64 encoded string.
        sBase64 = Convert.ToBase64String(bytContents, 0, bytContents.Length - 1)
        sBase64 = Base64ToMIMEString(sBase64)
        GoTo EndFunction

ErrorTrap:
        sBase64 = ""
        LogAction(11, "ATTACHMENT-ENCODE_FROM_FILE_ERROR", Postoffice, mUsername, "Filename: " & sFileName, 0, 0)
        ' Resume clears the error state and continues at EndFunction, which returns the empty
        ' string.
        Resume EndFunction
EndFunction:
        On Error Resume Next
        FileClose(tFile)
        EncodeFromFile = sBase64
    End Function
    ''' <summary>
    ''' Wraps a single-line Base64 string into 76-character lines joined by CRLF. A 200-character
    ''' input gives lines of 76, 76 and 48 characters with no trailing CRLF; an input of 76
    ''' characters or fewer comes back as one line followed by CRLF.
    ''' </summary>
    Private Function Base64ToMIMEString(ByVal sBase64String As String) As String
        Dim i As Integer
        Dim iCount As Integer
        Dim iLen As Integer
        Dim iLoop As Integer

        Dim sNewText As String

        Dim sb As New StringBuilder

        'Calculate the length of the encoded string.
        i = 0
        sb.Append(Mid(sBase64String, 1, MIME_CHAR_LIMIT))
        sb.Append(vbCrLf)
        'start at 77 as we increment by 76.
        'first add first line.
        i = 77
        iLen = Len(sBase64String)
        ' CInt rounds, so 200 / 76 = 2.63 gives 3; this caps how many CRLFs are added after middle
        ' lines.
        iCount = CInt(iLen / MIME_CHAR_LIMIT)
        iLoop = 0
        While (i <= iLen)
            ' With iLen 200 the second pass has i = 153 and 153 + 76 >= 200, so Right takes the
            ' last 200 - 152 = 48 characters and returns.
            If (i + MIME_CHAR_LIMIT) >= iLen Then
                'if we get here then we are in the last lines.
                sb.Append(Right(sBase64String, (iLen - (i - 1))))
                Return sb.ToString
            Else
                'insert a carriage return at this location.
                sb.Append(Mid(sBase64String, i, MIME_CHAR_LIMIT))
                If iLoop < iCount Then
                    sb.Append(vbCrLf)
                    iLoop = iLoop + 1
                End If
            End If
            i = i + MIME_CHAR_LIMIT
        End While
        Return sb.ToString
    End Function
#Region "Base 64 Encoding and decoding"
    ''' <summary>
    ''' Wraps one byte; EncodeArr takes its input as an array of these.
    ''' </summary>
    Private Structure tFile
        Dim bytChar As Byte
    End Structure
    ''' <summary>
    ''' For an empty string nothing is assigned, so the result is Nothing.
    ''' </summary>
    Public Function Encode(ByRef sInput As String) As String
        Dim bytInput() As tFile
        If sInput <> "" Then
            Encode = EncodeArr(bytInput)
        End If
    End Function
    ''' <summary>
    ''' Encodes bytInput as Base64 into a byte buffer laid out as UTF-16LE text, each output
    ''' character at an even offset with a zero high byte, then turns the buffer into a String with
    ''' Encoding.Unicode and cuts it at the first null character. Output of up to 152 bytes (76
    ''' characters) is returned as one piece; longer output goes through the CopyMemory branch.
    ''' </summary>
    Private Function EncodeArr(ByRef bytInput() As tFile) As String
        ' ********************************************************************
        '   Function:       EncodeArray()   As String
        '
        '   Parameters:     Input array
        '
        '   Description :   Accepts an array of bytes, which are then
        '                   encoded Base64 into a string which is returned in chunks
        '                   of 4K.
        '
        '                   To get the next chunk, change the parameters and call
        '                   the function again. The next chunk will be returned.
        '                   Once the return string is zero length, the function is
        '                   complete.
        ' ********************************************************************

        Dim bytCRLF(3) As Byte          ' Two Bytes, CR & LF in unicode
        Dim bytTemp() As Byte           ' Local temporary array
        Dim bytBuffer() As Byte         ' Return buffer
        Dim lReturnPointer As Integer

        Dim lDestinationPointer As Integer  ' Position within bytBuffer
        Dim lSourcePointer As Integer   ' Position within input buffer
        Dim lLoop As Integer            ' Loop around the LineLength
        Dim lIndex As Integer           ' Line index - we cannot have more
        Dim lCopyLength As Integer      '   Used for final copy length

        ' Error Handling....
        On Error GoTo PROC_ERR

        lIndex = 0

        ' CR and LF as UTF-16LE code units, four bytes in all, matching the buffer's
        ' two-bytes-per-character layout.
        bytCRLF(0) = 13
        bytCRLF(1) = 0
        bytCRLF(2) = 10
        bytCRLF(3) = 0

        ReDim bytTemp(UBound(bytInput)) 'A Base64 encoded string can be up to 4 times the source


        Dim intIndex As Integer
        Dim intTmp As Integer
        Dim intLoop As Integer = 0
        Dim i As Integer


        ' Inputs with an upper bound under 1024 get a fixed 4097-byte buffer, larger ones UBound *
        ' 4 + 1 bytes; each 3 input bytes need 8 buffer bytes (four characters of two bytes), so
        ' 1024 input bytes need about 2736.
        If (UBound(bytInput) < 1024) Then
            ReDim bytBuffer(LBound(bytInput) + 4096) ' 3072 6144
        Else
            ReDim bytBuffer(((UBound(bytInput) * 4)))
        End If
        lDestinationPointer = LBound(bytBuffer)
        ' Walks complete 3-byte groups and stops before the last 1 to 3 bytes, which the Select
        ' Case handles: for 5 bytes (UBound 4) only i = 0 runs and the tail starts at 3; for 3
        ' bytes the loop does not run and i stays at LBound.
        For i = LBound(bytInput) To (UBound(bytInput) - ((UBound(bytInput)) Mod 3 + 3)) Step 3
            ' Splits 24 bits into four 6-bit indexes: "Man" (77, 97, 110) gives 19, 22, 5, 46,
            ' which the table maps to "TWFu"; writes step by 2 to skip the zero high bytes.
            bytBuffer(lDestinationPointer) = m_bytIndex(bytInput(i).bytChar \ 4)
            bytBuffer(lDestinationPointer + 2) = m_bytIndex(((bytInput(i).bytChar And k_bytMask1) * k_bytShift4) + (bytInput(i + 1).bytChar \ k_bytShift4))
            bytBuffer(lDestinationPointer + 4) = m_bytIndex(((bytInput(i + 1).bytChar And k_bytMask2) * k_bytShift2) + (bytInput(i + 2).bytChar \ k_bytShift6))
            bytBuffer(lDestinationPointer + 6) = m_bytIndex(bytInput(i + 2).bytChar And k_bytMask3)
            lDestinationPointer = lDestinationPointer + 8
        Next i

        ' Process the last 1 to 3 characters of data
        Select Case ((UBound(bytInput)) Mod 3)
            Case 0
                bytBuffer(lDestinationPointer) = m_bytIndex(bytInput(i).bytChar \ 4)
                bytBuffer(lDestinationPointer + 2) = m_bytIndex((bytInput(i).bytChar And k_bytMask1) * k_bytShift4)
                bytBuffer(lDestinationPointer + 4) = k_bytEqualSign
                bytBuffer(lDestinationPointer + 6) = k_bytEqualSign
            Case 1
                bytBuffer(lDestinationPointer) = m_bytIndex(bytInput(i).bytChar \ 4)
                bytBuffer(lDestinationPointer + 2) = m_bytIndex(((bytInput(i).bytChar And k_bytMask1) * k_bytShift4) + (bytInput(i + 1).bytChar \ k_bytShift4))
                bytBuffer(lDestinationPointer + 4) = m_bytIndex((bytInput(i + 1).bytChar And k_bytMask2) * k_bytShift2)
                bytBuffer(lDestinationPointer + 6) = k_bytEqualSign
            Case 2
                bytBuffer(lDestinationPointer) = m_bytIndex(bytInput(i).bytChar \ 4)
                bytBuffer(lDestinationPointer + 2) = m_bytIndex(((bytInput(i).bytChar And k_bytMask1) * k_bytShift4) + (bytInput(i + 1).bytChar \ k_bytShift4))
                bytBuffer(lDestinationPointer + 4) = m_bytIndex(((bytInput(i + 1).bytChar And k_bytMask2) * k_bytShift2) + (bytInput(i + 2).bytChar \ k_bytShift6))
                bytBuffer(lDestinationPointer + 6) = m_bytIndex(bytInput(i + 2).bytChar And k_bytMask3)
        End Select

        ' Moves past the final group so lDestinationPointer counts every byte written.
        lDestinationPointer = lDestinationPointer + 8
        '   This is to correct the failure to unencode the
        '   last two bytes in the buffers
        ' Are we bigger than max byte length? If not good...
        If (lDestinationPointer <= k_lMaxBytesPerLine) Then
            EncodeArr = Left(Encoding.Unicode.GetString(bytBuffer), InStr(1, Encoding.Unicode.GetString(bytBuffer), vbNullChar) - 1)
        Else
            ReDim bytTemp(UBound(bytBuffer))   ' Temporary copy of buffer

            ' Cut the number of groups into the number of lines
            lCopyLength = CType(Fix(lDestinationPointer / k_lMaxBytesPerLine), Integer)

            ' For 400 encoded bytes, Fix(400 / 152) gives 2 full lines and the remainder computed
            ' afterwards is 400 - 304 = 96 bytes.
            For lLoop = 0 To lCopyLength
                CopyMemory(lIndex, lSourcePointer, k_lMaxBytesPerLine)
                lSourcePointer = lSourcePointer + k_lMaxBytesPerLine
                lIndex = lIndex + k_lMaxBytesPerLine
                CopyMemory(lIndex, lReturnPointer, 4)
                lIndex = lIndex + 4
            Next lLoop

            ' Copy the extra over
            lCopyLength = lDestinationPointer - (lCopyLength * k_lMaxBytesPerLine)

            If lCopyLength > 0 Then
                CopyMemory(lIndex, lSourcePointer, lCopyLength)

            End If
            EncodeArr = Left(Encoding.Unicode.GetString(bytTemp), InStr(1, Encoding.Unicode.GetString(bytTemp), vbNullChar) - 1)

        End If

        Exit Function

' Any failure during encoding is logged before the result is built.
PROC_ERR:
        bytTemp = Nothing
        LogAction(11, "ATTACHMENT-ENCODE_ARRAY_ERROR", Postoffice, mUsername, "", 0, 0)
        EncodeArr = Encoding.Unicode.GetString(bytTemp)
    End Function
    ''' <summary>
    ''' An empty input yields a zero-length array rather than Nothing; On Error Resume Next means
    ''' invalid input leaves the result Nothing. Convert.FromBase64String skips whitespace, so
    ''' "TWFu" followed by CRLF decodes to 77, 97, 110, but the non-whitespace characters must form
    ''' whole 4-character groups.
    ''' </summary>
    Public Function Decode(ByVal sInput As String) As Byte()
        ' ********************************************************************
        '   Function:       Decode()    As Byte()
        '
        '   Parameters:     Input string (the Base 64 encoded string).
        '
        '   Description :   Accepts a Base 64 encoded string and returns
        '                   the decoded byte stream. If the input is an
        '                   array of values, loop through the elements,
        '                   calling this function on each one. If the string
        '                   you are passing is in a variant, remember to
        '                   set the array flag True.

        ' ********************************************************************

        Dim lLoop As Integer    ' String position
        Dim lChar As Integer    ' Character value get from sString
        Dim bytQuadruple(2) As Byte
        Dim bytTriple(3) As Byte

        On Error Resume Next
        'First, check to see if we are dealing with a NULL string, if so
        'return a null value but as a proper type (in this case a byte array)
        If Len(sInput) = 0 Then
            Dim tmp As Object
            tmp = ""
            Decode = System.Convert.FromBase64String(tmp)
        Else
            Decode = Convert.FromBase64String(sInput)
        End If

    End Function
    ''' <summary>
    ''' Removes CRLF pairs so MIME-wrapped Base64 becomes one line; lone CR or LF characters are
    ''' left in place.
    ''' </summary>
    Public Function FixBase64String(ByVal sInput As String) As String
        FixBase64String = Replace(sInput, vbCrLf, "")
    End Function

#End Region

#Region "Mime Base 64 Functions"
    ''' <summary>
    ''' The reverse table is keyed by character code; the 192 codes outside the alphabet stay 0,
    ''' which is also the value for "A", so a lookup cannot distinguish them.
    ''' </summary>
    Private Sub InitArray()
        ' ********************************************************************
        '   Function:       InitArray()
        '
        '   Parameters:     None
        '
        '   Description :   This function populates the m_bytIndex() and
        '                   m_bytReverseIndex() global arrays used by the
        '                   Encode and Decode functions. Once populated, these
        '                   arrays form a sort of table to speed up the encoding/
        '                   decoding processes.
        ' ********************************************************************

        ' Populate the Index array
        ' 65 A to 90 Z
        ' 97 a to 122 z
        ' 48 0 to 57 9
        ' ( 43  )   ( 47 )
        ' 0 - 25    A - Z
        '26 - 51a - z
        '52 - 61   0 - 9
        '62 +
        '63 /
        m_bytIndex(0) = Asc("A")

        m_bytIndex(1) = Asc("B")
        m_bytIndex(2) = Asc("C")
        m_bytIndex(3) = Asc("D")
        m_bytIndex(4) = Asc("E")
        m_bytIndex(5) = Asc("F")
        m_bytIndex(6) = Asc("G")
        m_bytIndex(7) = Asc("H")
        m_bytIndex(8) = Asc("I")
        m_bytIndex(9) = Asc("J")
        m_bytIndex(10) = Asc("K")
        m_bytIndex(11) = Asc("L")
        m_bytIndex(12) = Asc("M")
        m_bytIndex(13) = Asc("N")
        m_bytIndex(14) = Asc("O")
        m_bytIndex(15) = Asc("P")
        m_bytIndex(16) = Asc("Q")
        m_bytIndex(17) = Asc("R")
        m_bytIndex(18) = Asc("S")
        m_bytIndex(19) = Asc("T")
        m_bytIndex(20) = Asc("U")
        m_bytIndex(21) = Asc("V")
        m_bytIndex(22) = Asc("W")
        m_bytIndex(23) = Asc("X")
        m_bytIndex(24) = Asc("Y")
        m_bytIndex(25) = Asc("Z")
        m_bytIndex(26) = Asc("a")
        m_bytIndex(27) = Asc("b")
        m_bytIndex(28) = Asc("c")
        m_bytIndex(29) = Asc("d")
        m_bytIndex(30) = Asc("e")
        m_bytIndex(31) = Asc("f")
        m_bytIndex(32) = Asc("g")
        m_bytIndex(33) = Asc("h")
        m_bytIndex(34) = Asc("i")
        m_bytIndex(35) = Asc("j")
        m_bytIndex(36) = Asc("k")
        m_bytIndex(37) = Asc("l")
        m_bytIndex(38) = Asc("m")
        m_bytIndex(39) = Asc("n")
        m_bytIndex(40) = Asc("o")
        m_bytIndex(41) = Asc("p")
        m_bytIndex(42) = Asc("q")
        m_bytIndex(43) = Asc("r")
        m_bytIndex(44) = Asc("s")
        m_bytIndex(45) = Asc("t")
        m_bytIndex(46) = Asc("u")
        m_bytIndex(47) = Asc("v")
        m_bytIndex(48) = Asc("w")
        m_bytIndex(49) = Asc("x")
        m_bytIndex(50) = Asc("y")
        m_bytIndex(51) = Asc("z")
        m_bytIndex(52) = Asc("0")
        m_bytIndex(53) = Asc("1")
        m_bytIndex(54) = Asc("2")
        m_bytIndex(55) = Asc("3")
        m_bytIndex(56) = Asc("4")
        m_bytIndex(57) = Asc("5")
        m_bytIndex(58) = Asc("6")
        m_bytIndex(59) = Asc("7")
        m_bytIndex(60) = Asc("8")
        m_bytIndex(61) = Asc("9")
        m_bytIndex(62) = Asc("+")
        m_bytIndex(63) = Asc("/")

        m_bytReverseIndex(65) = 0
        m_bytReverseIndex(66) = 1
        m_bytReverseIndex(67) = 2
        m_bytReverseIndex(68) = 3
        m_bytReverseIndex(69) = 4
        m_bytReverseIndex(70) = 5
        m_bytReverseIndex(71) = 6
        m_bytReverseIndex(72) = 7
        m_bytReverseIndex(73) = 8
        m_bytReverseIndex(74) = 9
        m_bytReverseIndex(75) = 10
        m_bytReverseIndex(76) = 11
        m_bytReverseIndex(77) = 12
        m_bytReverseIndex(78) = 13
        m_bytReverseIndex(79) = 14
        m_bytReverseIndex(80) = 15
        m_bytReverseIndex(81) = 16
        m_bytReverseIndex(82) = 17
        m_bytReverseIndex(83) = 18
        m_bytReverseIndex(84) = 19
        m_bytReverseIndex(85) = 20
        m_bytReverseIndex(86) = 21
        m_bytReverseIndex(87) = 22
        m_bytReverseIndex(88) = 23
        m_bytReverseIndex(89) = 24
        m_bytReverseIndex(90) = 25
        m_bytReverseIndex(97) = 26
        m_bytReverseIndex(98) = 27
        m_bytReverseIndex(99) = 28
        m_bytReverseIndex(100) = 29
        m_bytReverseIndex(101) = 30
        m_bytReverseIndex(102) = 31
        m_bytReverseIndex(103) = 32
        m_bytReverseIndex(104) = 33
        m_bytReverseIndex(105) = 34
        m_bytReverseIndex(106) = 35
        m_bytReverseIndex(107) = 36
        m_bytReverseIndex(108) = 37
        m_bytReverseIndex(109) = 38
        m_bytReverseIndex(110) = 39
        m_bytReverseIndex(111) = 40
        m_bytReverseIndex(112) = 41
        m_bytReverseIndex(113) = 42
        m_bytReverseIndex(114) = 43
        m_bytReverseIndex(115) = 44
        m_bytReverseIndex(116) = 45
        m_bytReverseIndex(117) = 46
        m_bytReverseIndex(118) = 47
        m_bytReverseIndex(119) = 48
        m_bytReverseIndex(120) = 49
        m_bytReverseIndex(121) = 50
        m_bytReverseIndex(122) = 51
        m_bytReverseIndex(48) = 52
        m_bytReverseIndex(49) = 53
        m_bytReverseIndex(50) = 54
        m_bytReverseIndex(51) = 55
        m_bytReverseIndex(52) = 56
        m_bytReverseIndex(53) = 57
        m_bytReverseIndex(54) = 58
        m_bytReverseIndex(55) = 59
        m_bytReverseIndex(56) = 60
        m_bytReverseIndex(57) = 61
        m_bytReverseIndex(43) = 62
        m_bytReverseIndex(47) = 63

    End Sub

    ''' <summary>
    ''' Each instance builds its own lookup tables here, and EncodeArr depends on them being filled
    ''' first.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Prepare the Index
        InitArray()


    End Sub

#End Region

    ''' <summary>
    ''' m_bytIndex maps a 6-bit value (0 to 63) to a character code; m_bytReverseIndex has one entry
    ''' per byte value for the reverse lookup.
    ''' </summary>
    Private m_bytIndex(63) As Byte
    Private m_bytReverseIndex(255) As Byte
    ''' <summary>
    ''' Padding character written when the input length is not a multiple of three.
    ''' </summary>
    Private Const k_bytEqualSign As Byte = Asc("=") ' 61
    ''' <summary>
    ''' Masks 1 to 3 keep the low 2, 4 and 6 bits of a byte; masks 4 to 6 keep the high 2, 4 and 6
    ''' bits.
    ''' </summary>
    Private Const k_bytMask1 As Byte = &H3S
    Private Const k_bytMask2 As Byte = &HFS
    Private Const k_bytMask3 As Byte = &H3FS
    Private Const k_bytMask4 As Byte = &HC0S
    Private Const k_bytMask5 As Byte = &HF0S
    Private Const k_bytMask6 As Byte = &HFCS
    ''' <summary>
    ''' Multiplying or integer-dividing by 4, 16 and 64 shifts a value by 2, 4 and 6 bits.
    ''' </summary>
    Private Const k_bytShift2 As Byte = &H4S
    Private Const k_bytShift4 As Byte = &H10S
    Private Const k_bytShift6 As Byte = &H40S
    ''' <summary>
    ''' 152 bytes is 76 characters in the two-bytes-per-character buffer EncodeArr builds.
    ''' </summary>
    Private Const k_lMaxBytesPerLine As Integer = 76 * 2 ' Number of encoded bytes to encode per line

    ''' <summary>
    ''' Looks the root up in configuration only while PostofficeRootPath is empty and caches the
    ''' result, so changing Postoffice later does not refresh it; an empty lookup result is looked
    ''' up again on the next call.
    ''' </summary>
    Private Function GetPostofficeRootPath() As String
        If Len(PostofficeRootPath) > 0 Then
            GetPostofficeRootPath = PostofficeRootPath
            Exit Function
        End If
        PostofficeRootPath = modConfig.GetPostofficeRoot(Postoffice)
        GetPostofficeRootPath = PostofficeRootPath
    End Function
End Class
End Namespace
