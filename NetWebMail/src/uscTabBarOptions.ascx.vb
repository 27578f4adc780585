Public Class uscTabBarOptions
    Inherits System.Web.UI.UserControl
    Public oLanguageTokens As CylaTia.LanguageTokens
    Dim sLanguageTokensMapFilePath As String
    Dim oRegistry As CylaTia.RegistryAccess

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

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Put user code to initialize the page here
	End Sub

	''' <summary>
	''' Page_Load does nothing, so the bar appears only when the hosting page calls this.
	''' </summary>
	Public Sub DisplayTabBar()
		'Draws the clickable tab bar to change the display level

		oRegistry = New CylaTia.RegistryAccess

		' The token map follows the session language, e.g. lang "en" gives
		' "Webmail-default.net-tokens-en.map" under the registry application directory.
		sLanguageTokensMapFilePath = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
		oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensMapFilePath)

		'Show main navigation tab bar
		' Draw a navigation bar for them

		Dim lPageIndex As Long
		' Indexes count only the tabs actually shown, so a page's index depends on which earlier
		' options are enabled. With only POP Retrieval allowed, POP Retrieval is 1 and Settings is
		' 2. Reordering these blocks changes the index in every link.
		lPageIndex = 0

		Dim oCurrentOption As New CylaTia.Options
		Dim oSimpleForm As New CylaTia.TabBar
		' Session("skin") is joined with no separator, so it must already end in one for these
		' image paths to resolve.
		oSimpleForm.TabBGEndGraphic = Session("skin") & "tab_bg_end.gif"
		oSimpleForm.TabOffBGGraphic = Session("skin") & "tab_off_bg.gif"
		oSimpleForm.TabOffEndGraphic = Session("skin") & "tab_off_end.gif"
		oSimpleForm.TabOffStartGraphic = Session("skin") & "tab_off_start.gif"
		oSimpleForm.TabOffToOnGraphic = Session("skin") & "tab_off_to_on.gif"
		oSimpleForm.TabOnBGGraphic = Session("skin") & "tab_on_bg.gif"
		oSimpleForm.TabOnEndGraphic = Session("skin") & "tab_on_end.gif"

		oSimpleForm.TabOnBGGraphic = Session("skin") & "tab_on_bg.gif"
		oSimpleForm.TabOnStartGraphic = Session("skin") & "tab_on_start.gif"
		oSimpleForm.TabOnToOffGraphic = Session("skin") & "tab_on_to_off.gif"
		oSimpleForm.TabOffToOffGraphic = Session("skin") & "tab_off_to_off.gif"

		Dim lSelectedPage As Long
		' With no SelectedIndex in the request, the first shown tab is highlighted.
		If Len(Request("SelectedIndex")) = 0 Then
			lSelectedPage = 1
		Else
			lSelectedPage = CInt(Request("SelectedIndex"))
		End If
		oSimpleForm.SelectedIndex = lSelectedPage

		'Add Login
		If oCurrentOption.GetOptionValue("Login Details", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
			lPageIndex = lPageIndex + 1
			oSimpleForm.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Login]"), "MailOptions.aspx?SelectedIndex=" & lPageIndex)
		End If

		'Add POP Retrieval
		If oCurrentOption.GetOptionValue("POP Retrieval", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
			lPageIndex = lPageIndex + 1
			oSimpleForm.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-POPRetrieval]"), "POPCOptions.aspx?SelectedIndex=" & lPageIndex)
		End If

		'Add Redirection
		If oCurrentOption.GetOptionValue("Mailbox Redirection", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
			lPageIndex = lPageIndex + 1
			oSimpleForm.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-MailboxRedirection]"), "Redirection.aspx?SelectedIndex=" & lPageIndex)
		End If

		'Add Auto Response
		If oCurrentOption.GetOptionValue("Auto Response", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) = 1 Then
			lPageIndex = lPageIndex + 1
			oSimpleForm.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-AutoResponse]"), "AutoResponse.aspx?SelectedIndex=" & lPageIndex)
		End If

		'Add Settings
		lPageIndex = lPageIndex + 1
		oSimpleForm.AddNode(oLanguageTokens.GetTokenValue("[ME_TXT-Settings]"), "Settings.aspx?SelectedIndex=" & lPageIndex)

        ltTabBar.Text = oSimpleForm.Show(False)

        oCurrentOption = Nothing
        oSimpleForm = Nothing

	End Sub

End Class
