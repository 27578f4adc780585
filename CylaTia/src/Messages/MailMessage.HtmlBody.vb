Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Web

Namespace Messages


Partial Public Class MailMessage


    Private Function HTMLFormatBodyBR(ByVal BodyText As String) As String

        'takes plain text and returns a formatted html string
        'hyperlinks, @email addresses, line breaks
        'does not take into account leading spaces used for formatting
        'use HilightLinks() if the plaintext has been formatted with leading spaces

        Dim Result As String
        Dim retstr As String
        Dim httppos As Integer
        Dim x As Integer
        Dim z As String
        Dim UseLength As Integer

        Dim CrntBase As String
        Dim CrntLanguage As String
        Dim ResultPos As Integer

        ' An empty CurrentBase or CurrentLanguage falls back to "default" or "en". Both values are
        ' used only in the compose form path built for address links.
        If Len(CurrentBase) = 0 Then
            CrntBase = "default"
        Else
            CrntBase = CurrentBase
        End If

        If Len(CurrentLanguage) = 0 Then
            CrntLanguage = "en"
        Else
            CrntLanguage = CurrentLanguage
        End If

        ' In compose mode the text is returned exactly as given, with no escaping.
        If ComposeMode Then
            HTMLFormatBodyBR = BodyText
            Exit Function
        End If

        ' With the Hyperlinks web option off for this postoffice and user, only "<" and ">" are
        ' escaped and no links are added.
        If Not modConfig.WebOptionEnabled("Hyperlinks", Postoffice, UserName) Then
            'if hyperlinks not required, remove embedded script nasties
            BodyText = Replace(BodyText, "<", "&lt;")
            BodyText = Replace(BodyText, ">", "&gt;")
            HTMLFormatBodyBR = Replace(BodyText, vbCrLf, "<BR>")
            Exit Function
        End If

        BodyText = Replace(BodyText, "<", "&lt;")
        BodyText = Replace(BodyText, ">", "&gt;")
        ' Quotes are escaped here as well, because body text is copied into the HREF and onclick
        ' attributes below, where a quote then appears as &quot;.
        BodyText = Replace(BodyText, """", "&quot;")

        retstr = BodyText

        Dim timernow As Single
        timernow = Timer

        ResultPos = 1
        While InStr(ResultPos, retstr, "http://", CompareMethod.Text) <> 0
            httppos = InStr(ResultPos, retstr, "http://", CompareMethod.Text)
            ' A link ends at the first space or CRLF after it, whichever comes first. With
            ' neither, it runs to the end of the text. UseLength is always one past the link's
            ' last character.
            UseLength = InStr(httppos, retstr, " ", CompareMethod.Text)
            x = InStr(httppos, retstr, vbCrLf, CompareMethod.Text)
            If x > 0 Then
                If x < UseLength Then
                    UseLength = x
                End If
                If UseLength = 0 Then
                    UseLength = x
                End If
            End If

            If UseLength = 0 Then
                UseLength = Len(retstr) + 1
            End If

            z = Mid(retstr, UseLength - 1, 1)
            If z = "." Then
                UseLength = UseLength - 1
            End If
            If z = "!" Then
                UseLength = UseLength - 1
            End If
            If z = "?" Then
                UseLength = UseLength - 1
            End If
            If z = ";" And Mid(retstr, UseLength - 4, 4) = "&gt;" Then
                UseLength = UseLength - 4
            End If
            If z = "]" Then
                UseLength = UseLength - 1
            End If

            Result = Result & Mid(retstr, ResultPos, httppos - ResultPos)

            Dim HyperLink As String
            HyperLink = Mid(retstr, httppos, UseLength - httppos)
            Result = Result & "<A HREF=""" & HyperLink & """ target=_new>" & HyperLink & "</A>"

            ResultPos = UseLength
        End While

        ' The text after the last link is appended unchanged.
        retstr = Result & Mid(retstr, ResultPos)

        'now locate email addresses (for compose "@example.com" as well as "joe@example.com")
        'and link them to the compose form

        ResultPos = 1
        Result = ""

        Dim z1 As Integer
        Dim z2 As Integer
        Dim Lenz As Integer
        Dim emailDot As Boolean
        Dim LinkStart As Integer
        Dim CharPos As Integer
        Lenz = Len(retstr)
        While InStr(ResultPos, retstr, "@", CompareMethod.Text) <> 0
            z1 = InStr(ResultPos, retstr, "@", CompareMethod.Text)
            z2 = z1 + 1

            ' x walks back from the character before "@" over letters, digits, "-" and "." and
            ' stops on the first such character. If every character back to the start qualifies,
            ' the loop ends at 0 and x is reset to 1.
            x = z1 - 1
            While x > 0
                If InStr(1, "abcdefghijklmnopqrstuvwxyz-.1234567890", Mid(retstr, x, 1), CompareMethod.Text) > 0 Then
                    x = x - 1
                Else
                    x = x + 1
                    Exit While
                End If
            End While
            If x = 0 Then x = 1

            ' z2 walks forward over the same characters plus "@" and stops one past the last of
            ' them, at most at Lenz + 1.
            While z2 > 0 And z2 <= Lenz
                If InStr(1, "abcdefghijklmnopqrstuvwxyz-.1234567890@", Mid(retstr, z2, 1), CompareMethod.Text) > 0 Then
                    z2 = z2 + 1
                Else
                    Exit While
                End If
            End While

            emailDot = False
            ' At least one address character must come before "@", and the run from "@" to z2 must
            ' contain a ".". The test z2 > z1 always holds, since z2 starts at z1 + 1.
            If (x < z1 And z2 > z1) Then
                'found something, check for basic validity
                If InStr(1, Mid(retstr, z1, z2 - z1), ".") <> 0 Then
                    'only link the address if it is not part of a preceding web link
                    LinkStart = InStrRev(retstr, "http://", x, CompareMethod.Text)
                    If LinkStart <> 0 Then
                        For CharPos = x To LinkStart Step -1
                            If InStr(1, "<> """ & vbCrLf, Mid(retstr, CharPos, 1), CompareMethod.Text) > 0 Then
                                emailDot = True
                                Exit For
                            End If
                        Next
                    Else
                        emailDot = True
                    End If
                End If
            End If
            If emailDot Then
                If x - ResultPos > 0 Then
                    Result = Result & Mid(retstr, ResultPos, x - ResultPos)
                End If
                Dim HyperLink As String
                HyperLink = Mid(retstr, x, z2 - x)

                ' HyperLink holds only characters the two scans allow, so it is placed as it is
                ' into the query string and the quoted script argument.
                Result = Result & "<A HREF=""" & "#" & """ onclick=""OpenNewWindow('" & ApplicationPath & "/" & CrntBase & "/lang/" & CrntLanguage & "/Forms/MAI/compose.aspx?MsgTo=" & HyperLink & "',570,450)"">" & HyperLink & "</A>"

                ResultPos = z2
            Else
                ' A rejected match is copied through to z2, so scanning resumes after it and the
                ' same "@" is not found again.
                Result = Result & Mid(retstr, ResultPos, z2 - ResultPos)
                ResultPos = z2
            End If

        End While

        retstr = Result & Mid(retstr, ResultPos)

        ' CRLF becomes <BR> only at the end, because both scans look for CRLF or its characters in
        ' the text.
        HTMLFormatBodyBR = Replace(retstr, vbCrLf, "<BR>")

    End Function

    ''' <summary>
    ''' Escapes and links text the same way as HTMLFormatBodyBR, but wraps the result in a monospace
    ''' FONT element. Each pair of spaces becomes "&amp;nbsp; " so that leading spaces used for
    ''' layout survive; four spaces become "&amp;nbsp; &amp;nbsp; ".
    ''' </summary>
    Private Function HilightLinks(ByVal BodyText As String) As String

        Dim Result As String
        Dim retstr As String
        Dim httppos As Long
        Dim x, z As Object
        Dim UseLength As Long

        Dim CrntBase As String
        Dim CrntLanguage As String
        Dim ResultPos As Integer

        If Len(CurrentBase) = 0 Then
            CrntBase = "default"
        Else
            CrntBase = CurrentBase
        End If

        If Len(CurrentLanguage) = 0 Then
            CrntLanguage = "en"
        Else
            CrntLanguage = CurrentLanguage
        End If

        If ComposeMode Then
            HilightLinks = BodyText
            Exit Function
        End If

        ' Text containing ESC "$B", the ISO-2022-JP switch to double-byte, gets no links. Only
        ' markup outside the double-byte runs is escaped, so those bytes stay unaltered.
        If InStr(1, BodyText, Chr(27) & "$B") > 0 Then
            BodyText = EscapeMarkupOutsideJis(BodyText)
            HilightLinks = "<FONT face='courier new,courier,arial,helvetica,sans-serif'>" & Replace(Replace(BodyText, "  ", "&nbsp; "), vbCrLf, "<BR>") & "</FONT>"
            Exit Function
        End If

        ' With hyperlinks off, the output matches HTMLFormatBodyBR's plain branch plus the
        ' monospace wrapping and space handling.
        If Not modConfig.WebOptionEnabled("Hyperlinks", Postoffice, UserName) Then
            'if hyperlinks not required, remove embedded script nasties
            BodyText = Replace(BodyText, "<", "&lt;")
            BodyText = Replace(BodyText, ">", "&gt;")
            HilightLinks = "<FONT face='courier new,courier,arial,helvetica,sans-serif'>" & Replace(Replace(BodyText, "  ", "&nbsp; "), vbCrLf, "<BR>") & "</FONT>"
            Exit Function
        End If

        BodyText = Replace(BodyText, "<", "&lt;")
        BodyText = Replace(BodyText, ">", "&gt;")
        BodyText = Replace(BodyText, """", "&quot;")

        retstr = BodyText

        Dim timernow As Single
        timernow = Timer


        ResultPos = 1
        ' From here the link building matches HTMLFormatBodyBR step for step; only the final
        ' wrapping differs.
        While InStr(ResultPos, retstr, "http://", CompareMethod.Text) <> 0
            httppos = InStr(ResultPos, retstr, "http://", CompareMethod.Text)
            UseLength = InStr(httppos, retstr, " ", CompareMethod.Text)
            x = InStr(httppos, retstr, vbCrLf, CompareMethod.Text)
            If x > 0 Then
                If x < UseLength Then UseLength = x
                If UseLength = 0 Then UseLength = x
            End If

            If UseLength = 0 Then
                UseLength = Len(retstr) + 1
            End If

            z = Mid(retstr, UseLength - 1, 1)
            If z = "." Then
                UseLength = UseLength - 1
            End If
            If z = "!" Then
                UseLength = UseLength - 1
            End If
            If z = "?" Then
                UseLength = UseLength - 1
            End If
            If z = ";" And Mid(retstr, UseLength - 4, 4) = "&gt;" Then
                UseLength = UseLength - 4
            End If
            If z = "]" Then
                UseLength = UseLength - 1
            End If

            Result = Result & Mid(retstr, ResultPos, httppos - ResultPos)

            Dim HyperLink As String
            HyperLink = Mid(retstr, httppos, UseLength - httppos)
            Result = Result & "<A HREF=""" & HyperLink & """ target=_new>" & HyperLink & "</A>"

            ResultPos = UseLength
        End While

        retstr = Result & Mid(retstr, ResultPos)

        'now locate email addresses (for compose "@example.com" as well as "joe@example.com")
        'and link them to the compose form

        ResultPos = 1
        Result = ""

        Dim z1 As Long
        Dim z2 As Long
        Dim Lenz As Long
        Dim emailDot As Boolean
        Dim LinkStart As Long
        Dim CharPos As Long
        Lenz = Len(retstr)
        While InStr(ResultPos, retstr, "@") <> 0
            z1 = InStr(ResultPos, retstr, "@")
            z2 = z1 + 1

            x = z1 - 1
            While x > 0
                If InStr(1, "abcdefghijklmnopqrstuvwxyz-.1234567890", Mid(retstr, x, 1), CompareMethod.Text) > 0 Then
                    x = x - 1
                Else
                    x = x + 1
                    Exit While
                End If
            End While
            If x = 0 Then x = 1

            While z2 > 0 And z2 <= Lenz
                If InStr(1, "abcdefghijklmnopqrstuvwxyz-.1234567890@", Mid(retstr, z2, 1), CompareMethod.Text) > 0 Then
                    z2 = z2 + 1
                Else
                    Exit While
                End If
            End While

            emailDot = False

            If (x < z1 And z2 > z1) Then
                'found something, check for basic validity
                If InStr(1, Mid(retstr, z1, z2 - z1), ".") <> 0 Then
                    'only link the address if it is not part of a preceding web link
                    LinkStart = InStrRev(retstr, "http://", x, CompareMethod.Text)
                    If LinkStart <> 0 Then
                        For CharPos = x To LinkStart Step -1
                            If InStr(1, "<> """ & vbCrLf, Mid(retstr, CharPos, 1), CompareMethod.Text) > 0 Then
                                emailDot = True
                                Exit For
                            End If
                        Next
                    Else
                        emailDot = True
                    End If
                End If
            End If
            If emailDot Then
                If x - ResultPos > 0 Then
                    Result = Result & Mid(retstr, ResultPos, x - ResultPos)
                End If
                Dim HyperLink As String
                HyperLink = Mid(retstr, x, z2 - x)

                Result = Result & "<A HREF=""" & "#" & """ onclick=""OpenNewWindow('" & ApplicationPath & "/" & CrntBase & "/lang/" & CrntLanguage & "/Forms/MAI/compose.aspx?MsgTo=" & HyperLink & "',570,450)"">" & HyperLink & "</A>"

                ResultPos = z2
            Else
                Result = Result & Mid(retstr, ResultPos, z2 - ResultPos)
                ResultPos = z2
            End If

        End While

        retstr = Result & Mid(retstr, ResultPos)

        HilightLinks = "<FONT face='courier new,courier,arial,helvetica,sans-serif'>" & Replace(Replace(retstr, "  ", "&nbsp; "), vbCrLf, "<BR>") & "</FONT>"

    End Function

    ''' <summary>
    ''' Walks the text one character at a time with a flag for double-byte mode. It starts in
    ''' single-byte mode. An ESC followed by "(B" or "(J" returns to single-byte, and any other ESC
    ''' sequence sets double-byte mode. "&lt;" and "&gt;" are escaped only in single-byte mode;
    ''' every other character, including the escape sequences themselves, is copied unchanged.
    ''' </summary>
    Private Function EscapeMarkupOutsideJis(ByVal Text As String) As String

        'escapes markup characters in the single-byte parts of ISO-2022-JP text,
        'leaving the bytes of shifted (double-byte) parts untouched

        Dim Output As New System.Text.StringBuilder(Len(Text))
        Dim Shifted As Boolean = False
        Dim i As Integer
        Dim c As String

        For i = 1 To Len(Text)
            c = Mid(Text, i, 1)
            If c = Chr(27) Then
                ' Mid past the end returns "", so an ESC as the last character sets double-byte
                ' mode.
                Shifted = Not (Mid(Text, i + 1, 1) = "(" And (Mid(Text, i + 2, 1) = "B" Or Mid(Text, i + 2, 1) = "J"))
                Output.Append(c)
            ElseIf Not Shifted And c = "<" Then
                Output.Append("&lt;")
            ElseIf Not Shifted And c = ">" Then
                Output.Append("&gt;")
            Else
                Output.Append(c)
            End If
        Next

        Return Output.ToString()
    End Function

    ''' <summary>
    ''' Returns the value from the first line of sHeader whose start matches HeaderLabel plus ":",
    ''' ignoring case, or "" when none matches. No return type is declared, so the result is an
    ''' Object holding a String.
    ''' </summary>
    Private Function GetHeaderValue(ByVal sHeader As String, ByVal HeaderLabel As String)

        On Error Resume Next
        If Len(sHeader) < 0 Then
            GetHeaderValue = ""
            Exit Function
        End If
        Dim Headers() As String
        Dim x, HeaderLen As Integer

        Dim SearchLabel As String
        ' The colon is part of the match, so the label "To" matches "to: x" but not "To-Extra: x".
        SearchLabel = UCase(HeaderLabel & ":")

        HeaderLen = Len(SearchLabel)
        ' Folded continuation lines become separate elements and are never joined to their header.
        Headers = Split(sHeader, vbCrLf)

        ' The loop stops one before the last element, so text after the final CRLF is never
        ' matched. An empty sHeader gives no iterations and returns "".
        For x = 0 To UBound(Headers) - 1
            If UCase(Left$(Headers(x), HeaderLen)) = SearchLabel Then

                Dim InfoCaptured As String
                Dim ReturnValue() As String
                InfoCaptured = Trim(Mid$(Headers(x), HeaderLen + 1))
                ' For "Content-Type: text/plain; charset=x" with the label "content-type", the
                ' result is "text/plain".
                ReturnValue = Split(InfoCaptured, ";")
                'only the first of several values separated by ";" is returned
                InfoCaptured = ReturnValue(0)
                GetHeaderValue = InfoCaptured

                Exit Function
            End If
        Next
        GetHeaderValue = ""
    End Function

End Class

End Namespace
