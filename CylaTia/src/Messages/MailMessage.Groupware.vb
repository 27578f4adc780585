' Builds the quoted header block that goes above an original message in a reply, as HTML or plain
' text, and resolves this message's post office root path. The path is looked up through modConfig
' from Postoffice once, then reused on later calls.
Imports CylaTia.Mail
Namespace Messages
Partial Public Class MailMessage

    ''' <summary>
    ''' Key for GetPostofficeRootPath; set it before the first call, because the resolved path is
    ''' cached afterwards.
    ''' </summary>
    Public Postoffice As String


#Region " GROUPWARE Functions "

    Public Function GetReplyPrefix(ByVal MsgFormat As String, ByVal From As String, ByVal ToRecipients As String, _
                                    ByVal CCRecipients As String, ByVal Received As String) As String
        Dim strInLineDetails As String

        ' Any format containing "HTML" in any case, such as "text/html", takes the HTML branch;
        ' every other value gets plain text.
        If InStr(UCase(MsgFormat), "HTML") <> 0 Then
            ' Sender email, Received and Subject are HTML-encoded here, while address lists go
            ' through FormatAddressListAsHTML.
            strInLineDetails = "<BR><b>----- Original Message -----</b><BR>" & vbCrLf & _
              "<b>From:</b> " & FormatAddressListAsHTML(From) & " [mailto:" & System.Net.WebUtility.HtmlEncode(FromRecipientsEmail) & "]<BR>" & vbCrLf & _
              "<b>To:</b> " & FormatAddressListAsHTML(ToRecipients) & "<BR>" & vbCrLf
            ' The Cc line is left out entirely when CCRecipients is empty.
            If Len(CCRecipients) > 0 Then
                strInLineDetails = strInLineDetails & _
                    "<b>Cc:</b> " & FormatAddressListAsHTML(CCRecipients) & "<BR>" & vbCrLf
            End If
            strInLineDetails = strInLineDetails & _
                "<b>Sent:</b> " & System.Net.WebUtility.HtmlEncode(Received) & "<BR>" & vbCrLf & _
                "<b>Subject:</b> " & System.Net.WebUtility.HtmlEncode(Subject) & "<BR><BR>" & vbCrLf
        Else
            ' Plain text uses From as given, while To and Cc pass through
            ' FormatAddressListAsNormal.
            strInLineDetails = vbCrLf & "----- Original Message -----" & vbCrLf & _
              "From: " & From & " [mailto:" & FromRecipientsEmail & "]" & vbCrLf & _
              "To: " & FormatAddressListAsNormal(ToRecipients) & vbCrLf
            If Len(CCRecipients) > 0 Then
                strInLineDetails = strInLineDetails & _
                    "Cc: " & FormatAddressListAsNormal(CCRecipients) & vbCrLf
            End If
            strInLineDetails = strInLineDetails & _
                "Sent: " & Received & vbCrLf & _
                "Subject: " & Subject & vbCrLf & vbCrLf
        End If
        GetReplyPrefix = strInLineDetails
    End Function

#End Region

    Public Function GetPostofficeRootPath() As String
        ' An empty cache means the path is not yet resolved, so an empty lookup result triggers a
        ' fresh lookup on every call.
        If Len(PostofficeRootPath) > 0 Then 'We have already done some work here
            Return PostofficeRootPath
        End If

        PostofficeRootPath = modConfig.GetPostofficeRoot(Postoffice)
        Return PostofficeRootPath
    End Function

End Class
End Namespace
