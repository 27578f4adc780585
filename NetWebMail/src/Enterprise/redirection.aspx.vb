' Lets a signed-in user view and change mail redirection for their own mailbox. Page_Load checks
' the session, loads language tokens and draws the tab bar, and on the first request only reads
' the mailbox to fill the form. On postback, Page_Load runs again before ButtonClicked, which
' calls UpdateData. UpdateData re-reads the mailbox and writes back the address wrapped as
' "[SMTP:...]" with a redirect status of 0, 1 or 2.
Imports CylaTia.Administration

Namespace Enterprise
 Public Class Redirection
  Inherits System.Web.UI.Page
  ''' <summary>
  ''' Set from the session on every load so that UpdateData, which runs after Page_Load on postback,
  ''' writes to the signed-in user's mailbox.
  ''' </summary>
  Public gUserName As String
  Public gPostoffice As String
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

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim oRegistry As CylaTia.RegistryAccess, sLanguageFile As String

    ' With no user name in the session, the page sends the browser to the timeout page, and
    ' Response.Redirect ends the request before the rest of the method runs.
    If Len(Session("AUTH_USERNAME")) <= 0 Then
      Response.Redirect("Timeout.aspx")
    End If

    gUserName = Session("AUTH_USERNAME")
    gPostoffice = Session("AUTH_ACCOUNT")
    oRegistry = New CylaTia.RegistryAccess
    'Get the language file
    sLanguageFile = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
    oLanguageTokens = New CylaTia.LanguageTokens(sLanguageFile)

    uscTabBar.DisplayTabBar()

    ' The form is filled only on the first request, so a postback keeps what the user typed until
    ' UpdateData reads it.
    If Page.IsPostBack = False Then
      Dim oMail As New CylaTia.Mailbox, sTmpCode As String
      sTmpCode = "<script language=JavaScript>" & vbCrLf
      sTmpCode &= "var oText=document.getElementById('" & txtRedirect.UniqueID & "');" & vbCrLf
      sTmpCode &= "if (oText != null)" & vbCrLf
      sTmpCode &= "oText.focus();" & vbCrLf
      sTmpCode &= "</script>"
      RegisterStartupScript("FocusScript", sTmpCode)

      ' The -1 presets are replaced by GetMailbox, and the code treats a return of 1 as a
      ' successful read.
      oMail.Postoffice = gPostoffice
      oMail.Mailbox = gUserName
      oMail.RedirectAddress = ""
      oMail.RedirectStatus = -1
      oMail.Size = -1
      oMail.Limit = -1
      oMail.Status = -1

      If oMail.GetMailbox = 1 Then
        ' A status of 1 means redirect, and 2 means redirect and keep a copy.
        If oMail.RedirectStatus >= 1 Then
          chkRedirect.Checked = True
          If oMail.RedirectStatus = 2 Then
            chkKeepCopy.Checked = True
          End If
        Else
          chkRedirect.Checked = False
          chkKeepCopy.Checked = False
        End If
        ' Uses the same "[SMTP:" and "]" markers that UpdateData puts around the address when
        ' saving.
        txtRedirect.Text = oUtilities.GetSubString(oMail.RedirectAddress, "[SMTP:", "]")
      End If
      oMail = Nothing
    End If
  End Sub

  Protected Sub ButtonClicked(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdate.Click
    Dim btnPressed As System.Web.UI.WebControls.Button = CType(sender, System.Web.UI.WebControls.Button)

    If Not btnPressed Is Nothing Then
      Dim btnCommand As String = btnPressed.ID
      If btnCommand = "btnUpdate" Then
        UpdateData()
      End If
    End If

    btnPressed = Nothing
  End Sub

  Private Sub UpdateData()
    Dim oMail As New CylaTia.Mailbox, lRedirectStatus As Long

    oMail.Postoffice = gPostoffice
    oMail.Mailbox = gUserName
    oMail.RedirectAddress = ""
    oMail.RedirectStatus = -1
    oMail.Size = -1
    oMail.Limit = -1
    oMail.Status = -1

    ' The status is 0 when unchecked, 1 when redirect is checked, and 2 when keep copy is also
    ' checked. If the mailbox read fails, nothing is saved and no message is shown.
    lRedirectStatus = 0
    If oMail.GetMailbox = 1 Then
      If chkRedirect.Checked = True Then
        lRedirectStatus = 1
        If chkKeepCopy.Checked = True Then
          lRedirectStatus += 1
        End If
      Else
        ' Keep copy has no meaning without redirect, so it is cleared and the status stays 0.
        chkKeepCopy.Checked = False
      End If

      ' The address is checked even when redirect is off, so an invalid address also blocks
      ' turning redirection off.
      If oUtilities.ValidMailEmailAddress(txtRedirect.Text) = True Then
        ' Status, Limit and Size are passed back exactly as read, so only the redirect address and
        ' status change, and any result other than 1 counts as failure.
        If oMail.EditMailbox(gPostoffice, gUserName, "[SMTP:" & txtRedirect.Text & "]", lRedirectStatus, oMail.Status, oMail.Limit, oMail.Size) <> 1 Then
          LiResultMesg.Text = "<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Unabletosetredirection.CheckSMTPAddresssetting.]") & "</B><BR>"
        Else
          LiResultMesg.Text = "<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Redirectionsettingsupdatedsuccessfully.]") & "</B><BR>"
        End If
      Else
        LiResultMesg.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Unabletosetmailboxredirection.YourSMTPaddressisnotvalid.]") & "</B></CENTER><BR>"
      End If
    End If

    oMail = Nothing
  End Sub

  Protected WithEvents Label1 As System.Web.UI.WebControls.Label
  Protected WithEvents tblMain As System.Web.UI.WebControls.Table
  Protected WithEvents chkRedirect As System.Web.UI.WebControls.CheckBox
  Protected WithEvents chkKeepCopy As System.Web.UI.WebControls.CheckBox
  Protected WithEvents LiResultMesg As System.Web.UI.WebControls.Literal
  Protected WithEvents txtRedirect As System.Web.UI.WebControls.TextBox
  Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button
  Protected WithEvents tblBottomButtons As System.Web.UI.WebControls.Table
  Protected WithEvents uscTabBar As Enterprise.uscTabBarOptions


End Class
End Namespace
