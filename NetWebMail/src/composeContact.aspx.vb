Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports CylaTia.MailboxContact

''' <summary>
''' Page_Load fills the public string fields with the contact values, window title and message for
''' the form. A first request loads or saves according to Mode, and a postback saves the submitted
''' form through SaveContact.
''' </summary>
Public Class composeContact
    Inherits System.Web.UI.Page

    Public gPostOffice As String 'Contains Selected Post office
    Public gUserName As String ' Contains User Name confirmation successful
    ''' <summary>
    ''' Copied from the session and handed to every contact object together with the post office and
    ''' user name.
    ''' </summary>
    Public gPassword As String
    ''' <summary>
    ''' Always equals the session user name on this page.
    ''' </summary>
    Public FrmMailbox As String
    Public MessageID As String
    Public RelativeFolderPath As String
    Public WindowTitle As String
    Public FullName As String
    Public EMail As String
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
    ''' HTML fragment holding an error or notice. An empty value after SaveContact is what marks a
    ''' successful postback.
    ''' </summary>
    Public WindowMessage As String
    ''' <summary>
    ''' Set to "Compose" at the end of every Page_Load that runs to completion.
    ''' </summary>
    Public FormMode As String
    ''' <summary>
    ''' Created in Page_Load before any text is needed, since every title and message is looked up
    ''' through it.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens

    ''' <summary>
    ''' Set by SaveContact and left in place so a failed postback can refill the form from it.
    ''' Page_Load clears it before returning.
    ''' </summary>
    Private oContact As CylaTia.MailboxContact.Contact

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' No click handler is attached in this class. Any postback, including this button's, runs the
    ''' save in Page_Load.
    ''' </summary>
    Protected WithEvents ButtonSave As System.Web.UI.WebControls.Button

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Checks the session, loads language tokens and reads the contact location from the request.
    ''' It rejects paths that leave the folder, then either saves a posted form or handles Mode on a
    ''' first load.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Cache headers plus an expiry of now keep browsers and proxies from reusing an old copy
        ' of the contact form.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        Dim oWebPath As CylaTia.WebPath
        Dim AuthUser As String
        Dim Register As CylaTia.RegistryAccess
        Dim l_registry As String

        ' Len of a missing session value is 0, so an absent user name counts as timed out. The
        ' redirect happens only when a forms path is found; otherwise the page carries on.
        If Len(Session("AUTH_USERNAME")) <= 0 Then

            oWebPath = New CylaTia.WebPath
            AuthUser = oWebPath.GetFormsWebPath(Request)
            If Not IsNothing(AuthUser) Then
                oWebPath = Nothing
                Response.Redirect(AuthUser + "Timeout.aspx")
            End If

        End If


        Register = New CylaTia.RegistryAccess
        ' The token file is the install directory from the registry plus a name built from the
        ' session language, so lang "de" gives "...\Webmail-default.net-tokens-de.map".
        l_registry = (Register.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map")
        oLanguageTokens = New CylaTia.LanguageTokens(l_registry)

        ' Copied into fields so SaveContact, which takes no parameters, can reach them.
        gPostOffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        FrmMailbox = Session("AUTH_USERNAME")

        Dim Mode As String

        If Len(Request("ID")) <= 0 Then
            MessageID = Request("TXT_EMAIL") & ".VCF"
        Else
            MessageID = Request("ID")
        End If

        ' VB compares Nothing as equal to "", so a missing or empty Mode defaults to Update. The
        ' same holds for Folder below.
        If Request("Mode") = "" Then
            Mode = "Update"
        Else
            Mode = Request("Mode")
        End If

        If Request("Folder") = "" Then
            RelativeFolderPath = "\Contacts"
        Else
            ' The folder arrives URL-encoded and is decoded before the containment check below.
            RelativeFolderPath = Server.UrlDecode(Request("Folder"))
        End If

        ' Both values become parts of a file path, so if either one leaves the folder the request
        ' stops with the invalid-command text. Response.End ends processing here.
        If Not StaysInFolder(MessageID) OrElse Not StaysInFolder(RelativeFolderPath) Then
            Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-InvalidCommand]"))
            Response.End()
        End If

        ' The postback and first-load branches are exclusive, and a postback never looks at Mode.
        If Page.IsPostBack Then

            WindowMessage = ""
            SaveContact()

            ' Success writes a script that reloads the second frame of the opener's parent and
            ' closes this window.
            If Len(WindowMessage) <= 0 Then

                ' Reloads the main window and close the details windows if everything worked fine

                Response.Write("<script language='javascript'>")
                Response.Write("{")
                Response.Write(" window.opener.parent.frames[1].location.reload(true);")
                Response.Write(" self.close(); }")
                Response.Write("</script>")

            Else

                ' On failure the form is refilled from the contact SaveContact built, which holds
                ' the submitted values, so nothing typed is lost.
                ReloadContactDetails(oContact)

            End If

        End If

        If Not Page.IsPostBack Then


            Select Case Mode

                ' Update on a first load saves straight from the request's TXT_ values without
                ' showing the form first. The FullName, EMail and NickName fields come from
                ' differently named keys.
                Case "Update"

                    WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-UpdateContact]")

                    FullName = Request("FullName")
                    EMail = Request("Email")
                    NickName = Request("NickName")

                    'Update the contact file
                    oContact = New CylaTia.MailboxContact.Contact
                    oContact.Postoffice = gPostOffice
                    oContact.UserName = gUserName
                    oContact.Password = gPassword

                    oContact.MessageID = MessageID
                    oContact.RelativeFolderPath = RelativeFolderPath

                    ' Postoffice Root Path might be set BEFORE opening the 
                    ' account ... If we do that, we won't check it (it speeds 
                    ' up the process)
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    oContact.EMail = Request("TXT_EMAIL")
                    oContact.LastName = Request("TXT_LASTNAME")
                    oContact.FirstName = Request("TXT_FIRSTNAME")
                    oContact.Title = Request("TXT_TITLE")
                    oContact.MiddleName = Request("TXT_MIDDLENAME")
                    oContact.FullName = Request("TXT_FULLNAME")
                    oContact.NICKNAME = Request("TXT_NICKNAME")
                    oContact.PhoneW = Request("TXT_PHONEW")
                    oContact.PhoneH = Request("TXT_PHONEH")
                    oContact.PhoneM = Request("TXT_PHONEM")
                    oContact.Business = Request("TXT_BUSINESS")
                    oContact.Department = Request("TXT_DEPARTMENT")

                    ' InStr is 1-based and returns 0 when the character is absent, so > 1 needs an
                    ' '@' with at least one character before it. "a@b" gives 2 and passes, while
                    ' "@b" gives 1 and fails.
                    If InStr(1, Request("TXT_EMAIL"), "@") > 1 Then

                        ' Only a return of 1 counts as success, and any other value shows the save
                        ' error.
                        If oContact.SaveContact() <> 1 Then
                            WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotsavethecontactAnerroroccured...]") & "</B><BR><BR>"
                        End If

                        ' Copy the postoffice path so it won't have to be retrieved
                        ' again (it takes a bit of time)
                        Session("POSTOFFICE_ROOT_PATH") = oContact.PostofficeRootPath

                        oContact = Nothing

                    Else
                        ' With an invalid address nothing is saved, and the submitted values go
                        ' back into the form with a warning.
                        oContact = Nothing
                        EMail = Request("TXT_EMAIL")
                        LastName = Request("TXT_LASTNAME")
                        FirstName = Request("TXT_FIRSTNAME")
                        Title = Request("TXT_TITLE")
                        MiddleName = Request("TXT_MIDDLENAME")
                        FullName = Request("TXT_FULLNAME")
                        NickName = Request("TXT_NICKNAME")
                        PhoneW = Request("TXT_PHONEW")
                        PhoneH = Request("TXT_PHONEH")
                        PhoneM = Request("TXT_PHONEM")
                        Business = Request("TXT_BUSINESS")
                        Department = Request("TXT_DEPARTMENT")

                        ' FullName comes from the request and is inserted into markup, so it is
                        ' HTML-encoded first.
                        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-ContactDetails]") & " - " & Server.HtmlEncode(FullName)

                        WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-YoumustspecifyavalidSMTPmailaddressforeachcontact]") & "</B><BR><BR>"
                    End If

                ' Edit loads the stored contact named by ID and fills the form from it.
                Case "Edit"

                    WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-EditContact]")

                    ' ID is read again here and replaces the value derived above.
                    MessageID = Request("ID")

                    oContact = New CylaTia.MailboxContact.Contact
                    oContact.Postoffice = gPostOffice
                    oContact.UserName = gUserName
                    oContact.Password = gPassword

                    oContact.MessageID = MessageID
                    oContact.RelativeFolderPath = RelativeFolderPath

                    ' Postoffice Root Path might be set BEFORE opening the 
                    ' account ... If we do that, we won't check it (it speeds 
                    ' up the process)
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    ' GetContact is used as a Boolean: true means the file was found and its
                    ' fields were loaded.
                    If oContact.GetContact() Then

                        ' Copy the postoffice path so it won't have to be retrieved
                        ' again (it takes a bit of time)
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

                        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-ContactDetails]") & " - " & Server.HtmlEncode(FullName)

                        oContact = Nothing
                    Else
                        oContact = Nothing
                        ' A missing contact writes a notice with a close link and ends the
                        ' response, so the form is never rendered.
                        Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Contacthasbeendeletedandnolongerexists.]") & "<BR>")
                        Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]") & " <a href=""read.asp?Mode=Close"">" & oLanguageTokens.GetTokenValue("[ME_TXT-Here]") & "</a> " & oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]"))
                        Response.End()
                    End If


                ' Add first tries to load a contact with the same ID. If one exists the user is
                ' told and the form shows it; otherwise it is prefilled from the FullName, Email
                ' and NickName query values.
                Case "Add"

                    WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-AddContact]")

                    MessageID = Request("ID")

                    'Check if the contact file already exists
                    oContact = New CylaTia.MailboxContact.Contact
                    oContact.MessageID = MessageID
                    oContact.Postoffice = gPostOffice
                    oContact.UserName = gUserName
                    oContact.Password = gPassword

                    oContact.RelativeFolderPath = RelativeFolderPath

                    ' Postoffice Root Path might be set BEFORE opening the 
                    ' account ... If we do that, we won't check it (it speeds 
                    ' up the process)
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    If oContact.GetContact() Then

                        ' Copy the postoffice path so it won't have to be retrieved
                        ' again (it takes a bit of time)
                        Session("POSTOFFICE_ROOT_PATH") = oContact.PostofficeRootPath

                        WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-AcontactalreadyexistsforthespecifiedemailaddressYoucanupdateitbelow.]") & "</B><BR><BR>"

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

                        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-ContactDetails]") & " - " & Server.HtmlEncode(FullName)

                        oContact = Nothing
                    Else
                        FullName = Request("FullName")
                        EMail = Request("Email")
                        NickName = Request("NickName")
                    End If

                    'Display the form

                Case Else

                    ' Any other Mode writes the invalid-command text and ends the response.
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-InvalidCommand]"))
                    Response.End()


            End Select
        End If

        ' After either branch the folder field is reset to "\Contacts", whatever folder the
        ' request named, and the contact object is dropped.
        FormMode = "Compose"
        RelativeFolderPath = "\Contacts"

        oContact = Nothing

    End Sub

    ''' <summary>
    ''' Builds a contact from the posted TXT_ fields at the location checked in Page_Load and saves
    ''' it if the address has an '@' after the first character. Failure or an invalid address is
    ''' reported only through WindowMessage, and oContact stays set for the caller.
    ''' </summary>
    Private Sub SaveContact()

        oContact = New CylaTia.MailboxContact.Contact
        oContact.Postoffice = gPostOffice
        oContact.UserName = gUserName
        oContact.Password = gPassword

        oContact.MessageID = MessageID
        oContact.RelativeFolderPath = RelativeFolderPath
        oContact.FirstName = Request("TXT_FIRSTNAME")
        oContact.MiddleName = Request("TXT_MIDDLENAME")
        oContact.LastName = Request("TXT_LASTNAME")
        oContact.FullName = Request("TXT_FULLNAME")
        oContact.Title = Request("TXT_TITLE")
        oContact.NICKNAME = Request("TXT_NICKNAME")
        oContact.EMail = Request("TXT_EMAIL")
        oContact.PhoneW = Request("TXT_PHONEW")
        oContact.PhoneH = Request("TXT_PHONEH")
        oContact.PhoneM = Request("TXT_PHONEM")
        oContact.Business = Request("TXT_BUSINESS")
        oContact.Department = Request("TXT_DEPARTMENT")

        ' Postoffice Root Path might be set BEFORE opening the 
        ' account ... If we do that, we won't check it (it speeds 
        ' up the process)
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        If InStr(1, Request("TXT_EMAIL"), "@") > 1 Then

            If oContact.SaveContact() <> 1 Then
                WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotsavethecontactAnerroroccured...]") & "</B><BR><BR>"
            End If

            ' Copy the postoffice path so it won't have to be retrieved
            ' again (it takes a bit of time)
            Session("POSTOFFICE_ROOT_PATH") = oContact.PostofficeRootPath

        Else
            WindowMessage = "<BR>&nbsp;&nbsp;<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-YoumustspecifyavalidSMTPmailaddressforeachcontact]") & "</B><BR><BR>"

        End If

    End Sub
    ''' <summary>
    ''' Returns False for any value containing a colon, and for any segment that contains ".." and
    ''' holds nothing but dots and spaces. "..\x" and "a/.../b" fail, while "a..b" passes. Nothing
    ''' passes, since there is no path to check.
    ''' </summary>
    Private Function StaysInFolder(ByVal value As String) As Boolean

        If value Is Nothing Then Return True
        If value.IndexOf(":"c) >= 0 Then Return False

        Dim part As String
        ' Splitting on both separators also catches mixed forms such as "a/..\b".
        For Each part In value.Split(New Char() {"\"c, "/"c})
            If part.IndexOf("..") >= 0 AndAlso part.Trim(New Char() {" "c, "."c}).Length = 0 Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Copies the contact's fields into the form fields and sets the title, and does nothing when
    ''' no contact is given. The contact is only read, even though it is passed ByRef.
    ''' </summary>
    Private Sub ReloadContactDetails(ByRef oContact As CylaTia.MailboxContact.Contact)

        If Not IsNothing(oContact) Then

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

            WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-ContactDetails]") & " - " & Server.HtmlEncode(FullName)

        End If

    End Sub

End Class
