Option Strict Off
Imports CylaTia
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Draws the three-tab bar shown above a message: message body, attachments and options. The
''' hosting page calls DisplayTabBar, which loads the language tokens, sets the skin graphics,
''' decides the selected tab and adds one link per tab. Each link carries its own position back in
''' SelectedIndex.
''' </summary>
Public Class uscTabBarMessage
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' These tab names map to SelectedIndex 1, 2 and 3 in DisplayTabBar. A ComposeMode value
    ''' holding one of them also travels in the links.
    ''' </summary>
    Public Const TAB_GENERAL As String = "General"
    Public Const TAB_ATTACHMENTS As String = "Attachments"
    Public Const TAB_OPTIONS As String = "Options"

    ''' <summary>
    ''' Assigned anew on each DisplayTabBar call.
    ''' </summary>
    Private oLanguageTokens As CylaTia.LanguageTokens
    Private sLanguageTokensMapFilePath As String
    Private oRegistry As CylaTia.RegistryAccess

#Region " Web Form Designer Generated Code "

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Intentionally empty; nothing renders unless the host calls DisplayTabBar.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub

    Public Sub DisplayTabBar(ByVal sRelativeFolderPath As String, ByVal sCurrentTab As String)
        Dim lPosition As Long = 0
        Dim oOptions As New CylaTia.Options
        Dim oTabBar As New CylaTia.TabBar
        Dim lIndex As Long = 0

        oRegistry = New CylaTia.RegistryAccess
        sLanguageTokensMapFilePath = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensMapFilePath)

        'draw the table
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
        ' A SelectedIndex in the query string takes precedence over sCurrentTab. A tab name that
        ' matches none of the constants leaves the index at 0.
        If Len(Request("SelectedIndex")) = 0 Then
            Select Case sCurrentTab
                Case TAB_GENERAL
                    lIndex = 1
                Case TAB_ATTACHMENTS
                    lIndex = 2
                Case TAB_OPTIONS
                    lIndex = 3
            End Select
        Else
            ' CInt throws InvalidCastException when the query value is not numeric, for example
            ' "abc".
            lIndex = CInt(Request("SelectedIndex"))
        End If

        oTabBar.SelectedIndex = lIndex
        ' lPosition counts 1, 2, 3 in the same order the nodes are added. Each link's
        ' SelectedIndex therefore matches its own tab, and the check above reads it back on the
        ' next request.
        lPosition = lPosition + 1

        ' Read mode links back to Read.aspx and keeps Mode. Any other Mode goes to compose.aspx
        ' with Mode=Compose and ComposeMode set to sCurrentTab. This first link takes Folder from
        ' the request; the other two use sRelativeFolderPath.
        If Request("Mode") = "Read" Then
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Message]"), "Read.aspx?SelectedIndex=" & lPosition & "&Mode=" & Server.UrlEncode(Request("Mode")) & "&ID=" & Session("MessageID") & "&Folder=" & Server.UrlEncode(Request("Folder")) & "&Page=" & Server.UrlEncode(Request("Page")) & "&SortMode=" & Server.UrlEncode(Request("SortMode")))
        Else
            oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Message]"), "compose.aspx?SelectedIndex=" & lPosition & "&Mode=Compose&ID=" & Session("MessageID") & "&Folder=" & Server.UrlEncode(Request("Folder")) & "&ComposeMode=" & sCurrentTab & "&Page=" & Server.UrlEncode(Request("Page")) & "&SortMode=" & Server.UrlEncode(Request("SortMode")))
        End If

        lPosition = lPosition + 1


        oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Attachments]"), "listAttachments.aspx?SelectedIndex=" & lPosition & "&Mode=" & Server.UrlEncode(Request("Mode")) & "&ID=" & Session("MessageID") & "&Folder=" & Server.UrlEncode(sRelativeFolderPath) & "&ComposeMode=" & sCurrentTab & "&Page=" & Server.UrlEncode(Request("Page")) & "&SortMode=" & Server.UrlEncode(Request("SortMode")))

        lPosition = lPosition + 1
        oTabBar.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Options]"), "MessageOptions.aspx?SelectedIndex=" & lPosition & "&Mode=" & Server.UrlEncode(Request("Mode")) & "&ID=" & Session("MessageID") & "&Folder=" & Server.UrlEncode(sRelativeFolderPath) & "&ComposeMode=" & sCurrentTab & "&Page=" & Server.UrlEncode(Request("Page")) & "&SortMode=" & Server.UrlEncode(Request("SortMode")))


        ' The HTML returned by Show(True) is placed in litTabBar unchanged.
        litTabBar.Text = oTabBar.Show(True)
        oOptions = Nothing
        oTabBar = Nothing
    End Sub
End Class
