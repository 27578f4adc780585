' Builds the top toolbar of a framed webmail screen and sends the user to Timeout.aspx when the
' session has no skin or user name. On each load it reads language tokens from a map file for the
' session language. It then wires each toolbar hyperlink's client-side onclick to load a page into
' the sibling frame window.parent.frames[1]. Image URLs are built from the session skin prefix,
' and alt text comes from the tokens. Per-user options from CylaTia.Options decide whether the
' calendar appears, whether compose opens as a popup, and which page the Options button opens.
Imports CylaTia
Imports System.Diagnostics
Namespace Enterprise
Public Class top
    Inherits System.Web.UI.Page
    Dim CurrentView As String
    ''' <summary>
    ''' Set on every load to True only when the "Calendaring Enabled" option for this account and
    ''' user equals 1; it also decides whether the calendar link and image get wired.
    ''' </summary>
    Public bEnableCalendar As Boolean
    ''' <summary>
    ''' Used only to build the absolute log-off URL.
    ''' </summary>
    Public oPaths As New CylaTia.WebPath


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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oOptions As New CylaTia.Options()
        ' Both keys must be non-empty; Len of a missing session value is 0, so an absent entry
        ' counts as empty. Response.Redirect ends the response, so none of the toolbar setup below
        ' runs for a timed-out session.
        If Len(Session("skin")) > 0 And Len(Session("AUTH_USERNAME")) > 0 Then
        Else
            Response.Redirect("Timeout.aspx")
        End If

        'Check if the popups and other new windows are enabled globally or just for this user
        Dim bOpenNewWindows As Boolean
        ' A non-empty per-session AllowNewWindows value overrides the stored option. For example,
        ' a session value of "0" gives False even when the stored option is "1". Only an empty
        ' session value falls back to the option keyed by account/username.
        If Len(Session("AllowNewWindows")) > 0 Then
            bOpenNewWindows = (Session("AllowNewWindows") = "1")
        Else
            bOpenNewWindows = (oOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1")
        End If
        Dim oReg As New RegistryAccess()
        ' The path is the registry "Application Directory" plus a language-specific suffix, so
        ' session lang "EN" reads "...\Webmail-enterprise.net-tokens-EN.map". Every GetTokenValue
        ' call below depends on this file.
        Dim sTokenPath As String = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        Dim oTokens As New LanguageTokens(sTokenPath)
        ' set cache control and deleting cache
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        CurrentView = Request("View")
        ' A missing or empty View parameter falls back to "MAI".
        If Len(CurrentView) <= 0 Then
            CurrentView = "MAI"
        End If

        If oOptions.GetOptionValue("Calendaring Enabled", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
            bEnableCalendar = True
        Else
            bEnableCalendar = False
        End If

        If bOpenNewWindows = True Then
            ' TS is the OLE Automation date of this render, a Double, so each rendered toolbar
            ' gets a distinct compose URL. The compose page path is prefixed by getCurrentView,
            ' giving "MAI/compose.aspx". The popup branch passes 870 and 700 to the client-side
            ' OpenNewWindow.
            hlCompose.Attributes.Add("onclick", "OpenNewWindow('" & getCurrentView() & "/compose.aspx?Mode=Add&TS=" & Now().ToOADate & "',870,700)")
        Else
            hlCompose.Attributes.Add("onclick", "window.parent.frames[1].location='" & getCurrentView() & "/compose.aspx?Mode=Add&TS=" & Now().ToOADate & "'")
        End If


        imgCompose.ImageUrl = Session("skin") & "compose.gif"

        ' Picks the compose button's tooltip. Because getCurrentView returns "MAI", the
        ' ComposeNewMsg token applies; "VCF" would select AddNewContact and any other value
        ' CreateNewItem.
        Select Case getCurrentView
            Case "MAI"
                hlCompose.Attributes.Add("ALT", oTokens.GetTokenValue("[ME_TXT-ComposeNewMsg]"))
                imgCompose.AlternateText = oTokens.GetTokenValue("[ME_TXT-ComposeNewMsg]")
            Case "VCF"
                hlCompose.Attributes.Add("ALT", oTokens.GetTokenValue("[ME_TXT-AddNewContact]"))
                imgCompose.AlternateText = oTokens.GetTokenValue("[ME_TXT-AddNewContact]")
            Case Else
                hlCompose.Attributes.Add("ALT", oTokens.GetTokenValue("[ME_TXT-CreateNewItem]"))
                imgCompose.AlternateText = oTokens.GetTokenValue("[ME_TXT-CreateNewItem]")
        End Select

        imgCompose.Style.Add("cursor", "hand")

        ' RefreshFolder=2 is passed to the mail list page in the content frame.
        hlCheckInbox.Attributes.Add("onclick", "window.parent.frames[1].location='MAI/list.aspx?RefreshFolder=2';")
        imgCheckInbox.ImageUrl = Session("skin") & "getmail.gif"

        hlCheckInbox.Attributes.Add("ALT", "Check for new mail")
        imgCheckInbox.AlternateText = oTokens.GetTokenValue("[ME_TXT-CheckForNewMail]")

        imgCheckInbox.Style.Add("cursor", "hand")

        ' When the calendar is disabled, hlCalendar gets no onclick and imgCalendar gets no
        ' ImageUrl or alt text.
        If bEnableCalendar = True Then
            hlCalendar.Attributes.Add("onclick", "window.parent.frames[1].location='CAL/List.aspx';")
            imgCalendar.ImageUrl = Session("skin") & "calendar.gif"
            imgCalendar.AlternateText = oTokens.GetTokenValue("[ME_TXT-ViewAppointments]")
            imgCalendar.Style.Add("cursor", "hand")
        End If

        hlContacts.Attributes.Add("onclick", "window.parent.frames[1].location='VCF/list.aspx';")
        hlContacts.Attributes.Add("ALT", oTokens.GetTokenValue("[ME_TXT-ViewContactsList]"))
        imgContacts.ImageUrl = Session("skin") & "icon_contact.gif"
        imgContacts.AlternateText = oTokens.GetTokenValue("[ME_TXT-ViewContactsList]")
        imgContacts.Style.Add("cursor", "hand")

        hlFolders.Attributes.Add("onclick", "window.parent.frames[1].location='ManageFolders.aspx';")
        imgFolders.ImageUrl = Session("skin") & "folder.gif"
        imgFolders.AlternateText = oTokens.GetTokenValue("[ME_TXT-ManageFolders]")
        imgFolders.Style.Add("cursor", "hand")

        ' The first enabled feature decides where Options leads, checked in this order: Login
        ' Details, POP Retrieval, Mailbox Redirection, Auto Response, Filtering, Shares. For
        ' example, Login Details 0 and POP Retrieval 1 opens POPCOptions.aspx whatever the later
        ' options hold. Once one matches, the later options are not queried, and if none is 1 the
        ' button opens Settings.aspx.
        If oOptions.GetOptionValue("Login Details", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
            hlOptions.Attributes.Add("onclick", "window.parent.frames[1].location='MailOptions.aspx';")
        Else
            If oOptions.GetOptionValue("POP Retrieval", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                hlOptions.Attributes.Add("onclick", "window.parent.frames[1].location='POPCOptions.aspx';")
            Else
                If oOptions.GetOptionValue("Mailbox Redirection", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                    hlOptions.Attributes.Add("onclick", "window.parent.frames[1].location='Redirection.aspx';")
                Else
                    If oOptions.GetOptionValue("Auto Response", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                        hlOptions.Attributes.Add("onclick", "window.parent.frames[1].location='AutoResponse.aspx';")
                    Else
                        If oOptions.GetOptionValue("Filtering", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                            hlOptions.Attributes.Add("onclick", "window.parent.frames[1].location='Filtering.aspx';")
                        Else
                            If oOptions.GetOptionValue("Shares", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
                                hlOptions.Attributes.Add("onclick", "window.parent.frames[1].location='ManageShares.aspx';")
                            Else
                                hlOptions.Attributes.Add("onclick", "window.parent.frames[1].location='Settings.aspx';")
                            End If
                        End If
                    End If
                End If
            End If
        End If
        hlOptions.Attributes.Add("ALT", oTokens.GetTokenValue("[ME_TXT-ChangeOptions]"))
        imgOptions.ImageUrl = Session("skin") & "options.gif"
        imgOptions.AlternateText = oTokens.GetTokenValue("[ME_TXT-ChangeOptions]")
        imgOptions.Style.Add("cursor", "hand")

        hlLogoff.Attributes.Add("ALT", oTokens.GetTokenValue("[ME_TXT-LogOff]"))

        ' Unlike the other buttons, this one navigates through NavigateUrl to a language-specific
        ' form. The form sits under the virtual directory resolved from the request and
        ' Application("MEWebPath"), so lang "EN" ends in "/enterprise/lang/EN/Forms/logoff.aspx".
        hlLogoff.NavigateUrl = oPaths.GetVirtualDirectoryName(Me.Request, "enterprise", Application("MEWebPath")) & "/enterprise/lang/" & Session("lang") & "/Forms/logoff.aspx"
        imgLogoff.ImageUrl = Session("skin") & "logoff.gif"
        imgLogoff.AlternateText = oTokens.GetTokenValue("[ME_TXT-LogOff]")
        imgLogoff.Style.Add("cursor", "hand")

    End Sub

    ''' <summary>
    ''' Always returns "MAI". Page_Load uses it for the compose URL folder and for choosing the
    ''' compose tooltip.
    ''' </summary>
    Public Function getCurrentView() As String
        Return "MAI"

    End Function

    Protected WithEvents hlCompose As System.Web.UI.WebControls.HyperLink

    Protected WithEvents hlCheckInbox As System.Web.UI.WebControls.HyperLink

    Protected WithEvents hlCalendar As System.Web.UI.WebControls.HyperLink

    Protected WithEvents hlContacts As System.Web.UI.WebControls.HyperLink

    Protected WithEvents hlFolders As System.Web.UI.WebControls.HyperLink

    Protected WithEvents hlOptions As System.Web.UI.WebControls.HyperLink

    Protected WithEvents hlLogoff As System.Web.UI.WebControls.HyperLink

    Protected WithEvents imgCompose As System.Web.UI.WebControls.Image

    Protected WithEvents imgCheckInbox As System.Web.UI.WebControls.Image

    Protected WithEvents imgCalendar As System.Web.UI.WebControls.Image

    Protected WithEvents imgContacts As System.Web.UI.WebControls.Image

    Protected WithEvents imgFolders As System.Web.UI.WebControls.Image

    Protected WithEvents imgOptions As System.Web.UI.WebControls.Image

    Protected WithEvents imgLogoff As System.Web.UI.WebControls.Image
End Class
End Namespace
