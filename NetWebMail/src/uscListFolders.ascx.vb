Option Strict Off
Imports CylaTia
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data

''' <summary>
''' Shows the mailbox folder list. Page_Load fetches folders from the post office and binds them to
''' rptFolders, or writes a message when there are none. The public helpers turn each folder path or
''' name into an icon tag and a localized label.
''' </summary>
Public Class uscListFolders
    Inherits System.Web.UI.UserControl
    Public oLanguageTokens As CylaTia.LanguageTokens
    Public bDisplayCalendarFolder As Boolean


#Region " Web Form Designer Generated Code "

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Len of a missing session value is 0. When the forms path is known, Response.Redirect
        ' ends the request here.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oPaths As New CylaTia.WebPath
            Dim sFormsWebPath As String
            sFormsWebPath = oPaths.GetFormsWebPath(Request)
            If IsNothing(sFormsWebPath) = False Then


                oPaths = Nothing
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If

        Dim sLanguageTokensMapFilePath As String
        Dim oRegnew As New CylaTia.RegistryAccess
        ' The language token map path is built from the registered application directory and
        ' Session("lang"). For example, "de" selects Webmail-default.net-tokens-de.map.
        sLanguageTokensMapFilePath = oRegnew.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensMapFilePath)

        Dim sPostOffice As String
        Dim sUserName As String
        Dim sPassword As String
        sPostOffice = Session("POSTOFFICE")
        sUserName = Session("AUTH_USERNAME")
        sPassword = Session("AUTH_PASSWORD")

        Dim oMailFolders As New CylaTia.MailFolders
        Dim ds As DataSet
        ' The post office root path makes a round trip through the session: it is handed in when
        ' cached, and whatever MailFolders holds afterwards is stored back.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then oMailFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")

        ' "\" requests folders starting at the mailbox root. The code below expects the result to
        ' contain a table named "Folders".
        ds = oMailFolders.GetFolders(sPostOffice, sUserName, sPassword, "\")
        Session("POSTOFFICE_ROOT_PATH") = oMailFolders.PostofficeRootPath

        ' With no rows, liMessage gets a one-cell table holding the localized text, and rptFolders
        ' is never bound.
        If ds.Tables("Folders").Rows.Count = 0 Then
            liMessage.Text = "<TABLE width=""100%""><TR><TD>" + oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]") + "</TD></TR></TABLE>"
        Else
            rptFolders.DataSource = ds.Tables("Folders")
            rptFolders.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Matches the whole path in upper case, including its leading backslash. So "\Sent Items"
    ''' gives sentitems.gif, while a nested path such as "\Inbox\Archive" falls to Folder.gif.
    ''' Session("skin") is prefixed as is, so it must end with a separator. "\Calendar" in any case
    ''' reaches no Return, and the function yields Nothing.
    ''' </summary>
    Public Function GetFolderImage(ByVal FolderPath As String) As String
        If UCase(FolderPath) <> "\CALENDAR" Then
            Select Case UCase(FolderPath)
                Case "\INBOX"
                    Return "<IMG SRC=""" & Session("skin") & "Inbox.gif"">"
                Case "\DELETED ITEMS"
                    Return "<IMG SRC=""" & Session("skin") & "DeletedItems.gif"">"
                Case "\CONTACTS"
                    Return "<IMG SRC=""" & Session("skin") & "icon_contact.gif"">"
                Case "\DRAFTS"
                    Return "<IMG SRC=""" & Session("skin") & "openedletter.gif"">"
                Case "\SENT ITEMS"
                    Return "<IMG SRC=""" & Session("skin") & "sentitems.gif"">"
                Case Else
                    Return "<IMG SRC=""" & Session("skin") & "Folder.gif"">"
            End Select
        End If
    End Function

    ''' <summary>
    ''' Matches the bare name, ignoring case. A known name returns its language token when the token
    ''' is non-empty; otherwise it falls through to the physical name. For example, "inbox" with an
    ''' empty [ME_TXT-Inbox] returns "inbox". "Calendar" yields Nothing.
    ''' </summary>
    Public Function GetFolderDisplayName(ByVal sPhysicalName As String) As String
        If UCase(sPhysicalName) <> "CALENDAR" Then
            Select Case UCase(sPhysicalName)
                Case "INBOX"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Inbox]")) > 0 Then Return oLanguageTokens.GetTokenValue("[ME_TXT-Inbox]")
                Case "DELETED ITEMS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-DeletedItems]")) > 0 Then Return oLanguageTokens.GetTokenValue("[ME_TXT-DeletedItems]")
                Case "SENT ITEMS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-SentItems]")) > 0 Then Return oLanguageTokens.GetTokenValue("[ME_TXT-SentItems]")
                Case "DRAFTS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Drafts]")) > 0 Then Return oLanguageTokens.GetTokenValue("[ME_TXT-Drafts]")
                Case "CONTACTS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")) > 0 Then Return oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")
                Case Else
                    Return sPhysicalName
            End Select
            ' Reached only for a known name whose token came back empty.
            Return sPhysicalName
        End If
    End Function
End Class
