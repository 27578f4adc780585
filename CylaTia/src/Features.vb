' Looks up webmail feature switches, language lists, skins, per-site bases, languages and post
' offices from the registry, account options and tab-separated .TAB files. Most lookups open a
' file, scan it line by line for the first line that begins with a key, and return the text after
' that line's first tab. The site-based lookups first strip any port from the host through
' RemovePortFromSiteName. Language data passes each field through Utf8Encode and then
' ByteArrayToString, so every UTF-8 byte becomes one character of the returned string. Most public
' functions log a debug entry on start and on completion, and on an error they log it and return
' an empty, False or already-set result instead of raising.
Imports System.Data.OleDb
Imports System.Web.Mail
Imports System.IO


Public Class Features

    'Constants used by FileOpen option
    Private Const ForWriting As Short = 2
    Private Const ForReading As Short = 1

    ''' <summary>
    ''' Writes the UTF-8 bytes of strUnicode into bytUtf8 and returns the byte count. Each UTF-16
    ''' code unit is encoded separately as 1, 2 or 3 bytes. An empty string returns 0 and leaves
    ''' bytUtf8 untouched, so callers test the count before using the array.
    ''' </summary>
    Private Function Utf8Encode(ByRef strUnicode As String, _
                                ByRef bytUtf8() As Byte) As Integer
        Dim lngLen As Integer, i As Integer, lngChar As Integer, lngByte As Integer
        lngLen = Len(strUnicode)

        If lngLen Then
            ReDim bytUtf8(lngLen * 3 - 1) 'In the worst case, reserve 3 bytes for 1 char
            For i = 1 To lngLen
                ' The mask keeps the value between 0 and &HFFFF, so exactly one of the three
                ' branches below always applies.
                lngChar = AscW(Mid$(strUnicode, i, 1)) And &HFFFF
                If lngChar <= &H7F Then
                    bytUtf8(lngByte) = lngChar
                    lngByte = lngByte + 1
                ElseIf lngChar >= &H80 And lngChar <= &H7FF Then
                    ' Two-byte form, for example U+00E9 (233): 233 \ &H40 = 3, Or &HC0 gives &HC3;
                    ' 233 And &H3F = &H29, Or &H80 gives &HA9.
                    bytUtf8(lngByte) = (lngChar \ &H40) Or &HC0
                    bytUtf8(lngByte + 1) = (lngChar And &H3F) Or &H80
                    lngByte = lngByte + 2
                ElseIf lngChar >= &H800 And lngChar <= &HFFFF Then
                    ' Three-byte form, for example U+20AC: the top 4 bits give &HE2, the middle 6
                    ' bits give &H82, and the low 6 bits give &HAC.
                    bytUtf8(lngByte) = (lngChar \ &H1000) Or &HE0
                    bytUtf8(lngByte + 1) = ((lngChar And &HFC0) \ &H40) Or &H80
                    bytUtf8(lngByte + 2) = (lngChar And &H3F) Or &H80
                    lngByte = lngByte + 3
                End If
            Next i

            ' Each character writes at least one byte, so a non-empty input always reaches this
            ' point with lngByte > 0, and the array is shrunk to the bytes actually used.
            If lngByte Then
                ReDim Preserve bytUtf8(lngByte - 1) 'Resize array
                Utf8Encode = lngByte
            End If
        End If
    End Function

    ''' <summary>
    ''' Turns each byte into one character through Chr and concatenates them in order. The result
    ''' has one character per byte, not decoded text.
    ''' </summary>
    Private Function ByteArrayToString(ByVal BArr() As Byte) As String
        On Error Resume Next
        Dim lByte As Integer
        Dim sString As String
        For lByte = 0 To UBound(BArr)
            sString = sString & Chr(BArr(lByte))
        Next
        ByteArrayToString = sString
    End Function

    ''' <summary>
    ''' Account and User do not affect the result. The feature counts as on only when the registry
    ''' value named by FeatureName under the webmail Options key reads as 1.
    ''' </summary>
    Public Function Enabled(ByVal FeatureName As String, _
                            ByVal Account As String, _
                            ByVal User As String) As Boolean
        Enabled = (GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", FeatureName) = 1)
    End Function

    ''' <summary>
    ''' Builds HTML OPTION elements from LANGUAGES.TAB in Path. The first tab field is the option
    ''' value and the second is the shown text, e.g. the line "en&lt;TAB&gt;English" becomes
    ''' "&lt;OPTION SELECTED VALUE='en'&gt;English&lt;/OPTION&gt;". HostName does not affect the
    ''' result.
    ''' </summary>
    Public Function AvailableLanguages(ByVal HostName As String, _
                                       ByVal Path As String) As String

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "AvailableLanguages", 0, 0)

        Dim sStringTemp As String
        Dim sString As String
        Dim sPrefix As String
        Dim sSuffix As String

        Dim isoString As String
        Dim utfByteArray() As Byte
        Dim byteSize As Long

        If System.IO.File.Exists(Path & "\LANGUAGES.TAB") Then

            ' From here on, errors no longer jump to PROC_ERR. The open is checked through
            ' Err.Number instead, and later failures skip the failing statement.
            On Error Resume Next

            Dim strStreamReader As System.IO.StreamReader
            strStreamReader = System.IO.File.OpenText(Path & "\LANGUAGES.TAB")
            If Err.Number = 0 Then

                While strStreamReader.Peek <> -1

                    sStringTemp = strStreamReader.ReadLine()
                    sPrefix = GetListItem(sStringTemp, vbTab, 1)
                    sSuffix = GetListItem(sStringTemp, vbTab, 2)

                    byteSize = Utf8Encode(sSuffix, utfByteArray)
                    ' The shown text is replaced by its UTF-8 bytes as characters. It is left as
                    ' read when it encodes to nothing.
                    If byteSize > 0 Then sSuffix = ByteArrayToString(utfByteArray)

                    ' Only the first option written is marked SELECTED, because sString is still
                    ' empty at that point.
                    If Len(sString) > 0 Then
                        sString = sString & "<OPTION VALUE='" & sPrefix & "'>" & sSuffix & "</OPTION>"
                    Else
                        sString = "<OPTION SELECTED VALUE='" & sPrefix & "'>" & sSuffix & "</OPTION>"
                    End If

                End While
                strStreamReader.Close()
                AvailableLanguages = sString
            Else
                AvailableLanguages = ""
            End If
            strStreamReader = Nothing

        Else
            AvailableLanguages = ""
        End If

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "AvailableLanguages", 0, 0)

        Exit Function

' Any error that happens before the resume-next switch is logged here, and the function returns an
' empty list.
PROC_ERR:
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "AvailableLanguages:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        AvailableLanguages = ""
        Resume PROC_EXIT

    End Function

    ''' <summary>
    ''' Reads LANGUAGES.TAB from the application directory stored in the registry into a SortedList.
    ''' The key is the lowercased first field and the value is the second field, both turned into
    ''' UTF-8 byte characters. Returns Nothing when the file is absent or cannot be opened.
    ''' </summary>
    Public Function GetAvailableLangData() As System.Collections.SortedList
        Dim oReg As New RegistryAccess
        Dim sIsoText As String
        Dim sLanguageId As String
        Dim sTextData As String
        Dim oLangData As System.Collections.SortedList
        Dim strStreamReader As System.IO.StreamReader
        Dim bytelength As Integer
        Dim sMeBase As String
        sMeBase = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory")
        Dim utfByteArray As Byte()

        If System.IO.File.Exists(sMeBase & "\LANGUAGES.TAB") Then
            ' Errors now continue at the next statement, so the open result is checked through
            ' both Err.Number and a Nothing test.
            On Error Resume Next

            strStreamReader = System.IO.File.OpenText(sMeBase & "\LANGUAGES.TAB")

            If Err.Number = 0 And Not strStreamReader Is Nothing Then

                oLangData = New System.Collections.SortedList


                While strStreamReader.Peek <> -1

                    sTextData = strStreamReader.ReadLine()
                    sLanguageId = GetListItem(sTextData, vbTab, 1)
                    sIsoText = GetListItem(sTextData, vbTab, 2)

                    bytelength = Utf8Encode(sIsoText, utfByteArray)
                    If bytelength > 0 Then sIsoText = ByteArrayToString(utfByteArray)

                    bytelength = Utf8Encode(sLanguageId, utfByteArray)
                    ' Only the id is lowercased, so keys that differ only in case collide. An
                    ' empty id is kept as read.
                    If bytelength > 0 Then sLanguageId = LCase(ByteArrayToString(utfByteArray))

                    ' SortedList.Add throws on a duplicate key. Under resume-next that Add is
                    ' skipped, so the first line for a given id wins.
                    oLangData.Add(sLanguageId, sIsoText)
                End While
                strStreamReader.Close()
                Return oLangData
            End If
        End If
        ' Reached when the file is missing or the reader could not be opened.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the skin names as one tab-joined string. They come from the lines of SKINS.TAB in
    ''' Path when that file exists, otherwise from the names of Path's subdirectories. HostName does
    ''' not affect the result.
    ''' </summary>
    Public Function AvailableSkins(ByVal HostName As String, _
                                   ByVal Path As String) As String

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "AvailableSkins", 0, 0)

        Dim sStringTemp As String
        Dim sString As String
        Dim fd As Long

        sString = ""
        ' The file takes precedence over the directory listing. Its lines are joined as-is,
        ' including any empty lines.
        If System.IO.File.Exists(Path & "\SKINS.TAB") Then

            fd = FreeFile()

            FileOpen(fd, Path & "\SKINS.TAB", OpenMode.Input)

            While Not EOF(fd)
                sStringTemp = LineInput(fd)

                If Len(sString) > 0 Then
                    sString = sString & vbTab & sStringTemp
                Else
                    sString = sStringTemp
                End If
            End While

            FileClose(fd)
        Else
            ' With subdirectories "blue" and "green" the result is "blue<TAB>green", in the order
            ' GetDirectories returns them.
            Dim di As IO.DirectoryInfo
            Dim aryDirs() As IO.DirectoryInfo
            Dim dri As IO.DirectoryInfo

            di = New IO.DirectoryInfo(Path)

            aryDirs = di.GetDirectories

            ' Writes each name to the console. This does not change the returned string.
            For Each dri In aryDirs
                Console.WriteLine(dri.Name)
            Next

            For Each dri In aryDirs
                If Len(sString) > 0 Then
                    sString = sString & vbTab & dri.Name
                Else
                    sString = dri.Name
                End If
            Next

        End If

        AvailableSkins = sString

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "AvailableSkins", 0, 0)

        Exit Function

PROC_ERR:
        ' A missing Path or an unreadable file ends up here, and the caller gets an empty string.
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "AvailableSkins:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        AvailableSkins = ""
        Resume PROC_EXIT

    End Function

    ''' <summary>
    ''' Reads the account-scoped option named sFeatureName. The feature counts as enabled only when
    ''' the trimmed value is exactly "1"; any other value or an error gives False.
    ''' </summary>
    Public Function GetAccountFeatureStatus(ByRef sAccount As String, _
                                            ByRef sFeatureName As String) As Boolean

        Dim oSystemOption As New SystemOption

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "GetAccountFeatureStatus", 0, 0)

        oSystemOption.Scope = OptionScopeEnum.OptionScope_Account
        oSystemOption.Query = sAccount
        oSystemOption.ValueName = sFeatureName
        oSystemOption.GetOption()

        If Trim(oSystemOption.Value) = "1" Then
            GetAccountFeatureStatus = True
        Else
            GetAccountFeatureStatus = False
        End If

        oSystemOption = Nothing

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "GetAccountFeatureStatus", 0, 0)

        Exit Function

PROC_ERR:
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "GetAccountFeatureStatus:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        GetAccountFeatureStatus = False
        Resume PROC_EXIT

    End Function

    ''' <summary>
    ''' Tests whether me.css exists under the DLL directory in
    ''' NetWebMail\&lt;base&gt;\skins\&lt;skin&gt;. An empty base or skin name is replaced by
    ''' "default" first.
    ''' </summary>
    Public Function SkinExists(ByVal BaseName As String, ByVal SkinName As String)
        Dim sDLLDirectory As String

        sDLLDirectory = GetDLLDirectory()

        If BaseName = "" Then
            BaseName = "default"
        End If

        If SkinName = "" Then
            SkinName = "default"
        End If

        ' Dir returns an empty string when the file is missing, so the comparison yields the
        ' Boolean result.
        SkinExists = Dir(sDLLDirectory & "\NetWebMail\" & BaseName & "\skins\" & SkinName & "\me.css") <> ""
    End Function

    ''' <summary>
    ''' Looks up the skin for a host in SITE-SKINS.TAB in the mail configuration directory. With an
    ''' empty SiteName nothing is assigned, and the unset result is returned. When BaseName is
    ''' given, the skin is returned only if SkinExists confirms its stylesheet.
    ''' </summary>
    Public Function GetSiteSkinName(ByVal SiteName As String, Optional ByVal BaseName As String = "")
        Dim sData As String
        Dim strStreamReader As StreamReader

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "GetSiteSkinName", 0, 0)

        If Len(SiteName) Then

            ' The port is removed so that "webhost:8080" is looked up as "webhost".
            SiteName = RemovePortFromSiteName(SiteName)

            GetSiteSkinName = ""

            Dim sFilename As String

            sFilename = GetMailConfigDirectory() & "\SITE-SKINS.TAB"

            If System.IO.File.Exists(sFilename) Then
                strStreamReader = System.IO.File.OpenText(sFilename)

                While strStreamReader.Peek <> -1

                    sData = strStreamReader.ReadLine

                    ' This is a prefix test without a tab, so a line for "mailhost" also matches
                    ' the site "mail" if it comes first in the file.
                    If InStr(1, sData, SiteName, CompareMethod.Binary) = 1 Then
                        Dim sSkinName As String

                        ' Takes the text after the first tab. A line without a tab gives InStr 0,
                        ' so Mid starts at 1 and returns the whole line.
                        sSkinName = Mid(sData, InStr(1, sData, vbTab) + 1)

                        If BaseName <> "" Then
                            If SkinExists(BaseName, sSkinName) Then
                                GetSiteSkinName = sSkinName
                            End If
                        Else
                            GetSiteSkinName = sSkinName
                        End If

                        ' The scan stops at the first matching line even when the skin check
                        ' failed, so a later line is never consulted and the result stays "".
                        Exit While
                    End If

                End While

                strStreamReader.Close()
                strStreamReader = Nothing
            End If

        End If

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "GetSiteSkinName", 0, 0)

        Exit Function

PROC_ERR:
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "GetSiteSkinName:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        GetSiteSkinName = ""
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Looks up the host's language in SITE-LANGUAGE.TAB. A line for the exact site is used first,
    ''' then the last "default" line read before the scan stopped, then "EN". An empty SiteName
    ''' returns without reading the file.
    ''' </summary>
    Public Function GetSiteLanguage(ByVal SiteName As String) As String
        Dim sData As String
        Dim strStreamReader As StreamReader

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "GetSiteLanguage", 0, 0)

        If Len(SiteName) Then

            SiteName = RemovePortFromSiteName(SiteName)

            GetSiteLanguage = ""

            Dim sFilename As String

            sFilename = GetMailConfigDirectory() & "\SITE-LANGUAGE.TAB"
            Dim sDefaultLang As String = ""
            Dim sSiteLang As String = ""

            If System.IO.File.Exists(sFilename) Then
                strStreamReader = System.IO.File.OpenText(sFilename)

                While strStreamReader.Peek <> -1

                    sData = strStreamReader.ReadLine

                    ' Unlike the skin and base lookups, this match needs a tab after the name, so
                    ' "mail" does not match "mailhost".
                    If InStr(1, sData, SiteName & vbTab, CompareMethod.Binary) = 1 Then
                        Dim sLang As String

                        sSiteLang = Mid(sData, InStr(1, sData, vbTab) + 1)
                        Exit While
                    ElseIf InStr(1, sData, "default" & vbTab, CompareMethod.Binary) = 1 Then
                        sDefaultLang = Mid(sData, InStr(1, sData, vbTab) + 1)
                    End If

                End While

                strStreamReader.Close()
                strStreamReader = Nothing
            End If

            ' For example, with no site line and the line "default<TAB>DE", the result is "DE".
            ' With neither line present, it is "EN".
            If sSiteLang = "" Then
                If sDefaultLang = "" Then
                    GetSiteLanguage = "EN"
                Else
                    GetSiteLanguage = sDefaultLang
                End If
            Else
                GetSiteLanguage = sSiteLang
            End If

        End If

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "GetSiteLanguage", 0, 0)

        Exit Function

