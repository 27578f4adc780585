Option Strict Off
Option Explicit On
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI

Partial Public Class Read
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page_Load declares a local variable with this same name, so the GetContent path it builds
    ''' goes into that local and not into this field.
    ''' </summary>
    Public WebMailWebPath$
    Public oWebmailOptions As CylaTia.Options
    Public oOptions As CylaTia.Options
    ''' <summary>
    ''' Declared without a type, so under Option Strict Off it is an Object; Page_Load fills it from
    ''' Session("POSTOFFICE") and passes it to every MailMessage and to the options lookup.
    ''' </summary>
    Public gPostoffice
    ''' <summary>
    ''' Set to the same value as Body once a message loads; the charset is fixed to UTF-8 at the
    ''' same point.
    ''' </summary>
    Public HTMLBody$
    Public Subject$
    Public Body$
    Public gUserName
    Public FlagStatus$
    Public sCharset$
    Public sFromAlias$
    ''' <summary>
    ''' True only when the DisplayImagesInline option equals 1 for this user; together with
    ''' bDisplayHTMLMessages it decides whether image attachments are listed below the message.
    ''' </summary>
    Public bDisplayImagesInline As Boolean
    Public ToRecipients$
    Public CCRecipients$
    ''' <summary>
    ''' Starts False and is set True only when a MessageID is present in the default branch, so with
    ''' no ID the image listing is skipped.
    ''' </summary>
    Public bDisplayHTMLMessages As Boolean
    Public sFromEmail
    Public Received$
    Public Attachments$
    Public Importance$
    Public ReportApplicationError
    Public WindowTitle$
    Public gPassword
    Public Result%
    Public MessageID$
    Public RelativeFolderPath$
    ''' <summary>
    ''' Page_Load declares a local oMessage of the same type, so the message objects created there
    ''' use the local and not this field.
    ''' </summary>
    Public oMessage As CylaTia.Messages.MailMessage
    ''' <summary>
    ''' Created with the page and used to find the virtual directory when the GetContent.aspx
    ''' address is built.
    ''' </summary>
    Public oPaths As New CylaTia.WebPath
    Public oLanguageTokens As CylaTia.LanguageTokens
    ''' <summary>
    ''' The message is handed to this control through SelectMessage before GetMessage is called.
    ''' </summary>
    Protected WithEvents uscAccess As Enterprise.uscAccess

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Load; its only work is the call to InitializeComponent, which is empty.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Checks the login, reads the request and session, loads language tokens and sets up the
    ''' toolbar on every request. It then deletes the message, closes the window, or loads and shows
    ''' the message according to Mode, and lists image attachments last.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim EmbeddedContentRows As DataSet
        Dim oMessage As CylaTia.Messages.MailMessage
        Dim oRegistry As CylaTia.RegistryAccess
        Dim oFormPaths As New CylaTia.WebPath
        Dim ErrorLogin As String
        Dim WebMailWebPath As String
        Dim sLangPath As String
        Dim ContentType As Object

        ' Len of a missing session value is 0, so both an absent and an empty user name lead to
        ' the timeout check.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            'Contains webmails WebPath
            ErrorLogin = oFormPaths.GetFormsWebPath(Request)
            ' The redirect happens only when a forms path comes back; if GetFormsWebPath returns
            ' Nothing, the page goes on loading.
            If Not IsNothing(ErrorLogin) Then
                oFormPaths = Nothing
                Response.Redirect(ErrorLogin & "Timeout.aspx")
            End If
        End If

        ' Request.Item looks through the query string, form, cookies and server variables, so ID
        ' can come from either a link or a post.
        MessageID = Request.Item("ID")
        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        'used in the logout script
        Session("MessageID") = MessageID
        oRegistry = New CylaTia.RegistryAccess

        ' For example, with Session("lang") = "en" the token file is "<Application
        ' Directory>\Webmail-default.net-tokens-en.map".
        sLangPath = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"

        oLanguageTokens = New CylaTia.LanguageTokens(sLangPath)
        ' Both a missing Folder value and an empty one fall back to "\Inbox".
        If Len(Request.Item("Folder")) > 0 Then
            RelativeFolderPath = Request.Item("Folder")
        Else
            RelativeFolderPath = "\Inbox"
        End If
        ' Page and SortMode are stored only on the first request so that CloseDialog can rebuild
        ' the list address later; postbacks keep the stored values.
        If Not Page.IsPostBack Then
            Session("Page") = Request.Item("Page")
            Session("SortMode") = Request.Item("SortMode")
            uscTabBarRead.DisplayTabBar(RelativeFolderPath, "General")
        End If
        'Setup hlReply attributes
        hlReply.Attributes.Add("onclick", "ofrmReply.submit();return false;")
        ' The skin session value is used as a URL prefix: with skin "skins/blue/" the hover image
        ' is "skins/blue/reply_sm_on.gif". The onclick handler returns false, so the link itself
        ' never navigates and only the form is posted.
        hlReply.Attributes.Add("onmouseover", "document['imgReply'].src=loader('" & Session("skin") & "reply_sm_on.gif').src")
        hlReply.Attributes.Add("onmouseout", "document['imgReply'].src=loader('" & Session("skin") & "reply_sm_off.gif').src")
        hlReply.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]"))
        hlReply.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]"))
        imgReply.ImageUrl = Session("skin") & "reply_sm_off.gif"
        imgReply.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]")
        imgReply.Style.Add("cursor", "hand")
        'Setup hlReplyAll attributes
        hlReplyAll.Attributes.Add("onclick", "ofrmReplyToAll.submit();return false;")
        hlReplyAll.Attributes.Add("onmouseover", "document['imgReplyAll'].src=loader('" & Session("skin") & "replyall_sm_on.gif').src")
        hlReplyAll.Attributes.Add("onmouseout", "document['imgReplyAll'].src=loader('" & Session("skin") & "replyall_sm_off.gif').src")
        hlReplyAll.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]"))
        hlReplyAll.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]"))
        imgReplyAll.ImageUrl = Session("skin") & "replyall_sm_off.gif"
        imgReplyAll.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]")
        imgReplyAll.Style.Add("cursor", "hand")
        'Setup hlForward attributes
        hlForward.Attributes.Add("onclick", "ofrmForward.submit();return false;")
        hlForward.Attributes.Add("onmouseover", "document['imgForward'].src=loader('" & Session("skin") & "forward_sm_on.gif').src")
        hlForward.Attributes.Add("onmouseout", "document['imgForward'].src=loader('" & Session("skin") & "forward_sm_off.gif').src")
        hlForward.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]"))
        hlForward.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]"))
        imgForward.ImageUrl = Session("skin") & "forward_sm_off.gif"
        imgForward.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]")
        imgForward.Style.Add("cursor", "hand")
        'Setup hlDelete attributes
        hlDelete.Attributes.Add("onclick", "ofrmDelete.submit();return false;")
        hlDelete.Attributes.Add("onmouseover", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_sm_on.gif').src")
        hlDelete.Attributes.Add("onmouseout", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_sm_off.gif').src")
        hlDelete.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]"))
        hlDelete.Attributes.Add("Title", oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]"))
        imgDelete.ImageUrl = Session("skin") & "deletemail_sm_off.gif"
        imgDelete.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]")
        imgDelete.Style.Add("cursor", "hand")
        'Setup literal labels
        lblReply.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]")
        lblReplyAll.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ReplyAll]")
        lblForward.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Forward]")
        lblDelete.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")

        ' Mode is compared with Binary string comparison, so "delete" in lower case falls through
        ' to the default branch.
        Select Case Request.Item("Mode")
            'Delete the message
            Case "Delete"
                ' The delete object gets no password; only the postoffice, user, folder and ID are
                ' set before DeleteMessage.
                oMessage = New CylaTia.Messages.MailMessage
                oMessage.Postoffice = gPostoffice
                oMessage.UserName = gUserName
                oMessage.RelativeFolderPath = RelativeFolderPath
                oMessage.MessageID = MessageID

                ' The postoffice root path is kept in the session: it is copied in when known and
                ' written back after the call, so later requests reuse it.
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If
                Result = oMessage.DeleteMessage
                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                oMessage = Nothing
                ' CloseDialog ends the response, so the image listing after this Select never runs
                ' for Delete or Close.
                Call CloseDialog()
            Case "Close"
                'Simply close the window, this provides the code for closing the dialog
                Call CloseDialog()
            Case Else
                ' With no ID, nothing is loaded, Subject stays empty and the window title holds
                ' only the token text.
                If Len(MessageID) > 0 Then
                    oMessage = New CylaTia.Messages.MailMessage
                    oWebmailOptions = New CylaTia.Options
                    'Default to mark as being read
                    oMessage.MarkAsRead = True
                    oMessage.Postoffice = gPostoffice
                    oMessage.UserName = gUserName
                    oMessage.Password = gPassword
                    oMessage.MessageID = MessageID
                    oMessage.RelativeFolderPath = RelativeFolderPath
                    oMessage.MarkAsRead = True
                    oMessage.FlagStatus = 1

                    oMessage.HTMLFormattingEnabled = True
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If
                    'Webmail Option - Display HTML Messages
                    bDisplayHTMLMessages = True
                    'Webmail Option - Display Images Inline
                    bDisplayImagesInline = (oWebmailOptions.GetOptionValue("DisplayImagesInline", gPostoffice, gUserName) = 1)
                    ' For example, if the virtual directory comes back as "/webmail" and lang is
                    ' "en", the path is "/webmail/default/lang/en/Forms/MAI/GetContent.aspx".
                    WebMailWebPath = oPaths.GetVirtualDirectoryName(Request, "default", Application("MEWebPath")) & "/default/lang/" & Session("lang") & "/Forms/MAI/GetContent.aspx"
                    oMessage.gGetContentPagePath = WebMailWebPath
                    oWebmailOptions = Nothing
                    oMessage.CurrentLanguage = Session("lang")
                    oMessage.CurrentBase = "default"
                    ' A connection's URI reads the message from the other mailbox after the read check.
                    uscAccess.SelectMessage(oMessage)
                    ' GetMessage returns False when the message can't be read; the page then
                    ' writes a short notice with a link back to Mode=Close and stops.
                    If oMessage.GetMessage(True) Then
                        ' The root path is written back only when the read succeeds.
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        Importance = oMessage.Importance
                        FlagStatus = oMessage.FlagStatus
                        Attachments = oMessage.Attachment
                        sFromAlias = oMessage.FromRecipientsAlias
                        Subject = oMessage.Subject
                        Received = oMessage.MessageDate
                        Body = oMessage.Body
                        HTMLBody = oMessage.Body
                        ToRecipients = oMessage.ToRecipientsAlias
                        CCRecipients = oMessage.CCRecipientsAlias
                        sCharset = "UTF-8"
                    Else
                        oMessage = Nothing
                        Response.Write("Message has been deleted and no longer exists<BR>")
                        Response.Write("Please click <a href=""read.aspx?Mode=Close"">here</a> " & oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow.]"))
                        ' Response.End stops the page here, so neither the title nor the image
                        ' listing is produced for a missing message.
                        Response.End()
                    End If
                    oMessage = Nothing
                End If

                'MAKE TITLE VARIABLE FOR ALL SUBJECT TEXT
                WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-Read-]") & Server.HtmlEncode(Subject)
        End Select
        If bDisplayImagesInline = True And bDisplayHTMLMessages = True Then
            ' A second message object is used only to list attachments; it sets neither MarkAsRead
            ' nor a flag status.
            oMessage = New CylaTia.Messages.MailMessage
            oMessage.Postoffice = gPostoffice
            oMessage.UserName = gUserName
            oMessage.Password = gPassword
            oMessage.MessageID = MessageID
            oMessage.RelativeFolderPath = RelativeFolderPath
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' Only the first table of the returned DataSet is read; each row describes one part of
            ' the message.
            EmbeddedContentRows = oMessage.GetAttachments
            Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
            'Find if there are any embedded images
            If EmbeddedContentRows.Tables(0).Rows.Count > 0 Then
                For Each ContentRow As DataRow In EmbeddedContentRows.Tables(0).Rows

                    'Get the Content Type of this first part of this attachment
                    'The actual attachment is the part after this, provided that its 'not alternative'
                    'If it is 'multipart/alternative' - it is skipped
                    'If its plain/txt or text/html, then it is skipped, as that is content
                    ContentType = LCase(ContentRow.Item("ContentType"))

                    ' Lowercasing first lets "IMAGE/JPEG" and "image/jpeg" match the same case.
                    Select Case ContentType

                        ' Only these three image types are shown; every other content type is
                        ' passed over.
                        Case "image/jpeg", "image/gif", "image/pjpeg"
                            ' Only parts without a ContentID are listed here, each with a rule,
                            ' the image and its file name as a caption.
                            If Len(ContentRow.Item("ContentID")) = 0 Then
                                litImageAttachments.Text &= "<HR><center>"
                                ' Each query value is URL-encoded; for example, the folder
                                ' "\Inbox" becomes "%5cInbox" in the image address.
                                litImageAttachments.Text += "<IMG SRC=""" & "getcontent.aspx?ID=" & Server.UrlEncode(MessageID) & "&FLD=" & Server.UrlEncode(RelativeFolderPath) & "&CLOC=" & Server.UrlEncode(ContentRow.Item("ContentDepositionFileName")) & "&Seq=" & Server.UrlEncode(CStr(ContentRow.Item("ContentCount"))) & """>"
                                ' The file name is HTML-encoded before it goes into the caption.
                                litImageAttachments.Text += "<BR><div class=ME_StandardText>" & Server.HtmlEncode(CStr(ContentRow.Item("ContentDepositionFileName"))) & "</div>"
                                litImageAttachments.Text &= "</center>"
                            End If

                    End Select
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends a blank page whose onload reloads the list in the opener's second frame and closes
    ''' this window, then ends the response.
    ''' </summary>
    Private Sub CloseDialog()

        ' Uses the raw Folder value from the request rather than RelativeFolderPath, together with
        ' the Page and SortMode saved on the first load.
        Response.Write("<html><body onload=""opener.parent.frames[1].location='list.aspx?ID=" & Server.UrlEncode(Request.Item("Folder")) & "&Page=" & Server.UrlEncode(Session("Page")) & "&SortMode=" & Server.UrlEncode(Session("SortMode")) & "';self.close();""></body></html>")
        Response.End()
    End Sub
    ''' <summary>
    ''' Puts a backslash before each single quote; for example, "O'Brien" becomes "O\'Brien". The
    ''' argument is passed ByRef but is not changed.
    ''' </summary>
    Function EscapeJS(ByRef InString As String) As String
        Dim OutString As String

        OutString = Replace(InString, "'", "\'")

        Return OutString
    End Function
End Class
