Imports CylaTia.Settings
Imports CylaTia.Administration
Imports System.Data
Imports System.IO
Public Class PrintPreview
    Inherits System.Web.UI.Page
    Public oOptions As CylaTia.Options
    Public ReportApplicationError
    Public CCRecipients, WindowTitle, Attachments, Received As String
    Public gUserName
    Public Body, RelativeFolderPath, MessageID, FlagStatus, WebMailWebPath, HTMLBody, Importance As String
    Public gPassword, gPostoffice
    Public Subject, ToRecipients, sFromAlias As String
    Public sFromEmail
    Public bDisplayHTMLMessages As Boolean
    Public sCharset As String
    Public bDisplayImagesInline As Boolean
    Public Result

    Public oMessage As CylaTia.Messages.MailMessage
    Public oLanguageTokens As CylaTia.LanguageTokens



    Protected WithEvents litImgAttachments As System.Web.UI.WebControls.Literal

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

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
    ''' Runs on every request: it checks the session login, loads the language tokens and picks the
    ''' folder. It then either closes the dialog or loads the message given by the ID parameter and
    ''' fills the public fields from it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sRegFile As String
        Dim Utils As New CylaTia.Utilities
        Dim oWebPath As CylaTia.WebPath
        Dim sReturnPath As String

        ' Len of a missing session value is 0, so no stored user name counts as a timeout. The
        ' redirect only happens when GetFormsWebPath returns something; otherwise the page goes on
        ' with empty credentials.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            oWebPath = New CylaTia.WebPath
            sReturnPath = oWebPath.GetFormsWebPath(Request)
            If IsNothing(sReturnPath) = False Then
                oWebPath = Nothing
                Response.Redirect(sReturnPath + "Timeout.aspx")
            End If
        End If

        MessageID = Request.Item("ID")
        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        Dim RegAccess As New CylaTia.RegistryAccess

        ' The token file name is built from the registry's Application Directory and the session
        ' language. For example, lang "en" gives "<dir>\Webmail-default.net-tokens-en.map".
        sRegFile = RegAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\Webmail-default.net-tokens-" & Session("lang") & ".map"

        oLanguageTokens = New CylaTia.LanguageTokens(sRegFile)
        ' Subject has not been set yet, so the title holds only the token text until a message is
        ' loaded below and the title is rebuilt.
        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-Read-]") + Server.HTMLEncode(Subject)

        ' When no Folder parameter is given, the message is looked up in \Inbox.
        If Len(Request.Item("Folder")) > 0 Then
            RelativeFolderPath = Request.Item("Folder")
        Else
            RelativeFolderPath = "\Inbox"
        End If


        ' Only Mode "Close" skips loading. Any other value, or no Mode at all, goes on to fetch
        ' the message.
        Select Case Request.Item("Mode")


                ' Close the dialog..
            Case "Close"


                Utils.CloseDialog(Response)
                Utils = Nothing

            Case Else

                ' With an empty ID nothing is fetched, and the public fields stay unset.
                If Len(MessageID) > 0 Then

                    oMessage = New CylaTia.Messages.MailMessage
                    oOptions = New CylaTia.Options

                    ' Mark as read..
                    oMessage.MarkAsRead = True
                    oMessage.Postoffice = gPostoffice
                    oMessage.UserName = gUserName
                    oMessage.Password = gPassword
                    oMessage.MessageID = MessageID
                    oMessage.RelativeFolderPath = RelativeFolderPath
                    oMessage.MarkAsRead = True
                    oMessage.FlagStatus = 1
                    oMessage.HTMLFormattingEnabled = True
                    oMessage.gGetContentPagePath = "GetContent.aspx"


                    ' A root path cached in the session is passed in. After a successful fetch,
                    ' the message's path is written back to the session for later requests.
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    ' HTML display is always on here, so showing images inline depends only on the
                    ' user's DisplayImagesInline option being 1.
                    bDisplayHTMLMessages = True

                    bDisplayImagesInline = (oOptions.GetOptionValue("DisplayImagesInline", gPostoffice, gUserName) = 1)

                    oOptions = Nothing

                    ' A False result is treated as a deleted message. The page writes a notice and
                    ' ends the response there.
                    If oMessage.GetMessage(True) = True Then

                        Dim Dsr As Data.DataRow
                        Dim Ds As DataSet
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        Importance = oMessage.Importance
                        FlagStatus = oMessage.FlagStatus
                        Attachments = oMessage.Attachment
                        sFromAlias = oMessage.FromRecipientsAlias
                        Subject = oMessage.Subject
                        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-Read-]") + Server.HTMLEncode(Subject)
                        Received = oMessage.MessageDate
                        Body = oMessage.Body
                        ' HTMLBody and Body hold the same text from the message.
                        HTMLBody = oMessage.Body
                        ToRecipients = oMessage.ToRecipientsAlias
                        CCRecipients = oMessage.CCRecipientsAlias
                        sCharset = "UTF-8"


                        If bDisplayImagesInline = True And bDisplayHTMLMessages = True Then
                            Ds = oMessage.GetAttachments


                            ' Only the first table of the attachment DataSet is read.
                            If Ds.Tables(0).Rows.Count > 0 Then
                                For Each Dsr In Ds.Tables(0).Rows
                                    ' LCase makes the content type match case-insensitive. Only
                                    ' these four types get an image tag.
                                    Select Case LCase(Dsr.Item("ContentType"))
                                        Case "image/jpeg", "image/gif", "image/pjpeg", "application/binary"


                                            ' Only attachments with an empty ContentID are
                                            ' appended. Those with a ContentID are skipped.
                                            If Len(Dsr.Item("ContentID")) = 0 Then


                                                ' The literal is built up with +=, so each matching
                                                ' attachment adds its own centred block after a
                                                ' rule.
                                                litImgAttachments.Text += "<HR><center>"
                                                ' Each query value is URL-encoded before it goes
                                                ' into the src attribute. For example, the folder
                                                ' "\Inbox" becomes "%5cInbox".
                                                litImgAttachments.Text += "<IMG SRC=""getcontent.aspx?ID=" & Server.UrlEncode(MessageID) & "&FLD=" & Server.UrlEncode(RelativeFolderPath) & "&CLOC=" & Server.UrlEncode(Dsr.Item("ContentDepositionFileName")) & "&Seq=" & Server.UrlEncode(Dsr.Item("ContentCount")) & """>"
                                                ' The file name is HTML-encoded for the caption,
                                                ' while the URL above uses UrlEncode.
                                                litImgAttachments.Text += "<BR><div class=""ME_StandardText"">" & Server.HtmlEncode(Dsr.Item("ContentDepositionFileName")) & "</div>"
                                                litImgAttachments.Text += "</center>"


                                            End If
                                    End Select
                                Next
                            End If

                        End If

                    Else
                        oMessage = Nothing


                        Response.Write("Message has been deleted and no longer exists<BR>")
                        Response.Write("Please click <a href=""read.aspx?Mode=Close"">here</a> to close this window.")
                        ' Response.End stops the page here, so the release of oMessage after this
                        ' If is reached only on success.
                        Response.End()

                    End If

                    oMessage = Nothing
                End If

        End Select

    End Sub

End Class