PROC_ERR:
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "GetSiteLanguage:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        GetSiteLanguage = ""
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Returns the base for a host. It starts from the registry DefaultBase, or "default" when that
    ''' is empty, and is overridden by the first SITE-BASES.TAB line that begins with the host name.
    ''' </summary>
    Public Function GetSiteBaseName(ByVal SiteName As String)
        Dim sData As String
        Dim sFilename As String
        Dim strStreamReader As StreamReader
        Dim sDefaultBase As String

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "GetSiteBaseName", 0, 0)

        If Len(SiteName) Then

            SiteName = RemovePortFromSiteName(SiteName)

            ' The fallback is assigned before the file is read, so a missing file or no matching
            ' line keeps it.
            sDefaultBase = GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", "DefaultBase")

            If Len(sDefaultBase) <= 0 Then
                GetSiteBaseName = "default"
            Else
                GetSiteBaseName = sDefaultBase
            End If

            sFilename = GetMailConfigDirectory() & "\SITE-BASES.TAB"

            If System.IO.File.Exists(sFilename) Then
                strStreamReader = System.IO.File.OpenText(sFilename)

                While strStreamReader.Peek <> -1

                    sData = strStreamReader.ReadLine

                    ' Prefix match without a tab, as in the skin lookup. The text after the first
                    ' tab replaces the fallback.
                    If InStr(1, sData, SiteName, CompareMethod.Binary) = 1 Then
                        GetSiteBaseName = Mid(sData, InStr(1, sData, vbTab) + 1)
                        Exit While
                    End If

                End While

                strStreamReader.Close()
                strStreamReader = Nothing
            End If

        End If

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "GetSiteBaseName", 0, 0)

        Exit Function

