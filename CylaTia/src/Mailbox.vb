''' <summary>
''' A mailbox of a post office. GetMailbox and EditMailbox copy the fields into an IMAILBOXTYPE
''' and call MEAIMB.DLL. The user's settings are mailbox system options (scope 2, query
''' "postoffice/mailbox"); the auto-responder message and the size come from the mailbox folder
''' on disk, under PostofficeRootPath.
''' </summary>
Public Class Mailbox

    ''' <summary>
    ''' Field order and each SizeConst fix the layout that MEAIMB.DLL reads. Without Auto, the
    ''' Declare marshals these strings as ANSI.
    ''' </summary>
    Private Structure IMAILBOXTYPE
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Postoffice As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Mailbox As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Dim RedirectAddress As String
        Dim RedirectStatus As Integer
        Dim Size As Integer
        Dim Limit As Integer
        Dim Status As Integer
    End Structure

    Private Declare Function MailboxGet Lib "MEAIMB.DLL" (ByRef lpMailbox As IMAILBOXTYPE) As Integer
    ''' <summary>
    ''' MailboxEdit finds the mailbox from TargetMailbox and replaces it with NewMailbox.
    ''' </summary>
    Private Declare Function MailboxEdit Lib "MEAIMB.DLL" (ByRef TargetMailbox As IMAILBOXTYPE, ByRef NewMailbox As IMAILBOXTYPE) As Integer

    ''' <summary>
    ''' The leading backslash lets this be appended straight to GetMailboxPath, giving for example
    ''' "root\MAILROOT\jo\_AUTORESPONDER.TXT".
    ''' </summary>
    Private Const AUTORESPONDER_FILE As String = "\_AUTORESPONDER.TXT"

    Public Postoffice As String
    Public Mailbox As String
    ''' <summary>
    ''' GetMailboxPath fills this on first use. Set it first to skip the lookup. Once set, it is not
    ''' looked up again if Postoffice changes.
    ''' </summary>
    Public PostofficeRootPath As String
    ''' <summary>
    ''' "[SMTP:address]"; RedirectStatus 0 is off, 1 redirects, 2 redirects and keeps a copy.
    ''' </summary>
    Public RedirectAddress As String
    Public RedirectStatus As Integer
    ''' <summary>
    ''' This is the size held in the mailbox record. GetSize measures the folder on disk.
    ''' </summary>
    Public Size As Integer
    ''' <summary>
    ''' The quota in KB; 0 or less is unlimited.
    ''' </summary>
    Public Limit As Integer
    Public Status As Integer

    Public Function GetMailbox() As Integer
        Dim InMailbox As IMAILBOXTYPE = ToRecord()
        ' The record is filled in place, and FromRecord overwrites every field with it.
        GetMailbox = MailboxGet(InMailbox)
        FromRecord(InMailbox)
    End Function

    Public Function EditMailbox(ByVal NewPostoffice As String, ByVal NewMailbox As String, ByVal NewRedirectAddress As String, _
                                ByVal NewRedirectStatus As Integer, ByVal NewStatus As Integer, ByVal NewLimit As Integer, ByVal NewSize As Integer) As Integer
        Dim InMailbox As IMAILBOXTYPE = ToRecord()
        Dim OutMailbox As IMAILBOXTYPE

        OutMailbox.Postoffice = NewPostoffice
        OutMailbox.Mailbox = NewMailbox
        OutMailbox.RedirectAddress = NewRedirectAddress
        OutMailbox.RedirectStatus = NewRedirectStatus
        OutMailbox.Status = NewStatus
        OutMailbox.Limit = NewLimit
        OutMailbox.Size = NewSize

        EditMailbox = MailboxEdit(InMailbox, OutMailbox)
        ' The new values are copied back even when MailboxEdit fails, so check its result before
        ' trusting the fields.
        FromRecord(OutMailbox)
    End Function

    Private Function ToRecord() As IMAILBOXTYPE
        ToRecord.Postoffice = Postoffice
        ToRecord.Mailbox = Mailbox
        ToRecord.RedirectAddress = RedirectAddress
        ToRecord.RedirectStatus = RedirectStatus
        ToRecord.Size = Size
        ToRecord.Limit = Limit
        ToRecord.Status = Status
    End Function

    Private Sub FromRecord(ByRef Record As IMAILBOXTYPE)
        Postoffice = Record.Postoffice
        Mailbox = Record.Mailbox
        RedirectAddress = Record.RedirectAddress
        RedirectStatus = Record.RedirectStatus
        Size = Record.Size
        Limit = Record.Limit
        Status = Record.Status
    End Sub

