' Lists the attachments of one stored mail message in a data list and also keeps the caller's
' ActionURL query value in a public field. Page_Load sends a user with no session user name to the
' timeout page and loads the language token map for the session language. It then copies the post
' office, the credentials, the message ID and the action URL from the session and query string. It
' checks the requested folder with IsMailboxFolderPath, binds the attachment table from the mail
' message object and sets a localized note when that table is empty.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Configuration.ConfigurationSettings
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports CylaTia

Namespace Enterprise
Public Class uscListAttachmentsWithAction
    Inherits System.Web.UI.UserControl
    Public gActionURL As String
    Public gPostOffice As String
    Public gUserName As String
    Public gPassword As String
    Public gMessageID As String
    Public gRelativeFolderPath As String
    Public lblAttachFeedback As Label
    Public oLanguageTokens As LanguageTokens
    Public oPaths As New WebPath

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ds As Data.DataSet

        Dim oMailMessage As New CylaTia.Messages.MailMessage
        ' An absent or empty session user name counts as a timeout. The one-argument
        ' Response.Redirect ends the response, but a Nothing forms path skips the redirect and
        ' processing continues with empty credentials.
        If Len(Session.Item("AUTH_USERNAME")) <= 0 Then
            Dim sFormsPath As New CylaTia.WebPath
            Dim sRedirectPath As String = sFormsPath.GetFormsWebPath(Request)
            If Not IsNothing(sRedirectPath) Then
                sFormsPath = Nothing
                Response.Redirect(sRedirectPath & "Timeout.aspx")
            End If
        End If

        Dim oReg As New CylaTia.RegistryAccess
        Dim sLanguageMapFile As String
        ' The token map name joins the registry application directory with the session "lang"
        ' value, for example "-tokens-en.map" when lang is "en".
        sLanguageMapFile = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\Webmail-enterprise.net-tokens-" & Session.Item("lang") & ".map"
        oLanguageTokens = New LanguageTokens(sLanguageMapFile)

        gPostOffice = Session.Item("POSTOFFICE")
        gUserName = Session.Item("AUTH_USERNAME")
        gPassword = Session.Item("AUTH_PASSWORD")
        gMessageID = Request.Item("ID")
        ' Copied from the query string unchanged; a missing ActionURL leaves the field Nothing.
        gActionURL = Request.Item("ActionURL")
        lblAttachFeedback = New Label

        oMailMessage.Postoffice = gPostOffice
        oMailMessage.UserName = gUserName
        oMailMessage.Password = gPassword
        oMailMessage.MessageID = gMessageID

        ' Falls back to \Inbox when Folder is missing, empty or rejected; the path must be set
        ' before GetAttachments.
        If Len(Request.Item("Folder")) > 0 AndAlso IsMailboxFolderPath(Request.Item("Folder")) Then
            gRelativeFolderPath = Request.Item("Folder")
        Else
            gRelativeFolderPath = "\Inbox"
        End If
        oMailMessage.RelativeFolderPath = gRelativeFolderPath
        ds = oMailMessage.GetAttachments
        DataList1.DataSource = ds
        DataList1.DataBind()

        ' Reads the first table unguarded; when it has no rows the feedback label gets the
        ' localized text inside parentheses.
        If ds.Tables(0).Rows.Count = 0 Then
            lblAttachFeedback.Text = "(" & oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]") & ")"
        End If

    End Sub

    ''' <summary>
    ''' Returns False for any colon or any non-empty segment of only spaces and dots, splitting on
    ''' both slash kinds. "\Drafts/Old" passes, while "\Drafts\.." and "..\Inbox" fail.
    ''' </summary>
    Private Function IsMailboxFolderPath(ByVal sPath As String) As Boolean
        If sPath.IndexOf(":") >= 0 Then Return False
        For Each sSegment As String In sPath.Split(New Char() {"\"c, "/"c})
            If sSegment.Length > 0 AndAlso sSegment.Trim(New Char() {" "c, "."c}).Length = 0 Then Return False
        Next
        Return True
    End Function

End Class
End Namespace