PROC_ERR:
        ' The handler exits without resetting the result, so whatever value was assigned before
        ' the error is returned.
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "GetSiteBaseName:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        Exit Function
    End Function

    ''' <summary>
    ''' The first SITE-POSTOFFICE.TAB line starting with the site name and a tab gives the post
    ''' office. With no match, no file or an empty name, the result is Nothing.
    ''' </summary>
    Public Function GetSitePostoffice(ByVal SiteName As String)
        Dim sData As String
        Dim sFilename As String
        Dim strStreamReader As StreamReader

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "GetSitePostoffice", 0, 0)

        If Len(SiteName) Then

            ' The port is stripped before the name and a tab are matched, so "webhost:8080"
            ' matches a line that starts with "webhost<TAB>".
            SiteName = RemovePortFromSiteName(SiteName)

            sFilename = GetMailConfigDirectory() & "\SITE-POSTOFFICE.TAB"

            If System.IO.File.Exists(sFilename) Then
                strStreamReader = System.IO.File.OpenText(sFilename)

                While strStreamReader.Peek <> -1

                    sData = strStreamReader.ReadLine

                    If InStr(1, sData, SiteName & vbTab, CompareMethod.Binary) = 1 Then
                        GetSitePostoffice = Mid(sData, InStr(1, sData, vbTab) + 1)
                        Exit While
                    End If

                End While

                strStreamReader.Close()
                strStreamReader = Nothing
            End If

        End If

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "GetSitePostoffice", 0, 0)

        Exit Function

