Imports System.IO
Imports System.Web
Imports System.Web.UI

Public Class Utilities

    Private Const BAD_CHARS As String = "<>"""

    ' Returns the filename from full path
    ' for example passing in "D:\juge.xml" returns "juge.xml"
    Public Function File_GetFilename(ByRef FullPath As String) As String
        ' If there is no length then simply return nothing.
        If Len(FullPath) = 0 Then Exit Function

        Dim PathArray() As String
        Dim UpperLimit As Short

        PathArray = Split(FullPath, "\")
        UpperLimit = UBound(PathArray)
        ' Splits on backslash only. A name with no backslash returns "", not the name itself.
        File_GetFilename = IIf(UpperLimit = 0, "", PathArray(UpperLimit))
    End Function


    ' Return the file path only for the full path passed in
    ' for example passing in "D:\test\wmail\juge.xml" returns "D:\test\wmail\"
    Public Function File_GetFilePathOnly(ByRef FullPath As String) As String
        Dim PathArray() As String
        Dim UpperLimit As Short, LowerLimit As Short
        Dim RetPath As String

        Dim i As Short

        PathArray = Split(FullPath, "\")
        LowerLimit = LBound(PathArray)
        UpperLimit = UBound(PathArray) - 1

        ' Needs at least two backslashes. "D:\test\juge.xml" gives "D:\test\", but "D:\juge.xml"
        ' gives an empty result.
        If UpperLimit > LBound(PathArray) Then
            For i = LowerLimit To UpperLimit
                RetPath = RetPath + PathArray(i) + "\"
            Next
        End If

        File_GetFilePathOnly = RetPath
    End Function

    ' Returns the weekday for a particular date
    Public Function Date_GetWeekday(ByVal InDate As Date) As String
        ' Both calls count from Sunday so the day number and the name agree. The names are
        ' abbreviated.
        Return WeekdayName(Weekday(InDate, FirstDayOfWeek.Sunday), True, FirstDayOfWeek.Sunday)
    End Function

    ' Returns the month name for the specified date.
    Public Function Date_GetMonth(ByVal InDate As Date) As String
        Return MonthName(Month(InDate), True)
    End Function


    Public Function Date_FormatMailTime(ByRef CurrentDateTime As Date) As String
        Dim sReturnValue As String
        ' Hour, minute and second are not zero-padded, so 9:05:07 is written as 9:5:7. The zone is
        ' always "+00:00", whatever the date holds.
        sReturnValue = _
        Date_GetWeekday(CurrentDateTime) & ", " & _
        Day(CurrentDateTime) & " " & _
        Date_GetMonth(CurrentDateTime) & " " & _
        Year(CurrentDateTime) & " " & _
        Hour(CurrentDateTime) & _
        ":" & Minute(CurrentDateTime) & ":" & _
        Second(CurrentDateTime) & " +00:00"
        Date_FormatMailTime = sReturnValue
    End Function

    ' Encodes a javascript string.
    Public Function EscapeJS(ByRef InString As String) As String
        ' Backslashes, single quotes, line breaks and "</" are escaped, for use inside single-quoted script strings.
        EscapeJS = Replace(Replace(Replace(Replace(Replace(InString, "\", "\\"), "'", "\'"), vbCr, "\r"), vbLf, "\n"), "</", "<\/")
    End Function

    ' Returns the no of fields for delimited string.
    ' example if the strings value is "a,b,c" and delimiter is "," then it returns 3
    Public Function GetFieldCount(ByRef InString As String, ByRef FieldDelimiter As String) As Integer
        Dim lPosition, lFieldCount As Integer
        lPosition = 0

        Do
            lPosition = InStr(lPosition + 1, InString, FieldDelimiter)
            lFieldCount = lFieldCount + 1
        Loop While lPosition > 0
        GetFieldCount = lFieldCount
    End Function

    ' Returns a particular item for a delimited string.
    ' example if the string value is "a,b,c" and delimiter is "," then for ItemNumber 2, "b" is returned.
    Public Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Double) As String
        ' ItemNumber is 1-based. An index outside the list returns Nothing instead of raising.
        On Error Resume Next
        Dim vArray() As String
        vArray = Split(ItemList, Delimiter)
        GetListItem = vArray(ItemNumber - 1)
    End Function

    ' It is used to select drop down list item.
    Public Function SelectListItem(ByVal CurrentItem, ByVal ListItem)
        ' Compared as strings. On no match the result is Nothing.
        If CStr(CurrentItem) = CStr(ListItem) Then
            SelectListItem = "SELECTED"
        End If
    End Function

    ' This function formats a list of addresses to HTML anchor format.
    ' It allows you to simply run it through a string of mail addresses to be displayed
    ' correctly as links
    Public Function FormatAddressListToHTML(ByRef AddressList As String) As String
        Dim itmCount As Double
        Dim T, sString As String
        Dim strAddress, strName As String

        ' Commas after ">" become separators. Other commas, as in quoted names, are kept. The
        ' caller's string is changed because it is passed ByRef.
        AddressList = Replace(AddressList, ">,", ">;")

        For itmCount = 1 To GetFieldCount(AddressList, ";")
            T = GetListItem(AddressList, ";", itmCount)
            ' For the '"Name" <addr>' form, the text is split at " <". The name keeps its quotes
            ' and the trailing ">" is dropped from the address.
            If InStr(1, T, """") Then
                strName = GetListItem(T, " <", 1)
                strAddress = GetListItem(T, " <", 2)
                If Len(strAddress) > 0 Then strAddress = Left(strAddress, Len(strAddress) - 1)
            Else
                strName = Replace(Replace(T, "<", ""), ">", "")
                strAddress = Replace(Replace(T, "<", ""), ">", "")
            End If

            ' Both parts are encoded before going into the TITLE attribute and the link text.
            strAddress = HttpUtility.HtmlEncode(strAddress)
            strName = HttpUtility.HtmlEncode(strName)

            If Len(sString) <= 0 Then
                sString = "<A TITLE=""" & strAddress & """>" & strName & "</A>"
            Else
                sString = sString & ", <A TITLE=""" & strAddress & """>" & strName & "</A>"
            End If
        Next
        FormatAddressListToHTML = sString
    End Function

    Public Function GetSubString(ByVal SourceString As String, ByVal StartString As String, ByVal EndString As String) As String
        Dim startpos, endpos As Integer

        ' StartString is matched ignoring case, but EndString is matched exactly. EndString is
        ' searched only after StartString.
        startpos = InStr(1, SourceString, StartString, CompareMethod.Text)
        endpos = InStr(startpos + Len(StartString), SourceString, EndString)
        If startpos > 0 And endpos > 0 Then
            GetSubString = Mid(SourceString, startpos + Len(StartString), endpos - (startpos + Len(StartString)))
        Else
            GetSubString = ""
        End If
    End Function

    ' speaks for itself.
    Public Function CloseDialog(ByRef oResponse As System.Web.HttpResponse)
        oResponse.Write("<html><body onload='self.close();'></body></html>")
        ' Ends the response, so nothing after this call runs.
        oResponse.End()
    End Function

    ' used to set the focus on any control in a given page.
    Public Function Control_SetFocus(ByRef oPage As Page, ByRef oControl As Control)

        Dim sScript As New Text.StringBuilder
        sScript.Append("<script language=""JavaScript"" type=""text/javascript"">" & vbCrLf)
        sScript.Append("<!--" & vbCrLf)
        sScript.Append("function SetFocus()" & vbCrLf)
        sScript.Append("{" & vbCrLf)

        ' Obtain the parent form.
        Dim oControlX As Control
        oControlX = oControl.Parent
        ' The control must sit inside a server form. Otherwise the walk reaches Nothing and fails.
        While Not TypeOf (oControlX) Is HtmlControls.HtmlForm
            oControlX = oControlX.Parent
        End While

        ' finally, add the append stuff
        sScript.Append(vbTab & "if (document." & oControlX.ClientID & "['" & oControl.UniqueID & "'] != null)" & vbCrLf)
        sScript.Append(vbTab & "{" & vbCrLf)
        sScript.Append(vbTab & "document.")
        sScript.Append(oControlX.ClientID)
        sScript.Append("['")
        sScript.Append(oControl.UniqueID)
        sScript.Append("'].focus();" & vbCrLf)
        sScript.Append(vbTab & "}" & vbCrLf)
        sScript.Append("}" & vbCrLf)
        sScript.Append("SetFocus();" & vbCrLf)
        sScript.Append("// -->" & vbCrLf)
        sScript.Append("</script>")

        ' Register the script.
        oPage.RegisterStartupScript("SetFocus", sScript.ToString())

        sScript = Nothing
    End Function

    ' used to convert a level of indentation (for displaying folders box) to some spaces.
    Public Function GetIndentSpaces(ByVal IndentationLevel As Integer) As String
        Dim lng As Integer
        Dim sSpaces As String
        For lng = 1 To IndentationLevel
            sSpaces = sSpaces + "&nbsp;&nbsp;&nbsp;"
        Next
        ' Decoding turns each "&nbsp;" into a real non-breaking space, three per level, so later
        ' encoding keeps them.
        GetIndentSpaces = HttpUtility.HtmlDecode(sSpaces)
    End Function

    Public Function ValidMailEmailAddress(ByVal EMailAddress As String) As Boolean
        ' Validates an email address to ensure that it meets minimal requirements.
        ' NOTE: This does *not* to ensure a valid domain name, that it is in fact a valid
        ' address format or any of that.
        If Len(EMailAddress) = 0 Then
            ' An empty address is accepted, as for an optional field.
            ValidMailEmailAddress = True
            Exit Function
        End If

        Dim MaxCharacterLength As Integer
        MaxCharacterLength = 200 ' Limited to MDAC ODBC Limits

        ' The address is too big, so invalidate it ASAP.
        If Len(EMailAddress) > MaxCharacterLength Then Exit Function

        ' Reserved characters:
        If Len(EMailAddress) > 0 Then

            ' Only checks that "@" is present, not where it is or how often it occurs.
            If InStr(1, EMailAddress, "@") = 0 Then Exit Function

            Dim lCharacter As Long
            For lCharacter = 1 To Len(EMailAddress)
                ' Spaces and the listed characters are rejected.
                If InStr(1, "<>"";:[],%/\|{} ", Mid(EMailAddress, lCharacter, 1)) > 0 Then Exit Function
            Next
        End If

        ValidMailEmailAddress = True
    End Function

    Public Function ValidMailDisplayName(ByVal AliasName As String)
        ' Validates the Alias text.
        If (Len(AliasName) <= 0) Or (Len(AliasName) > 200) Then
            ValidMailDisplayName = False
            Exit Function
        End If

        ' Reserved characters.
        Dim lCharacter As Long
        For lCharacter = 1 To Len(AliasName)
            If InStr(1, BAD_CHARS, Mid(AliasName, lCharacter, 1)) > 0 Then
                ValidMailDisplayName = False
                Exit Function
            End If
        Next
        ValidMailDisplayName = True
    End Function

#Region " Time "

    Public Function Time_GetHour(ByVal sTime As String) As String
        Dim sParts As String()
        sParts = Split(sTime, ":")
        ' Needs at least one colon. "9:30" gives "9", while "930" gives "".
        If sParts.Length > 1 Then
            Return sParts(0)
        Else
            Return ""
        End If
    End Function
    Public Function Time_GetMinute(ByVal sTime As String) As String
        Dim sParts As String()
        sParts = Split(sTime, ":")
        If sParts.Length > 1 Then
            Return sParts(1)
        Else
            Return ""
        End If
    End Function
#End Region

    Public Function FileExists(ByVal sFullPath As String) As Boolean
        FileExists = New System.IO.FileInfo(sFullPath).Exists
    End Function

    Public Function InstrCount(ByVal StringToSearch As String, ByVal StringToFind As String) As Long
        If Len(StringToFind) Then
            ' Counts occurrences by splitting. "a,b,,c" with "," gives 3, and an empty
            ' StringToFind returns 0.
            Return UBound(Split(StringToSearch, StringToFind))
        End If
    End Function

End Class
