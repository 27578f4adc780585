Option Strict Off
Option Explicit On 

Imports CylaTia

Partial Public Class top
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Page_Init runs before Page_Load and only calls the designer's empty InitializeComponent.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' CurrentView holds the View request value, or "MAI" when that value is empty; getCurrentView
    ''' returns it to the Select Case blocks below, which have branches only for "MAI" and "VCF".
    ''' </summary>
    Public CurrentView As String
    Public oPaths As New WebPath
    ''' <summary>
    ''' Page_Load sets this only to True, when the message format contains "HTML"; otherwise it
    ''' keeps its default of False.
    ''' </summary>
    Public HTMLFormattingEnabled As Boolean
    Public oUtilities As New CylaTia.Utilities
    Public oOptions As New CylaTia.Options


    ''' <summary>
    ''' Builds the toolbar. Each link (compose, check inbox, options, delete, log off) gets click
    ''' script, rollover images under the session skin path, and ALT and Title text from the
    ''' language token map.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If (Not (Len(Session("skin")) > 0) Or (Not (Len(Session("AUTH_USERNAME")) > 0))) Then
            Response.Redirect("Timeout.aspx")
        End If

        Dim LanguageTokens As CylaTia.LanguageTokens
        Dim oReg As New RegistryAccess

        Dim sMePath As String

        ' The token map file name includes the session language: lang "FR" gives
        ' "Webmail-default.net-tokens-FR.map" in the registry's application directory.
        sMePath = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        LanguageTokens = New LanguageTokens(sMePath)

        ' These four settings together stop browsers and proxies from caching the toolbar, so it
        ' is rebuilt from current session data on each request.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now

        CurrentView = Request("View")

        If (Not (Len(CurrentView) > 0)) Then
            CurrentView = "MAI"
        End If

        Dim sFormatValue As String
        ' A format held in session takes precedence; otherwise the user's stored MsgFormat option
        ' is read, with "TEXT" passed as its default.
        If (Len(Session("MsgFormat")) > 0) Then
            sFormatValue = CType(Session("MsgFormat"), String)
        Else
            sFormatValue = CType(oOptions.GetSingleUserOptionValue(CType(Session("AUTH_ACCOUNT"), String), CType(Session("AUTH_USERNAME"), String), "MsgFormat", "TEXT", ""), String)
        End If


        ' UCase with InStr makes the test case-insensitive and accepts any value containing HTML,
        ' such as "html" or "TEXT/HTML".
        If InStr(UCase(sFormatValue), "HTML") <> 0 Then
            HTMLFormattingEnabled = True
        End If

        ' Only the MAI and VCF views get a compose click handler: mail opens 720 by 700 and
        ' contacts open 500 by 400. The script opens the view folder's compose page, e.g.
        ' "MAI/compose.aspx". TS is the current time as an OLE Automation date number, so each
        ' request produces a different URL.
        Select Case getCurrentView()
            Case "MAI"
                Me.hlCompose.Attributes.Add("onclick", "OpenNewWindow('" & getCurrentView() & "/compose.aspx?Mode=Add&TS=" & Now().ToOADate() & "',720,700)")
            Case "VCF"
                Me.hlCompose.Attributes.Add("onclick", "OpenNewWindow('" & getCurrentView() & "/compose.aspx?Mode=Add&TS=" & Now().ToOADate() & "',500,400)")


        End Select

        'Set these images, which do not depend on views
        Me.hlCompose.Attributes.Add("onmouseover", "document['imgCompose'].src=loader('" & Session("skin") & "compose_on.gif').src")
        Me.hlCompose.Attributes.Add("onmouseout", "document['imgCompose'].src=loader('" & Session("skin") & "compose_off.gif').src")
        ' The skin value is joined directly to the file name, so it must end with its own
        ' separator: a skin of "skins/blue/" gives "skins/blue/compose_off.gif".
        imgCompose.ImageUrl = Session("skin") & "compose_off.gif"

        ' Tooltip text follows the view; any view other than MAI or VCF gets the generic
        ' create-item text.
        Select Case getCurrentView()
            Case "MAI"
                Me.hlCompose.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsg]"))
                Me.hlCompose.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsg]"))
                imgCompose.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsg]")
            Case "VCF"
                Me.hlCompose.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-AddNewContact]"))
                Me.hlCompose.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-AddNewContact]"))
                imgCompose.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-AddNewContact]")
            Case Else
                Me.hlCompose.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-CreateNewItem]"))
                Me.hlCompose.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-CreateNewItem]"))
                imgCompose.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-CreateNewItem]")

        End Select

        ' Reloads the Messages frame with the mail list, overwrites the PreviewPane frame with an
        ' empty HTML page, and reloads this toolbar with View=MAI. The ID request value is
        ' URL-encoded first and then escaped for the quoted JavaScript string it sits in, and it
        ' must be done in that order.
        Me.hlCheckInbox.Attributes.Add("onclick", "window.parent.Messages.location='MAI/list.aspx'; window.parent.PreviewPane.document.clear(); window.parent.PreviewPane.document.open(); window.parent.PreviewPane.document.write('<HTML><BODY></BODY></HTML>'); window.location='top.aspx?ID=" & oUtilities.EscapeJS(Server.UrlEncode(Request("ID"))) & "&View=MAI';")
        Me.hlCheckInbox.Attributes.Add("onmouseover", "document['imgCheckInbox'].src=loader('" & Session("skin") & "getmail_on.gif').src")
        Me.hlCheckInbox.Attributes.Add("onmouseout", "document['imgCheckInbox'].src=loader('" & Session("skin") & "getmail_off.gif').src")
        imgCheckInbox.ImageUrl = Session("skin") & "getmail_off.gif"
        Me.hlCheckInbox.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-CheckForNewMail]"))
        Me.hlCheckInbox.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-CheckForNewMail]"))
        imgCheckInbox.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-CheckForNewMail]")

        ' The options button opens the first page whose option value equals 1, checked in this
        ' order: login details, POP retrieval, mailbox redirection, auto response. If none equals
        ' 1, it opens the general settings page.
        If (oOptions.GetOptionValue("Login Details", CType(Session("AUTH_ACCOUNT"), String), CType(Session("AUTH_USERNAME"), String)) = 1) Then
            Me.hlOption.Attributes.Add("onclick", "OpenNewWindow('MailOptions.aspx',570,550)")
        ElseIf (oOptions.GetOptionValue("POP Retrieval", CType(Session("AUTH_ACCOUNT"), String), CType(Session("AUTH_USERNAME"), String)) = 1) Then
            Me.hlOption.Attributes.Add("onclick", "OpenNewWindow('POPCOptions.aspx',570,550)")
        ElseIf (oOptions.GetOptionValue("Mailbox Redirection", CType(Session("AUTH_ACCOUNT"), String), CType(Session("AUTH_USERNAME"), String)) = 1) Then
            Me.hlOption.Attributes.Add("onclick", "OpenNewWindow('Redirection.aspx',570,550)")
        ElseIf (oOptions.GetOptionValue("Auto Response", CType(Session("AUTH_ACCOUNT"), String), CType(Session("AUTH_USERNAME"), String)) = 1) Then
            Me.hlOption.Attributes.Add("onclick", "OpenNewWindow('AutoResponse.aspx',570,550)")
        Else
            Me.hlOption.Attributes.Add("onclick", "OpenNewWindow('Settings.aspx',570,550)")
        End If


        Me.hlOption.Attributes.Add("onmouseover", "document['imgOption'].src=loader('" & Session("skin") & "options_on.gif').src")
        Me.hlOption.Attributes.Add("onmouseout", "document['imgOption'].src=loader('" & Session("skin") & "options_off.gif').src")
        imgOption.ImageUrl = Session("skin") & "options_off.gif"
        Me.hlOption.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-ChangeOptions]"))
        Me.hlOption.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-ChangeOptions]"))
        imgOption.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-ChangeOptions]")

        ' Delete calls the same client-side DeleteMarkedMessages function in every view; only its
        ' tooltip text changes with the view.
        Me.hlDelete.Attributes.Add("onclick", "DeleteMarkedMessages()")
        Me.hlDelete.Attributes.Add("onmouseover", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_on.gif').src")
        Me.hlDelete.Attributes.Add("onmouseout", "document['imgDelete'].src=loader('" & Session("skin") & "deletemail_off.gif').src")
        imgDelete.ImageUrl = Session("skin") & "deletemail_off.gif"
        Me.hlDelete.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedMessages]"))
        Me.hlDelete.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedMessages]"))

        Select Case getCurrentView()
            Case "MAI"
                Me.hlDelete.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedMessages]"))
                Me.hlDelete.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedMessages]"))
                imgDelete.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedMessages]")
            Case "VCF"
                Me.hlDelete.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedContacts]"))
                Me.hlDelete.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedContacts]"))
                imgDelete.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedContacts]")
            Case Else
                Me.hlDelete.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedItems]"))
                Me.hlDelete.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedItems]"))
                imgDelete.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-DeleteSelectedItems]")

        End Select

        Me.hlLogoff.Attributes.Add("onmouseover", "document['imgLogOff'].src=loader('" & Session("skin") & "logoff_on.gif').src")
        Me.hlLogoff.Attributes.Add("onmouseout", "document['imgLogOff'].src=loader('" & Session("skin") & "logoff_off.gif').src")
        imgLogoff.ImageUrl = Session("skin") & "logoff_off.gif"
        Me.hlLogoff.Attributes.Add("ALT", LanguageTokens.GetTokenValue("[ME_TXT-LogOff]"))
        Me.hlLogoff.Attributes.Add("Title", LanguageTokens.GetTokenValue("[ME_TXT-LogOff]"))
        imgLogoff.AlternateText = LanguageTokens.GetTokenValue("[ME_TXT-LogOff]")

        ' The log-off URL is a virtual directory that oPaths derives from the request, "default"
        ' and the application's MEWebPath value, followed by the language path, e.g.
        ' "/default/lang/FR/Forms/logoff.aspx".
        Me.hlLogoff.NavigateUrl = oPaths.GetVirtualDirectoryName(Request, "default", CType(Application("MEWebPath"), String)) + "/default/lang/" & Session("lang") & "/Forms/logoff.aspx"

        ' The captions come from the same token map as the tooltips, so they follow the session
        ' language.
        lblCompose.Text = LanguageTokens.GetTokenValue("[ME_TXT-Compose]")
        lblCheckInbox.Text = LanguageTokens.GetTokenValue("[ME_TXT-CheckMail]")
        lblOptions.Text = LanguageTokens.GetTokenValue("[ME_TXT-Options]")
        lblDelete.Text = LanguageTokens.GetTokenValue("[ME_TXT-Delete]")
        lblLogOff.Text = LanguageTokens.GetTokenValue("[ME_TXT-LogOff]")


    End Sub

    ''' <summary>
    ''' Returns CurrentView as Page_Load set it; before Page_Load runs, it is Nothing.
    ''' </summary>
    Private Function getCurrentView() As String
        Return CurrentView
    End Function

End Class