PROC_ERR:
        ' As in GetSiteBaseName, the error exit leaves the result as it was before the failure.
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "GetSitePostoffice:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the text after the first tab of the first line that begins with sKey, read from
    ''' &lt;sModule&gt;.TAB in the mail configuration directory. Returns "" when the file or key is
    ''' absent.
    ''' </summary>
    Public Function GetDataElement(ByRef sModule As String, _
                                   ByRef sKey As String) As String

        Dim sData As String
        Dim sFilename As String
        Dim strStreamReader As StreamReader

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "GetDataElement", 0, 0)

        GetDataElement = ""

        ' sModule is placed directly into the file name, so the value "SITE-BASES" reads
        ' SITE-BASES.TAB.
        sFilename = GetMailConfigDirectory() & "\" & sModule & ".TAB"

        If System.IO.File.Exists(sFilename) Then
            strStreamReader = System.IO.File.OpenText(sFilename)

            While strStreamReader.Peek <> -1

                sData = strStreamReader.ReadLine

                ' The key is matched as a plain prefix, so the key "ab" also matches a line for
                ' "abc" that appears earlier.
                If InStr(1, sData, sKey, CompareMethod.Binary) = 1 Then
                    GetDataElement = Mid(sData, InStr(1, sData, vbTab) + 1)
                    Exit While
                End If

            End While

            strStreamReader.Close()
            strStreamReader = Nothing
        End If


PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "GetDataElement", 0, 0)

        Exit Function

PROC_ERR:
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "GetDataElement:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        Exit Function
    End Function

    ''' <summary>
    ''' Returns 1 when webmail is allowed for the mailbox, otherwise 0 or another status from the
    ''' post office lookup. The post office, account and mailbox checks run in order, and each one
    ''' runs only if the previous one gave 1.
    ''' </summary>
    Public Function GetServiceStatus(ByVal sAccount As String, ByVal sMailbox As String) As Long

        Dim oSystemOption As New SystemOption
        Dim oPostoffice As New Postoffice
        Dim lStatus As Long

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "GetServiceStatus", 0, 0)

        'First lets make sure the post office is enabled
        With oPostoffice
            ' The post office is looked up by name with an empty account. Status is preset to -1
            ' before the call.
            .Account = ""
            .Name = sAccount
            .Status = -1
            lStatus = .GetPostoffice
        End With

        ' Only a successful lookup (1) switches to the post office's own Status, so a disabled
        ' post office stops the remaining checks.
        If lStatus = 1 Then lStatus = oPostoffice.Status

        If lStatus = 1 Then
            'First see if this account has the feature enabled...
            oSystemOption.Scope = OptionScopeEnum.OptionScope_Account
            oSystemOption.Query = sAccount
            oSystemOption.ValueName = "WebMail"

            ' A failed option lookup counts as enabled, so a missing setting never blocks access.
            ' Only a present value other than "1" gives 0.
            If oSystemOption.GetOption <> ResultActionStatus.Status_Successful Then
                lStatus = 1
            ElseIf Trim(oSystemOption.Value) = "1" Then
                lStatus = 1
            Else
                lStatus = 0
            End If

            If lStatus = 1 Then
                'check if there is a setting for this mailbox

                oSystemOption.Scope = OptionScopeEnum.OptionScope_Mailbox
                ' Mailbox options are keyed as "account/mailbox". For example, account "1" and
                ' mailbox "0" give a final status of 0.
                oSystemOption.Query = sAccount & "/" & sMailbox
                oSystemOption.ValueName = "WebMail"

                If oSystemOption.GetOption <> ResultActionStatus.Status_Successful Then
                    lStatus = 1
                ElseIf Trim(oSystemOption.Value) = "1" Then
                    lStatus = 1
                Else
                    lStatus = 0
                End If
            End If

        End If

        oSystemOption = Nothing
        oPostoffice = Nothing

        GetServiceStatus = lStatus

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "GetServiceStatus", 0, 0)

        Exit Function

