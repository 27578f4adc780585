Imports System.Web.HttpUtility

Module modProcessHTMLMail

    ''' <summary>
    ''' Rewrites one complete tag found by FilterHTML into a filtered form. It returns end tags
    ''' unchanged, drops comments and unrecognised tags, and sends each known opening tag to its
    ''' FilterTag function. The sBase and sCharset values it receives ByRef are updated for the
    ''' caller's later tags.
    ''' </summary>
    Private Function ParseTag(ByRef sTag As String, ByRef sObjectGetPagePath As String, ByRef sID As String, _
                                ByRef sFLD As String, ByRef sBase As String, ByRef sCharset As String) As String
        ' If an error occurs, control jumps past every Return, so the function returns Nothing.
        ' FilterHTML concatenates that as an empty string, so the tag is removed.
        On Error GoTo ParseTag_Error

        Dim bFound As Boolean
        Dim nPos As Integer, sNewTag As String, sValue As String

        Dim sChar As String

        ' Tabs become spaces so that GetAttribute's space skipping and its unquoted-value end both
        ' work on tabbed tags.
        sTag = Replace(sTag, vbTab, " ")
        ' Any end tag passes through verbatim, whatever its name, including anything after the
        ' name.
        If Left(sTag, 2) = "</" Then
            ' End tag has no attributes
            Return sTag
        End If

        If Left(sTag, 4) = "<!--" Then
            ' Comments are dropped
            Return ""
        End If

        ' Find the tag name (i.e. everything before a space)
        For nPos = 1 To Len(sTag)
            sChar = Mid(sTag, nPos, 1)
            ' A "/" also ends the name, so "<BR/>" is read as "<BR".
            If sChar = " " Or sChar = ">" Or sChar = vbTab Or sChar = vbCr Or sChar = vbLf Or sChar = vbCrLf Or sChar = "/" Then
                bFound = True
                Exit For
            End If
        Next
        ' With no delimiter at all, the text cannot be classified and the tag is removed.
        If Not bFound Then Return ""
        ' The name keeps its leading "<" and is uppercased, so "<br" and "<Br" both match "<BR".
        ' Matching is on the whole name, so "<ABBR" does not match "<A".
        sValue = UCase(Left(sTag, nPos - 1))
        If sValue = "<A" Then
            sNewTag = FilterTagA(sTag)
        ElseIf sValue = "<B" Then
            sNewTag = FilterTagB(sTag)
        ElseIf sValue = "<BASE" Then
            ' A BASE tag produces no output; it only records the directory that later BODY and IMG
            ' tags use to resolve relative locations.
            sNewTag = FilterTagBASE(sTag, sBase)
        ElseIf sValue = "<BIG" Then
            sNewTag = FilterTagBIG(sTag)
        ElseIf sValue = "<BLOCKQUOTE" Then
            sNewTag = FilterTagBLOCKQUOTE(sTag)
        ElseIf sValue = "<BODY" Then
            ' BODY and IMG receive the content-page path, ID, FLD and base so that they can point
            ' image references back through that page.
            sNewTag = FilterTagBODY(sTag, sObjectGetPagePath, sID, sFLD, sBase)
        ElseIf sValue = "<BR" Then
            sNewTag = FilterTagBR(sTag)
        ElseIf sValue = "<CENTER" Then
            sNewTag = FilterTagCENTER(sTag)
        ElseIf sValue = "<DIV" Then
            sNewTag = FilterTagDIV(sTag)
        ElseIf sValue = "<EM" Then
            sNewTag = FilterTagEM(sTag)
        ElseIf sValue = "<FONT" Then
            sNewTag = FilterTagFONT(sTag)
        ElseIf sValue = "<FORM" Then
            sNewTag = FilterTagFORM(sTag)
        ElseIf sValue = "<H1" Then
            sNewTag = FilterTagH1(sTag)
        ElseIf sValue = "<H2" Then
            sNewTag = FilterTagH2(sTag)
        ElseIf sValue = "<H3" Then
            sNewTag = FilterTagH3(sTag)
        ElseIf sValue = "<H4" Then
            sNewTag = FilterTagH4(sTag)
        ElseIf sValue = "<H5" Then
            sNewTag = FilterTagH5(sTag)
        ElseIf sValue = "<H6" Then
            sNewTag = FilterTagH6(sTag)
        ElseIf sValue = "<HEAD" Then
            sNewTag = FilterTagHEAD(sTag)
        ElseIf sValue = "<HR" Then
            sNewTag = FilterTagHR(sTag)
        ElseIf sValue = "<HTML" Then
        ElseIf sValue = "<I" Then
            sNewTag = FilterTagI(sTag)
        ElseIf sValue = "<IMG" Then
            sNewTag = FilterTagIMG(sTag, sObjectGetPagePath, sID, sFLD, sBase)
        ElseIf sValue = "<INPUT" Then
            sNewTag = FilterTagINPUT(sTag)
        ElseIf sValue = "<LI" Then
            sNewTag = FilterTagLI(sTag)
        ElseIf sValue = "<META" Then
            ' Process meta http-equiv=CONTENT meta and check for character set.
            sNewTag = FilterTagMETA(sTag)
            ' A non-empty result is a charset name, not markup. It goes to the caller through
            ' sCharset, and the META tag itself is removed.
            If Len(sNewTag) > 0 Then
                sCharset = sNewTag
                sNewTag = ""
            End If
        ElseIf sValue = "<OPTION" Then
            sNewTag = FilterTagOPTION(sTag)
        ElseIf sValue = "<P" Then
            sNewTag = FilterTagP(sTag)
        ElseIf sValue = "<PRE" Then
            sNewTag = FilterTagPRE(sTag)
        ElseIf sValue = "<SELECT" Then
            sNewTag = FilterTagSELECT(sTag)
        ElseIf sValue = "<SMALL" Then
            sNewTag = FilterTagSMALL(sTag)
        ElseIf sValue = "<SPAN" Then
            sNewTag = FilterTagSPAN(sTag)
        ElseIf sValue = "<STRONG" Then
            sNewTag = FilterTagSTRONG(sTag)
        ElseIf sValue = "<STYLE" Then
            sNewTag = FilterTagSTYLE(sTag)
        ElseIf sValue = "<SUB" Then
            sNewTag = FilterTagSUB(sTag)
        ElseIf sValue = "<TABLE" Then
            sNewTag = FilterTagTABLE(sTag)
        ElseIf sValue = "<TBODY" Then
            sNewTag = FilterTagTBODY(sTag)
        ElseIf sValue = "<TD" Then
            sNewTag = FilterTagTD(sTag)
        ElseIf sValue = "<TEXTAREA" Then
            sNewTag = FilterTagTEXTAREA(sTag)
        ElseIf sValue = "<TH" Then
            sNewTag = FilterTagTH(sTag)
        ElseIf sValue = "<TITLE" Then
            sNewTag = FilterTagTITLE(sTag)
        ElseIf sValue = "<TR" Then
            sNewTag = FilterTagTR(sTag)
        ElseIf sValue = "<U" Then
            sNewTag = FilterTagU(sTag)
        ElseIf sValue = "<UL" Then
            sNewTag = FilterTagUL(sTag)
        Else
            ' Unknown tags are removed, but any text between them and their end tag stays in the
            ' output.
            Return ""
        End If

        ' For "<HTML" no filter runs, so sNewTag stays Nothing and the tag is removed.
        Return sNewTag

