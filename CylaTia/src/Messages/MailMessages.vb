Imports System.Data

''' <summary>
''' The fields a message list search looks in.
''' </summary>
Public Enum FilterFields
    ecFrom = 1
    ecTo = 2
    ecSubject = 3
    ecMessageBody = 4
End Enum

Namespace Messages

''' <summary>
''' The messages of one folder of a mailbox, read from the message files on disk: a row each with
''' MessageID, From, To, Subject, Received (UTC, "yyyy-MM-ddTHH:mm:ss", so it sorts as text), Size,
''' Attachments, "Read Status" ("1" read, "0" unread) and Importance.
''' </summary>
Public Class MailMessages

    Public Postoffice As String
    Public UserName As String
    Public Password As String
    ''' <summary>
    ''' Such as "\Inbox"; empty means the Inbox.
    ''' </summary>
    Public RelativeFolderPath As String
    Public PostofficeRootPath As String
    Public RecordsPerPage As Integer
    ''' <summary>
    ''' The browser's offset from UTC in minutes (UTC minus local), used for displayed dates.
    ''' </summary>
    Public TimezoneOffset As String

    ''' <summary>
    ''' The folder's directory on disk.
    ''' </summary>
    Public Function GetCurrentFolder() As String
        If Len(RelativeFolderPath) = 0 Then RelativeFolderPath = "\Inbox"
        If Len(PostofficeRootPath) = 0 Then PostofficeRootPath = GetPostofficeRoot(Postoffice)
        GetCurrentFolder = PostofficeRootPath & "\MAILROOT\" & UserName & RelativeFolderPath
    End Function

    ''' <summary>
    ''' A message of this folder, not yet read.
    ''' </summary>
    Private Function GetMessage(ByVal MessageID As String) As Messages.MailMessage
        GetMessage = New Messages.MailMessage
        GetMessage.Postoffice = Postoffice
        GetMessage.UserName = UserName
        GetMessage.RelativeFolderPath = RelativeFolderPath
        GetMessage.PostofficeRootPath = PostofficeRootPath
        GetMessage.MessageID = MessageID
    End Function

    Private Function ReadMessages() As DataTable
        Dim oTable As New DataTable("Messages")
        Dim oMessage As Messages.MailMessage
        Dim oFile As System.IO.FileInfo
        Dim sReceived As String

        oTable.Columns.Add("MessageID", GetType(String))
        oTable.Columns.Add("From", GetType(String))
        oTable.Columns.Add("To", GetType(String))
        oTable.Columns.Add("Subject", GetType(String))
        oTable.Columns.Add("Received", GetType(String))
        oTable.Columns.Add("Size", GetType(Integer))
        oTable.Columns.Add("Attachments", GetType(Boolean))
        oTable.Columns.Add("Read Status", GetType(String))
        oTable.Columns.Add("Importance", GetType(String))

        If Not System.IO.Directory.Exists(GetCurrentFolder()) Then Return oTable
        For Each oFile In New System.IO.DirectoryInfo(GetCurrentFolder()).GetFiles()
            If UCase(oFile.Extension) <> ".MAI" Then Continue For
            oMessage = GetMessage(oFile.Name)
            If oMessage.GetMessageSummary() Then
                sReceived = ConvertMimeDateToUTDate(oMessage.Received)
                If Len(oMessage.Received) = 0 Or Left(sReceived, 4) = "0001" Then sReceived = oFile.LastWriteTimeUtc.ToString("yyyy-MM-ddTHH:mm:ss")
                oTable.Rows.Add(oFile.Name, Trim(oMessage.FromRecipients), Trim(oMessage.ToRecipients), Trim(oMessage.Subject), sReceived, _
                                oMessage.Size, oMessage.Attachment, oMessage.FlagStatus, oMessage.Importance)
            End If
        Next
        Return oTable
    End Function

    ''' <summary>
    ''' The folder's messages, sorted by SortOrder (such as "Received Desc") when one is given.
    ''' </summary>
    Public Function ListMessages(ByVal SortOrder As String) As DataView
        ListMessages = New DataView(ReadMessages())
        If Len(SortOrder) > 0 Then ListMessages.Sort = SortOrder
    End Function

    ''' <summary>
    ''' The folder's messages whose field contains the text (without case); Nothing when none do.
    ''' </summary>
    Public Function ListFilteredMessages(ByVal FilterText As String, ByVal Field As FilterFields) As DataView
        Dim oTable As DataTable = ReadMessages()
        Dim oRow As DataRow
        Dim sValue As String
        Dim oMessage As Messages.MailMessage

        For Each oRow In oTable.Select()
            Select Case Field
                Case FilterFields.ecFrom : sValue = oRow("From")
                Case FilterFields.ecTo : sValue = DecodeMIMEHeader(oRow("To"))
                Case FilterFields.ecSubject : sValue = System.Web.HttpUtility.HtmlDecode(oRow("Subject"))
                Case Else
                    oMessage = GetMessage(oRow("MessageID"))
                    oMessage.GetMessage()
                    sValue = oMessage.Body
            End Select
            If InStr(1, sValue, FilterText, CompareMethod.Text) = 0 Then oRow.Delete()
        Next
        oTable.AcceptChanges()
        If oTable.Rows.Count = 0 Then Return Nothing
        Return New DataView(oTable)
    End Function

    ''' <summary>
    ''' The number of unread messages in the folder (the Inbox when none is set).
    ''' </summary>
    Public Function GetNewMessageCount() As Integer
        GetNewMessageCount = ReadMessages().Select("[Read Status] <> '1'").Length
    End Function

    ''' <summary>
    ''' The date of a displayed date's parts: day, month (number or English abbreviation), year and
    ''' time.
    ''' </summary>
    Public Function GetDateFromDateElements(ByVal sDay As String, ByVal sMonth As String, ByVal sYear As String, ByVal sTime As String) As Date
        GetDateFromDateElements = modTime.GetDateFromDateElements(sYear, sMonth, sDay, sTime)
    End Function

#Region "Display"

    ''' <summary>
    ''' The display names of an address list, comma-separated and HTML-encoded.
    ''' </summary>
    Public Function WebPrep_AddressAlias(ByVal sAddress As String) As String
        Dim sNames As New System.Collections.Generic.List(Of String)
        Dim sEntry As String
        For Each sEntry In Split(SplitAddresses(Replace(DecodeMIMEHeader(sAddress), vbTab, ",")), vbTab)
            If Len(sEntry) > 0 Then sNames.Add(GetAddressAliasPart(sEntry))
        Next
        WebPrep_AddressAlias = System.Web.HttpUtility.HtmlEncode(Join(sNames.ToArray(), ", "))
    End Function

    ''' <summary>
    ''' A subject as listed (already decoded and encoded for HTML), with a stand-in when empty so the
    ''' row still has a link.
    ''' </summary>
    Public Function WebPrep_Subject(ByVal sSubject As String) As String
        If Len(Trim(sSubject)) = 0 Then Return "(no subject)"
        WebPrep_Subject = sSubject
    End Function

    ''' <summary>
    ''' "1" when the message counts as read by its X-Read flag or its read status, else "0".
    ''' </summary>
    Public Function WebPrep_ReadStatus(ByVal sFlagStatus As String, ByVal sReadStatus As String) As String
        WebPrep_ReadStatus = IIf(sFlagStatus = "1" Or sReadStatus = "1", "1", "0")
    End Function

    ''' <summary>
    ''' A Received value as the user's local time, "dd MMM yyyy HH:mm".
    ''' </summary>
    Public Function WebPrep_ReceivedDate(ByVal sDate As String) As String
        Dim dDate As Date = UTDateToVBDate(sDate)
        If Len(TimezoneOffset) > 0 And IsNumeric(TimezoneOffset) Then
            dDate = ApplyTimeZoneToDate(dDate, TimezoneOffset)
        Else
            dDate = Date.SpecifyKind(dDate, DateTimeKind.Utc).ToLocalTime()
        End If
        WebPrep_ReceivedDate = dDate.ToString("dd MMM yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

End Class

End Namespace
