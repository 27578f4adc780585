Imports CylaTia

''' <summary>
''' Lets the user turn the automatic reply on or off and edit its subject and text. All fields are
''' disabled when the administrator forbids it.
''' </summary>
Public Class AutoResponse
    Inherits System.Web.UI.Page

    Public gUserName As String
    Public gPostOffice As String
    Public SelectedIndex As String
    Public nItemCount As Long
    Public MailboxAutoResponderHeaders As String
    Public oLanguageTokens As LanguageTokens
    Public oUtilities As New Utilities

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents chkEnableAutoResponse As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblSubject As System.Web.UI.WebControls.Label
    Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAutoResponse As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label
    Protected WithEvents litAllowedStatus As System.Web.UI.WebControls.Literal
    Protected WithEvents ltStatus As System.Web.UI.WebControls.Literal
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents uscTabBar As uscTabBarOptions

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


        Dim oMailbox As Mailbox
        Dim oOptions As New Options()
        Dim strReplyTo As String
        Dim sSystemDisplayName As String

        ' Response.Redirect ends the response here, so nothing below runs without a logged-in
        ' user.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If


        'Doing this as i need to declare it twice, BOO.
        Dim oRegAccess As New RegistryAccess()
        Dim strLanguageTokens As String
        ' Example: with lang "en" this reads the file Webmail-default.net-tokens-en.map in the
        ' application directory.
        strLanguageTokens = oRegAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New LanguageTokens(strLanguageTokens)

        gUserName = Session("AUTH_USERNAME")
        gPostOffice = Session("AUTH_ACCOUNT")

        'Get the mailbox object
        oMailbox = New Mailbox
        oMailbox.Postoffice = gPostOffice
        oMailbox.Mailbox = gUserName
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        uscTabBar.DisplayTabBar()

        ' Stored values are loaded only on first display. Loading them on a postback would
        ' overwrite what the user typed before it is saved below.
        If Me.Page.IsPostBack = False Then

            If oMailbox.GetAutoResponderStatus Then
                chkEnableAutoResponse.Checked = True
            End If

            txtSubject.Text = oMailbox.GetAutoResponderSubject
            txtAutoResponse.Text = oMailbox.GetAutoResponderContents

            'Set focus on to response box if the subject is there, otherwise set focus on subject.
            If Len(txtSubject.Text) > 0 Then
                oUtilities.Control_SetFocus(Me.Page, txtAutoResponse)
            Else
                oUtilities.Control_SetFocus(Me.Page, txtSubject)
            End If


            Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath

            If Not oOptions.CanConfigureAutoResponder(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then
                'This domain is not configured to use auto responder so we disable everything
                'and display a message accordingly
                DisableAllFields()
            End If
        End If


        ' Every postback saves when the administrator allows it. There is no separate button handler.
        If Me.Page.IsPostBack AndAlso oOptions.CanConfigureAutoResponder(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then

            'Get the reply to address.
            strReplyTo = oOptions.GetReplyAddress(gPostOffice, gUserName)

            'Get the mailbox display name.
            sSystemDisplayName = oOptions.GetSystemOption(GetSystemOptionType.Mailbox, gPostOffice + "/" + gUserName, "DisplayName")

            'If no system name then don't add it in. Otherise add it.
            If Len(sSystemDisplayName) = 0 Then
                MailboxAutoResponderHeaders = "From: " + strReplyTo
            Else
                ' Example: display name "Sales" gives From: "Sales" <reply address>.
                MailboxAutoResponderHeaders = "From: " + Chr(34) + sSystemDisplayName + Chr(34) + " <" + strReplyTo + ">"
            End If

            oOptions = Nothing

            ' CR and LF are removed from the subject so the typed text cannot end the Subject line
            ' and start another header. Header lines are joined with CRLF.
            MailboxAutoResponderHeaders = MailboxAutoResponderHeaders + Chr(13) + Chr(10) + "Subject: " + txtSubject.Text.Replace(Chr(13), "").Replace(Chr(10), "")
            MailboxAutoResponderHeaders = MailboxAutoResponderHeaders + Chr(13) + Chr(10) + "Reply-To: <" + strReplyTo + ">"

            oMailbox.SetAutoResponderContents(MailboxAutoResponderHeaders, txtAutoResponse.Text)
            If chkEnableAutoResponse.Checked Then
                oMailbox.SetAutoResponderStatus(True)
            Else
                oMailbox.SetAutoResponderStatus(False)
            End If
            'Tell the user it's done.
            ltStatus.Text = "<BR><B>" + oLanguageTokens.GetTokenValue("[ME_TXT-Detailsupdatedsuccessfully.]") + "</B><BR>"

        End If

    End Sub

    ''' <summary>
    ''' Disables every input and the submit button, and shows the administrator's denial text. It is
    ''' called only on first display.
    ''' </summary>
    Private Sub DisableAllFields()

        chkEnableAutoResponse.Enabled = False
        txtSubject.Enabled = False
        txtAutoResponse.Enabled = False
        btnSubmit.Enabled = False

        'Set this literal to let them know that the sysadmin doesn't ley them do it.
        litAllowedStatus.Text = "<BR><B>" + oLanguageTokens.GetTokenValue("[ME_TXT-ConfiguringTheAutoResponderViaWebmailHasBeenDeniedByYourSysAdmin]") + "</B>"

    End Sub

End Class