PROC_ERR:
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "GetServiceStatus:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        ' The False assignment converts to 0 for this Long result.
        GetServiceStatus = False
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Returns the text before the first colon, e.g. "webhost:8080" gives "webhost". A name without
    ''' a colon, including an empty one, is returned unchanged, and an error also returns the input.
    ''' </summary>
    Private Function RemovePortFromSiteName(ByVal sSite As String) As String

        On Error GoTo PROC_ERR

        LogAction(LogEventEnum.EventType_Debug, "START", "SYSTEM", "NONE", "RemovePortFromSiteName", 0, 0)

        Dim lSitePos As Long

        lSitePos = InStr(1, sSite, ":", CompareMethod.Binary)

        If lSitePos > 0 Then
            RemovePortFromSiteName = Left(sSite, lSitePos - 1)
        Else
            RemovePortFromSiteName = sSite
        End If

PROC_EXIT:
        LogAction(LogEventEnum.EventType_Debug, "COMPLETED", "SYSTEM", "NONE", "RemovePortFromSiteName", 0, 0)

        Exit Function

PROC_ERR:
        LogAction(LogEventEnum.EventType_Error, "ERROR", "SYSTEM", "NONE", "RemovePortFromSiteName:: (" & Err.Number & ") " & Err.Description, 0, 0)
        On Error Resume Next
        RemovePortFromSiteName = sSite
        Resume PROC_EXIT

    End Function

End Class
