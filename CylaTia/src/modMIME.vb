Imports System.Text

''' <summary>
''' Quoted-printable and RFC 2047 header encoding, character sets, MIME header parameters and
''' boundaries, and the files written when a message is sent.
''' </summary>
Module modMIME

    Private Const DEFAULT_WRAP As Integer = 76

#Region "Quoted-printable"

    ''' <summary>
    ''' Encodes the bytes as quoted-printable text. CRLF pairs stay line breaks, a space or tab at
    ''' the end of a line is encoded, and so is every byte outside 33-126 and "=". No soft breaks
    ''' are added: QuotedPrintableSplitBody does that.
    ''' </summary>
    Public Function QuotedPrintableEncode(ByVal Data() As Byte) As String
        Dim oText As New StringBuilder(Data.Length)
        Dim i As Integer = 0
        Dim bValue As Byte
        Dim bLineEnd As Boolean

        While i < Data.Length
            bValue = Data(i)
            bLineEnd = (i = Data.Length - 1) OrElse Data(i + 1) = 13
            If bValue = 13 AndAlso i < Data.Length - 1 AndAlso Data(i + 1) = 10 Then
                oText.Append(vbCrLf)
                i += 1
            ElseIf (bValue >= 33 And bValue <= 126 And bValue <> 61) Or ((bValue = 32 Or bValue = 9) And Not bLineEnd) Then
                oText.Append(ChrW(bValue))
            Else
                oText.Append("=" & bValue.ToString("X2"))
            End If
            i += 1
        End While
        QuotedPrintableEncode = oText.ToString()
    End Function

    ''' <summary>
    ''' Breaks every line of quoted-printable text longer than WrapAt characters (76 when WrapAt
    ''' is 0 or less) with soft breaks ("=" CRLF), never inside an "=XX" escape.
    ''' </summary>
    Public Function QuotedPrintableSplitBody(ByVal Text As String, ByVal WrapAt As Integer) As String
        Dim oText As New StringBuilder(Len(Text))
        Dim sLines() As String = Split(Text, vbCrLf)
        Dim sLine As String
        Dim lCut As Integer
        Dim i As Integer

        If WrapAt <= 0 Then WrapAt = DEFAULT_WRAP
        For i = 0 To UBound(sLines)
            sLine = sLines(i)
            While Len(sLine) > WrapAt
                lCut = WrapAt - 1
                If Mid(sLine, lCut, 1) = "=" Then
                    lCut -= 1
                ElseIf Mid(sLine, lCut - 1, 1) = "=" Then
                    lCut -= 2
                End If
                oText.Append(Left(sLine, lCut) & "=" & vbCrLf)
                sLine = Mid(sLine, lCut + 1)
            End While
            oText.Append(sLine)
            If i < UBound(sLines) Then oText.Append(vbCrLf)
        Next
        QuotedPrintableSplitBody = oText.ToString()
    End Function

    ''' <summary>
    ''' The bytes of quoted-printable text: "=XX" escapes are decoded, soft breaks ("=" at the end
    ''' of a line or of the text) are dropped, and other characters give the bytes they were read
    ''' from. Decoding is the same for an HTML body (IsHTML) as for text.
    ''' </summary>
    Public Function QuotedPrintableDecode(ByVal Text As String, ByVal IsHTML As Boolean) As Byte()
        Dim oBytes As New System.IO.MemoryStream(Len(Text))
        Dim oRun As New StringBuilder
        Dim bRun() As Byte
        Dim i As Integer = 0
        Dim sNext As String

        If Text Is Nothing Then Text = ""
        While i < Text.Length
            If Text(i) <> "="c Then
                oRun.Append(Text(i))
                i += 1
                Continue While
            End If
            bRun = Encoding.Default.GetBytes(oRun.ToString())
            oBytes.Write(bRun, 0, bRun.Length)
            oRun.Length = 0
            sNext = Mid(Text, i + 2, 2)
            If sNext Like "[0-9A-Fa-f][0-9A-Fa-f]" Then
                oBytes.WriteByte(Convert.ToByte(sNext, 16))
                i += 3
            ElseIf sNext = vbCrLf Then
                i += 3
            ElseIf Left(sNext, 1) = vbLf Or i = Text.Length - 1 Then
                i += 2
            Else
                oRun.Append("="c)
                i += 1
            End If
        End While
        bRun = Encoding.Default.GetBytes(oRun.ToString())
        oBytes.Write(bRun, 0, bRun.Length)
        QuotedPrintableDecode = oBytes.ToArray()
    End Function

#End Region