#Region "Settings"

    ''' <summary>
    ''' A new Options is made on each call. The scope enum is passed as its string, and the key is
    ''' "postoffice/mailbox", such as "po/jo".
    ''' </summary>
    Private Function GetSetting(ByVal Account As String, ByVal User As String, ByVal Name As String) As String
        Dim oOptions As New Options
        GetSetting = oOptions.GetSystemOption(CStr(OptionScopeEnum.OptionScope_Mailbox), Account & "/" & User, Name)
    End Function

    Private Function SetSetting(ByVal Account As String, ByVal User As String, ByVal Name As String, ByVal Value As String) As Boolean
        Dim oOptions As New Options
        SetSetting = oOptions.SetSystemOption(CStr(OptionScopeEnum.OptionScope_Mailbox), Account & "/" & User, Name, Value)
    End Function

    ''' <summary>
    ''' The character set of the user's messages and pages; UTF-8 when none is set.
    ''' </summary>
    Public Function GetCharset() As String
        GetCharset = GetSetting(Postoffice, Mailbox, "WebMail-Charset")
        ' An empty result counts as unset, so a setting stored as "" also reads as UTF-8.
        If Len(GetCharset) = 0 Then GetCharset = "UTF-8"
    End Function

    Public Function SetCharset(ByVal Charset As String) As Boolean
        SetCharset = SetSetting(Postoffice, Mailbox, "WebMail-Charset", Charset)
    End Function

    ''' <summary>
    ''' The Windows time zone id, such as "GMT Standard Time".
    ''' </summary>
    Public Function GetTimeZone() As String
        GetTimeZone = GetSetting(Postoffice, Mailbox, "WebMail-TimeZone")
    End Function

    Public Function SetTimeZone(ByVal TimeZone As String) As Boolean
        SetTimeZone = SetSetting(Postoffice, Mailbox, "WebMail-TimeZone", TimeZone)
    End Function

    Public Function GetDisplayName() As String
        GetDisplayName = GetSetting(Postoffice, Mailbox, "DisplayName")
    End Function

    Public Function SetDisplayName(ByVal DisplayName As String) As Boolean
        SetDisplayName = SetSetting(Postoffice, Mailbox, "DisplayName", DisplayName)
    End Function

    ''' <summary>
    ''' 1 when the signature is added to new messages, else 0.
    ''' </summary>
    Public Function GetAutoSignatureStatus(ByVal Account As String, ByVal User As String) As Integer
        ' Unlike the charset and time zone methods, the signature methods take Account and User as
        ' arguments and ignore the fields. Only "1" gives 1; an empty or any other value gives 0.
        GetAutoSignatureStatus = IIf(GetSetting(Account, User, "WebMail-AutoSignature") = "1", 1, 0)
    End Function

    Public Function SetAutoSignatureStatus(ByVal Account As String, ByVal User As String, ByVal Status As Integer) As Boolean
        ' Any integer is stored as text, but only a stored "1" reads back as 1.
        SetAutoSignatureStatus = SetSetting(Account, User, "WebMail-AutoSignature", CStr(Status))
    End Function

    Public Function GetSignature(ByVal Account As String, ByVal User As String) As String
        GetSignature = GetSetting(Account, User, "WebMail-Signature")
    End Function

    Public Function SetSignature(ByVal Account As String, ByVal User As String, ByVal Signature As String) As Boolean
        SetSignature = SetSetting(Account, User, "WebMail-Signature", Signature)
    End Function

#End Region

#Region "Auto responder"

    Public Function GetAutoResponderStatus() As Boolean
        ' Only "1" gives True, so an unset status means off.
        GetAutoResponderStatus = (GetSetting(Postoffice, Mailbox, "MailBox-AutoResponderStatus") = "1")
    End Function

    Public Function SetAutoResponderStatus(ByVal Enabled As Boolean) As Boolean
        SetAutoResponderStatus = SetSetting(Postoffice, Mailbox, "MailBox-AutoResponderStatus", IIf(Enabled, "1", "0"))
    End Function

    ''' <summary>
    ''' The reply is kept in the mailbox folder as a message: its header lines, a blank line and
    ''' the text.
    ''' </summary>
    Public Function SetAutoResponderContents(ByVal Headers As String, ByVal Contents As String) As Boolean
        ' Any existing file is overwritten. Headers "Subject: Away" and text "Back Monday" are
        ' written as "Subject: Away", a blank line, then "Back Monday". Errors from the write are
        ' not caught.
        System.IO.File.WriteAllText(GetMailboxPath() & AUTORESPONDER_FILE, Headers & vbCrLf & vbCrLf & Contents)
        SetAutoResponderContents = True
    End Function

    Private Function GetAutoResponderPart(ByVal Part As Integer) As String
        Dim sFile As String = GetMailboxPath() & AUTORESPONDER_FILE
        If Not System.IO.File.Exists(sFile) Then Return ""
        ' The limit of 2 splits only at the first blank line. Part 0 is the headers, and part 1
        ' keeps the rest, blank lines included. For example "Subject: Away\r\n\r\nBack\r\n\r\nJo"
        ' gives "Subject: Away" and "Back\r\n\r\nJo".
        Dim sParts() As String = Split(System.IO.File.ReadAllText(sFile), vbCrLf & vbCrLf, 2)
        ' A file with no blank line has only part 0, so the contents come back as "".
        If UBound(sParts) < Part Then Return ""
        Return sParts(Part)
    End Function

    Public Function GetAutoResponderSubject() As String
        Dim sLine As String
        For Each sLine In Split(GetAutoResponderPart(0), vbCrLf)
            ' The first header whose first 8 characters match "subject:" in any case wins. Mid
            ' from 9 skips the name, and Trim drops the spaces, so "SUBJECT:  Away" gives "Away".
            If LCase(Left(sLine, 8)) = "subject:" Then Return Trim(Mid(sLine, 9))
        Next
        Return ""
    End Function

    Public Function GetAutoResponderContents() As String
        GetAutoResponderContents = GetAutoResponderPart(1)
    End Function

#End Region

#Region "Usage"

    Private Function GetMailboxPath() As String
        ' The root is looked up once and kept in PostofficeRootPath, which GetMailboxPath and
        ' every file method here rely on.
        If Len(PostofficeRootPath) = 0 Then PostofficeRootPath = GetPostofficeRoot(Postoffice)
        GetMailboxPath = PostofficeRootPath & "\MAILROOT\" & Mailbox
    End Function

    ''' <summary>
    ''' The quota in KB from the mailbox record; 0 or less when there is none.
    ''' </summary>
    Public Function GetQuota() As Integer
        ' GetMailbox also refreshes every field from the store, so calling this overwrites unsaved
        ' changes to the fields.
        If GetMailbox() <> 1 Then Return 0
        GetQuota = Limit
    End Function

    ''' <summary>
    ''' The bytes of all the files in the mailbox folder and its subfolders.
    ''' </summary>
    Public Function GetSize() As Long
        ' Lengths are summed as a Long, so totals past the Integer range do not overflow.
        Dim sPath As String = GetMailboxPath()
        Dim oFile As System.IO.FileInfo
        If Not System.IO.Directory.Exists(sPath) Then Return 0
        ' AllDirectories counts every subfolder, and the auto-responder file is counted too.
        For Each oFile In New System.IO.DirectoryInfo(sPath).GetFiles("*", System.IO.SearchOption.AllDirectories)
            GetSize += oFile.Length
        Next
    End Function

#End Region

End Class
