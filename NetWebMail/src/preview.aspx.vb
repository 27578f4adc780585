Imports System.Web.UI
Imports System.Text
Public Class preview
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from the loaded message's Attachment flag only after GetMessage succeeds, so it stays
    ''' False when no message is loaded.
    ''' </summary>
    Public Attachments As Boolean
    Public Subject As String
    ''' <summary>
    ''' Copied from the session at the start of each request and handed to every MailMessage and
    ''' option lookup this page makes.
    ''' </summary>
    Public gUserName As String
    ''' <summary>
    ''' Copied from the session alongside the user name and assigned to the message object that
    ''' GetMessage reads.
    ''' </summary>
    Public gPassword As String
    Public gPostoffice As String
    ''' <summary>
    ''' Holds the message date as text, and FixDate HTML-encodes it for output.
    ''' </summary>
    Public Received As String
    Public Importance As String
    Public CCRecipients As String
    Public BCCRecipients As String
    Public WebMailWebPath As String
    ''' <summary>
    ''' Taken from the Folder request value, with "\Inbox" as the default when that value is empty.
    ''' </summary>
    Public RelativeFolderPath As String
    Public oAttachmentsDS As System.Data.DataSet
    ''' <summary>
    ''' Created just before the preview options are read and released right after both values are
    ''' taken.
    ''' </summary>
    Public oWebmailOptions As CylaTia.Options
    Public FlagStatus As String
    Public Body As String
    ''' <summary>
    ''' A Delete command issued outside the Deleted Items folder is rewritten to Move before any
    ''' command runs.
    ''' </summary>
    Public Cmd As String
    Public MessageID As String
    Public TargetFolderPath As String
    Public oMessage As CylaTia.Messages.MailMessage
    ''' <summary>
    ''' Return code of DeleteMessage or MoveMessage. Only a value of 1 leads to the status page; any
    ''' other value falls through to the normal preview.
    ''' </summary>
    Public Result As Integer
    Public sFromAlias As String
    Public sFromEmail As String
    ''' <summary>
    ''' Set to UTF-8 only after a message loads successfully, and UpdateResponseStream writes its
    ''' charset meta tag only when this is non-empty.
    ''' </summary>
    Public sCharset As String
    ''' <summary>
    ''' True only when the PreviewHTML option equals 1. It is passed to the message before
    ''' GetMessage runs.
    ''' </summary>
    Public bDisplayHTMLMessages As Boolean
    ''' <summary>
    ''' True only when the DisplayImagesInline option equals 1. Image attachments are listed only
    ''' when this and bDisplayHTMLMessages are both set.
    ''' </summary>
    Public bDisplayImagesInline As Boolean
    Public ToRecipients As String
    ''' <summary>
    ''' The list page number, carried into the delete link and the list refresh URL so the list
    ''' returns to the same page.
    ''' </summary>
    Public sPage As String
    ''' <summary>
    ''' Used twice in Page_Load to find the virtual directory name, once for ApplicationPath and
    ''' once for the GetContent page path.
    ''' </summary>
    Public oPaths As New CylaTia.WebPath
    Public oLanguageTokens As CylaTia.LanguageTokens
    ''' <summary>
    ''' Chooses the compose window size for reply and forward: 770x700 when set, 570x550 otherwise.
    ''' </summary>
    Public HTMLFormattingEnabled As Boolean

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Collects IMG markup for each qualifying image attachment, one block per image.
    ''' </summary>
    Protected WithEvents liImageAttachments As System.Web.UI.WebControls.Literal
    Protected WithEvents hlReply As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlReplyAll As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlForward As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlDelete As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlPrint As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlHeaders As System.Web.UI.WebControls.HyperLink
    Protected WithEvents imgReply As System.Web.UI.WebControls.Image
    Protected WithEvents imgReplyAll As System.Web.UI.WebControls.Image
    Protected WithEvents imgForward As System.Web.UI.WebControls.Image
    Protected WithEvents imgDelete As System.Web.UI.WebControls.Image
    Protected WithEvents imgPrint As System.Web.UI.WebControls.Image
    Protected WithEvents imgHeaders As System.Web.UI.WebControls.Image
    Protected WithEvents lblReply As System.Web.UI.WebControls.Label
    Protected WithEvents lblReplyAll As System.Web.UI.WebControls.Label
    Protected WithEvents lblForward As System.Web.UI.WebControls.Label
    Protected WithEvents lblDelete As System.Web.UI.WebControls.Label
    Protected WithEvents lblPrint As System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaders As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Receives the configured message object before the page's own GetMessage call.
    ''' </summary>
    Protected WithEvents uscAccess As Enterprise.uscAccess

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Designer-generated hook that runs before Page_Load.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs in a fixed order: the session check, no-cache headers, the language tokens, the
    ''' empty-ID stub, the delete and move commands, and then the toolbar and message load. Each
    ''' command path that succeeds ends the response inside UpdateResponseStream, so the preview
    ''' below is never built on that request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim oPath As CylaTia.WebPath
        Dim sFormsWebPath As String

        ' Len of a missing session value is 0, so an absent user name counts as not logged in. If
        ' no forms path is found, no redirect happens and the request goes on.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            oPath = New CylaTia.WebPath
            sFormsWebPath = oPath.GetFormsWebPath(Request)
            If Not IsNothing(sFormsWebPath) Then
                ' The redirect to Timeout.aspx on the following line ends the request.
                oPath = Nothing
                'Not logged in so redirect..
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If

        'Silly FireFox doesn't like the generated content being re-written...
        Response.CacheControl = "no-cache"
        ' These headers, with the expiry settings below, make the browser fetch the preview again
        ' each time.
        Response.AddHeader("Pragma", "no-cache")
        ' An expiry of zero minutes, together with an absolute expiry of the current time, marks
        ' the response as already stale.
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        'Language Tokens
        Dim oRegistry As New CylaTia.RegistryAccess
        ' The configured application directory is the base folder for the language map file.
        Dim sConfigurationPath As String = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory")
        ' For example, if the session language is "en", the file is the application directory
        ' followed by "\Webmail-default.net-tokens-en.map".
        Dim sPath As String = sConfigurationPath & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        ' Every label, tooltip and status message below is looked up through these tokens.
        oLanguageTokens = New CylaTia.LanguageTokens(sPath)


        ' Request("ID") searches the query string, form, cookies and server variables, in that
        ' order.
        MessageID = Request("ID")
        ' With no message ID, the page writes a blank panel with a "no message selected" text.
        ' Response.End then stops the request, so Exit Sub only matters if End returns.
        If Len(MessageID) <= 0 Then
            'No Message Selected..
            Response.Write("<HTML><HEAD><LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & Session("skin") & "me.css""><BODY class=""ME_messages""><TABLE class=""ME_ButtonBG"" CELLPADDING=""0"" CELLSPACING=""0"" BORDER=""0"" width=""100%""><TR><TD VALIGN=""top"" WIDTH=""100%""><BR>&nbsp;<BR>")
            Response.Write("</TD></TR></TABLE>")
            Response.Write("<BR><BR><BR><TABLE width=""100%""><TR><TD align=""center"" CLASS=""ME_StandardText"">" & oLanguageTokens.GetTokenValue("[ME_TXT-NoMessageSelected]") & "</TD></TR></TABLE></BODY></HTML>")
            Response.End()
            Exit Sub
        End If

        'Store in the page for easy access..
        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        Dim sMsgFormat As String
        ' A format cached in the session wins. Otherwise the per-user option is read with "TEXT"
        ' as the default, and that value is not written back to the session.
        If Len(Session("MsgFormat")) > 0 Then
            sMsgFormat = Session("MsgFormat")
        Else
            Dim oOptions As New CylaTia.Options

            sMsgFormat = oOptions.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "TEXT", "")
            oOptions = Nothing
        End If

        ' InStr returns 0 when the text is absent, so any format containing "HTML" in any case,
        ' such as "html", enables the larger compose window.
        If InStr(UCase(sMsgFormat), "HTML") <> 0 Then
            HTMLFormattingEnabled = True
        End If

        ' Len on an empty value gives 0, so a blank Folder value falls back to "\Inbox".
        If Len(Request("Folder")) > 0 Then
            RelativeFolderPath = Request("Folder")
        Else
            RelativeFolderPath = "\Inbox"
        End If

        sPage = Request("Page")

        Cmd = Request("Cmd")
        TargetFolderPath = Request("TargetFolder")

        ' A posted Action of DELETE only shows a status page. UpdateResponseStream ends the
        ' response, so the Cmd handling below does not run on that request.
        If UCase(Request.Form("Action")) = "DELETE" Then
            If UCase(RelativeFolderPath) = "\DELETED ITEMS" Then
                UpdateResponseStream(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]"))
            Else
                UpdateResponseStream(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeenmovedtothedeleteditemsfolder.]"))
            End If
        End If

        ' Outside Deleted Items, Delete becomes a move into Deleted Items. Inside that folder, the
        ' message is removed permanently.
        If Cmd = "Delete" Then

            If RelativeFolderPath <> "\Deleted Items" Then
                Cmd = "Move"
                TargetFolderPath = "\Deleted Items"
            Else

                'If in the delete folder., perform a complete delete
                oMessage = New CylaTia.Messages.MailMessage
                oMessage.Postoffice = gPostoffice
                oMessage.UserName = gUserName
                oMessage.RelativeFolderPath = RelativeFolderPath
                oMessage.MessageID = MessageID
                ' The postoffice root path is cached in the session. It is passed in when present
                ' and read back after the call, so a value the message object resolves is reused
                ' on later requests.
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If


                Result = oMessage.DeleteMessage()
                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                ' On success the left frame two levels up is reloaded and the status page is
                ' shown. Any other result falls through to the normal preview of the same ID.
                If Result = 1 Then
                    Dim sScript As New StringBuilder()
                    sScript.Append("<script language='JavaScript'>" & vbCrLf)
                    sScript.Append("<!--" & vbCrLf)
                    sScript.Append("window.parent.parent.left.location.reload();" & vbCrLf)
                    sScript.Append("// -->" & vbCrLf)
                    sScript.Append("</script>")
                    Response.Write(sScript.ToString())
                    UpdateResponseStream(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]"))
                End If
            End If
        End If

        ' Reached either by an explicit Move command or by a Delete rewritten above, which sends
        ' the message to "\Deleted Items".
        If Cmd = "Move" Then
            oMessage = New CylaTia.Messages.MailMessage
            oMessage.Postoffice = gPostoffice
            oMessage.UserName = gUserName
            oMessage.RelativeFolderPath = RelativeFolderPath
            oMessage.MessageID = MessageID
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If


            Result = oMessage.MoveMessage(TargetFolderPath)
            Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
            ' Only a result of 1 shows the status page; otherwise the page goes on to render the
            ' preview.
            If Result = 1 Then
                UpdateResponseStream(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeenmovedtothedeleteditemsfolder.]"))
            End If

        End If

        If Len(MessageID) > 0 Then
            'Workout the links for reply/forward/delete and the images required on the tool tip..

            If HTMLFormattingEnabled Then
                ' The ID is URL-encoded and then has its quotes escaped, because UrlEncode leaves
                ' single quotes as they are. For example, an ID of "a'b" becomes "a\'b" inside the
                ' single-quoted JavaScript string.
                hlReply.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=Reply&ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "',770,700)")
            Else
                hlReply.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=Reply&ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "',570,550)")
            End If

            ' The skin path from the session is the prefix of every toolbar image, and the on and
            ' off images swap on hover.
            hlReply.Attributes.Add("onmouseover", "document['imgReply'].src=loader('" & Session("skin") & "reply_sm_on.gif').src")
            hlReply.Attributes.Add("onmouseout", "document['imgReply'].src=loader('" & Session("skin") & "reply_sm_off.gif').src")
            hlReply.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]"))
            hlReply.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]"))
            imgReply.ImageUrl = Session("skin") & "reply_sm_off.gif"
            imgReply.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]")


            ' Reply-all uses the same URL building and window sizes as reply, with Mode=ReplyAll.
            If HTMLFormattingEnabled Then
                hlReplyAll.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=ReplyAll&ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "',770,700)")
            Else
                hlReplyAll.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=ReplyAll&ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "',570,550)")
            End If

            hlReplyAll.Attributes.Add("onmouseover", "document['imgReplyAll'].src=loader('" & Session("skin") & "replyall_sm_on.gif').src")
            hlReplyAll.Attributes.Add("onmouseout", "document['imgReplyAll'].src=loader('" & Session("skin") & "replyall_sm_off.gif').src")
            hlReplyAll.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]"))
            hlReplyAll.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]"))
            imgReplyAll.ImageUrl = Session("skin") & "replyall_sm_off.gif"
            imgReplyAll.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]")


            ' Forward follows the same pattern with Mode=Forward. Its hover and label attributes
            ' are added further down.
            If HTMLFormattingEnabled Then
                hlForward.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=Forward&ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "',770,700)")
            Else
                hlForward.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?Mode=Forward&ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "',570,550)")
            End If

            hlPrint.Attributes.Add("onmouseover", "document['imgPrint'].src=loader('" & Session("skin") & "print_on.gif').src")
            hlPrint.Attributes.Add("onmouseout", "document['imgPrint'].src=loader('" & Session("skin") & "print_off.gif').src")
            imgPrint.ImageUrl = Session("skin") & "print_off.gif"
            ' Print and Headers pass the raw Folder request value, not RelativeFolderPath, so with
            ' no Folder given they send an empty folder rather than "\Inbox".
            hlPrint.Attributes.Add("onclick", "OpenNewWindow('printpreview.aspx?ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(Request("Folder"))) & "',650,450)")

            hlHeaders.Attributes.Add("onmouseover", "document['imgHeaders'].src=loader('" & Session("skin") & "view_headers_on.gif').src")
            hlHeaders.Attributes.Add("onmouseout", "document['imgHeaders'].src=loader('" & Session("skin") & "view_headers_off.gif').src")
            imgHeaders.ImageUrl = Session("skin") & "view_headers_off.gif"
            ' Opens the headers page in a 570x350 window for the same ID and folder.
            hlHeaders.Attributes.Add("onclick", "OpenNewWindow('Headers.aspx?ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(Request("Folder"))) & "',570,350)")

            hlForward.Attributes.Add("onmouseover", "document['imgForward'].src=loader('" & Session("skin") & "forward_sm_on.gif').src")
            hlForward.Attributes.Add("onmouseout", "document['imgForward'].src=loader('" & Session("skin") & "forward_sm_off.gif').src")
            hlForward.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]"))
            hlForward.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]"))
            imgForward.ImageUrl = Session("skin") & "forward_sm_off.gif"
            imgForward.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]")

            ' The delete button reloads this page with Cmd=Delete. It carries the folder and page
            ' number so the command path above can act and then refresh the right list page.
            hlDelete.Attributes.Add("onclick", "window.location='preview.aspx?Cmd=Delete&ID=" & EscapeJS(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "&Page=" & EscapeJS(Server.UrlEncode(sPage)) & "'")

            hlDelete.Attributes.Add("onmouseover", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_sm_on.gif').src")
            hlDelete.Attributes.Add("onmouseout", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_sm_off.gif').src")
            hlDelete.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]"))
            hlDelete.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]"))
            imgDelete.ImageUrl = Session("skin") & "deletemail_sm_off.gif"
            imgDelete.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]")

            ' Button captions come from the language map, so a token missing from the file shows
            ' whatever GetTokenValue returns.
            lblReply.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]")
            lblReplyAll.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ReplyAll]")
            lblForward.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Forward]")
            lblDelete.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
            lblPrint.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Print...]")
            lblHeaders.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Headers...]")

            ' A new message object is created for display, separate from any object used by the
            ' delete and move paths above.
            oMessage = New CylaTia.Messages.MailMessage
            oWebmailOptions = New CylaTia.Options



            ' Read marking is requested on the fetch made for the preview.
            oMessage.MarkAsRead = True
            oMessage.Postoffice = gPostoffice
            oMessage.UserName = gUserName
            oMessage.Password = gPassword
            oMessage.MessageID = MessageID
            oMessage.RelativeFolderPath = RelativeFolderPath
            oMessage.MarkAsRead = True
            ' The application path is the virtual directory name worked out for "default" and the
            ' MEWebPath application setting.
            oMessage.ApplicationPath = oPaths.GetVirtualDirectoryName(Request, "default", Application("MEWebPath"))
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' A connection's URI reads the message from the other mailbox after the read check.
            uscAccess.SelectMessage(oMessage)

            ' A missing option or any value other than 1 gives False.
            bDisplayHTMLMessages = oWebmailOptions.GetOptionValue("PreviewHTML", gPostoffice, gUserName) = 1
            oMessage.HTMLFormattingEnabled = bDisplayHTMLMessages

            bDisplayImagesInline = oWebmailOptions.GetOptionValue("DisplayImagesInline", gPostoffice, gUserName) = 1
            oWebmailOptions = Nothing

            ' For example, with a virtual directory of "/mail" and a language of "en", the path is
            ' "/mail/default/lang/en/Forms/MAI/GetContent.aspx".
            Dim sGetContentPagePath As String = oPaths.GetVirtualDirectoryName(Request, "default", Application("MEWebPath")) & "/default/lang/" & Session("lang") & "/Forms/MAI/GetContent.aspx"
            oMessage.gGetContentPagePath = sGetContentPagePath
            oMessage.CurrentLanguage = Session("lang")
            oMessage.CurrentBase = "default"
            ' When GetMessage returns False, the header fields keep their defaults and the root
            ' path is not saved back to the session.
            If oMessage.GetMessage(True) Then
                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                Importance = oMessage.Importance
                FlagStatus = oMessage.FlagStatus
                Attachments = oMessage.Attachment

                sFromAlias = oMessage.FromRecipientsAlias
                sFromEmail = oMessage.FromRecipientsEmail

                Subject = oMessage.Subject
                Received = oMessage.MessageDate
                Body = oMessage.Body

                ToRecipients = oMessage.ToRecipientsAlias
                CCRecipients = oMessage.CCRecipientsAlias
                ' BCC uses the recipient list itself, while To and CC use their alias forms.
                BCCRecipients = oMessage.BCCRecipients

                'Form charset accepted
                sCharset = "UTF-8"

                ' Image attachments are listed only when both inline images and HTML preview are
                ' switched on.
                If bDisplayImagesInline And bDisplayHTMLMessages Then
                    oAttachmentsDS = oMessage.GetAttachments()
                    ' Only the first table of the returned DataSet is read, and nothing is
                    ' appended when it has no rows.
                    If oAttachmentsDS.Tables(0).Rows.Count > 0 Then
                        For Each oRow As System.Data.DataRow In oAttachmentsDS.Tables(0).Rows
                            ' The content type is lower-cased first, so "IMAGE/JPEG" also matches.
                            Select Case LCase(oRow("ContentType"))
                                Case "image/jpeg", "image/gif", "image/pjpeg"
                                    ' Only images without a Content-ID are appended here; images
                                    ' that have one are skipped.
                                    If Len(oRow("ContentID")) = 0 Then
                                        liImageAttachments.Text &= "<HR><center>"

                                        'Old bit of code..and untested..
                                        'I've made it work with spaces but with weird characters you'll run into problems which
                                        'should be opaque in the applciation..
                                        liImageAttachments.Text &= "<IMG SRC=""getcontent.aspx?ID=" & Server.UrlEncode(MessageID) & "&FLD=" & Server.UrlEncode(RelativeFolderPath) & "&CLOC=" & Server.UrlEncode(oRow("ContentDepositionFileName")) & "&Seq=" & Server.UrlEncode(CStr(oRow("ContentCount"))) & """>"

                                        ' The file name is HTML-encoded for display. In the IMG
                                        ' URL above it is URL-encoded, and ContentCount is passed
                                        ' as Seq.
                                        liImageAttachments.Text &= "<BR><div class=ME_StandardText>" & Server.HtmlEncode(CStr(oRow("ContentDepositionFileName"))) & "</div>"
                                        liImageAttachments.Text &= "</center>"
                                    End If
                            End Select
                        Next
                    End If
                End If

            End If
        End If

        ' Releases the message object from whichever path set it last.
        oMessage = Nothing

    End Sub

    ''' <summary>
    ''' Only HTML-encodes the given text; the date format itself is not changed. It is not called
    ''' from this file.
    ''' </summary>
    Public Function FixDate(ByVal DateString As String) As String
        FixDate = Server.HtmlEncode(DateString)
    End Function

    ''' <summary>
    ''' Writes a complete status page and then ends the request, so nothing after the caller runs.
    ''' sMessage is written unencoded; callers pass language token values.
    ''' </summary>
    Private Sub UpdateResponseStream(ByVal sMessage As String)

        Response.Write("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN"">")
        Response.Write("<HTML>")
        Response.Write("<HEAD>")
        Response.Write("<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & Session("skin").ToString() & "me.css"" > ")
        Response.Write("<META name=""ROBOTS"" content=""NOINDEX,NOFOLLOW"">")
        If Len(sCharset) > 0 Then
            Response.Write("<META http-equiv=""Content-Type"" content=""text/html; charset=" & sCharset & """>")
        End If
        Response.Write("</HEAD>")
        Response.Write("<BODY class=ME_Messages marginheight='0' topmargin='0' leftmargin='0' rightmargin='0' marginwidth='0'>")

        Response.Write("<script language=JavaScript>")
        ' The Messages frame reloads the list with the folder passed as ID. Now.ToFileTimeUtc
        ' changes with each request, so every refresh URL is unique and is not served from cache.
        Response.Write("window.parent.Messages.location='List.aspx?ID=" & EscapeJS(Server.UrlEncode(RelativeFolderPath)) & "&Page=" & EscapeJS(Server.UrlEncode(sPage)) & "&Cmd=Delete&RefreshFolder=1&Now=" & Now.ToFileTimeUtc() & "';")
        Response.Write("</script>")
        Response.Write("<TABLE class=ME_ButtonBG CELLPADDING=0 CELLSPACING=0 BORDER=0 width='100%'>" & _
        "<TR>" & _
        "<TD VALIGN=top WIDTH='100%'>" & _
        "<BR>&nbsp;<BR>")
        Response.Write("</TD></TR></TABLE>")
        Response.Write("<BR><BR><BR>" & _
        "<CENTER>" & sMessage & "<CENTER>")
        Response.Write("</BODY>" & _
        "</HTML>")
        ' Response.End stops page processing here, which is why callers never continue past this
        ' call.
        Response.End()

    End Sub

    ''' <summary>
    ''' Replaces each single quote with a backslash and a quote, so the value can sit inside a
    ''' single-quoted JavaScript literal. Although InString is passed ByRef, it is not changed.
    ''' </summary>
    Public Function EscapeJS(ByRef InString As String) As String
        EscapeJS = Replace(InString, "'", "\'")
    End Function

End Class
