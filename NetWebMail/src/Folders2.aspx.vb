''' <summary>
''' Code-behind for a folder pane page that picks the corporate logo and shows or hides the usage
''' display, the user table and the public folders list according to options. Page_Load does all the
''' work on every request. After the session check it reads the post office, user name and password
''' from the session. From On Error Resume Next onward, a failing step is skipped instead of ending
''' the page. ShowUsage and ShowUser each read one option through a late-bound Options object with
''' empty user arguments.
''' </summary>
Public Class folders2
    Inherits System.Web.UI.Page
	Protected WithEvents imgCorpLogo As System.Web.UI.WebControls.Image
	Protected WithEvents uscDisplayUsage As NetWebMail.Enterprise.uscDisplayUsage
	Protected WithEvents uscListPublicFolders As NetWebMail.Enterprise.uscListFolders
	Private gPassword As String
    Private gPostoffice As String
    Private gUSerNAme As String
    Private oLanguageTokens As CylaTia.LanguageTokens

	Public oUtilities As New CylaTia.Utilities
	Protected WithEvents uscConnections As NetWebMail.Enterprise.uscConnections
	Protected WithEvents tblUser As System.Web.UI.WebControls.Table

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
		Dim showPublicFolders As Boolean
		' Response.Redirect ends the response, so the page stops here without a user name.
		If Len(Session("AUTH_USERNAME")) <= 0 Then Response.Redirect("Timeout.aspx")

		Dim oReg As New CylaTia.RegistryAccess
		Dim sLangFile As String = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
		oLanguageTokens = New CylaTia.LanguageTokens(sLangFile)
		gPostoffice = Session("POSTOFFICE")
		gUSerNAme = Session("AUTH_USERNAME")
		gPassword = Session("AUTH_PASSWORD")
		' From here on, an error in any statement moves on to the next one, so a failed lookup
		' leaves that control's visibility as it was.
		On Error Resume Next
		Dim sCorpLogoLocation
		' A logo stored under the skin's Custom folder for this post office wins; otherwise the
		' skin's own corp_logo.gif is used.
		sCorpLogoLocation = Session("skin") & "Custom/" & gPostoffice & "/corp_logo.gif"

		If oUtilities.FileExists(Server.MapPath(sCorpLogoLocation)) Then
			imgCorpLogo.ImageUrl = sCorpLogoLocation
		Else
			imgCorpLogo.ImageUrl = Session("skin") & "corp_logo.gif"
		End If

		If Not ShowUsage() Then
			uscDisplayUsage.Visible = False
		End If

		If ShowUser() Then
			tblUser.Visible = True
		Else
			tblUser.Visible = False
        End If

		Dim options As New CylaTia.Options
		' Public folders appear only when the user's option equals 1 and the post office's system
		' option is also "1".
		If options.GetOptionValue("Public Folders Enabled", Session("AUTH_USERNAME"), Session("AUTH_USERNAME")) = 1 Then
            If options.GetSystemOption("1", gPostoffice, "Public Folders") = "1" Then
                showPublicFolders = True
            Else
                showPublicFolders = False
            End If
        Else
            showPublicFolders = False
        End If

        If showPublicFolders Then
            uscListPublicFolders.Visible = True
        Else
			uscListPublicFolders.Visible = False
		End If
	End Sub

	Private Function ShowUsage() As Boolean
		Dim oOptions As Object = New CylaTia.Options
		' Late binding through Object converts whatever GetOptionValue returns to Boolean, so a
		' numeric 0 gives False and other numbers give True.
		Return oOptions.GetOptionValue("Show Usage", "", "")
	End Function

	Private Function ShowUser() As Boolean
		Dim oOptions As Object = New CylaTia.Options
		Return oOptions.GetOptionValue("Show User", "", "")
	End Function
End Class
