Imports System.Text
Imports Xunit
Imports CylaTia

Public Class MimeTests

    <Fact>
    Public Sub QuotedPrintableRoundTripsBytesAndEscapes()
        Dim bData() As Byte = Encoding.UTF8.GetBytes("a=b café " & vbCrLf & "tab" & vbTab & vbCrLf & "end ")
        Dim sEncoded As String = modMIME.QuotedPrintableEncode(bData)

        ' "=" becomes =3D, each UTF-8 byte of é is escaped, and a space or tab just before a line
        ' break, or at the very end, is escaped so that it survives.
        Assert.Equal("a=3Db caf=C3=A9=20" & vbCrLf & "tab=09" & vbCrLf & "end=20", sEncoded)
        Assert.Equal(bData, modMIME.QuotedPrintableDecode(sEncoded, False))
    End Sub

    <Fact>
    Public Sub QuotedPrintableSoftBreaksKeepLinesShortAndEscapesWhole()
        Dim bData() As Byte = Encoding.UTF8.GetBytes(New String("x"c, 74) & "é" & New String("y"c, 100))
        ' The split point lands before the escape: 74 x's plus the soft-break "=" make 75
        ' characters, and both escapes for é start the next line, so no escape is cut.
        Dim sSplit As String = modMIME.QuotedPrintableSplitBody(modMIME.QuotedPrintableEncode(bData), 0)
        Dim sLine As String

        For Each sLine In Split(sSplit, vbCrLf)
            Assert.True(Len(sLine) <= 76, sLine)
        Next
        Assert.StartsWith(New String("x"c, 74) & "=" & vbCrLf & "=C3=A9", sSplit)
        Assert.Equal(bData, modMIME.QuotedPrintableDecode(sSplit, False))
        ' A line read on its own ends its soft break with a bare "=".
        Assert.Equal(Encoding.ASCII.GetBytes("abc"), modMIME.QuotedPrintableDecode("abc=", False))
    End Sub

    <Fact>
    Public Sub HeaderWordsDecodeAndEncode()
        Dim sCharset As String = ""

        ' Whitespace between two adjacent encoded words is dropped, so "lait" and "é" join. Q
        ' encoding turns "_" into a space, and the charset argument ends up holding the last
        ' word's charset.
        Assert.Equal("Re: Café au laité x", modMIME.DecodeMIMEHeader("Re: =?iso-8859-1?Q?Caf=E9_au_lait?= =?utf-8?B?w6k=?= x", sCharset))
        Assert.Equal("utf-8", sCharset)
        Assert.Equal("=?utf-8?B?Q2Fmw6k=?=", modMIME.EncodeMIMEHeader("Café", "utf-8"))
        ' Text that is plain ASCII is returned unencoded.
        Assert.Equal("Plain subject", modMIME.EncodeMIMEHeader("Plain subject", "utf-8"))
        Assert.Equal("Café", modMIME.DecodeMIMEHeader(modMIME.EncodeMIMEHeader("Café", "iso-8859-1")))
    End Sub

    <Fact>
    Public Sub HeaderAttributesComeFromFoldedLinesWithoutCase()
        Dim sHeaders As String = "Content-Type: multipart/mixed;" & vbCrLf & vbTab & "BOUNDARY=""=_Part 1""" & vbCrLf & _
            "Content-Disposition: attachment; filename=report.pdf" & vbCrLf

        ' Header and attribute names match without regard to case, values on tab-folded lines are
        ' found, and the quotes are removed from a value that holds spaces and "=".
        Assert.Equal("=_Part 1", modMIME.GetAttributeFromHeader(sHeaders, "content-type:", "boundary"))
        Assert.Equal("report.pdf", modMIME.GetAttributeFromHeader(sHeaders, "content-disposition:", "filename"))
        ' Asking for "name" finds nothing, even though "filename" is present, so attribute names
        ' must match whole.
        Assert.Equal("", modMIME.GetAttributeFromHeader(sHeaders, "content-disposition:", "name"))
    End Sub

    <Fact>
    Public Sub BoundaryStackMatchesAnyOpenBoundary()
        Dim sStack As String = ""

        modMIME.AddBoundaryToStack("outer", sStack)
        ' Adding an empty boundary must not make a bare "--" line match.
        modMIME.AddBoundaryToStack("", sStack)
        modMIME.AddBoundaryToStack("InNer", sStack)
        ' Matching ignores case and accepts the closing "--boundary--" form, but needs both
        ' leading dashes.
        Assert.True(modMIME.BoundaryExistsInStack("--inner--", sStack))
        Assert.True(modMIME.BoundaryExistsInStack("--outer", sStack))
        Assert.False(modMIME.BoundaryExistsInStack("-outer", sStack))
        Assert.False(modMIME.BoundaryExistsInStack("--", sStack))
    End Sub

    <Fact>
    Public Sub UUEncodedLineDecodes()
        Assert.Equal("Cat", modUUCode.DecodeString("0V%T", 3))
        ' The byte count limits the output: the same kind of line with a count of 2 yields only
        ' two characters.
        Assert.Equal("Ca", modUUCode.DecodeString("0V$`", 2))
    End Sub

    <Fact>
    Public Sub MailTimeIsInTheUsersZone()
        ' The UTC instant is turned into local time first, so the result does not depend on the
        ' zone of the machine running the test.
        Dim dTime As Date = New Date(2024, 3, 5, 12, 0, 5, DateTimeKind.Utc).ToLocalTime()

        Assert.Equal("Tue, 5 Mar 2024 13:00:05 +0100", modMIME.FormatUserMailTime(dTime, "jo", "example.com", "-60"))
        ' "270" means UTC-4:30, so 12:00:05 UTC becomes 07:30:05 with a -0430 suffix.
        Assert.Equal("Tue, 5 Mar 2024 07:30:05 -0430", modMIME.FormatUserMailTime(dTime, "jo", "example.com", "270"))
    End Sub

    <Fact>
    Public Sub QueuedCopyLosesFoldedBccHeaderOnly()
        Dim sSource As String = IO.Path.GetTempFileName()
        Dim sTarget As String = IO.Path.GetTempFileName()

        IO.File.WriteAllText(sSource, "To: a@example.com" & vbCrLf & "BCC: hidden@example.com," & vbCrLf & vbTab & "other@example.com" & vbCrLf & _
            "Subject: hi" & vbCrLf & vbCrLf & "BCC: in the body stays" & vbCrLf)
        modMIME.CopyAndRemoveBCC(sSource, sTarget, "")

        ' The BCC header goes together with its tab-folded continuation line, while a body line
        ' starting with "BCC:" stays. The Replace calls map LF to CRLF and then collapse CR CR, so
        ' output with either line ending compares the same.
        Assert.Equal("To: a@example.com" & vbCrLf & "Subject: hi" & vbCrLf & vbCrLf & "BCC: in the body stays" & vbCrLf, IO.File.ReadAllText(sTarget).Replace(vbLf, vbCrLf).Replace(vbCr & vbCr, vbCr))
        IO.File.Delete(sSource)
        IO.File.Delete(sTarget)
    End Sub

End Class
