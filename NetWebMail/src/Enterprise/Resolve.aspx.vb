Namespace Enterprise
''' <summary>
''' compose's Send (Server.Transfer from compose.aspx): saves the posted fields into the message,
''' resolves the recipients and sends it, then returns to the folder list as compose's Cancel does.
''' </summary>
Public Class Resolve
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled only when recipient resolution fails. The page then renders this text and the message
    ''' is not sent.
    ''' </summary>
    Protected WithEvents litMessage As System.Web.UI.WebControls.Literal

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oWebPath As New CylaTia.WebPath()
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            ' The Timeout.aspx address is built on the path that GetFormsWebPath returns for this
            ' request.
            Response.Redirect(oWebPath.GetFormsWebPath(Me.Request) + "Timeout.aspx")
        End If

        Dim oRegistry As New CylaTia.RegistryAccess()
        Dim oLanguageTokens As New CylaTia.LanguageTokens(oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") _
                                    + "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map")
        ' Context.Handler is still the compose page here because this page is reached by
        ' Server.Transfer from it. On a direct request the cast to compose would throw.
        Dim oComposer As compose = CType(Context.Handler, compose)
        Dim oUtilities As New CylaTia.Utilities()
        Dim mbx As New CylaTia.Mailbox
        ' This mailbox is used only to choose the charset. It is keyed by AUTH_ACCOUNT, while the
        ' message itself uses POSTOFFICE.
        mbx.Postoffice = Session("AUTH_ACCOUNT")
        mbx.Mailbox = Session("AUTH_USERNAME")

        Dim oMsg As New CylaTia.Messages.MailMessage()
        oMsg.Postoffice = Session("POSTOFFICE")
        oMsg.UserName = Session("AUTH_USERNAME")
        oMsg.Password = Session("AUTH_PASSWORD")
        oMsg.MessageID = Request("ID")
        oMsg.RelativeFolderPath = Request("Folder")
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        oMsg.FromRecipients = Request.Form("ddlMsgFrom")
        oMsg.ToRecipients = Request.Form("txtMsgTo")
        oMsg.CCRecipients = Request.Form("txtMsgCc")
        oMsg.BCCRecipients = Request.Form("txtMsgBcc")
        oMsg.Subject = Request.Form("txtMsgSubject")
        oMsg.Body = oComposer.GetMsgBodyText
        oMsg.Received = oUtilities.Date_FormatMailTime(Now)
        oMsg.FlagStatus = 0
        oMsg.HTMLFormattingEnabled = oComposer.HTMLFormattingEnabled
        oMsg.CharSet = mbx.GetCharset()
        ' The posted fields are saved before headers and recipients are handled. The root path the
        ' message ends with is then cached in the session for later pages.
        oMsg.Compose_SaveMessageDetails(True)
        Session("POSTOFFICE_ROOT_PATH") = oMsg.PostofficeRootPath

        oMsg.AddHeader("X-Priority", (Request.Form("ddlPriority")))
        ' X-Priority always gets the raw posted value. Only the values 1, 3 and 5 also add a
        ' matching X-MSMail-Priority header, and any other value adds none.
        Select Case Request.Form("ddlPriority")
            Case "1"
                oMsg.AddHeader("X-MSMail-Priority", "High")
            Case "3"
                oMsg.AddHeader("X-MSMail-Priority", "Normal")
            Case "5"
                oMsg.AddHeader("X-MSMail-Priority", "Low")
        End Select
        If UCase(Request.Form("chkNotify")) = "ON" Then
            ' The From value is wrapped in angle brackets as it stands, so a value v becomes
            ' "<v>".
            oMsg.AddHeader("Disposition-Notification-To", "<" + oMsg.FromRecipients + ">")
        End If

        ' On failure the page stops here, before SaveToSentItems is set and before SendMessage is
        ' called.
        If Not oMsg.ResolveRecipients Then
            litMessage.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldNotResolveRecipients/Attendees]") & ".</B>"
            Exit Sub
        End If
        oMsg.SaveToSentItems = True
        oMsg.SendMessage()

        ' With new windows allowed, the compose window closes itself. Otherwise control moves to
        ' the Inbox list at the page number saved in the session.
        If oComposer.bAllowNewWindows Then
            Response.Write("<script language='javascript'>{ self.close(); }</script>")
        Else
            Server.Transfer("List.aspx?ID=" & Server.UrlEncode("\Inbox") & "&Page=" & Session("Page"))
        End If
    End Sub

End Class
End Namespace
