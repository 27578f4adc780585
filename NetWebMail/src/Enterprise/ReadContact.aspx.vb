Namespace Enterprise
''' <summary>
''' Each public field is filled by Contact_GetDetails and read by the page markup for display.
''' </summary>
Public Class readContact
    Inherits System.Web.UI.Page

    Public RelativeFolderPath As String
    Public gPostOffice As String
    Public gUsername As String
    Public gPassword As String
    Public MessageID As String
    Public EMail As String
    Public LastName As String
    Public FirstName As String
    Public Title As String
    Public MiddleName As String
    Public FullName As String
    Public NickName As String
    Public PhoneW As String
    Public PhoneH As String
    Public PhoneM As String
    Public Business As String
    Public Department As String
    Public bAllowNewWindows As Boolean

    Public oPaths As New CylaTia.WebPath
    Public oLanguageTokens As CylaTia.LanguageTokens

    ''' <summary>
    ''' Set to 1 when the Folder parameter is "$DIRECTORY", switching the lookup from the mailbox
    ''' Contacts folder to the shared directory.
    ''' </summary>
    Private mDirectorySource As Integer = 0

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As System.Web.UI.WebControls.Button
    Protected WithEvents hlEmail As System.Web.UI.WebControls.HyperLink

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

        Dim oLanguageFile As String
        Dim oOptions As New CylaTia.Options
        Dim oRegistry As CylaTia.RegistryAccess
        Dim oWebPath As CylaTia.WebPath
        Dim oLocalPath As String

        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        'Check the session authentication details are stored and re-direct to the login page if not evident.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            oWebPath = New CylaTia.WebPath
            oLocalPath = oWebPath.GetFormsWebPath(Request)
            If IsNothing(oLocalPath) = False Then
                oWebPath = Nothing
                Response.Redirect(oLocalPath & "Timeout.aspx")
            End If
        End If
        ' A value cached in the session wins; otherwise the system option is read for the
        ' account/user pair, and only "1" enables new windows.
        If Len(Session("AllowNewWindows")) > 0 Then
            bAllowNewWindows = (Session("AllowNewWindows") = "1")
        Else
            bAllowNewWindows = (oOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1")
        End If

        'Retrieve the language file path
        oRegistry = New CylaTia.RegistryAccess
        oLanguageFile = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        'Set up the language token support
        oLanguageTokens = New CylaTia.LanguageTokens(oLanguageFile)
        ' Set on every request before the click handlers run, so btnBack_Click sees the same
        ' bAllowNewWindows value as the label.
        If bAllowNewWindows Then
            btnBack.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Close]")
        Else
            btnBack.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Back]") & ".."
        End If

        ' Read on every request, not just the first, because btnEdit_Click needs it on a postback.
        MessageID = Request("ID")

        gPostOffice = Session("POSTOFFICE")
        gUsername = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        If Len(Request("Folder")) > 0 Then
            ' The Folder value is URL-decoded, so an encoded "%24DIRECTORY" is still matched as
            ' the directory source.
            RelativeFolderPath = Server.UrlDecode(Request("Folder"))
            If RelativeFolderPath = "$DIRECTORY" Then
                mDirectorySource = 1
            End If
        Else
            RelativeFolderPath = "\Contacts"
        End If

        ' Edit is hidden for IDs starting with "[" and for directory entries, leaving editing to
        ' mailbox contacts only.
        If Left(MessageID, 1) = "[" Then
            btnEdit.Visible = False
        ElseIf mDirectorySource = 1 Then
            btnEdit.Visible = False
        End If

        If Page.IsPostBack = False Then
            If Len(MessageID) > 0 Then
                ' A failed lookup writes a small "No contact selected" page and Response.End stops
                ' the request, so the lines below and the normal markup never run.
                If Contact_GetDetails(MessageID) = 0 Then
                    Response.Write("<HTML><HEAD><LINK REL='stylesheet' TYPE='text/css' HREF='" & Session("skin") & "me.css'><BODY class=ME_messages><TABLE class=ME_ButtonBG CELLPADDING=0 CELLSPACING=0 BORDER=0 width='100%'><TR><TD VALIGN=top WIDTH='100%'><BR>" & "&nbsp;<BR>")
                    Response.Write("</TD></TR></TABLE>")
                    Response.Write("<BR><BR><BR><TABLE width='100%'><TR><TD align=center CLASS=ME_StandardText>No contact selected</TD></TR></TABLE></BODY></HTML>")
                    Response.End()
                End If
                hlEmail.Attributes.Add("HREF", "#")
                ' After URL encoding, apostrophes are swapped for %27 because the address sits
                ' inside a single-quoted script string; the compose page is opened with 720 and
                ' 700 as size arguments.
                hlEmail.Attributes.Add("onclick", "OpenNewWindow('" & oPaths.GetVirtualDirectoryName(Request, "enterprise", Application("MEWebPath")) & "/enterprise/lang/" & Session("lang") & "/Forms/MAI/compose.aspx?MsgTo=" & Replace(Server.UrlEncode(EMail), "'", "%27") & "',720,700)")
                ' Encoded so the address shows as text rather than markup.
                hlEmail.Text = Server.HtmlEncode(EMail)
            End If
        End If

    End Sub

#Region " Function to fetch the contact details "

    ''' <summary>
    ''' Returns 1 when the contact was found and the page fields were filled, otherwise 0.
    ''' </summary>
    Private Function Contact_GetDetails(ByVal MessageID As String) As Integer

        Dim bResult As Integer
        Dim oContact As CylaTia.MailboxContact.Contact
        Dim oDirectory As CylaTia.Directory
        Dim lResult As Long

        bResult = 0

        ' Directory lookups filter by the signed-in account and the entry ID; FullName is preset
        ' here but is overwritten on success.
        If mDirectorySource = 1 Then
            oDirectory = New CylaTia.Directory
            FullName = "Sample Contact"
            lResult = oDirectory.Directory_ClearFilter()
            lResult = oDirectory.Directory_SetFilterProperty("POSTOFFICE", Session("AUTH_ACCOUNT"))
            lResult = oDirectory.Directory_SetFilterProperty("DIRECTORYID", MessageID)

            lResult = oDirectory.Directory_GetEntry()

            ' Any non-zero result counts as found.
            If lResult Then
                EMail = oDirectory.DirectoryEntry_GetProperty("", "PR_EMAIL_ADDRESS")
                LastName = oDirectory.DirectoryEntry_GetProperty("", "PR_SURNAME")
                FirstName = oDirectory.DirectoryEntry_GetProperty("", "PR_GIVEN_NAME")
                MiddleName = oDirectory.DirectoryEntry_GetProperty("", "PR_MIDDLE_NAME")
                Title = oDirectory.DirectoryEntry_GetProperty("", "PR_TITLE")
                FullName = oDirectory.DirectoryEntry_GetProperty("", "DISPLAYNAME")
                NickName = oDirectory.DirectoryEntry_GetProperty("", "PR_NICKNAME")
                PhoneW = oDirectory.DirectoryEntry_GetProperty("", "PR_OFFICE_TELEPHONE_NUMBER")
                PhoneH = oDirectory.DirectoryEntry_GetProperty("", "PR_HOME_TELEPHONE_NUMBER")
                PhoneM = oDirectory.DirectoryEntry_GetProperty("", "PR_CELLULAR_TELEPHONE_NUMBER")
                Business = oDirectory.DirectoryEntry_GetProperty("", "PR_COMPANY_NAME")
                Department = oDirectory.DirectoryEntry_GetProperty("", "PR_DEPARTMENT_NAME")
                bResult = 1
            End If
        Else
            oContact = New CylaTia.MailboxContact.Contact
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' The mailbox path uses the POSTOFFICE session value and stored credentials, while the
            ' directory path uses AUTH_ACCOUNT.
            oContact.Postoffice = gPostOffice
            oContact.UserName = gUsername
            oContact.Password = gPassword

            oContact.MessageID = MessageID
            oContact.RelativeFolderPath = RelativeFolderPath
            If oContact.GetContact() Then
                Session("POSTOFFICE_ROOT_PATH") = oContact.PostofficeRootPath
                EMail = oContact.EMail
                LastName = oContact.LastName
                FirstName = oContact.FirstName
                Title = oContact.Title
                MiddleName = oContact.MiddleName
                FullName = oContact.FullName
                NickName = oContact.NICKNAME
                PhoneW = oContact.PhoneW
                PhoneH = oContact.PhoneH
                PhoneM = oContact.PhoneM
                Business = oContact.Business
                Department = oContact.Department
                oContact = Nothing
                bResult = 1
            End If
        End If
        Contact_GetDetails = bResult
    End Function

#End Region

#Region " Function to switch to the edit contact page "

    Public Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        ' Passes on the raw Folder and Page values so the compose page opens this contact in edit
        ' mode and can return to the same list page.
        Server.Transfer("compose.aspx?ID=" & MessageID & "&Folder=" & Request("Folder") & "&Mode=Edit&Page=" & Request("Page"))
    End Sub

#End Region

#Region " Function to transfer back to the messages page "

    Public Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ' In a separate window the button closes it with a script; otherwise it returns to
        ' list.aspx, where the folder is passed as ID.
        If bAllowNewWindows Then
            Response.Write("<script language='javascript'>")
            Response.Write("{ self.close(); }")
            Response.Write("</script>")
        Else
            Server.Transfer("list.aspx?ID=" & Request("Folder") & "&Page=" & Request("Page"))
        End If
    End Sub

#End Region


End Class
End Namespace
