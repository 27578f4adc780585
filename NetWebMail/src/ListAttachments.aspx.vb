Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for the attachments tab of a message. On first load it picks a tab bar and may save
''' or reload the draft, depending on which compose tab the user came from. On postback it stores
''' one uploaded file in the Drafts folder and attaches it to the draft.
''' </summary>
Public Class listAttachments
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Each branch that touches the message store creates a fresh MailMessage here and fills in its
    ''' settings. The first-load branches set it back to Nothing when they finish. The upload branch
    ''' creates it before any file handling and leaves it set.
    ''' </summary>
    Public oMessage As CylaTia.Messages.MailMessage
    Public WebMailWebPath As String
    ''' <summary>
    ''' These are copied from session state on every load and passed into each MailMessage the page
    ''' builds.
    ''' </summary>
    Public gPassword, WindowTitle, gUserName As String
    Public RelativeFolderPath As String
    Public ReportApplicationError, XXX As Object
    Public gPostOffice As String
    Public sCharSet As Object
    ''' <summary>
    ''' Comes from the "ID" request value and is also copied to Session("MessageID"). On postback,
    ''' an empty value makes the upload branch report a timed-out session instead of saving.
    ''' </summary>
    Public MessageID As String
    Public oUpload As CylaTia.FileUpload
    Public gMode As String
    Public RedirectURL As String
    Public gRelativeFolderPath As String
    Public Result As Integer
    Public FileTitle As String
    Public FilePath As String
    Public oLanguageTokens As CylaTia.LanguageTokens
    ''' <summary>
    ''' Stays False unless the message format contains "HTML". It decides which posted body field is
    ''' read and how ComposeMode is set in the Options branch.
    ''' </summary>
    Public HTMLFormattingEnabled As Boolean

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblFeedback As Label
    Protected WithEvents lblAttachFeedback As Label
    Protected WithEvents txtFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents hlReply As HyperLink
    Protected WithEvents hlReplyAll As HyperLink
    Protected WithEvents hlForward As HyperLink
    Protected WithEvents hlDelete As HyperLink
    Protected WithEvents imgReply As Image
    Protected WithEvents imgReplyAll As Image
    Protected WithEvents imgForward As Image
    Protected WithEvents imgDelete As Image
    Protected WithEvents lblReply As Label
    Protected WithEvents lblReplyAll As Label
    Protected WithEvents lblForward As Label
    Protected WithEvents lblDelete As Label
    ''' <summary>
    ''' Only one of the two tab bars receives DisplayTabBar on first load, chosen by the "Mode"
    ''' request value.
    ''' </summary>
    Protected WithEvents uscTabBarRead As uscTabBarMessage
    Protected WithEvents uscTabBarCompose As uscTabBarMessage

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs in a fixed order: session check, no-cache headers, language tokens, keep-alive script,
    ''' message format, user identity and toolbar. After that it takes either the first-load branch
    ''' or the upload postback branch. Tokens must be loaded before anything that calls
    ''' GetTokenValue.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        Dim strMsgFormat As String

        Dim oWebConfig As New CylaTia.WebPath
        Dim oOptions As New CylaTia.Options
        Dim oReconnect As New CylaTia.Reconnect

        ' Len of a missing session value is 0, so an absent username counts as an expired session.
        ' The redirect to Timeout.aspx happens only when a forms path is found; otherwise the page
        ' keeps running with empty session values.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim FormsPath As String
            FormsPath = oWebConfig.GetFormsWebPath(Request)
            If Not IsNothing(FormsPath) Then
                oWebConfig = Nothing
                Response.Redirect(FormsPath + "Timeout.aspx")
            End If
        End If

        ' These headers stop browsers and proxies from reusing a cached copy, so the attachment
        ' list is rebuilt on every visit.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        Dim reg As New CylaTia.RegistryAccess
        ' The path is the registry application directory plus a file named after the session
        ' language. For example, lang "en" gives "<dir>\Webmail-default.net-tokens-en.map".
        Dim oCylaTiaTokenFile As String = reg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & _
        "\Webmail-default.net-tokens-" & Session("lang") & ".map"

        oLanguageTokens = New CylaTia.LanguageTokens(oCylaTiaTokenFile)

        Dim sPageURL As String
        sPageURL = oWebConfig.GetFormsWebPath(Request) & "Reconnect.aspx"
        ' Passes the session timeout, the Reconnect.aspx URL, a localized warning and a sound file
        ' under the skin path. These let the client warn the user before the session expires.
        oReconnect.KeepAlive(Me.Page, Session.Timeout, sPageURL, oLanguageTokens.GetTokenValue("[ME_TXT-YourSessionIsAboutToTimeOut...]"), Session("skin") & "newemail.wav")

        ' A format cached in session takes precedence. Otherwise the stored user option is read,
        ' with "TEXT" and the application-level "MsgFormat" value as fallbacks.
        If Len(Session("MsgFormat")) > 0 Then
            strMsgFormat = Session("MsgFormat")
        Else
            strMsgFormat = oOptions.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "TEXT", Application("MsgFormat"))
        End If

        ' InStr returns a position, and any nonzero position counts as True. After UCase, "Html"
        ' or "TEXT/HTML" match, while "TEXT" does not.
        If InStr(UCase(strMsgFormat), "HTML") Then
            HTMLFormattingEnabled = True
        End If

        gPostOffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        MessageID = Request("ID")
        Session("MessageID") = MessageID

        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-Attachments]")

        ' Without a "Folder" request value, the page works against "\Inbox".
        If Len(Request("Folder")) > 0 Then
            RelativeFolderPath = Request("Folder")
        Else
            RelativeFolderPath = "\Inbox"
        End If

        'Set Message Toolbar Event Handling Code

        hlReply.Attributes.Add("onclick", "ofrmReply.submit();return false;")
        ' Each toolbar link submits a client-side form named ofrmReply, ofrmReplyToAll,
        ' ofrmForward or ofrmDelete and returns false so the link is not followed. The mouseover
        ' and mouseout handlers swap the "_on" and "_off" skin images through a client loader
        ' function.
        hlReply.Attributes.Add("onmouseover", "document['imgReply'].src=loader('" & Session("skin") & "reply_sm_on.gif').src")
        hlReply.Attributes.Add("onmouseout", "document['imgReply'].src=loader('" & Session("skin") & "reply_sm_off.gif').src")
        hlReply.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]"))
        imgReply.ImageUrl = Session("skin") & "reply_sm_off.gif"
        imgReply.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoSender]")
        ' "hand" sets the pointer cursor on the image.
        imgReply.Style.Add("cursor", "hand")

        hlReplyAll.Attributes.Add("onclick", "ofrmReplyToAll.submit();return false;")
        hlReplyAll.Attributes.Add("onmouseover", "document['imgReplyAll'].src=loader('" & Session("skin") & "replyall_sm_on.gif').src")
        hlReplyAll.Attributes.Add("onmouseout", "document['imgReplyAll'].src=loader('" & Session("skin") & "replyall_sm_off.gif').src")
        hlReplyAll.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]"))
        imgReplyAll.ImageUrl = Session("skin") & "replyall_sm_off.gif"
        imgReplyAll.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-ReplytoEveryone]")
        imgReplyAll.Style.Add("cursor", "hand")

        hlForward.Attributes.Add("onclick", "ofrmForward.submit();return false;")
        hlForward.Attributes.Add("onmouseover", "document['imgForward'].src=loader('" & Session("skin") & "forward_sm_on.gif').src")
        hlForward.Attributes.Add("onmouseout", "document['imgForward'].src=loader('" & Session("skin") & "forward_sm_off.gif').src")
        hlForward.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]"))
        imgForward.ImageUrl = Session("skin") & "forward_sm_off.gif"
        imgForward.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]")
        imgForward.Style.Add("cursor", "hand")

        hlDelete.Attributes.Add("onclick", "ofrmDelete.submit();return false;")
        hlDelete.Attributes.Add("onmouseover", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_sm_on.gif').src")
        hlDelete.Attributes.Add("onmouseout", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_sm_off.gif').src")
        hlDelete.Attributes.Add("ALT", oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]"))
        imgDelete.ImageUrl = Session("skin") & "deletemail_sm_off.gif"
        imgDelete.AlternateText = oLanguageTokens.GetTokenValue("[ME_TXT-Deletethismessage]")
        imgDelete.Style.Add("cursor", "hand")

        ' The visible toolbar captions are localized through the same token file as the tooltips.
        lblReply.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]")
        lblReplyAll.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ReplyAll]")
        lblForward.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Forward]")
        lblDelete.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")

        Dim TextBody As String


        If Not Page.IsPostBack Then

            ' The list paging and sort state from the query string is kept in session, presumably
            ' so later pages can return to the same view.
            Session("Page") = Request("Page")
            Session("SortMode") = Request("SortMode")

            ' "Read" shows the read tab bar. Any other value, including an empty one, shows the
            ' compose tab bar and may save or reload draft state.
            Select Case Request("Mode")

                Case "Read"
                    uscTabBarRead.DisplayTabBar(RelativeFolderPath, "Attachments")

                Case Else
                    uscTabBarCompose.DisplayTabBar(RelativeFolderPath, "Attachments")
                    'If the message was just composed or being replied to, refresh composed message information
                    If Len(Request("ComposeMode")) > 0 Then

                        ' ComposeMode names the tab the user just left. "General" saves the posted
                        ' compose fields into the draft. "Attachments" does nothing. "Options"
                        ' reloads the message and applies the priority and receipt headers. Any
                        ' other value does nothing.
                        Select Case Request("ComposeMode")

                            Case "General"
                                Dim sUtility As New CylaTia.Utilities
                                ' Mail is used only to supply the character set further down.
                                Dim Mail As New CylaTia.Mailbox
                                Mail.Postoffice = Session("AUTH_ACCOUNT")
                                Mail.Mailbox = Session("AUTH_USERNAME")

                                oMessage = New CylaTia.Messages.MailMessage
                                oMessage.Postoffice = gPostOffice
                                oMessage.UserName = gUserName
                                oMessage.Password = gPassword
                                oMessage.MessageID = MessageID
                                oMessage.RelativeFolderPath = RelativeFolderPath
                                ' A root path cached in session is reused. The value the message
                                ' ends up with is written back after saving, so later steps start
                                ' from it.
                                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                                End If


                                ' These names are the compose form's field names, posted here when
                                ' the user switches tabs.
                                oMessage.FromRecipients = Request("ddlMsgFrom")
                                oMessage.CCRecipients = Request("txtMsgCc")
                                oMessage.ToRecipients = Request("txtMsgTo")
                                oMessage.BCCRecipients = Request("txtMsgBcc")

                                ' The body is taken from the HTML editor field or the plain text
                                ' field, matching the format chosen earlier.
                                If HTMLFormattingEnabled Then
                                    TextBody = Request("HTMLMsgBody")
                                Else
                                    TextBody = Request("txtMsgBody")
                                End If


                                oMessage.Body = TextBody
                                oMessage.Subject = Request("txtMsgSubject")
                                ' The draft's received time is the current server time, formatted
                                ' by the Utilities helper.
                                oMessage.Received = sUtility.Date_FormatMailTime(Now)
                                oMessage.FlagStatus = 0
                                oMessage.HTMLFormattingEnabled = HTMLFormattingEnabled
                                oMessage.CharSet = Mail.GetCharset
                                oMessage.Compose_SaveMessageDetails(True)

                                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                                oMessage = Nothing

                            Case "Attachments"

                            Case "Options"
                                oMessage = New CylaTia.Messages.MailMessage
                                oMessage.Postoffice = gPostOffice
                                oMessage.UserName = gUserName
                                oMessage.Password = gPassword
                                oMessage.MessageID = MessageID
                                oMessage.RelativeFolderPath = RelativeFolderPath
                                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                                End If

                                ' ComposeMode is the opposite of the HTML flag: True for plain
                                ' text, False for HTML.
                                If HTMLFormattingEnabled Then
                                    oMessage.HTMLFormattingEnabled = True
                                    oMessage.ComposeMode = False
                                Else
                                    oMessage.HTMLFormattingEnabled = False
                                    oMessage.ComposeMode = True
                                End If

                                ' The message is loaded before headers are changed, and the root
                                ' path is cached just after loading.
                                oMessage.GetMessage(True)

                                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                                ' The posted value is copied to X-Priority. Only "1", "3" and "5"
                                ' also get an X-MSMail-Priority of High, Normal or Low, so for
                                ' example "2" adds X-Priority alone.
                                If Len(Request("PRIORITY")) > 0 Then
                                    oMessage.AddHeader("X-Priority", Request("PRIORITY"))

                                    Select Case Request("PRIORITY")
                                        Case "1"
                                            oMessage.AddHeader("X-MSMail-Priority", "High")
                                        Case "3"
                                            oMessage.AddHeader("X-MSMail-Priority", "Normal")
                                        Case "5"
                                            oMessage.AddHeader("X-MSMail-Priority", "Low")
                                    End Select
                                End If
                                ' The checkbox value is compared case-insensitively with "ON".
                                ' When checked, the sender address is wrapped in angle brackets as
                                ' the receipt target. When unchecked, any existing receipt header
                                ' is removed.
                                If Request("Mode") <> "Read" Then
                                    If UCase(Request("READ-RECEIPT")) = "ON" Then
                                        oMessage.AddHeader("Disposition-Notification-To", "<" + oMessage.FromRecipients + ">")
                                    Else
                                        oMessage.RemoveHeader("Disposition-Notification-To")
                                    End If
                                End If

                                oMessage = Nothing


                        End Select

                    End If

            End Select

        End If

        ' A postback here is the upload form being submitted.
        If Page.IsPostBack Then

            Dim oL As New CylaTia.Licensing
            Dim LicenseResult As Integer
            ' Uploading continues only when the license result equals Unlimited. Any other result
            ' skips the upload and shows the localized message in a client alert.
            LicenseResult = oL.GrantedLicense(LICENSE_FEATURE.WebmailAttachments)
            Dim license As Boolean
            Dim sMessage As String

            If LicenseResult = LICENSE_LIMIT.Unlimited Then
                license = True
            Else
                license = False
                sMessage = oLanguageTokens.GetTokenValue("[ME_TXT-InvalidLicenseUploadAttachmentDisabled]")
            End If

            If license = True Then
                oMessage = New CylaTia.Messages.MailMessage
                ' Any error while creating the uploader or reading the posted file is recorded in
                ' Err instead of being thrown, and is reported by the check below.
                On Error Resume Next

                oUpload = New CylaTia.FileUpload

                ' With no posted file, the page writes an error line and Response.End stops all
                ' further processing of the request.
                If txtFile.PostedFile Is Nothing Then
                    '### ATTACHMENT UPLOAD WAS NOT FOUND...
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Error:AnErrorOccurredWhileReceivingFileFromBrowserUpload.]") + "<BR>")
                    Response.End()
                End If

                ' Any nonzero error number is shown with its source and description before the
                ' response is ended.
                If Err.Number Then
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Error:AnErrorOccurredWhileReceivingFileFromBrowserUpload.]") + "<BR>")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Error]") & " (" & Err.Number & "), " & oLanguageTokens.GetTokenValue("[ME_TXT-Source]") & ": " & Err.Source & ", " & oLanguageTokens.GetTokenValue("[ME_TXT-Description]") & ": " & Err.Description & ".<BR>")
                    Response.End()
                End If
                ' Error handling is set back to normal exceptions before the message store is
                ' touched.
                On Error GoTo 0


                gMode = Request("Mode")

                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If


                ' An empty MessageID means the draft can no longer be identified, and the page
                ' reports a timed-out session.
                If Len(MessageID) > 0 Then
                    ' Uploads always go to the Drafts folder, whatever "Folder" value the request
                    ' carried.
                    gRelativeFolderPath = "\Drafts"

                    oMessage.MessageID = MessageID
                    oMessage.Postoffice = gPostOffice
                    oMessage.UserName = gUserName
                    oMessage.RelativeFolderPath = gRelativeFolderPath

                    ' Every upload is first saved under the same fixed name, so FileSave deletes
                    ' any earlier file with that name before writing.
                    oUpload.Path = oMessage.GetMailRoot + "\Drafts"
                    oUpload.FileName = "myupload.ams"
                    ' The target reloads this page in the same Mode for "\Drafts", URL-encoded,
                    ' with SelectedIndex=2.
                    RedirectURL = "ListAttachments.aspx?Mode=" & gMode & "&ID=" & MessageID & "&Folder=" & Server.UrlEncode(gRelativeFolderPath) & "&SelectedIndex=2"

                    If FileSave(oUpload) Then
                        FilePath = oUpload.Path
                        ' FilePath is the folder, not the file. GetFileName strips any client
                        ' path, so "C:\docs\report.pdf" becomes "report.pdf".
                        FileTitle = System.IO.Path.GetFileName(txtFile.PostedFile.FileName)

                        ' The browser's content type, the folder, the temporary name and the
                        ' original file name, used as both title arguments, are passed together.
                        Result = oMessage.Compose_AddAttachment(txtFile.PostedFile.ContentType, FilePath, "myupload.ams", FileTitle, FileTitle)
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath


                        ' Server.Transfer runs the target page within the same request and stops
                        ' this page's execution.
                        Server.Transfer(RedirectURL)
                    Else
                        lblFeedback.Text = oLanguageTokens.GetTokenValue("[ME_TXT-TheAttachmentCouldNotBeAddedToTheMessage]") & "<BR><BR>"
                        ' The reason text includes whatever Err.Description holds when FileSave
                        ' returns False.
                        lblFeedback.Text = lblFeedback.Text + oLanguageTokens.GetTokenValue("[ME_TXT-FileSaveFailedForTheFollowingReason:]") + " " & Err.Description & "<BR><BR>"
                    End If

                Else

                    lblFeedback.Text = oLanguageTokens.GetTokenValue("[ME_TXT-TheAttachmentCouldNotBeAddedToTheMessage]") & "<BR><BR>"
                    lblFeedback.Text = lblFeedback.Text + oLanguageTokens.GetTokenValue("[ME_TXT-FileSaveFailedForTheFollowingReason:]") + " " + oLanguageTokens.GetTokenValue("[ME_TXT-SessionTimedOut]") + "<BR><BR>"

                End If

            Else

                ' The alert text is placed between double quotes in a startup script, which runs
                ' when the page loads in the browser.
                Dim script As String
                script = "<script language=JavaScript>"
                script = script & "alert(" & ControlChars.Quote + sMessage + ControlChars.Quote & ");"
                script = script & "</script>"
                ' The fixed key "ClientScript" means the script is registered at most once per
                ' page.
                RegisterStartupScript("ClientScript", script)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Saves the posted file to the path set up on oUpload. It returns False when the name cannot
    ''' be resolved or an existing file cannot be deleted, and True once SaveAs returns.
    ''' </summary>
    Private Function FileSave(ByVal oUpload As CylaTia.FileUpload) As Boolean
        Dim FileName As String

        ' FileName, after this call, is the full path used for the existing-file check and for
        ' SaveAs.
        If Not (oUpload.ResolveFileName(FileName)) Then
            FileSave = False
            Exit Function
        End If

        ' Dir returns an empty string when nothing matches, so an earlier file is deleted only
        ' when it exists.
        If Dir(FileName) <> "" Then
            On Error Resume Next
            Kill(FileName)
            If Err.Number <> 0 Then Return False
            On Error GoTo 0
        End If

        ' Normal error handling is back in effect here, so an exception from SaveAs reaches
        ' Page_Load rather than giving a False result.
        txtFile.PostedFile.SaveAs(FileName)
        Return True
    End Function

End Class