ParseTag_Error:

    End Function

    ''' <summary>
    ''' Filters an HTML mail body tag by tag and returns the rewritten HTML. Text between tags is
    ''' copied unchanged. sID, sFLD and sGetContentPagePath go into rewritten image URLs. sCharset
    ''' is used for quoted-printable decoding and may be replaced by a charset found in a META tag.
    ''' </summary>
    Public Function FilterHTML(ByRef sSource As String, ByRef bQuotedPrintable As Boolean, ByRef sID As String, _
                                ByRef sFLD As String, ByRef sCharset As String, ByVal sGetContentPagePath As String) As String
        ' On an error the return value is never assigned, so the caller gets Nothing rather than
        ' partially filtered text.
        On Error GoTo FilterHTML_Error

        Dim bEnd As Boolean, sBase As String, nPos As Integer, nPosEnd As Integer, sOldTag As String, sNewTag As String
        Dim sOut As String
        Dim sObjectGetPagePath As String

        bEnd = False

        ' sBase starts empty on each call, so only tags after a BASE tag in the same body see a
        ' base directory.
        sObjectGetPagePath = sGetContentPagePath

        ' Convert from Quoted printable to HTML char set
        If bQuotedPrintable Then
            ' Decoding happens before the scan, using the charset passed in. A charset found later
            ' in a META tag only reaches the caller through the ByRef parameter.
            sOut = MakeUTF8ResponseString(LocalizeStringToByteArray(sCharset, QuotedPrintableDecode(sSource, True)), "")
        Else
            sOut = sSource
        End If

        ' nPos is the position where the next search for "<" starts; everything before it is
        ' already filtered.
        nPos = 1
        While Not bEnd

            ' Get the tag first
            nPos = InStr(nPos, sOut, "<")
            If nPos > 0 Then
                ' Go find the closing tag
                If Mid(sOut, nPos, 4) = "<!--" Then
                    ' This is a comment, look for the enclosing tag
                    nPosEnd = InStr(nPos, sOut, "-->")
                    ' Adding 2 moves nPosEnd from the first "-" of "-->" to its ">". For
                    ' "<!--x-->" at position 1, InStr gives 6 and nPosEnd becomes 8, the last
                    ' character.
                    If nPosEnd > 0 Then nPosEnd = nPosEnd + 2
                Else
                    nPosEnd = InStr(nPos, sOut, ">")
                End If

                ' InStr returns 0 when no closing text exists, which fails this test and ends the
                ' scan with the rest left as it was.
                If nPosEnd > nPos Then
                    ' The whole tag text is taken, from "<" through ">" inclusive.
                    sOldTag = Mid(sOut, nPos, (nPosEnd - nPos) + 1)

                    ' Go parse the tag
                    sNewTag = ParseTag(sOldTag, sObjectGetPagePath, sID, sFLD, sBase, sCharset)

                    ' Remove the old tag and insert the new tag.
                    sOut = Left(sOut, nPos - 1) & sNewTag & Right(sOut, Len(sOut) - nPosEnd)
                    ' The scan resumes just after the inserted tag, so the replacement is never
                    ' rescanned. For "<b class=x>" at position 10, "<B>" is inserted and nPos
                    ' becomes 13.
                    nPos = nPos + Len(sNewTag)
                    ' This relies on FilterTagSTYLE emitting an uppercase "<STYLE" prefix, because
                    ' Left is compared case-sensitively here.
                    If Left(sNewTag, 6) = "<STYLE" Then
                        nPosEnd = InStr(nPos, sOut, "</style", CompareMethod.Text)
                        ' Without a closing style tag, the style block is taken to run to the end
                        ' of the text.
                        If nPosEnd = 0 Then nPosEnd = Len(sOut) + 1
                        ' Stylesheet text is checked with the same rules as a style attribute.
                        ' Flagged text is removed and the closing tag kept. Otherwise the scan
                        ' jumps to the closing tag, so "<" inside the CSS is never treated as a
                        ' tag.
                        If IsScriptValue("style=", Mid(sOut, nPos, nPosEnd - nPos)) Then sOut = Left(sOut, nPos - 1) & Mid(sOut, nPosEnd) Else nPos = nPosEnd
                    End If
                Else
                    ' Missing the end of the tag.
                    bEnd = True
                End If
            Else
                bEnd = True
            End If
        End While

        FilterHTML = sOut

FilterHTML_Error:

    End Function

    ''' <summary>
    ''' Builds a closing tag from an opening one when a space comes before the first "&gt;":
    ''' "&lt;DIV class=x&gt;" gives "&lt;/DIV&gt;".
    ''' </summary>
    Private Function GetEndTag(ByRef sTag As String) As String
        Dim nSpace As Integer, nEnd As Integer
        nSpace = InStr(1, sTag, " ")
        nEnd = InStr(1, sTag, ">")
        If nSpace < nEnd Then
            GetEndTag = "</" & Mid(sTag, 2, nSpace - 2) & ">"
        Else
            GetEndTag = "</" & Mid(sTag, 1, nEnd - 2) & ">"
        End If
    End Function

    ''' <summary>
    ''' Rebuilds an anchor from its class, href, title and name, in that order, dropping every other
    ''' attribute.
    ''' </summary>
    Private Function FilterTagA(ByRef sTag As String) As String
        Dim sHref As String, sAnchorTag As String, bInternal As Boolean, sOut As String, sAttrib As String

        sAttrib = "href="
        sHref = GetAttribute(sAttrib, sTag)

        ' sHref holds the whole " href='...'" text. Any occurrence of "javascript", in any case,
        ' replaces it with an empty href.
        If InStr(1, sHref, "javascript", CompareMethod.Text) > 0 Then sHref = "href=''"

        If Left(sHref, 1) = "#" Then
            bInternal = True
        Else
            bInternal = False
        End If

        sOut = "<A" & GetAttribute("class=", sTag)
        If Len(sHref) > 0 Then sOut = sOut & " " & sHref
        sOut = sOut & GetAttribute("title=", sTag) & GetAttribute("name=", sTag)
        If bInternal Then
            sAnchorTag = sOut & " target='_blank'>"
        Else
            sAnchorTag = sOut & ">"
        End If

        Return sAnchorTag
    End Function

    Private Function FilterTagB(ByRef sTag As String) As String
        Return "<B>"
    End Function

    ''' <summary>
    ''' Records the directory part of the BASE href in sBase and returns an empty string, so the tag
    ''' disappears from the output.
    ''' </summary>
    Private Function FilterTagBASE(ByRef sTag As String, ByRef sBase As String) As String
        Dim sTmp As String, nPos As Integer, sZ As String
        sTmp = GetAttribute("href=", sTag)
        sZ = ""

        ' This cuts the 7 characters " href='" that GetAttribute puts in front of the value. The
        ' closing quote stays at the end.
        sTmp = Right(sTmp, Len(sTmp) - 7)

        ' Everything up to and including the last "/" becomes the base: a value of "a/b/c.htm'"
        ' gives "a/b/". When there is no slash, sBase keeps its earlier value.
        nPos = InStrRev(sTmp, "/")
        If nPos > 0 Then
            sBase = Left(sTmp, nPos)
        End If
        Return sZ
    End Function

    Private Function FilterTagBIG(ByRef sTag As String) As String
        Return "<BIG>"
    End Function

    Private Function FilterTagBLOCKQUOTE(ByRef sTag As String) As String
        Return "<BLOCKQUOTE" & GetAttribute("style=", sTag) & ">"
    End Function

    ''' <summary>
    ''' Rebuilds BODY, keeping only listed presentation attributes and redirecting the background
    ''' image. Names such as " link=" have a leading space so that they do not match inside "vlink="
    ''' or "alink=".
    ''' </summary>
    Private Function FilterTagBODY(ByRef sTag As String, ByRef sObjectGetPagePath As String, ByRef sID As String, _
                            ByRef sFLD As String, ByRef sBase As String) As String
        Dim sOut As String, sStyle As String, sLoc As String

        sStyle = GetAttribute("background=", sTag)
        ' " background='cid:" is 17 characters. What remains is the content ID plus GetAttribute's
        ' closing quote, and that quote also closes the rebuilt URL.
        If UCase(Left(sStyle, 17)) = " BACKGROUND='CID:" Then
            sStyle = " background='" & sObjectGetPagePath & "?ID=" & sID & "&FLD=" & _
                    UrlEncode(sFLD) & "&CID=" & Right(sStyle, Len(sStyle) - 17)
        ElseIf Len(sStyle) > 13 And Len(sBase) > 0 Then
            sLoc = Right(sStyle, Len(sStyle) - 13)
            sStyle = " background='" & sObjectGetPagePath & "?ID=" & sID & "&FLD=" & _
                    UrlEncode(sFLD) & "&CLOC=" & sBase & sLoc
        End If

        ' RemoveMargins drops the first margin declaration from the style before it is copied.
        sOut = "<BODY " & sStyle & GetAttribute(" bgcolor=", sTag) & _
                    RemoveMargins(GetAttribute(" style=", sTag)) & GetAttribute(" text=", sTag) & _
                    GetAttribute(" link=", sTag) & GetAttribute(" vlink=", sTag) & GetAttribute(" bgproperties=", sTag) & _
                    GetAttribute(" topmargin=", sTag) & GetAttribute(" leftmargin=", sTag) & GetAttribute(" class=", sTag) & _
                    GetAttribute(" marginwidth=", sTag) & GetAttribute(" marginheight=", sTag) & GetAttribute(" alink=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagBR(ByRef sTag As String) As String
        Return "<BR>"
    End Function

    Private Function FilterTagDIV(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<DIV" & GetAttribute("align=", sTag) & GetAttribute("style=", sTag) & GetAttribute("class=", sTag) & _
                        GetAttribute("id=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagCENTER(ByRef sTag As String) As String
        Return "<CENTER>"
    End Function

    Private Function FilterTagEM(ByRef sTag As String) As String
        Return "<EM>"
    End Function

    Private Function FilterTagFONT(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<FONT" & GetAttribute("face=", sTag) & GetAttribute("size=", sTag) & _
                GetAttribute("style=", sTag) & GetAttribute("color=", sTag) & ">"
        Return sOut
    End Function

    ''' <summary>
    ''' GetAttribute empties an action value that IsScriptValue flags.
    ''' </summary>
    Private Function FilterTagFORM(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<form" & GetAttribute("name=", sTag) & GetAttribute("action=", sTag) & _
                GetAttribute("method=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagH1(ByRef sTag As String) As String
        Return "<H1>"
    End Function

    Private Function FilterTagH2(ByRef sTag As String) As String
        Return "<H2>"
    End Function

    Private Function FilterTagH3(ByRef sTag As String) As String
        Return "<H3>"
    End Function

    Private Function FilterTagH4(ByRef sTag As String) As String
        Return "<H4>"
    End Function

    Private Function FilterTagH5(ByRef sTag As String) As String
        Return "<H5>"
    End Function

    Private Function FilterTagH6(ByRef sTag As String) As String
        Return "<H6>"
    End Function

    Private Function FilterTagHEAD(ByRef sTag As String) As String
        Return "<HEAD>"
    End Function

    ''' <summary>
    ''' " noshade" has a leading space and no "=", so it matches only as a separate word in the tag.
    ''' </summary>
    Private Function FilterTagHR(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<HR" & GetAttribute("align=", sTag) & GetAttribute("width=", sTag) & _
                    GetAttribute("color=", sTag) & _
                    GetAttribute("size=", sTag) & GetAttribute(" noshade", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagHTML(ByRef sTag As String) As String
        Return "<HTML>"
    End Function

    Private Function FilterTagI(ByRef sTag As String) As String
        Return "<I>"
    End Function

    ''' <summary>
    ''' Rebuilds IMG with a rewritten src and a fixed set of size and layout attributes. Every other
    ''' attribute is dropped.
    ''' </summary>
    Private Function FilterTagIMG(ByRef sTag As String, ByRef sObjectGetPagePath As String, ByRef sID As String, _
                            ByRef sFLD As String, ByRef sBase As String) As String
        Dim sOut As String, sSrc As String, sLoc2 As String, sLoc4 As String

        sSrc = GetAttribute("src=", sTag)

        ' " src='cid:" is 10 characters. The remaining content ID, with its closing quote, becomes
        ' the CID query value.
        If UCase(Left(sSrc, 10)) = " SRC='CID:" Then
            sSrc = " src='" & sObjectGetPagePath & "?ID=" & sID & "&FLD=" & _
                    UrlEncode(sFLD) & "&CID=" & Right(sSrc, Len(sSrc) - 10)
        ElseIf Len(sBase) > 0 Then
            ' 6 characters is the length of " src='". The location keeps GetAttribute's closing
            ' quote, so each rebuilt src stays closed.
            sLoc2 = Right(sSrc, Len(sSrc) - 6)

            If LCase(Left(sLoc2, 5)) = "http:" _
                          Or LCase(Left(sLoc2, 6)) = "https:" Then
                sSrc = " src='" & sLoc2
            ElseIf Len(sBase) > 0 Then
                sSrc = " src='" & sBase & sLoc2
            Else
                sSrc = " src='" & sObjectGetPagePath & "?ID=" & sID & "&FLD=" & _
                UrlEncode(sFLD) & "&CLOC=" & sBase & sLoc2
            End If
        Else
            ' Without a base, absolute http or https sources are kept as they are, and any other
            ' location is fetched through the content page with a CLOC query.
            sLoc4 = Right(sSrc, Len(sSrc) - 6)

            If LCase(Left(sLoc4, 5)) = "http:" _
                      Or LCase(Left(sLoc4, 6)) = "https:" Then
                sSrc = " src='" & sLoc4
            Else
                sSrc = " src='" & sObjectGetPagePath & "?ID=" & sID & "&FLD=" & _
                UrlEncode(sFLD) & "&CLOC=" & sBase & sLoc4
            End If
        End If

        ' " halign=" and " align=" have a leading space so "align=" does not match inside
        ' "halign=".
        sOut = "<IMG " & sSrc & GetAttribute("width=", sTag) & GetAttribute("height=", sTag) & GetAttribute("alt=", sTag) & GetAttribute("hspace=", sTag) & _
                    GetAttribute("border=", sTag) & GetAttribute(" halign=", sTag) & GetAttribute(" align=", sTag) & ">"

        Return sOut
    End Function

    ''' <summary>
    ''' GetAttribute empties a src value that IsScriptValue flags.
    ''' </summary>
    Private Function FilterTagINPUT(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<INPUT" & GetAttribute("type=", sTag) & GetAttribute("name=", sTag) & GetAttribute("value=", sTag) & _
                    GetAttribute("size=", sTag) & GetAttribute("src=", sTag) & GetAttribute("border=", sTag) & _
                    GetAttribute("alt=", sTag) & GetAttribute("maxlength=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagLI(ByRef sTag As String) As String
        Return "<LI" & GetAttribute("class=", sTag) & ">"
    End Function

    ''' <summary>
    ''' Returns only the charset named in a META tag that has both http-equiv and content, or
    ''' Nothing otherwise. ParseTag removes the tag in both cases.
    ''' </summary>
    Private Function FilterTagMETA(ByRef sTag As String) As String
        On Error GoTo FilterTagMETA_Error

        Dim nPos As Integer, sHttpEquiv As String, sContent As String, nI As Integer, sC As String
        Dim bEnd As Boolean

        ' This function only cares about META tags that have the CHARSET parameter set.
        sHttpEquiv = GetAttribute("http-equiv=", sTag) ' We do this to cause the sTag parsing to work correctly on the content
        sContent = GetAttribute("content=", sTag)

        If Len(sHttpEquiv) > 0 And Len(sContent) > 0 Then
            ' The search is case-insensitive, and the charset starts just after the 8 characters
            ' of "charset=".
            nPos = InStr(1, sContent, "charset=", CompareMethod.Text)
            If nPos > 0 Then
                ' Strip found charset information
                sContent = Mid(sContent, nPos + 8)
                bEnd = False
                nI = 1
                ' The scan stops at a quote or ">". Because GetAttribute always wraps the value in
                ' single quotes, the closing quote is reached before the end.
                Do
                    sC = Mid(sContent, nI, 1)
                    If sC = "'" Or sC = """" _
                            Or sC = ">" Then
                        bEnd = True
                    End If

                    ' This should move up to the next character
                    nI = nI + 1
                    If nI > Len(sContent) Then
                        bEnd = True
                    End If

                Loop Until bEnd

                ' This parses out ONLY the charset information
                sContent = Left(sContent, nI - 2)
                ' For "utf-8'" the loop stops on the quote with nI at 7, and Left(sContent, 5)
                ' gives "utf-8".
                FilterTagMETA = sContent
            Else
                ' On these paths the function's return value is never assigned, so it returns
                ' Nothing and ParseTag sees a length of 0.
                sContent = ""
            End If
        Else
            sContent = ""
        End If

FilterTagMETA_Exit:
        Exit Function

' Any error also returns Nothing, so the META tag is removed without changing the charset.
FilterTagMETA_Error:
        GoTo FilterTagMETA_Exit

    End Function

    Private Function FilterTagOPTION(ByRef sTag As String) As String
        Return "<OPTION" & GetAttribute("value=", sTag) & ">"
    End Function

    Private Function FilterTagP(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<P" & GetAttribute("align=", sTag) & GetAttribute("class=", sTag) & GetAttribute("style=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagPRE(ByRef sTag As String) As String
        Return "<PRE>"
    End Function

    Private Function FilterTagSELECT(ByRef sTag As String) As String
        Return "<SELECT" & GetAttribute("name=", sTag) & ">"
    End Function
    Private Function FilterTagSMALL(ByRef sTag As String) As String
        Return "<SMALL>"
    End Function

    Private Function FilterTagSPAN(ByRef sTag As String) As String
        Return "<SPAN" & GetAttribute("class=", sTag) & GetAttribute("style=", sTag) & ">"
    End Function

    Private Function FilterTagSTRONG(ByRef sTag As String) As String
        Return "<STRONG>"
    End Function

    ''' <summary>
    ''' The type attribute is the only one copied. FilterHTML then checks the stylesheet text that
    ''' follows.
    ''' </summary>
    Private Function FilterTagSTYLE(ByRef sTag As String) As String
        Return "<STYLE" & GetAttribute("type=", sTag) & ">"
    End Function

    Private Function FilterTagSUB(ByRef sTag As String) As String
        Return "<SUB>"
    End Function

    Private Function FilterTagTABLE(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<TABLE" & GetAttribute("width=", sTag) & GetAttribute("border=", sTag) & GetAttribute("cellspacing=", sTag) & _
                  GetAttribute("cellpadding=", sTag) & GetAttribute("align=", sTag) & _
                  GetAttribute("height=", sTag) & GetAttribute("class=", sTag) & GetAttribute("bordercolor=", sTag) & _
                  GetAttribute("background=", sTag) & GetAttribute("bgcolor=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagTBODY(ByRef sTag As String) As String
        Return "<TBODY>"
    End Function

    ''' <summary>
    ''' " align=" and " valign=" carry a leading space so the search for one does not land inside
    ''' the other.
    ''' </summary>
    Private Function FilterTagTD(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<TD" & GetAttribute("bgcolor=", sTag) & GetAttribute("style=", sTag) & GetAttribute("colspan=", sTag) & _
                    GetAttribute("rowspan=", sTag) & GetAttribute(" align=", sTag) & _
                    GetAttribute(" valign=", sTag) & GetAttribute("height=", sTag) & GetAttribute("class=", sTag) & _
                    GetAttribute("background=", sTag) & GetAttribute("width=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagTEXTAREA(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<TEXTAREA" & GetAttribute("rows=", sTag) & GetAttribute("style=", sTag) & GetAttribute("name=", sTag) & _
                GetAttribute("id=", sTag) & GetAttribute("maxlength=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagTH(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<TH" & GetAttribute("bgcolor=", sTag) & GetAttribute("colspan=", sTag) & GetAttribute(" align=", sTag) & _
                GetAttribute(" valign=", sTag) & GetAttribute("class=", sTag) & GetAttribute("height=", sTag) & _
                GetAttribute("nowrap=", sTag) & GetAttribute("width=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagTITLE(ByRef sTag As String) As String
        Return "<TITLE>"
    End Function

    Private Function FilterTagTR(ByRef sTag As String) As String
        Dim sOut As String
        sOut = "<TR" & GetAttribute("bgcolor=", sTag) & GetAttribute("colspan=", sTag) & GetAttribute("valign=", sTag) & _
                GetAttribute("align=", sTag) & GetAttribute("class=", sTag) & _
                GetAttribute("width=", sTag) & ">"
        Return sOut
    End Function

    Private Function FilterTagU(ByRef sTag As String) As String
        Return "<U>"
    End Function

    Private Function FilterTagUL(ByRef sTag As String) As String
        Return "<UL>"
    End Function

    ''' <summary>
    ''' Trims spaces, then removes at most one leading quote, one trailing "&gt;", one trailing CR
    ''' and one trailing quote, in that order. For example, "'abc'&gt;" gives "abc".
    ''' </summary>
    Public Function TrimItem(ByVal isString As String) As String
        Dim sTemp As String

        sTemp = Trim(isString)

        If Left(sTemp, 1) = """" Or Left(sTemp, 1) = "'" Then sTemp = Right(sTemp, Len(sTemp) - 1)
        If Right(sTemp, 1) = ">" Then sTemp = Left(sTemp, Len(sTemp) - 1)
        If Right(sTemp, 1) = vbCr Then sTemp = Left(sTemp, Len(sTemp) - 1)
        If Right(sTemp, 1) = """" Or Right(sTemp, 1) = "'" Then sTemp = Left(sTemp, Len(sTemp) - 1)

        TrimItem = sTemp
    End Function

    ''' <summary>
    ''' Returns the attribute name itself when it occurs anywhere in the tag, ignoring case, and an
    ''' empty string otherwise.
    ''' </summary>
    Private Function GetSingleAttribute(ByRef sAttribute As String, ByRef sTag As String) As String
        Dim nItem As Integer
        nItem = InStr(1, sTag, sAttribute, CompareMethod.Text)
        If nItem > 0 Then
            GetSingleAttribute = sAttribute
        Else
            GetSingleAttribute = ""
        End If
    End Function

    ''' <summary>
    ''' Returns the first occurrence of an attribute as " name='value'", or an empty string when it
    ''' is absent. The lookup is a case-insensitive substring search, so callers put a leading space
    ''' in front of names that could match inside longer ones.
    ''' </summary>
    Private Function GetAttribute(ByRef sAttribute As String, ByRef sTag As String) As String
        Dim bEnd As Boolean
        Dim sOut As String, sStart As String, nStart As Integer, nItemStart As Integer, sChar As String
        Dim sValue As String

        ' sTag is ByRef, so removing CR and LF here also changes the caller's copy of the tag for
        ' later lookups.
        sTag = Replace(sTag, vbCr, "")
        sTag = Replace(sTag, vbLf, "")

        ' nItemStart marks the character just after "=", before any spaces or opening quote. The
        ' final Mid counts from there.
        nStart = InStr(1, sTag, sAttribute, CompareMethod.Text)
        If nStart > 0 Then
            nStart = nStart + Len(sAttribute)
            nItemStart = nStart

            ' Find the beginning of the data
            sStart = Mid(sTag, nStart, 1)
            ' Spaces between "=" and the value are skipped, up to the end of the tag.
            If sStart = " " Then
                Do
                    nStart = nStart + 1
                Loop Until nStart > Len(sTag) _
                          OrElse Mid(sTag, nStart, 1) <> " "
            End If

            ' Find the beginning and the end of the argument value
            sChar = Mid(sTag, nStart, 1)
            ' A quoted value ends at the matching quote. An unquoted value ends at the next space.
            ' Either kind also ends at ">".
            If sChar = """" Then
                sStart = """"
                nStart = nStart + 1
            ElseIf sChar = "'" Then
                sStart = "'"
                nStart = nStart + 1
            Else
                sStart = " "
            End If

            ' Find the next space, the next end of tag, or the next quote depending on what we've got.
            Do
                sChar = Mid(sTag, nStart, 1)
                If sChar = sStart Or sChar = ">" Then
                    bEnd = True
                End If

                ' This should move up to the next character
                nStart = nStart + 1
                If nStart > Len(sTag) Then
                    bEnd = True
                End If

            Loop Until bEnd
            ' For the text "x y"> after "href=", the loop stops one past the closing quote, so Mid
            ' yields the opening quote plus x y. TrimItem strips that quote, and HtmlDecode then
            ' turns entities into characters.
            sValue = HtmlDecode(TrimItem(Mid(sTag, nItemStart, nStart - nItemStart - 1)))
            ' A flagged value is emptied rather than removed, so the attribute still appears with
            ' an empty value.
            If IsScriptValue(sAttribute, sValue) Then sValue = ""
            ' The value is re-encoded for single-quote delimiting: "&" becomes "&amp;" and "'"
            ' becomes "&#39;". Every returned attribute therefore has the same quoting.
            sOut = " " & sAttribute & "'" & Replace(Replace(sValue, "&", "&amp;"), "'", "&#39;") & "'"
        Else
            sOut = ""
        End If

        GetAttribute = sOut
    End Function

    ''' <summary>
    ''' Decides whether an attribute value, or stylesheet text passed as "style=", holds
    ''' script-capable content. Only style, href, action, src and background are checked; every
    ''' other name returns False.
    ''' </summary>
    Private Function IsScriptValue(ByVal sAttribute As String, ByVal sValue As String) As Boolean
        Dim sName As String, sNorm As String, nI As Integer, sC As String, nOpen As Integer, nClose As Integer

        sName = LCase(Trim(sAttribute))
        sNorm = ""
        For nI = 1 To Len(sValue)
            sC = Mid(sValue, nI, 1)
            ' Characters with a code of 32 or below are dropped, so "java script:" and tab-split
            ' forms compare as "javascript:".
            If AscW(sC) > 32 Then sNorm = sNorm & sC
        Next
        sNorm = LCase(sNorm)

        If sName = "style=" Then
            nOpen = InStr(1, sNorm, "/*")
            Do While nOpen > 0
                nClose = InStr(nOpen + 2, sNorm, "*/")
                If nClose = 0 Then
                    ' An unterminated comment removes everything after its opening.
                    sNorm = Left(sNorm, nOpen - 1)
                    Exit Do
                End If
                sNorm = Left(sNorm, nOpen - 1) & Mid(sNorm, nClose + 2)
                nOpen = InStr(1, sNorm, "/*")
            Loop
            ' A backslash anywhere flags the style, which also catches CSS escape sequences that
            ' could spell the other tokens.
            Return InStr(1, sNorm, "expression(") > 0 Or InStr(1, sNorm, "javascript:") > 0 _
                    Or InStr(1, sNorm, "vbscript:") > 0 Or InStr(1, sNorm, "behavior:") > 0 _
                    Or InStr(1, sNorm, "-moz-binding") > 0 Or InStr(1, sNorm, "\") > 0
        ElseIf sName = "href=" Or sName = "action=" Then
            ' For links, "data:" is flagged only at the start of the value.
            Return InStr(1, sNorm, "javascript:") > 0 Or InStr(1, sNorm, "vbscript:") > 0 _
                    Or Left(sNorm, 5) = "data:"
        ElseIf sName = "src=" Or sName = "background=" Then
            Return InStr(1, sNorm, "javascript:") > 0 Or InStr(1, sNorm, "vbscript:") > 0
        End If

        Return False
    End Function

    ''' <summary>
    ''' Removes the first "margin:" declaration, through its ";", from a style attribute string. For
    ''' example, " style='margin:0;color:red'" gives " style='color:red'".
    ''' </summary>
    Public Function RemoveMargins(ByRef sIn As String) As String
        Dim nPos As Integer, nNext As Integer
        RemoveMargins = sIn
        nPos = InStr(1, sIn, "margin:", CompareMethod.Text)
        ' The match must not be at position 1, and a ";" must follow it. Otherwise the input is
        ' returned unchanged.
        If nPos > 1 Then
            nNext = InStr(nPos, sIn, ";")
            If nNext > 0 Then
                RemoveMargins = Left(sIn, nPos - 1) & Right(sIn, Len(sIn) - nNext)
            End If
        End If
    End Function

    ''' <summary>
    ''' Converts HTML to text: title, first style block and first script block are removed,
    ''' break-like tags become line breaks, and all other tags are stripped. With bNoHTML the text
    ''' keeps CRLF line breaks; otherwise each CRLF becomes "&lt;BR&gt;".
    ''' </summary>
    Public Function StripTags(ByRef InBuffer As String, ByRef bNoHTML As Boolean) As String
        Dim bEnd As Boolean, nPos As Integer, nEnd As Integer, sBuf As String
        bEnd = False

        ' Look for formatting tags where we can convert them to HTML break tags.
        sBuf = Replace(InBuffer, vbCrLf, "", Compare:=vbTextCompare)

        ' Strip out the link for the title tag.
        nPos = 1

        ' Source line breaks were already removed, so only tags decide where the output breaks
        ' lines.
        nPos = InStr(nPos, sBuf, "<title>", vbTextCompare)
        If nPos > 0 Then
            ' The next ">" after "<title>" is normally the end of "</title>", so the title text is
            ' removed with both tags.
            nEnd = InStr(nPos + 7, sBuf, ">")
            If nEnd > nPos Then
                ' Replace removes every identical copy of the matched text, not only the one
                ' found.
                sBuf = Replace(sBuf, Mid(sBuf, nPos, nEnd - nPos + 1), "", Compare:=vbTextCompare)
            End If
        End If

        ' Strip out everything from the style tags.
        nPos = 1

        nPos = InStr(nPos, sBuf, "<style", vbTextCompare)
        If nPos > 0 Then
            nEnd = InStr(nPos + 7, sBuf, "</style>", vbTextCompare)
            If nEnd > nPos Then
                ' 8 is the length of "</style>", so the closing tag is removed along with the
                ' block.
                sBuf = Replace(sBuf, Mid(sBuf, nPos, nEnd - nPos + 8), "", Compare:=vbTextCompare)
            End If
        End If

        ' Strip out everything from the script tags.
        nPos = 1

        ' 9 is the length of "</script>" in the matching removal below. Only the first script
        ' block is located.
        nPos = InStr(nPos, sBuf, "<script", vbTextCompare)
        If nPos > 0 Then
            nEnd = InStr(nPos + 7, sBuf, "</script>", vbTextCompare)
            If nEnd > nPos Then
                sBuf = Replace(sBuf, Mid(sBuf, nPos, nEnd - nPos + 9), "", Compare:=vbTextCompare)
            End If
        End If

        ' Only bare "<BR>", "<P>" and "</P>" match here. Tags with attributes are handled by the
        ' loop below.
        sBuf = Replace(sBuf, "<BR>", vbCrLf, Compare:=vbTextCompare)
        sBuf = Replace(sBuf, "<P>", vbCrLf, Compare:=vbTextCompare)
        sBuf = Replace(sBuf, "</P>", vbCrLf, Compare:=vbTextCompare)
        sBuf = Replace(sBuf, "&nbsp;", " ", Compare:=vbTextCompare)

        ' Start processing all of the remaining tags and get out all of the attributes.
        nPos = 1
        ' nPos is not advanced, because each Replace removes the found tag and every identical
        ' copy. The next search from the same place finds the next remaining tag.
        While Not bEnd
            nPos = InStr(nPos, sBuf, "<")
            If nPos > 0 Then
                nEnd = InStr(nPos, sBuf, ">")

                If nEnd > nPos Then
                    ' Opening TD, DIV and LI tags become line breaks. Their end tags and every
                    ' other tag are removed.
                    If UCase(Mid(sBuf, nPos, 3)) = "<TD" Then
                        sBuf = Replace(sBuf, Mid(sBuf, nPos, nEnd - nPos + 1), vbCrLf, Compare:=vbTextCompare)
                    ElseIf UCase(Mid(sBuf, nPos, 4)) = "<DIV" Then
                        sBuf = Replace(sBuf, Mid(sBuf, nPos, nEnd - nPos + 1), vbCrLf, Compare:=vbTextCompare)
                    ElseIf UCase(Mid(sBuf, nPos, 3)) = "<LI" Then
                        sBuf = Replace(sBuf, Mid(sBuf, nPos, nEnd - nPos + 1), vbCrLf, Compare:=vbTextCompare)
                    Else
                        sBuf = Replace(sBuf, Mid(sBuf, nPos, nEnd - nPos + 1), "", Compare:=vbTextCompare)
                    End If
                Else
                    bEnd = True
                End If
            Else
                bEnd = True
            End If
        End While

        ' Both results use the same line breaks, emitted either as CRLF or as "<BR>".
        If bNoHTML Then
            StripTags = sBuf
        Else
            StripTags = Replace(sBuf, vbCrLf, "<BR>")
        End If
    End Function

End Module
