Imports System

Namespace Enterprise
''' <summary>
''' Writes one localized text, chosen by TokenID, into the literal.
''' </summary>
Public Class uscLanguageToken
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' The host sets this before Load. An empty or unknown ID leaves the literal unchanged.
    ''' </summary>
    Public TokenID As String
    Public oLanguageTokens As CylaTia.LanguageTokens
    Protected WithEvents ltToken As System.Web.UI.WebControls.Literal

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim oReg As New CylaTia.RegistryAccess

        ' The token map name comes from the application directory and the session language. For
        ' example, lang "FR" gives "\Webmail-enterprise.net-tokens-FR.map". The map must be loaded
        ' before GetLanguageToken reads from it.
        oLanguageTokens = New CylaTia.LanguageTokens(oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map")

        Call GetLanguageToken()
    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Its only effect is ltToken.Text; callers use no return value.
    ''' </summary>
    Private Function GetLanguageToken() As String

        Dim objWebPath As CylaTia.WebPath
        Dim sFormsWebPath As String

        '***************************************************************************
        '* Confirm that we are still logged on ' 
        '* Otherwise, redirect to logon page ' 
        '***************************************************************************
        If Len(Session("skin")) <= 0 Then
            objWebPath = New CylaTia.WebPath
            sFormsWebPath = objWebPath.GetFormsWebPath(Request)

            If IsNothing(sFormsWebPath) = False Then
                objWebPath = Nothing
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If
        '***************************************************************************
        '* Check if the correct language token system has been selected ' 
        '* Set the text value to, the value returned ' 
        '***************************************************************************

        Select Case TokenID
            Case "LOGINPROMPT"
                ' The prompts get their trailing colon here, not from the map.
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
                ' Fixed text, not taken from the token map.
                ltToken.Text = "&copy; Example Software Corp., 2001-2006. All rights reserved." & _
                               "<BR>This computer program is protected by copyright law and international treaties." & _
                               "<BR>Unauthorized reproduction or distribution of this program, or any portion of it," & _
                               "<BR>may result in severe civil and criminal penalties."
            Case "BANNERGRAPHIC"
                ' The skin value is used as a path prefix, so it must end with a separator.
                ltToken.Text = "<IMG src='" & Session("skin") & "login-window_logo.gif'>"
            Case "LANGUAGEPROMPT"
                ' This ID renders as empty text.
                ltToken.Text = ""
        End Select

    End Function

End Class
End Namespace
