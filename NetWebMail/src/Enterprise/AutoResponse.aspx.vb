' Lets a signed-in mailbox user view and save an automatic reply. On first load it copies the
' enabled flag, subject and body from the mailbox into the form, focuses a field and saves the
' post office root path to session. On postback it builds From, Subject and Reply-To header lines
' from the reply address and the display name option, then saves them with the body and the
' checkbox state. Both paths check whether the user may configure the responder and lock the form
' if not. Status messages come from a per-language token map loaded at the start of each request.
Option Explicit On 

Namespace Enterprise
    Public Class AutoResponse
        Inherits System.Web.UI.Page
        Public gUserName As String
        Public gPostOffice As String
        Public SelectedIndex As String
        Public nItemCount As Long
        Public MailboxAutoResponderHeaders As String
		Public oLanguageTokens As CylaTia.LanguageTokens
		Public oUtilities As New CylaTia.Utilities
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

        Protected WithEvents chkEnableAutoResponse As System.Web.UI.WebControls.CheckBox
        Protected WithEvents lblSubject As System.Web.UI.WebControls.Label
        Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtAutoResponse As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
        Protected WithEvents litUpdateStatus As System.Web.UI.WebControls.Literal
        Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
        Protected WithEvents lblAutoResponseEnabled As System.Web.UI.WebControls.Label
        Protected WithEvents Label1 As System.Web.UI.WebControls.Label
		Protected WithEvents uscTabBar As uscTabBarOptions

		Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
			Dim objMailbox As CylaTia.Mailbox
			Dim oOptions As New CylaTia.Options
			Dim oRegistryAccess As CylaTia.RegistryAccess
			Dim strTokenPath As String
			Dim  lvSettingBlock As String
			Dim  lvSettingName As String
			Dim lvSettingValue As String
			Dim lvReplyToAddress As String

			' An empty session username is treated as a timed-out session, and the redirect ends
			' the request before any mailbox work.
			If Len(Session("AUTH_USERNAME")) <= 0 Then
				Response.Redirect("Timeout.aspx")
			End If

			' Get token path
			oRegistryAccess = New CylaTia.RegistryAccess
			' The map file name combines the install directory and the session language, so a
			' language of "en" loads a file ending "-tokens-en.map".
			strTokenPath = oRegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
			oLanguageTokens = New CylaTia.LanguageTokens(strTokenPath)

			gUserName = Session("AUTH_USERNAME")
			gPostOffice = Session("AUTH_ACCOUNT")
			objMailbox = New CylaTia.Mailbox
			objMailbox.Postoffice = gPostOffice
			objMailbox.Mailbox = gUserName
			' The mailbox keeps its own default root path unless the session already has one, and
			' the first load writes the resulting path back to session.
			If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
				objMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
			End If
			uscTabBar.DisplayTabBar()

			If Not Me.Page.IsPostBack Then
				If objMailbox.GetAutoResponderStatus() Then
					chkEnableAutoResponse.Checked = True
				End If
				txtSubject.Text = objMailbox.GetAutoResponderSubject()

				txtAutoResponse.Text = objMailbox.GetAutoResponderContents()

				' Focus goes to the body when a subject already exists, and to the subject
				' otherwise.
				If Len(txtSubject.Text) > 0 Then
					oUtilities.Control_SetFocus(Me.Page, txtAutoResponse)
				Else
					oUtilities.Control_SetFocus(Me.Page, txtSubject)
				End If

				Session("POSTOFFICE_ROOT_PATH") = objMailbox.PostofficeRootPath

				If Not oOptions.CanConfigureAutoResponder(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then
					DisableAllFields()
				End If

			End If

			If Me.Page.IsPostBack Then

				' Exit Sub here keeps posted values from being saved when permission is denied.
				If Not oOptions.CanConfigureAutoResponder(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then
					DisableAllFields()
					Exit Sub
				End If

				'Get the webmail reply address
				lvReplyToAddress = HeaderValue(oOptions.GetReplyAddress(gPostOffice, gUserName))

				'Retrieve the setting
				lvSettingName = "DisplayName"
				' The option is read from the block "postoffice/user", such as "po1/user1", in
				' category "2".
				lvSettingBlock = gPostOffice & "/" & gUserName
				lvSettingValue = HeaderValue(oOptions.GetSystemOption(CStr(2), lvSettingBlock, lvSettingName))

				'Set headers
				If Len(lvSettingValue) = 0 Then
					MailboxAutoResponderHeaders = "From: " & lvReplyToAddress
				Else
					MailboxAutoResponderHeaders = "From: """ & lvSettingValue & """ <" & lvReplyToAddress & ">"
				End If

				oOptions = Nothing

				' Header lines are joined with CR LF, and the subject is passed through
				' HeaderValue so a line break typed into it cannot start an extra header line.
				MailboxAutoResponderHeaders = MailboxAutoResponderHeaders & Chr(13) & Chr(10) & "Subject: " & HeaderValue(txtSubject.Text)

				MailboxAutoResponderHeaders = MailboxAutoResponderHeaders & Chr(13) & Chr(10) & "Reply-To: <" & lvReplyToAddress & ">"


				objMailbox.SetAutoResponderContents(MailboxAutoResponderHeaders, txtAutoResponse.Text)

				If chkEnableAutoResponse.Checked Then
					objMailbox.SetAutoResponderStatus(True)

				Else
					objMailbox.SetAutoResponderStatus(False)
				End If

				' The success message is shown after both save calls, without checking any result
				' from them.
				litUpdateStatus.Text = "<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Detailsupdatedsuccessfully.]") & "</B><BR><BR>"

			End If

		End Sub

		''' <summary>
		''' Relies on oLanguageTokens being loaded first, as Page_Load does before it calls this.
		''' </summary>
		Private Sub DisableAllFields()
			chkEnableAutoResponse.Enabled = False
			txtSubject.Enabled = False
			txtAutoResponse.Enabled = False
			btnSubmit.Enabled = False

			litUpdateStatus.Text = "<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-ConfiguringTheAutoResponderViaWebmailHasBeenDeniedByYourSysAdmin]") & "</B>"

		End Sub

		''' <summary>
		''' Returns an empty string for Nothing and replaces each CR and each LF with a space, so
		''' "Hi" CR LF "There" becomes "Hi  There" with two spaces.
		''' </summary>
		Private Function HeaderValue(ByVal value As String) As String
			If value Is Nothing Then
				Return ""
			End If
			Return value.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c)
		End Function

	End Class

End Namespace
