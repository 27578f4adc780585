' Builds the HTML for the options tab bar from skin graphics taken from the session. An optional
' tab is added for each feature whose option is 1 for the logged-in account and user, and a
' Settings tab always comes last. The control does nothing on load; the host page must call
' DisplayTabBar, which also loads the language tokens used for the tab captions. Each tab link
' carries its own 1-based position as SelectedIndex, and the incoming SelectedIndex marks which
' tab is drawn as active.
Option Explicit On 

Imports System

Namespace Enterprise
Public Class uscTabBarOptions
    Inherits System.Web.UI.UserControl
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents ltTabBar As System.Web.UI.WebControls.Literal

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
    ''' Loaded by DisplayTabBar, so it stays Nothing until that method has run.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens
    Private sLanguageTokensMapFilePath As String
    Private oRegistry As CylaTia.RegistryAccess

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    ''' <summary>
    ''' Tab order is fixed: Login, POP Retrieval, Mailbox Redirection, Auto Response, Filtering,
    ''' Shares, then Settings.
    ''' </summary>
    Public Sub DisplayTabBar()

        Dim SelectIndex As Long

        oRegistry = New CylaTia.RegistryAccess()
        sLanguageTokensMapFilePath = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensMapFilePath)
        Dim TabIndex As Long = 0
        Dim oOptions As New CylaTia.Options
        Dim oTabBar As New CylaTia.TabBar
        ' Each graphic path is the session's skin prefix joined directly to a file name, with no
        ' separator added in between.
        oTabBar.TabBGEndGraphic = Session("skin") & "tab_bg_end.gif"
        oTabBar.TabOffBGGraphic = Session("skin") & "tab_off_bg.gif"
        oTabBar.TabOffEndGraphic = Session("skin") & "tab_off_end.gif"
        oTabBar.TabOffStartGraphic = Session("skin") & "tab_off_start.gif"
        oTabBar.TabOffToOnGraphic = Session("skin") & "tab_off_to_on.gif"
        oTabBar.TabOnBGGraphic = Session("skin") & "tab_on_bg.gif"
        oTabBar.TabOnEndGraphic = Session("skin") & "tab_on_end.gif"
        oTabBar.TabOnBGGraphic = Session("skin") & "tab_on_bg.gif"
        oTabBar.TabOnStartGraphic = Session("skin") & "tab_on_start.gif"
        oTabBar.TabOnToOffGraphic = Session("skin") & "tab_on_to_off.gif"
        oTabBar.TabOffToOffGraphic = Session("skin") & "tab_off_to_off.gif"

        ' With no SelectedIndex in the request, the first tab is selected.
        If Len(Request("SelectedIndex")) = 0 Then
            SelectIndex = 1
        Else
            SelectIndex = CInt(Request("SelectedIndex"))
            oTabBar.SelectedIndex = SelectIndex
        End If
        oTabBar.SelectedIndex = SelectIndex

        ' TabIndex counts only the tabs actually added, so each link's SelectedIndex matches that
        ' tab's position; with only POP Retrieval and Filtering enabled, they get 1 and 2 and
        ' Settings gets 3.
        If Not oOptions.GetOptionValue("Login Details", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then

        Else
            TabIndex = TabIndex + 1
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Login]"), "MailOptions.aspx?SelectedIndex=" & CStr(TabIndex))

        End If

        If Not oOptions.GetOptionValue("POP Retrieval", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then

        Else
            TabIndex = TabIndex + 1
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-POPRetrieval]"), "POPCOptions.aspx?SelectedIndex=" & CStr(TabIndex))

        End If

        If Not oOptions.GetOptionValue("Mailbox Redirection", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then

        Else
            TabIndex = TabIndex + 1
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-MailboxRedirection]"), "Redirection.aspx?SelectedIndex=" & CStr(TabIndex))

        End If

        If Not oOptions.GetOptionValue("Auto Response", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then

        Else
            TabIndex = TabIndex + 1
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-AutoResponse]"), "AutoResponse.aspx?SelectedIndex=" & CStr(TabIndex))

        End If

        If Not oOptions.GetOptionValue("Filtering", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then

        Else
            TabIndex = TabIndex + 1
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Filtering]"), "Filtering.aspx?SelectedIndex=" & CStr(TabIndex))

        End If

        If Not oOptions.GetOptionValue("Shares", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then

        Else
            TabIndex = TabIndex + 1
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Shares]"), "ManageShares.aspx?SelectedIndex=" & CStr(TabIndex))

        End If

        ' Settings is added without any option check.
        TabIndex = TabIndex + 1
        oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Settings]"), "Settings.aspx?SelectedIndex=" & CStr(TabIndex))
        ' The markup returned by Show(False) becomes the literal's text.
        ltTabBar.Text = oTabBar.Show(False)
        oOptions = Nothing
        oTabBar = Nothing

    End Sub

End Class
End Namespace
