' Shows the signed-in account and changes its password. Every request loads the language tokens,
' draws the tab bar and reads the user's login record to capture its status, rights and
' description. On first load the password boxes and submit button are enabled or disabled
' according to CanChangePassword. On postback the new password must match its confirmation, and
' the old password must pass GetLogin. Then EditLogin rewrites the record with the captured
' status, rights and description and with the counters reset to zero. A result of 1 shows the
' success text and hides the form.
Namespace Enterprise
Public Class MailOptions
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These public fields hold the exact arguments passed to EditLogin; the Login* fields are
    ''' filled on every request and written back unchanged.
    ''' </summary>
    Public NewLastSuccessfulLogin As Integer
    Public oWebmailOptions As CylaTia.Options
    Public oLogin As CylaTia.Login
    Public NewUserName As String
    Public NewLastAttempt As Integer
    Public NewDescription As String
    Public NewAccount As String
    Public ReportApplicationError As Object
    Public FormAction As String
    Public NewLoginAttempts As Integer
    Public ControlStatus As String
    Public NewPassword As String
    Public StatusMessage As String
    Public WebMailWebPath As String
    Public NewStatus As Integer
    Public NewRights As String
    Public ChangeResult As Integer
    Public LoginStatus As Integer
    Public LoginRights As String
    Public LoginDescription As String
    Public bLoginEdit As Boolean
    Public oLanguageTokens As CylaTia.LanguageTokens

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

        Dim oOptions As New CylaTia.Options


        ' Response.Redirect ends the request by default, so nothing below runs without a signed-in
        ' user.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If

        Dim oReg As New CylaTia.RegistryAccess
        ' The token file path is the registry's application directory plus the session language,
        ' e.g. lang "en" gives "...\Webmail-enterprise.net-tokens-en.map".
        Dim sTokenPathFileName As String = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"

        oLanguageTokens = New CylaTia.LanguageTokens(sTokenPathFileName)
        lblAccountName.Text = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")

        Call uscTabBar.DisplayTabBar()

        Dim oUser As New CylaTia.Login
        oUser.Account = Session("AUTH_ACCOUNT")
        ' The login name is the user and account joined with "@"; the postback builds the same
        ' name.
        oUser.UserName = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")
        oUser.LastAttempt = -1
        oUser.LastSuccessfulLogin = -1
        oUser.LoginAttempts = -1
        oUser.Password = ""
        oUser.Rights = ""
        oUser.Status = -1
        ' Only Status, Rights and Description are kept from this lookup, so the password change
        ' later preserves them.
        If oUser.GetLogin Then
            LoginStatus = oUser.Status
            LoginRights = oUser.Rights
            LoginDescription = oUser.Description
        Else
            ' Response.End stops the page here, so an unknown user sees only this text.
            Response.Write("Hmmm.... strangely we do not know who you are!")
            Response.End()
        End If

        oUser = Nothing


        If Not Me.Page.IsPostBack Then
            'Make sure the focus goes to the password textbox when you load the page
            Dim strScript As String = "<script language=JavaScript>" & vbCrLf
            ' The script finds the current-password box by its UniqueID. The null check keeps the
            ' script from failing if no element has that id.
            strScript = strScript & "var oText=document.getElementById('" & LoginPassword.UniqueID & "');" & vbCrLf
            strScript = strScript & "if (oText != null)" & vbCrLf
            strScript = strScript & "oText.focus();" & vbCrLf
            strScript = strScript & "</script>"
            RegisterStartupScript("FocusScript", strScript)

            ' This check and the control states it sets are applied only on first load; postbacks
            ' do not reapply them.
            If Not oOptions.CanChangePassword(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then
                lblFeedback.Text = "<BR>" & oLanguageTokens.GetTokenValue("[ME_TXT-PasswordChangesViaWebmail...]") & "<BR>"
                Me.LoginPassword.Enabled = False
                Me.LoginPassword.ReadOnly = True
                Me.NewLoginPassword.Enabled = False
                Me.NewLoginPassword.ReadOnly = True
                Me.ConfirmNewLoginPassword.Enabled = False
                Me.ConfirmNewLoginPassword.ReadOnly = True
                Me.btnSubmit.Enabled = False
            Else
                Me.LoginPassword.Enabled = True
                Me.LoginPassword.ReadOnly = False
                Me.NewLoginPassword.Enabled = True
                Me.NewLoginPassword.ReadOnly = False
                Me.ConfirmNewLoginPassword.Enabled = True
                Me.ConfirmNewLoginPassword.ReadOnly = False
                Me.btnSubmit.Enabled = True
            End If
        End If


        If Me.Page.IsPostBack Then
            ' Two empty boxes count as matching and go on to the old-password check.
            If NewLoginPassword.Text = ConfirmNewLoginPassword.Text Then

                oUser = New CylaTia.Login
                oUser.Account = Session("AUTH_ACCOUNT")
                oUser.LastAttempt = -1
                oUser.LastSuccessfulLogin = -1
                oUser.LoginAttempts = -1
                oUser.Rights = ""
                oUser.Status = -1
                oUser.UserName = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")

                ' An empty current-password box is never sent as empty; the fixed literal below
                ' goes to GetLogin instead.
                If Len(Me.LoginPassword.Text) > 0 Then
                    oUser.Password = Me.LoginPassword.Text
                Else
                    oUser.Password = "01pwddoesnotmatchany01"
                End If


                ' GetLogin returning False here leads to the "old password probably wrong"
                ' message.
                If oUser.GetLogin Then
                    NewUserName = Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT")
                    NewStatus = LoginStatus
                    NewPassword = NewLoginPassword.Text
                    NewAccount = Session("AUTH_ACCOUNT")
                    NewDescription = LoginDescription
                    ' A successful change resets the attempt count and both timestamps to 0.
                    NewLoginAttempts = 0
                    NewLastAttempt = 0
                    NewLastSuccessfulLogin = 0
                    NewRights = LoginRights
                    ' With Resume Next, an exception from EditLogin does not propagate. A non-zero
                    ' Err.Number writes the error number and ends the response.
                    On Error Resume Next
                    ChangeResult = oUser.EditLogin(NewUserName, NewStatus, NewPassword, NewAccount, NewDescription, NewLoginAttempts, NewLastAttempt, NewLastSuccessfulLogin, NewRights)
                    If Err.Number <> 0 Then
                        Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Error(EditLogin)]") & ": " & Err.Number & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-Anerroroccuredchangingthepasswordof]") & " [" & Session("AUTH_USERNAME") & "@" & Session("AUTH_ACCOUNT") & "].")
                        oUser = Nothing
                        Response.End()
                    End If
                    On Error Resume Next
                    ' Only a result of 1 counts as success; any other value shows the "account
                    ' could not be found" text.
                    If ChangeResult = 1 Then
                        lblFeedback.Text = "<BR><CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Passwordchangedsuccessfully.]") & "</B></CENTER><BR>"

                        '--------------------------------------------------
                        'Hide all the html controls use our passwords
                        '--------------------------------------------------
                        Call HideAllVisualElements()

                    Else
                        lblFeedback.Text = "<BR>" & oLanguageTokens.GetTokenValue("[ME_TXT-Wecouldnotupdatebecausetheaccountcouldnotbefound.]") & "<BR>"
                    End If
                Else
                    lblFeedback.Text = "<BR>" & oLanguageTokens.GetTokenValue("[ME_TXT-Wecouldnotupdatebecausetheoldpasswordwasprobablywrong.]") & "<BR>"
                End If
            Else
                lblFeedback.Text = "<BR>" & oLanguageTokens.GetTokenValue("[ME_TXT-NewPasswordandConfirmPassworddonotmatch.]") & "<BR>"
            End If

        End If

    End Sub


#Region "Private WebServer Controls"

    ''' <summary>
    ''' Called only after a successful change, so the password tables, buttons and page borders
    ''' disappear while lblFeedback keeps the success text.
    ''' </summary>
    Private Sub HideAllVisualElements()

        '- Hides all the WebServer Controls on the page
        '--------------------------------------------------

        'Table
        Me.tblMessage.Visible = False
        Me.tblPassword.Visible = False
        Me.tblBottomButtons.Visible = False

        'HTML Controls
        Me.uscPageBorder_Start.Visible = False
        Me.uscPageBorder_End.Visible = False
    End Sub

#End Region

End Class
End Namespace
