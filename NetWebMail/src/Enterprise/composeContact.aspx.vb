Imports System
Imports System.Web
Imports CylaTia
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace Enterprise
''' <summary>
''' Shows, adds or edits one contact. Page_Load fills the public string fields from a stored
''' contact, a directory entry or the query, and SetFieldValues copies them into the text boxes.
''' btnSave_Click reads the boxes back through SaveContact, and CloseWindow then returns to the list
''' or to the message.
''' </summary>
Public Class composeContact
    Inherits System.Web.UI.Page
    Public gPostOffice As String
    Public gUserName As String
    Public gPassword As String
    Public FrmMailbox As String
    ''' <summary>
    ''' Names the contact item. It is the ID query value, or the email text box plus ".VCF" when ID
    ''' is empty. SaveContact writes to this item.
    ''' </summary>
    Public MessageID As String
    ''' <summary>
    ''' Taken from the URL-decoded Folder query value, and "\Contacts" when none is given. The value
    ''' "$DIRECTORY" switches View to a directory lookup.
    ''' </summary>
    Public RelativeFolderPath As String
    Public WindowTitle As String
    Public FullName As String
    Public Email As String
    Public NickName As String
    Public LastName As String
    Public FirstName As String
    Public Title As String
    Public MiddleName As String
    Public PhoneW As String
    Public PhoneH As String
    Public PhoneM As String
    Public Business As String
    Public Department As String
    ''' <summary>
    ''' An HTML fragment set when a save is refused or fails, or when Add finds an existing contact.
    ''' btnSave_Click closes the window only while it is empty.
    ''' </summary>
    Public WindowMessage As String
    Public FormMode As String
    Public oLanguageTokens As LanguageTokens
    ''' <summary>
    ''' This field and the next two are copied from uscAccess on every load. Contact reads and saves
    ''' use the selected mailbox and postoffice, not the signed-in user name.
    ''' </summary>
    Public mAccess As String
    Public mSelectedMailbox As String
    Public mSelectedPostoffice As String
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents txtFirstName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMiddleName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtLastName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFullName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNickname As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPhoneH As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Its CheckAccess call decides the mailbox and postoffice that every contact call below works
    ''' on.
    ''' </summary>
    Protected WithEvents uscAccess As uscAccess
    Protected WithEvents txtPhoneW As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPhoneM As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBusiness As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDepartment As System.Web.UI.WebControls.TextBox
    Protected WithEvents tblDetails As System.Web.UI.WebControls.Table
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
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()


        ' The browser is sent to Timeout.aspx only when GetFormsWebPath returns a path. If it
        ' returns Nothing, the load continues.
        If Len(Session("AUTH_USERNAME")) <= 0 Then

            Dim oWebPathRedirect As WebPath
            oWebPathRedirect = New WebPath
            Dim mstrWebPath As String
            mstrWebPath = oWebPathRedirect.GetFormsWebPath(Request)
            If Not IsNothing(mstrWebPath) Then
                oWebPathRedirect = Nothing
                Response.Redirect(mstrWebPath + "Timeout.aspx")
            End If

        End If
        Dim oRegistryAccess As New RegistryAccess
        Dim strMEApplicationDirectory As String
        strMEApplicationDirectory = oRegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory")
        Dim strTokenFile As String
        strTokenFile = strMEApplicationDirectory + "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New LanguageTokens(strTokenFile)
        FrmMailbox = CStr(Session("AUTH_USERNAME"))


        If Len(Request("ID")) <= 0 Then
            ' On a first request with no ID the text box is still empty, so MessageID is just
            ' ".VCF". On a postback it is built from the posted address, so "E" gives "E.VCF".
            MessageID = txtEmail.Text & ".VCF"
        Else
            MessageID = CStr(Request("ID"))
        End If

        'Get the Mode of action and the relative Mailbox (Inbox, Sent etc)
        gUserName = CStr(Session("AUTH_USERNAME"))
        gPassword = CStr(Session("AUTH_PASSWORD"))
        ' AUTH_ACCOUNT is used first, and POSTOFFICE is the fallback when it is empty.
        gPostOffice = CStr(Session("AUTH_ACCOUNT"))
        If gPostOffice = "" Then
            gPostOffice = CStr(Session("POSTOFFICE"))
        End If
        ' CheckAccess must run before the three reads below, because they take its result.
        uscAccess.CheckAccess()
        mSelectedMailbox = uscAccess.SelectedMailbox
        mSelectedPostoffice = uscAccess.SelectedPostoffice
        mAccess = uscAccess.AccessList
        Dim Mode As String
        ' A missing Mode becomes "Update". The Select below has no case for it, so a first request
        ' without Mode writes InvalidCommand and ends the response.
        If CStr(Request("Mode")) = "" Then
            Mode = "Update"
        Else
            Mode = CStr(Request("Mode"))
        End If

        If CStr(Request("Folder")) = "" Then
            RelativeFolderPath = "\Contacts"
        Else
            RelativeFolderPath = Server.URLDecode(CStr(Request("Folder")))
        End If

        ' Loading and binding happen only on the first request. On a postback the text boxes keep
        ' the posted values, which SaveContact reads.
        If Not (Me.Page.IsPostBack) Then
            ' Kept in the session so that CloseWindow, running on the later save or cancel
            ' postback, can return to the same list page and sort order.
            Session("Page") = CStr(Request("Page"))
            Session("SortMode") = CStr(Request("SortMode"))


            Select Case Mode
                Case "View"
                    btnCancel.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Back]") & ".."

                    ' For "$DIRECTORY" the contact comes from the directory instead of a mailbox
                    ' folder, and the ID is used as the DIRECTORYID filter.
                    If RelativeFolderPath = "$DIRECTORY" Then
                        Dim oDirectory As New CylaTia.Directory
                        btnSave.Visible = False
                        Dim lngResult As Long
                        FullName = "Sample Contact"
                        ' The filter is cleared first so that only the POSTOFFICE and DIRECTORYID
                        ' properties set next choose the entry. A result of 0 from
                        ' Directory_GetEntry leaves Page_Load early, skipping SetFieldValues and
                        ' the FormMode line.
                        lngResult = oDirectory.Directory_ClearFilter
                        lngResult = oDirectory.Directory_SetFilterProperty("POSTOFFICE", CStr(Session("AUTH_ACCOUNT")))
                        lngResult = oDirectory.Directory_SetFilterProperty("DIRECTORYID", MessageID)
                        lngResult = oDirectory.Directory_GetEntry()
                        If lngResult = 0 Then Exit Sub
                        Email = oDirectory.DirectoryEntry_GetProperty("", "PR_EMAIL_ADDRESS")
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
                        DisableEditFields()
                    Else
                        ' A mailbox contact in View mode loads like Edit but hides Save and makes
                        ' the boxes read-only.
                        btnSave.Visible = False
                        LoadContactDetails()
                        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-ViewContactDetails]")
                        DisableEditFields()
                    End If
                Case "Edit"
                    LoadContactDetails()
                    WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-EditContact]")
                Case "Add"
                    WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-AddContact]")
                    ' Add uses the raw ID, so GetContact below looks for a contact already stored
                    ' under that ID in the folder.
                    MessageID = CStr(Request("ID"))
                    Dim mContact As MailboxContact.Contact
                    mContact = New MailboxContact.Contact()
                    With mContact
                        .MessageID = MessageID
                        .Postoffice = mSelectedPostoffice
                        .UserName = mSelectedMailbox
                        .Password = gPassword
                        .RelativeFolderPath = RelativeFolderPath
                        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                            .PostofficeRootPath = CStr(Session("POSTOFFICE_ROOT_PATH"))
                        End If
                        ' When a contact with that ID exists, its stored values replace the query
                        ' values and WindowMessage tells the user it can be updated.
                        If .GetContact() Then
                            'If there is already a contact by this name in this folder
                            Session("POSTOFFICE_ROOT_PATH") = .PostofficeRootPath
                            WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-AcontactalreadyexistsforthespecifiedemailaddressYoucanupdateitbelow.]") & "</B><BR><BR>"
                            Email = .EMail
                            LastName = .LastName
                            FirstName = .FirstName
                            Title = .Title
                            MiddleName = .MiddleName
                            FullName = .FullName
                            NickName = .NICKNAME
                            PhoneW = .PhoneW
                            PhoneH = .PhoneH
                            PhoneM = .PhoneM
                            Business = .Business
                            Department = .Department
                            WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-ContactDetails]") & " - " & Server.HtmlEncode(FullName)
                            mContact = Nothing
                        Else
                            ' Only the full name, email and nickname come from the query for a new
                            ' contact. The other fields stay empty.
                            FullName = CStr(Request("FullName"))
                            Email = CStr(Request("Email"))
                            NickName = CStr(Request("NickName"))
                        End If
                    End With

                Case Else
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-InvalidCommand]"))
                    Response.End()
            End Select
            ' Runs for View and Edit, and for Add in both of its branches, copying whatever the
            ' fields now hold into the text boxes.
            SetFieldValues()
            'bind the data to the various controls
            'fullname, email, nickname
        End If

        FormMode = "Compose"
        ' A second guard so that RelativeFolderPath is never empty when the save and return paths
        ' read it.
        If Len(RelativeFolderPath) <= 0 Then RelativeFolderPath = "\Contacts"
    End Sub

    ''' <summary>
    ''' Fills the fields from the stored contact named by the ID query value. If that contact no
    ''' longer exists, it writes a link back to the list and ends the response, so nothing after the
    ''' call runs.
    ''' </summary>
    Private Sub LoadContactDetails()
        MessageID = CStr(Request("ID"))
        Dim mContact As New MailboxContact.Contact()
        With mContact
            .Postoffice = mSelectedPostoffice
            .UserName = mSelectedMailbox
            .Password = gPassword
            .MessageID = MessageID
            .RelativeFolderPath = RelativeFolderPath
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                .PostofficeRootPath = CStr(Session("POSTOFFICE_ROOT_PATH"))
            End If
            If .GetContact() Then
                ' The root path the contact ends with is cached for later requests, as in the
                ' other contact calls.
                Session("POSTOFFICE_ROOT_PATH") = .PostofficeRootPath
                Email = .EMail
                LastName = .LastName
                FirstName = .FirstName
                Title = .Title
                MiddleName = .MiddleName
                FullName = .FullName
                NickName = .NICKNAME
                PhoneW = .PhoneW
                PhoneH = .PhoneH
                PhoneM = .PhoneM
                Business = .Business
                Department = .Department
                WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-ContactDetails]") & " - " & Server.HtmlEncode(FullName)
                mContact = Nothing
            Else
                ' this contact has been deleted.
                mContact = Nothing
                Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Contacthasbeendeletedandnolongerexists.]") & "<BR>")
                ' The link carries the original Folder, Page and SortMode query values so the list
                ' opens where the user left it.
                Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]") & " <a href=""list.aspx?ID=" & Server.URLEncode(CStr(Request("Folder"))) & "&Page=" & Server.URLEncode(CStr(Request("Page"))) & "&SortMode=" & Server.URLEncode(CStr(Request("SortMode"))) & """>" & oLanguageTokens.GetTokenValue("[ME_TXT-Here]") & "</a> " & oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]"))
                Response.End()
            End If
        End With
    End Sub
    ''' <summary>
    ''' Writes the text box values as the contact named by MessageID in RelativeFolderPath, for the
    ''' selected mailbox. Any problem is reported only through WindowMessage, which decides whether
    ''' btnSave_Click closes the window.
    ''' </summary>
    Private Sub SaveContact()

        'User has pressed save, create the contact object, save it and
        'Check the result
        Dim mContact As New MailboxContact.Contact()
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            mContact.PostofficeRootPath = CStr(Session("POSTOFFICE_ROOT_PATH"))
        End If
        mContact.Postoffice = mSelectedPostoffice
        mContact.UserName = mSelectedMailbox
        mContact.Password = gPassword
        mContact.MessageID = MessageID
        mContact.RelativeFolderPath = RelativeFolderPath

        mContact.FirstName = txtFirstName.Text
        mContact.MiddleName = txtMiddleName.Text
        mContact.LastName = txtLastName.Text
        mContact.FullName = txtFullName.Text
        mContact.Title = txtTitle.Text
        mContact.NICKNAME = txtNickname.Text
        mContact.EMail = txtEmail.Text
        mContact.PhoneW = txtPhoneW.Text
        mContact.PhoneH = txtPhoneH.Text
        mContact.PhoneM = txtPhoneM.Text
        mContact.Business = txtBusiness.Text
        mContact.Department = txtDepartment.Text

        ' InStr gives the 1-based position of "@", which must be above 1. So "@h" gives 1 and is
        ' refused, while "n@h" gives 2 and is saved. The save counts as done only when SaveContact
        ' returns 1.
        If InStr(1, txtEmail.Text, "@") > 1 Then
            If mContact.SaveContact <> 1 Then
                'If we can't save the contact then show the error message
                WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotsavethecontactAnerroroccured...]") & "</B><BR><BR>"
            End If
            ' The root path is cached even when SaveContact did not return 1.
            Session("POSTOFFICE_ROOT_PATH") = mContact.PostofficeRootPath
        Else
            WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-YoumustspecifyavalidSMTPmailaddressforeachcontact]") & "</B><BR><BR>"
        End If
        mContact = Nothing
    End Sub

    Private Sub CloseWindow()
        Dim bAllowNewWindows As Boolean
        Dim oOptions As New CylaTia.Options
        ' A non-empty AllowNewWindows session value decides on its own. Only without one is the
        ' system option read for this account and user.
        If Len(Session("AllowNewWindows")) > 0 Then
            bAllowNewWindows = CBool(Session("AllowNewWindows") = "1")
        Else
            ' The option key is the account and the user joined by "/". Only the string "1" counts
            ' as true.
            bAllowNewWindows = CBool(oOptions.GetSystemOption("2", CStr(Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME")), "WebMail-AllowNewWindows") = "1")
        End If
        If bAllowNewWindows Then

            'Close the active window.
            If Request("ReturnPage") = "Message" Then
                ' A ReturnPage of "Message" goes to the message reader in both window modes,
                ' keeping the message ID, its folder and the session page.
                Response.Redirect("../MAI/read.aspx?ID=" & Request("ReturnMessageID") & "&Folder=" & Server.URLEncode(Request("ReturnFolder")) & "&Page=" & Session("Page"))
            Else
                'Reload the list page.
                Response.Write("<script language='javascript'>")
                Response.Write("{ ")
                ' The opener window is pointed at the list for the folder, with the page and sort
                ' order saved on the first request, and this window then closes itself.
                Response.Write("window.opener.location='list.aspx?ID=" & Server.URLEncode(Request("Folder")) & "&Page=" & Server.URLEncode(CStr(Session("Page"))) & "&SortMode=" & Server.URLEncode(CStr(Session("SortMode"))) & "';")
                Response.Write("self.close(); }")
                Response.Write("</script>")
            End If
        Else
            'Close the active window.
            If Request("ReturnPage") = "Message" Then
                Response.Redirect("../MAI/read.aspx?ID=" & Request("ReturnMessageID") & "&Folder=" & Server.URLEncode(Request("ReturnFolder")) & "&Page=" & Session("Page"))
            Else
                ' Without new windows, the list is shown in place through Server.Transfer, with
                ' the same folder, page and sort values.
                Server.Transfer("list.aspx?ID=" & Server.URLEncode(Request("Folder")) & "&Page=" & Session("Page") & "&SortMode=" & Session("SortMode"))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Must run after the fields are filled and only on the first request. On a postback it would
    ''' overwrite the values the user posted.
    ''' </summary>
    Private Sub SetFieldValues()
        txtFirstName.Text = FirstName
        txtMiddleName.Text = MiddleName
        txtLastName.Text = LastName
        txtFullName.Text = FullName
        txtTitle.Text = Title
        txtNickname.Text = NickName
        txtEmail.Text = Email
        txtPhoneH.Text = PhoneH
        txtPhoneW.Text = PhoneW
        txtPhoneM.Text = PhoneM
        txtBusiness.Text = Business
        txtDepartment.Text = Department
    End Sub

    ''' <summary>
    ''' READONLY is added as a plain HTML attribute, so the boxes still post their values back. Only
    ''' the View paths call this.
    ''' </summary>
    Private Sub DisableEditFields()
        txtFirstName.Attributes.Add("READONLY", "true")
        txtMiddleName.Attributes.Add("READONLY", "true")
        txtLastName.Attributes.Add("READONLY", "true")
        txtFullName.Attributes.Add("READONLY", "true")
        txtTitle.Attributes.Add("READONLY", "true")
        txtNickname.Attributes.Add("READONLY", "true")
        txtEmail.Attributes.Add("READONLY", "true")
        txtPhoneH.Attributes.Add("READONLY", "true")
        txtPhoneW.Attributes.Add("READONLY", "true")
        txtPhoneM.Attributes.Add("READONLY", "true")
        txtBusiness.Attributes.Add("READONLY", "true")
        txtDepartment.Attributes.Add("READONLY", "true")
    End Sub

    Public Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveContact()
        ' A non-empty WindowMessage keeps the page open so the message can show. The window closes
        ' only when SaveContact set no message.
        If Len(WindowMessage) = 0 Then
            CloseWindow()
        End If
    End Sub

    Public Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel saves nothing and returns the same way a successful save does.
        CloseWindow()
    End Sub
End Class
End Namespace
