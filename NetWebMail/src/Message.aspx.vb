''' <summary>
''' Serves the options view for a mail message being read or composed. Page_Load checks the login
''' session, sets up the toolbar links and localized text, and on the first request loads the
''' message so its priority and read-receipt state land in public fields. When the compose form
''' posts with ComposeMode "General", the posted fields are saved to the message store before the
''' message is reloaded, so the options reflect edits not yet saved. Session values carry the
''' credentials, skin path, language and postoffice root path across requests. SetSelectedListItem
''' and SetCheckedItem return HTML attribute text when two values match.
''' </summary>
Public Class MessageOptions
    Inherits System.Web.UI.Page
    Public WindowTitle As String
    ''' <summary>
    ''' True when the loaded message has a Disposition-Notification-To header; set only on the first
    ''' request.
    ''' </summary>
    Public FrmReadReceipt As Boolean
    Public gUserName As String
    Public gPassword As String
    Public WebMailWebPath As String
    Public MessageID As String
    Public gPostoffice As String
    Public ReportApplicationError
    Public oMessage As CylaTia.Messages.MailMessage
    Public RelativeFolderPath As String
    ''' <summary>
    ''' Raw X-Priority header text, or "3" when the header is empty.
    ''' </summary>
    Public FrmPriority As String
    Public oLanguageTokens As CylaTia.LanguageTokens
    ''' <summary>
    ''' Stays False unless the MsgFormat value contains "HTML"; a new page instance is built for
    ''' each request, so nothing carries over.
    ''' </summary>
    Public HTMLFormattingEnabled As Boolean
    ''' <summary>
    ''' The usual X-Priority scale, where a lower number means a more urgent message; only the
    ''' medium value is used here, as the default.
    ''' </summary>
    Const PRIORITY_HIGH = 1
    Const PRIORITY_MEDIUM = 3
    Const PRIORITY_LOW = 5
    Protected WithEvents hlReply As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlReplyAll As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlForward As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlDelete As System.Web.UI.WebControls.HyperLink
    Protected WithEvents imgReply As System.Web.UI.WebControls.Image
    Protected WithEvents imgReplyAll As System.Web.UI.WebControls.Image
    Protected WithEvents lblDelete As System.Web.UI.WebControls.Label
    Protected WithEvents lblForward As System.Web.UI.WebControls.Label
    Protected WithEvents imgForward As System.Web.UI.WebControls.Image
    Protected WithEvents lblReplyAll As System.Web.UI.WebControls.Label
    Protected WithEvents imgDelete As System.Web.UI.WebControls.Image
    Protected WithEvents lblReply As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Only one of the two tab bars is filled, chosen by the Mode query value on the first request.
    ''' </summary>
    Protected WithEvents uscTabBarRead As uscTabBarMessage
    Protected WithEvents uscTabBarCompose As uscTabBarMessage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oUtilities As New CylaTia.WebPath
        Dim oOptions As New CylaTia.Options
        ' This local hides the public WebMailWebPath field, so the field is never set by this
        ' method.
        Dim WebMailWebPath As String
        Dim objReconnect As New CylaTia.Reconnect
        Dim LanguageMapFile As String
        Dim AscString As String
        Dim MsgFormat As String

        ' With no user in the session, redirect to the timeout page. If the forms path comes back
        ' as Nothing, no redirect happens and the page carries on with empty credentials.
        If Len(Session.Item("AUTH_USERNAME")) <= 0 Then
            WebMailWebPath = oUtilities.GetFormsWebPath(Request)
            If Not IsNothing(WebMailWebPath) Then
                oUtilities = Nothing
                Response.Redirect(WebMailWebPath & "Timeout.aspx")
            End If
        End If


        'Ensure no caching occurs
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        'Check if composing in html and enable FTB if so
        If Len(Session.Item("MsgFormat")) > 0 Then
            ' A format already held in the session takes precedence over a stored lookup.
            MsgFormat = Session.Item("MsgFormat")
        Else
            ' Falls back to the per-user stored option, passing "TEXT" and the application-wide
            ' MsgFormat as the other values for the lookup.
            MsgFormat = oOptions.GetSingleUserOptionValue(Session.Item("AUTH_ACCOUNT"), Session.Item("AUTH_USERNAME"), "MsgFormat", "TEXT", Application.Item("MsgFormat"))
        End If
        ' InStr returns a nonzero position on a match, so any value containing HTML in any case
        ' turns it on. For example, "Html" becomes "HTML", InStr gives 1, and the flag is set.
        If InStr(UCase(MsgFormat), "HTML") Then
            HTMLFormattingEnabled = True
        End If

        ' The message ID comes from the query string or form and is stored in the session below.
        MessageID = Request.Item("ID")

        'Retrieve the Postoffice name from the session variable
        gPostoffice = Session.Item("POSTOFFICE")

        'Retrieve the Username from the session variable
        gUserName = Session.Item("AUTH_USERNAME")

        'Retrieve the password from the session variable
        gPassword = Session.Item("AUTH_PASSWORD")

        'Set Optional Session Values
        Session.Item("MessageID") = MessageID

        'Initialise the LanguageTokens file to be used
        'Retrieve the Language selection from the session variable
        Dim RegistryAccess As New CylaTia.RegistryAccess
        ' The map file name is built from the registry application directory and the session
        ' language. With lang "en" it ends in "\Webmail-default.net-tokens-en.map".
        LanguageMapFile = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session.Item("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(LanguageMapFile)



        '*** Keep-Alive code only works for IE ***
        'Session Timeout handler
        '-----------------------------------------
        Dim reconnectpage As String = oUtilities.GetFormsWebPath(Request) & "Reconnect.aspx"
        ' Passes the session timeout, the reconnect URL, a localized warning text and a sound file
        ' under the skin path.
        objReconnect.KeepAlive(Me.Page, Session.Timeout, reconnectpage, oLanguageTokens.GetTokenValue("[ME_TXT-YourSessionIsAboutToTimeOut...]"), Session.Item("skin") & "newemail.wav")
        '-----------------------------------------


        'Set the Window Title
        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-Options]")


        'Retrieve the Relative Folder Path
        If Len(Request.Item("Folder")) > 0 Then
            RelativeFolderPath = Request.Item("Folder")
        Else
            ' Used when no Folder value arrives with the request.
            RelativeFolderPath = "\Inbox"
        End If

        ' Page and SortMode are recorded only on the first request, so a postback that lacks them
        ' cannot blank the values saved from the index.
        If Not Page.IsPostBack Then
            'Store Page/sortmode settings from index
            Session.Item("Page") = Request.Item("Page")
            Session.Item("SortMode") = Request.Item("SortMode")
        End If

        'Set JavaScript for Toolbar
        hlReply.Attributes.Add("onclick", "ofrmReply.submit();return false;")
        ' The skin session value is a path prefix for the images. The loader call swaps between
        ' the on and off images on hover.
        hlReply.Attributes.Add("onmouseover", "document['imgReply'].src=loader('" & Session.Item("skin") & "reply_sm_on.gif').src")
        hlReply.Attributes.Add("onmouseout", "document['imgReply'].src=loader('" & Session.Item("skin") & "reply_sm_off.gif').src")
        hlReply.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]"))
        imgReply.ImageUrl = Session.Item("skin") & "reply_sm_off.gif"
        imgReply.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]")
        imgReply.Style.Add("cursor", "hand")

        ' Each onclick submits its matching client-side form and returns false, so the hyperlink
        ' itself never navigates.
        hlReplyAll.Attributes.Add("onclick", "ofrmReplyToAll.submit();return false;")
        hlReplyAll.Attributes.Add("onmouseover", "document['imgReplyAll'].src=loader('" & Session.Item("skin") & "replyall_sm_on.gif').src")
        hlReplyAll.Attributes.Add("onmouseout", "document['imgReplyAll'].src=loader('" & Session.Item("skin") & "replyall_sm_off.gif').src")
        hlReplyAll.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]"))
        imgReplyAll.ImageUrl = Session.Item("skin") & "replyall_sm_off.gif"
        imgReplyAll.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]")
        imgReplyAll.Style.Add("cursor", "hand")

        hlForward.Attributes.Add("onclick", "ofrmForward.submit();return false;")
        hlForward.Attributes.Add("onmouseover", "document['imgForward'].src=loader('" & Session.Item("skin") & "forward_sm_on.gif').src")
        hlForward.Attributes.Add("onmouseout", "document['imgForward'].src=loader('" & Session.Item("skin") & "forward_sm_off.gif').src")
        hlForward.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]"))
        imgForward.ImageUrl = Session.Item("skin") & "forward_sm_off.gif"
        imgForward.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]")
        imgForward.Style.Add("cursor", "hand")

        hlDelete.Attributes.Add("onclick", "ofrmDelete.submit();return false;")
        hlDelete.Attributes.Add("onmouseover", "document['imgDelete'].src=loader('" & Session.Item("skin") & "deletemail_sm_on.gif').src")
        hlDelete.Attributes.Add("onmouseout", "document['imgDelete'].src=loader('" & Session.Item("skin") & "deletemail_sm_off.gif').src")
        hlDelete.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]"))
        imgDelete.ImageUrl = Session.Item("skin") & "deletemail_sm_off.gif"
        imgDelete.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]")
        imgDelete.Style.Add("cursor", "hand")


        ' Toolbar captions come from the language map, so they follow the session language.
        lblReply.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]")
        lblReplyAll.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ReplyAll]")
        lblForward.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Forward]")
        lblDelete.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")


        If Not Page.IsPostBack Then

            ' Any Mode other than "Read", including none, shows the compose tab bar and may save
            ' the posted draft.
            Select Case Request.Item("Mode")
                Case "Read"
                    uscTabBarRead.DisplayTabBar(RelativeFolderPath, "Options")
                Case Else
                    uscTabBarCompose.DisplayTabBar(RelativeFolderPath, "Options")
                    'Check if toolbar button has occurred (triggered by JavaScript)
                    AscString = Request.Item("ComposeMode")
                    ' Only "General" saves anything. "Attachments" and any other value leave the
                    ' stored message untouched.
                    Select Case AscString
                        Case "General"
                            Dim oDateUtilities As New CylaTia.Utilities
                            Dim mbMailbox As New CylaTia.Mailbox
                            'Identify user to retrieve correct char-set (language)
                            mbMailbox.Postoffice = Session.Item("AUTH_ACCOUNT")
                            mbMailbox.Mailbox = Session.Item("AUTH_USERNAME")
                            'Save message first to store temp field values (if required)
                            oMessage = New CylaTia.Messages.MailMessage
                            oMessage.Postoffice = gPostoffice
                            oMessage.UserName = gUserName
                            oMessage.Password = gPassword
                            oMessage.MessageID = MessageID
                            oMessage.RelativeFolderPath = RelativeFolderPath
                            ' These request keys are the field names posted by the compose form.
                            oMessage.FromRecipients = Request.Item("ddlMsgFrom")
                            oMessage.ToRecipients = Request.Item("txtMsgTo")
                            oMessage.CCRecipients = Request.Item("txtMsgCc")
                            oMessage.BCCRecipients = Request.Item("txtMsgBcc")
                            If Len(Session.Item("POSTOFFICE_ROOT_PATH")) > 0 Then
                                oMessage.PostofficeRootPath = Session.Item("POSTOFFICE_ROOT_PATH")
                            End If
                            ' The body is read from the HTML editor field or the plain text box,
                            ' to match the format chosen above.
                            If HTMLFormattingEnabled Then
                                AscString = Request.Item("HTMLMsgBody")
                            Else
                                AscString = Request.Item("txtMsgBody")
                            End If
                            oMessage.Body = AscString
                            oMessage.Subject = Request.Item("txtMsgSubject")
                            ' The saved draft is stamped with the current time, formatted as a
                            ' mail date.
                            oMessage.Received = oDateUtilities.Date_FormatMailTime(Now())
                            oMessage.FlagStatus = 0
                            oMessage.HTMLFormattingEnabled = HTMLFormattingEnabled
                            oMessage.CharSet = mbMailbox.GetCharset()
                            oMessage.Compose_SaveMessageDetails(True)
                            ' The root path the message object ends up with is cached in the
                            ' session, so later requests can pass it back in.
                            Session.Item("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                            oMessage = Nothing

                        Case "Attachments"
                    End Select
            End Select

            'Retrieve Message
            oMessage = New CylaTia.Messages.MailMessage
            oMessage.Postoffice = gPostoffice
            oMessage.UserName = gUserName
            oMessage.Password = gPassword
            oMessage.MessageID = MessageID
            oMessage.RelativeFolderPath = RelativeFolderPath
            ' ComposeMode is set before GetMessage so the message is read in its compose form,
            ' which can include the draft saved just above.
            oMessage.ComposeMode = True
            If Len(Session.Item("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMessage.PostofficeRootPath = Session.Item("POSTOFFICE_ROOT_PATH")
            End If
            'Get Message Details
            oMessage.GetMessage(True)
            'Store Postoffice Root Path
            Session.Item("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
            'Retrieve Priority
            FrmPriority = oMessage.GetHeaderField("X-Priority")
            'Retrieve Read Receipt
            FrmReadReceipt = (Len(oMessage.GetHeaderField("Disposition-Notification-To")) > 0)

            'Set Default Values
            If Len(FrmPriority) <= 0 Then FrmPriority = PRIORITY_MEDIUM

            ' Only FrmPriority and FrmReadReceipt are kept from the loaded message; on a postback
            ' neither is set.
            oMessage = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns " SELECTED " when both values match after conversion to upper-case text, and Nothing
    ''' otherwise. The Byte is compared by its decimal text, so Value1 "3" against Value2 3 gives
    ''' "3" = "3", which selects.
    ''' </summary>
    Function SetSelectedListItem(ByRef Value1 As String, ByRef Value2 As Byte) As String
        If UCase(Value1) = UCase(Value2) Then SetSelectedListItem = " SELECTED "
    End Function
    ''' <summary>
    ''' UCase turns the Booleans into "TRUE" or "FALSE", so this returns " CHECKED " only when both
    ''' flags are equal; for example, True against True matches, and True against False returns
    ''' Nothing.
    ''' </summary>
    Function SetCheckedItem(ByRef Value1 As Boolean, ByRef Value2 As Boolean) As String
        If UCase(Value1) = UCase(Value2) Then SetCheckedItem = " CHECKED "
    End Function
End Class
