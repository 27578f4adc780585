Public Class uscLanguageToken
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Must be set before Load; a value that matches none of the cases leaves ltToken unchanged.
    ''' </summary>
    Public TokenID As String

    Protected WithEvents ltToken As System.Web.UI.WebControls.Literal

    ''' <summary>
    ''' Replaced on every Load and read only inside GetLanguageToken here.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim oRegistry As CylaTia.RegistryAccess
        Dim sLanguageFilename As String

        oRegistry = New CylaTia.RegistryAccess
        sLanguageFilename = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageFilename)

        Call GetLanguageToken()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Function GetLanguageToken() As String

        Dim oWebPath As CylaTia.WebPath
        Dim sRedirect As String

        ' Redirects to Timeout.aspx when no skin is in session, since BANNERGRAPHIC needs the skin
        ' prefix; if the forms path is Nothing, the token is still written.
        If Len(Session("skin")) <= 0 Then

            oWebPath = New CylaTia.WebPath
            sRedirect = oWebPath.GetFormsWebPath(Request)

            If (Not IsNothing(sRedirect)) Then

                oWebPath = Nothing
                Response.Redirect(sRedirect & "Timeout.aspx")

            End If

        End If

        Select Case TokenID

            Case "LOGINPROMPT"
                ' The colon is appended after the lookup, so the token file holds the bare word.
                ltToken.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Username]") & ":"

            Case "LOGINMESSAGE"
                ltToken.Text = oLanguageTokens.GetTokenValue("[ME_TXT-PleaseenteryourUsernameandpasswordtologon.]")

            Case "PASSWORDPROMPT"
                ltToken.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Password]") & ":"

            Case "SKIN"
                ltToken.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Skin]") & ":"

            Case "LANGUAGE"
                ltToken.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Language]") & ":"

            Case "COPYRIGHTMESSAGE"
                ' This notice is fixed text and is not looked up in the language file.
                ltToken.Text = "&copy; Example Software Inc., 2001-2006. All rights reserved." & _
                               "<BR>This computer program is protected by copyright law and " & _
                               "international treaties.<BR>Unauthorized reproduction or distribution " & _
                               "of this program, or any portion of it,<BR>may result in severe civil " & _
                               "and criminal penalties."

            Case "BANNERGRAPHIC"
                ltToken.Text = "<IMG src='" & Session("skin") & "cylatia_login.gif'>"

            Case "LANGUAGEPROMPT"
                ' Outputs nothing for this ID.
                ltToken.Text = ""
        End Select


    End Function

End Class
