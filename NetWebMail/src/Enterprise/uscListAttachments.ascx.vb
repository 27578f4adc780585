' Lists the attachments of one stored mail message in a data list. On load, GetAttachements sends
' a user with no session user name to the timeout page and loads the language token map for the
' session language. It then copies the post office, the credentials and the message ID from the
' session and query string into public fields and the mail message object. Next it checks the
' requested folder with IsMailboxFolderPath, binds the attachment table and sets a localized note
' when that table is empty.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Configuration.ConfigurationSettings
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports CylaTia

Namespace Enterprise
Public Class uscListAttachments
    Inherits System.Web.UI.UserControl
    Public gPassword As String
    Public gUserName As String
    Public gMessageID As String
    Public gPostOffice As String
    Public lblAttachFeedback As Label

    Public gRelativeFolderPath As String
    Public oLanguageTokens As LanguageTokens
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

    ''' <summary>
    ''' Every load, postbacks included, repeats the whole lookup and binding.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GetAttachements()
    End Sub

    Private Function GetAttachements()

        Dim ds As Data.DataSet

        Dim oMailMessage As New CylaTia.Messages.MailMessage
        ' Len of a missing session item is 0, so an absent or empty user name both count as a
        ' timeout. The one-argument Response.Redirect ends the response, but if GetFormsWebPath
        ' returns Nothing no redirect happens and the code goes on with empty credentials.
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
        ' Joins the registry application directory with the session "lang" value, so an empty lang
        ' gives a name ending in "-tokens-.map".
        sLanguageMapFile = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\Webmail-enterprise.net-tokens-" & Session.Item("lang") & ".map"
        oLanguageTokens = New LanguageTokens(sLanguageMapFile)

        gPostOffice = Session.Item("POSTOFFICE")
        gUserName = Session.Item("AUTH_USERNAME")
        gPassword = Session.Item("AUTH_PASSWORD")
        gMessageID = Request.Item("ID")
        lblAttachFeedback = New Label

        oMailMessage.Postoffice = gPostOffice
        oMailMessage.UserName = gUserName
        oMailMessage.Password = gPassword
        oMailMessage.MessageID = gMessageID

        ' A missing, empty or rejected Folder value falls back to \Inbox, and the path must be set
        ' before GetAttachments reads it.
        If Len(Request.Item("Folder")) > 0 AndAlso IsMailboxFolderPath(Request.Item("Folder")) Then
            gRelativeFolderPath = Request.Item("Folder")
        Else
            gRelativeFolderPath = "\Inbox"
        End If
        oMailMessage.RelativeFolderPath = gRelativeFolderPath
        ds = oMailMessage.GetAttachments
        DataList1.DataSource = ds
        DataList1.DataBind()

        ' Expects GetAttachments to return at least one table; only an empty first table gets the
        ' token text, wrapped in parentheses.
        If ds.Tables(0).Rows.Count = 0 Then
            lblAttachFeedback.Text = "(" & oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]") & ")"
        End If

    End Function

    ''' <summary>
    ''' Rejects any path containing a colon, and any non-empty segment made only of spaces and dots.
    ''' Empty segments pass, so "\Inbox\Sub" splits into "", "Inbox" and "Sub" and is accepted,
    ''' while "\Inbox\..\Sub" fails on ".." and "Sent/ . " fails on " . ".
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
