Imports CylaTia.Administration.UI

Namespace Messages

    Partial Public Class MailMessage

#Region "Variables"
        Private Const ForWriting As Short = 2
        Private Const ForReading As Short = 1
        Private Const ForAppending As Short = 8

        Private Const bUseDirtyFlag As Boolean = True

        ''' <summary>
        ''' Combined with Postoffice as "Postoffice/UserName" to key the per-user system options,
        ''' and substituted into the send command with double quotes removed.
        ''' </summary>
        Public UserName As String
        Public Password As String

        'Web request generated fields
        Public RelativeFolderPath As String

        Public ToRecipients As String
        Public ToRecipientsAlias As String
        Public ToRecipientsEmail As String
        Public CCRecipients As String
        Public CCRecipientsAlias As String
        Public CCRecipientsEmail As String
        Public BCCRecipients As String
        Public FromRecipients As String
        Public FromRecipientsEmail As String
        Public FromRecipientsAlias As String
        Public ReplyTo As String
        Public Size As Integer
        Public Subject As String
        Public MessageID As String
        Public Body As String
        Public Importance As String
        Public FlagStatus As String
        Public Attachment As Boolean
        Public MessageDate As String
        Public Received As String
        Public MarkAsRead As Integer
        Public Recipient As String
        Public Recipients As Message.MailRecipients
        ''' <summary>
        ''' Raw header block that GetHeaderField searches, with lines separated by CR LF.
        ''' </summary>
        Public MessageHeader As String

        Public ResolvedRecipients As String         'Used in sending
        Public UnResolvedRecipients As String         'Used in sending
        Public ReplyToEmail As String
        Public SaveToSentItems As Integer
        Public ComposeMode As Boolean
        Public CharSet As String
        Public ApplicationPath As String
        Public ClientIP As String
        Public ContentType As String
        Public TimezoneOffset As String

        Public Updated As Boolean 'Set if anything is changed

        Public CurrentBase As String
        Public CurrentLanguage As String
        Public gGetContentPagePath As String

        'Message content strings
        Public MIMEContentType As String
        Public MIMEBoundary As String
        Public MIMEVersion As String
        Public MIMECharset As String
        Public MIMETransferEncoding As String
        Public HTMLFormattingEnabled As Boolean
        Public PostofficeRootPath As String

        Private WrapLine As Integer
#End Region

        ''' <summary>
        ''' When the user's status option is "1", reads a command template, fills in its
        ''' placeholders and launches it. lReturn is never assigned, so the result is 0.
        ''' </summary>
        Private Function Event_SendMessage(Optional ByVal SendData As String = "") As Long
            ' Any failure in reading options or launching the command is skipped, and the message
            ' flow goes on.
            On Error Resume Next
            Dim lReturn As Long
            Dim oOptions As New Options
            Dim sCommand As String
            Dim sSetting As String
            Dim sValue As String

            sSetting = oOptions.GetSystemOption(CStr(2), Postoffice & "/" & UserName, _
                        "WebMail-Event_SendMessage_Status")

            If sSetting = "1" Then
                sCommand = oOptions.GetSystemOption(CStr(2), Postoffice & "/" & UserName, _
                            "WebMail-Event_SendMessage")
                ' Each value has its double quotes stripped before substitution, and
                ' %ME_CONNECTOR% is always replaced by "SF".
                sCommand = Replace(sCommand, "%ME_USERNAME%", Replace(UserName, """", ""))
                sCommand = Replace(sCommand, "%ME_CONNECTOR%", "SF")
                sCommand = Replace(sCommand, "%ME_ACCOUNT%", Replace(Postoffice, """", ""))
                sCommand = Replace(sCommand, "%ME_MESSAGEID%", Replace(MessageID, """", ""))

                ' Shell starts the process and returns without waiting for it, and the returned
                ' process ID is discarded.
                Shell(sCommand, AppWinStyle.NormalNoFocus)
            End If

            Event_SendMessage = lReturn
        End Function

        ''' <summary>
        ''' Returns the value of the first header line whose name matches HeaderTag, ignoring case.
        ''' It returns Nothing when no line matches.
        ''' </summary>
        Public Function GetHeaderField(ByVal HeaderTag As String) As String
            On Error Resume Next
            Dim iStart As Integer
            Dim iLen As Integer
            ' Prefixing CR LF lets the first line match and makes the tag match only at a line
            ' start, so "To" does not match "Reply-To". The found position in the prefixed text
            ' equals the tag's position in MessageHeader.
            iStart = InStr(1, Chr(13) & Chr(10) & MessageHeader, Chr(13) & Chr(10) & HeaderTag & ": ", CompareMethod.Text)
            If iStart > 0 Then
                iStart = iStart + Len(HeaderTag & ": ")
                ' For "Subject: Hi" followed by CR LF at the start, iStart becomes 1 + 9 = 10 and
                ' the CR LF is at 12, so Mid takes 2 characters, giving "Hi". If the matched line
                ' has no trailing CR LF, iLen is 0, Mid fails and the result stays Nothing. A
                ' folded header yields only its first line.
                iLen = InStr(iStart, MessageHeader, Chr(13) & Chr(10), CompareMethod.Text)
                GetHeaderField = Mid(MessageHeader, iStart, iLen - iStart)
            End If
        End Function

    End Class 'MailMessage

End Namespace
