' Prepares the folders page for a signed-in user. It sends expired sessions to the timeout page,
' loads the language tokens for the session language, and copies the post office, user name and
' password from the session. It hides the usage display when the usage option is off, and
' GetFolderIcon maps a folder path to an icon under the current skin.
Imports CylaTia

Public Class folders
    Inherits System.Web.UI.Page

    Dim gPassword As String
    Dim gPostoffice As String
    Dim gUSerNAme As String
    Private oLanguageTokens As LanguageTokens
    Protected WithEvents tblUser As System.Web.UI.WebControls.Table
    Protected WithEvents uscDisplayUsage As uscDisplayUsage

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


        ' An empty or missing user name means the session has expired; Redirect ends the request
        ' here, so nothing below runs.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If

        Dim oRegAccess As New RegistryAccess()
        Dim strLanguageTokens As String
        strLanguageTokens = oRegAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") + "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New LanguageTokens(strLanguageTokens)

        gPostoffice = Session("POSTOFFICE")
        gUSerNAme = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        If Not ShowUsage() Then
            Me.uscDisplayUsage.Visible = False
        End If

    End Sub

    Private Function ShowUsage() As Boolean

        ' Declared as Object, so the call below is bound at run time and its result is converted
        ' to Boolean when assigned.
        Dim oOptions As Object = New Options()

        ShowUsage = oOptions.GetOptionValue("Show Usage", "", "")

    End Function

    Private Function GetFolderIcon(ByVal FolderPath As String) As String

        ' Matching is case-insensitive on the whole path, so "\Inbox" gets Inbox.gif while a
        ' subfolder such as "\Inbox\Old" falls to Folder.gif; the skin value is prefixed as it is.
        Select Case UCase(FolderPath)

            Case UCase("\INBOX")
                GetFolderIcon = Session("skin") & "Inbox.gif"

            Case UCase("\DELETED ITEMS")
                GetFolderIcon = Session("skin") & "DeletedItems.gif"

            Case UCase("\CONTACTS")
                GetFolderIcon = Session("skin") & "icon_contact.gif"

            Case UCase("\DRAFTS")
                GetFolderIcon = Session("skin") & "openedletter.gif"

            Case UCase("\SENT ITEMS")
                GetFolderIcon = Session("skin") & "sentitems.gif"

            Case UCase("\CALENDAR")
                GetFolderIcon = Session("skin") & "Calendar.gif"

            Case Else
                GetFolderIcon = Session("skin") & "Folder.gif"

        End Select

    End Function

End Class