#Region "Character sets"

    ''' <summary>
    ''' The encoding named by a charset value as it stands in a header (quotes and a trailing ";"
    ''' are ignored); the system default when it is empty or unknown.
    ''' </summary>
    Private Function GetCharsetEncoding(ByVal Charset As String) As Encoding
        Dim sName As String = Trim(Replace(Split(Charset & ";", ";")(0), Chr(34), ""))
        Try
            If Len(sName) > 0 Then Return Encoding.GetEncoding(sName)
        Catch
        End Try
        Return Encoding.Default
    End Function

    ''' <summary>
    ''' Re-encodes message bytes written in Charset as UTF-8.
    ''' </summary>
    Public Function LocalizeStringToByteArray(ByVal Charset As String, ByVal Data() As Byte) As Byte()
        LocalizeStringToByteArray = Encoding.UTF8.GetBytes(GetCharsetEncoding(Charset).GetString(Data))
    End Function

    ''' <summary>
    ''' The text of UTF-8 bytes, or of bytes in Charset when one is given.
    ''' </summary>
    Public Function MakeUTF8ResponseString(ByVal Data() As Byte, ByVal Charset As String) As String
        If Len(Charset) > 0 Then Return GetCharsetEncoding(Charset).GetString(Data)
        MakeUTF8ResponseString = Encoding.UTF8.GetString(Data)
    End Function

    ''' <summary>
    ''' The bytes to write to the response for a decoded part; they go out as they are.
    ''' </summary>
    Public Function MakeResponseBuffer(ByVal Data() As Byte) As Byte()
        MakeResponseBuffer = Data
    End Function

#End Region

#Region "Headers"

    Private ReadOnly m_EncodedWord As New RegularExpressions.Regex("=\?([^?*]+)(\*[^?]*)?\?([BbQq])\?([^?]*)\?=")

    ''' <summary>
    ''' Decodes the RFC 2047 encoded words in a header value ("=?charset?B|Q?text?="); the space
    ''' between two encoded words is dropped. Charset is set to the last word's character set.
    ''' </summary>
    Public Function DecodeMIMEHeader(ByVal Text As String, Optional ByRef Charset As String = "") As String
        Dim oText As New StringBuilder
        Dim oMatch As RegularExpressions.Match
        Dim lPos As Integer = 0
        Dim sBetween As String
        Dim bData() As Byte

        If Text Is Nothing Then Return ""
        For Each oMatch In m_EncodedWord.Matches(Text)
            sBetween = Text.Substring(lPos, oMatch.Index - lPos)
            If lPos = 0 Or Len(Trim(sBetween)) > 0 Then oText.Append(sBetween)
            Charset = oMatch.Groups(1).Value
            If UCase(oMatch.Groups(3).Value) = "B" Then
                bData = Convert.FromBase64String(oMatch.Groups(4).Value)
            Else
                bData = QuotedPrintableDecode(Replace(oMatch.Groups(4).Value, "_", " "), False)
            End If
            oText.Append(GetCharsetEncoding(Charset).GetString(bData))
            lPos = oMatch.Index + oMatch.Length
        Next
        oText.Append(Text.Substring(lPos))
        DecodeMIMEHeader = oText.ToString()
    End Function

    ''' <summary>
    ''' A header value as it is when all its characters are printable ASCII, else one base64
    ''' encoded word in Charset (UTF-8 when empty).
    ''' </summary>
    Public Function EncodeMIMEHeader(ByVal Text As String, ByVal Charset As String) As String
        If Len(Charset) = 0 Then Charset = "utf-8"
        If Text Is Nothing OrElse Not RegularExpressions.Regex.IsMatch(Text, "[^\x20-\x7E]") Then Return Text
        EncodeMIMEHeader = "=?" & Charset & "?B?" & Convert.ToBase64String(GetCharsetEncoding(Charset).GetBytes(Text)) & "?="
    End Function

    ''' <summary>
    ''' The value of a parameter (such as "boundary" or "filename") of the header named HeaderName
    ''' (with its colon, such as "content-type:") in a block of header lines, with the header's
    ''' folded lines joined. Names compare without case; quotes around the value are removed.
    ''' </summary>
    Public Function GetAttributeFromHeader(ByVal Headers As String, ByVal HeaderName As String, ByVal Attribute As String) As String
        Dim sValue As String = GetHeaderFromBlock(Headers, HeaderName)
        Dim oMatch As RegularExpressions.Match

        If sValue Is Nothing Then Return ""

        oMatch = RegularExpressions.Regex.Match(sValue, "(^|[;\s])" & RegularExpressions.Regex.Escape(Attribute) & "\s*=\s*(""([^""]*)""|[^;\s]*)", RegularExpressions.RegexOptions.IgnoreCase)
        If Not oMatch.Success Then Return ""
        If oMatch.Groups(3).Success Then Return oMatch.Groups(3).Value
        Return oMatch.Groups(2).Value
    End Function

    ''' <summary>
    ''' The value of the header named HeaderName (with its colon, without case) in a block of header
    ''' lines, its folded lines joined; Nothing when the block has no such header.
    ''' </summary>
    Public Function GetHeaderFromBlock(ByVal Headers As String, ByVal HeaderName As String) As String
        Dim sLine As String
        GetHeaderFromBlock = Nothing
        For Each sLine In Split(Replace(Headers, vbCr, ""), vbLf)
            If GetHeaderFromBlock Is Nothing Then
                If LCase(Left(sLine, Len(HeaderName))) = LCase(HeaderName) Then GetHeaderFromBlock = Mid(sLine, Len(HeaderName) + 1)
            ElseIf Left(sLine, 1) = " " Or Left(sLine, 1) = vbTab Then
                GetHeaderFromBlock &= sLine
            Else
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Adds a multipart boundary to the stack of open boundaries (tab-separated); an empty one is
    ''' ignored.
    ''' </summary>
    Public Sub AddBoundaryToStack(ByVal Boundary As String, ByRef Stack As String)
        If Len(Boundary) > 0 Then Stack = Stack & vbTab & Boundary
    End Sub

    ''' <summary>
    ''' True when the line starts with "--" and one of the stacked boundaries, without case.
    ''' </summary>
    Public Function BoundaryExistsInStack(ByVal Line As String, ByVal Stack As String) As Boolean
        Dim sBoundary As String
        For Each sBoundary In Split(Stack, vbTab)
            If Len(sBoundary) > 0 AndAlso Len(Line) > 0 AndAlso Line.StartsWith("--" & sBoundary, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' A file name made from a subject: characters a file name cannot hold become "_".
    ''' </summary>
    Public Function ValidateSubjectAsFilename(ByVal FileName As String) As String
        Dim sChar As Char
        For Each sChar In "\/:*?""<>|" & New String(System.IO.Path.GetInvalidFileNameChars())
            FileName = Replace(FileName, sChar, "_")
        Next
        ValidateSubjectAsFilename = FileName
    End Function

    ''' <summary>
    ''' The value of a "Date:" header for MailTime (local time of this server) in the user's zone:
    ''' TimezoneOffset is the browser's offset in minutes (UTC minus local time); without one, the
    ''' server's own zone is used.
    ''' </summary>
    Public Function FormatUserMailTime(ByVal MailTime As Date, ByVal UserName As String, ByVal Postoffice As String, ByVal TimezoneOffset As String) As String
        Dim lOffset As Integer

        If Len(TimezoneOffset) > 0 And IsNumeric(TimezoneOffset) Then
            lOffset = -CInt(TimezoneOffset)
            MailTime = ApplyTimeZoneToDate(MailTime.ToUniversalTime(), TimezoneOffset)
        Else
            lOffset = CInt(TimeZone.CurrentTimeZone.GetUtcOffset(MailTime).TotalMinutes)
        End If
        FormatUserMailTime = MailTime.ToString("ddd, d MMM yyyy HH:mm:ss ", Globalization.CultureInfo.InvariantCulture) & _
            IIf(lOffset < 0, "-", "+") & Format(Math.Abs(lOffset) \ 60, "00") & Format(Math.Abs(lOffset) Mod 60, "00")
    End Function

#End Region

    ''' <summary>
    ''' Copies a message file for the outbound queue without its BCC: header and that header's
    ''' folded lines, adding the sender's address as X-Originating-IP when there is one.
    ''' </summary>
    Public Sub CopyAndRemoveBCC(ByVal SourceFile As String, ByVal DestinationFile As String, ByVal ClientIP As String)
        Dim sLine As String
        Dim bHeader As Boolean = True
        Dim bSkip As Boolean = False

        Using oReader As New System.IO.StreamReader(SourceFile, Encoding.Default), oWriter As New System.IO.StreamWriter(DestinationFile, False, Encoding.Default)
            If Len(ClientIP) > 0 Then oWriter.WriteLine("X-Originating-IP: [" & ClientIP & "]")
            Do While oReader.Peek <> -1
                sLine = oReader.ReadLine()
                If Not bHeader Then
                ElseIf Len(sLine) = 0 Then
                    bHeader = False
                    bSkip = False
                ElseIf Left(sLine, 1) <> " " And Left(sLine, 1) <> vbTab Then
                    bSkip = (LCase(Left(sLine, 4)) = "bcc:")
                End If
                If Not bSkip Then oWriter.WriteLine(sLine)
            Loop
        End Using
    End Sub

End Module
