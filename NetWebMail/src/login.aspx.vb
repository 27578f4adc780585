Imports System.Web.UI.WebControls

''' <summary>
''' Login page. On first load it fills the skin and language lists, restores remembered settings
''' from a cookie or the session, and logs in at once when posted with Method=AUTO. On every request
''' it sets the session skin path and loads the language token map that supplies the checkbox and
''' button captions.
''' </summary>
Public Class login
    Inherits System.Web.UI.Page
#Region "Web Form Designer Generated Code"

    ''' <summary>
    ''' Holds either the site's one fixed skin or every skin found for the site. Its selected value
    ''' becomes the session skin folder at login and is saved in the remember-me cookie.
    ''' </summary>
    Protected WithEvents ddlSkins As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ltBannerGraphics As NetWebMail.uscLanguageToken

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
#Region "Login"
    Protected WithEvents userID As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents userPassword As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents subform As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents chkRemember As System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Set only when the site's base name is DEFAULT. While it is empty the user picks from the
    ''' skin list, and the session skin path falls back to the skin cookie or the default folder.
    ''' </summary>
    Private SiteSkinName As String
    ''' <summary>
    ''' Stored lower-cased. When not empty it replaces the "en" selection that
    ''' FillLanguageDropDownList makes.
    ''' </summary>
    Private SiteLanguage As String
    ''' <summary>
    ''' Read on every request, postbacks included, because btnLogin_Click runs after Page_Load and
    ''' ProcessLogin appends this after "@" to any user name that lacks one.
    ''' </summary>
    Private SiteDefaultPostoffice As String
    ''' <summary>
    ''' Rebuilt at the end of each Page_Load from the map file of the selected language, so the
    ''' captions follow the current list choice.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens
    ''' <summary>
    ''' Supplies the virtual directory prefix from which every skin, language and redirect path on
    ''' this page is built.
    ''' </summary>
    Public oPaths As CylaTia.WebPath = New CylaTia.WebPath
    Protected WithEvents ddlLanguages As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnLogin As System.Web.UI.WebControls.Button
    Protected WithEvents lblSkin As System.Web.UI.WebControls.Label
    Protected WithEvents lblLanguage As System.Web.UI.WebControls.Label

    '-------------------------------------------------------------------------
    ' 
    ' Module: login : class
    ' Purpose: Used to validate the login information entered by user.
    '
    '-------------------------------------------------------------------------
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Any runtime error here, including one raised inside the helper calls, jumps to EH, which
        ' writes an error page and ends the response.
        On Error GoTo EH

        Dim oFeatures As CylaTia.Features
        oFeatures = New CylaTia.Features()
        ' These four settings stop browsers and proxies from caching the login form, so each visit
        ' fetches it afresh.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()
        ' The site's fixed skin and language are used only when the base name matches DEFAULT,
        ' compared case-insensitively; otherwise both fields stay empty.
        If UCase(GetSiteBaseName()) = "DEFAULT" Then
            SiteSkinName = GetSiteSkinName()
            SiteLanguage = LCase(GetSiteLangName())
        End If

        ' The postoffice is looked up by the request's host header, like every other per-site
        ' setting on this page.
        SiteDefaultPostoffice = oFeatures.GetSitePostoffice(GetSiteName())

        ' Runs on the first request only. On postback, view state keeps the list contents and the
        ' user's selections.
        If Not Page.IsPostBack Then
            ' With no fixed skin the list is filled with the available skins. Otherwise the fixed
            ' skin is added as the only item and selected.
            If SiteSkinName = "" Then
                Call GetDisplaySkins()
            Else
                ddlSkins.Items.Add(SiteSkinName)
                ddlSkins.SelectedValue = SiteSkinName
            End If
            '--------------------------------------------------------------------------------
            '   Auto login code... all you need to do is to post the logon in a form to this
            '   page, with the language in the form or the url, in long hand (Method=Auto,
            '   UserID, Password, LanguageID and optionally Skin).
            '--------------------------------------------------------------------------------
            Dim oUtilities As CylaTia.Utilities
            oUtilities = New CylaTia.Utilities()

            Dim sUserName As String
            Dim sPassword As String
            Dim sLangID As String
            Dim sSkin As String

            ' Method is matched case-insensitively and may come from the query string or the form,
            ' since Request(...) searches several collections. UserID and Password are read from
            ' the form only. ProcessLogin ends with a redirect in each of its branches.
            If UCase(Request("Method")) = "AUTO" Then
                sUserName = Request.Form("UserID")
                sPassword = Request.Form("Password")
                sLangID = Request("LanguageID")
                sSkin = Request("Skin")

                Call ProcessLogin(sUserName, sPassword, sLangID, sSkin)
            End If


            ' FillLanguageDropDownList selects "en" and writes it to the session. The lines below
            ' replace that selection with the site language when there is one.
            Call FillLanguageDropDownList()

            If SiteLanguage = "" Then
                ddlLanguages.SelectedValue = "en"
            Else
                ddlLanguages.SelectedValue = SiteLanguage
            End If

            '------------------------------------------------------------------
            ' Focus on the correct part.
            ' Do some cookie stuff.
            '------------------------------------------------------------------
            'default skin
            '------------------------------------------------------------------
            If Not IsNothing(Request.Cookies("MEWebMail-Default")) Then
                ' A missing subkey, or a skin or language not present in the lists, is skipped
                ' instead of failing the page. This handler stays active for the rest of
                ' Page_Load, so later errors are skipped too and no longer reach EH.
                On Error Resume Next
                userID.Value = Request.Cookies("MEWebMail-Default")("Username").ToString
                ddlSkins.SelectedValue = Request.Cookies("MEWebMail-Default")("Skin")
                ddlLanguages.SelectedValue = Request.Cookies("MEWebMail-Default")("Language")
                chkRemember.Checked = True
                On Error Resume Next
                ' When a remembered user name was restored, focus moves straight to the password
                ' box.
                If Len(userID.Value) > 0 Then
                    oUtilities.Control_SetFocus(Page, userPassword)
                Else
                    oUtilities.Control_SetFocus(Page, userID)
                End If
            Else
                ' Without the cookie, the name ProcessLogin stored in the session on an earlier
                ' attempt prefills the form. That name is stored even after a failed login.
                If Len(Session.Item("AUTH_USERNAME")) > 0 Then
                    userID.Value = Session.Item("AUTH_USERNAME")
                    oUtilities.Control_SetFocus(Page, userPassword)
                Else
                    oUtilities.Control_SetFocus(Page, userID)
                End If
            End If

            oFeatures = Nothing
        End If

        ' Without a fixed site skin, a non-empty skin cookie names the folder, or else the default
        ' folder is used. For example, a fixed skin "blue" yields the prefix followed by
        ' "/default/skins/blue/". The trailing slash lets image names be appended directly.
        If Len(SiteSkinName) <= 0 Then
            If Len(IIf(IsNothing(Response.Cookies("skin").Value), "", Request.Cookies("skin")?.Value)) > 0 Then
                Session.Item("skin") = oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/skins/" & IIf(IsNothing(Response.Cookies("skin").Value), "", Request.Cookies("skin")?.Value) & "/"
            Else
                Session.Item("skin") = oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/skins/default/"
            End If
        Else
            Session.Item("skin") = oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/skins/" & SiteSkinName & "/"
        End If

        If Request("REQUEST_METHOD") = "POST" And Request("CONTENT_LENGTH") > 0 Or UCase(Request("Method")) = "AUTO" Then
        End If


        ' Taken from the list on every request, so a language changed on postback is kept in the
        ' session.
        Session.Item("lang") = ddlLanguages.SelectedValue
        Dim oRegistry As CylaTia.RegistryAccess
        oRegistry = New CylaTia.RegistryAccess
        Dim sLanguageTokens As String
        ' The path is the application directory from the registry plus
        ' "\Webmail-default.net-tokens-", the language code and ".map". For example, "fr" gives
        ' "...\Webmail-default.net-tokens-fr.map".
        sLanguageTokens = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & ddlLanguages.SelectedValue & ".map"

        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokens)
        ' The captions are set on every request because the token object is rebuilt each time.
        chkRemember.Text = oLanguageTokens.GetTokenValue("[ME_TXT-RememberMySettings]")
        btnLogin.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Login]")

        Exit Sub

EH:
        ' Writes a standalone error page and ends the response, so no partial login form is sent.
        Call ReportApplicationError("CylaTia WebMail", "MEWebMail.login", Err.Number, Err.Description)
    End Sub

    ''' <summary>
    ''' Qualifies the user name, validates it through the Login object, records the result in the
    ''' session, then redirects to the mail pages or to Failure.aspx.
    ''' </summary>
    Private Sub ProcessLogin(ByVal sUsername As String, ByVal sPassword As String, ByVal sLangID As String, ByVal sSkin As String)
        '--------------------------------------------------------------------------
        '   Validate Logon Request
        '--------------------------------------------------------------------------
        Dim oLogin As CylaTia.Login
        Dim oMailFolders As CylaTia.MailFolders
        Dim lRet As Long
        Dim sAccount As String
        Dim iAtSymbol As Integer
        Dim lLoginStatus As Long
        oLogin = New CylaTia.Login()

        ' A name that already contains "@" is used as typed. Otherwise the site postoffice is
        ' appended when one is configured, and the bare name is used when none is.
        If InStr(1, sUsername, "@") <> 0 Then
            oLogin.UserName = sUsername
        Else
            If Len(SiteDefaultPostoffice) > 0 Then
                oLogin.UserName = sUsername & "@" & SiteDefaultPostoffice
            Else
                oLogin.UserName = sUsername
            End If
        End If


        oLogin.Password = sPassword
        oLogin.Description = ""
        oLogin.Account = ""
        oLogin.Rights = ""
        ' Status is set to 1 and the other fields are cleared before GetLogin, which is expected
        ' to fill Account and Rights on success.
        oLogin.Status = 1

        ' A result of 1 means success and -1 means the configuration repository could not be read.
        ' Any other value ends in the failure redirect.
        lRet = oLogin.GetLogin()

        ' ReportApplicationError ends the response, so a repository failure never reaches the
        ' session updates below.
        If lRet = -1 Then
            Call ReportApplicationError("CylaTia WebMail", "MEWebMail::oLogin.GetLogin", "ME-WM-002", "Problem Accessing Configuration Repository. Please check Permissions to Configuration Repository")
        End If

        'Put some Logon information into the User Profile
        iAtSymbol = InStr(1, oLogin.UserName, "@")
        lLoginStatus = oLogin.Status

        ' On success the session keeps only the part of the qualified name before "@", so
        ' "name@po" is stored as "name", along with the password and rights.
        If iAtSymbol > 0 And lRet = 1 And Len(sUsername) > 0 Then
            Session.Item("AUTH_USERNAME") = Left(oLogin.UserName, InStr(1, oLogin.UserName, "@") - 1)
            Session.Item("AUTH_PASSWORD") = oLogin.Password
            Session.Item("AUTH_RIGHTS") = oLogin.Rights
            sAccount = oLogin.Account
        Else
            ' On failure the name is stored exactly as typed, which lets Page_Load prefill it next
            ' time.
            Session.Item("AUTH_USERNAME") = sUsername
        End If

        ' Success also needs a non-empty password and user name. The account returned by GetLogin
        ' becomes both AUTH_ACCOUNT and POSTOFFICE, and the service check below uses it.
        If lRet = 1 And Len(sPassword) > 0 And (Len(sUsername) > 0) Then
            Session.Item("AUTH_ACCOUNT") = sAccount

            Session.Item("POSTOFFICE") = sAccount
            Session.Item("VALID") = True
            ' Users whose mailbox service is not enabled are sent to Failure.aspx even with valid
            ' credentials.
            If ServiceEnabled(Session.Item("POSTOFFICE"), Session.Item("AUTH_USERNAME")) Then

                oMailFolders = New CylaTia.MailFolders()
                ' A root path already held in the session is handed to MailFolders before
                ' initialisation. The path it ends up with is then saved back.
                If Len(Session.Item("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMailFolders.PostofficeRootPath = Session.Item("POSTOFFICE_ROOT_PATH")
                End If
                oMailFolders.InitialiseFolders(Session.Item("POSTOFFICE"), Session.Item("AUTH_USERNAME"), Session.Item("AUTH_PASSWORD"))
                Session.Item("POSTOFFICE_ROOT_PATH") = oMailFolders.PostofficeRootPath
                oMailFolders = Nothing

                ' A skin passed in explicitly, as auto-login may do, takes precedence over the
                ' skin list selection.
                If Len(sSkin) <= 0 Then
                    Session.Item("skin") = oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/skins/" & ddlSkins.SelectedValue & "/"
                Else
                    Session.Item("skin") = oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/skins/" & sSkin & "/"
                End If

                ' The offset comes only from the posted form and is stored even when it is empty.
                Session.Item("offset") = Request.Form("offset")
                Session.Item("lang") = sLangID

                ' With a language set, the user goes to that language's forms, for example the
                ' prefix followed by "/default/lang/fr/Forms/default.aspx". Otherwise the redirect
                ' goes to a relative default.aspx.
                If Len(Session.Item("lang")) > 0 Then
                    Response.Redirect(oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/lang/" & Session.Item("lang") & "/Forms/default.aspx")
                Else
                    Response.Redirect("default.aspx")
                End If
            Else
                Response.Redirect("Failure.aspx")
            End If
        Else
            Response.Redirect("Failure.aspx")
        End If
    End Sub
#End Region
#Region "Skins functions"
    ''' <summary>
    ''' Fills the skin list only while no fixed site skin is set.
    ''' </summary>
    Private Function GetDisplaySkins()
        If Len(SiteSkinName) <= 0 Then
            Return DisplaySkins(GetSiteName())
        End If
    End Function

#End Region
    '-------------------------------------------------------------------------
    ' 
    ' Function: ReportApplicationError()
    ' Purpose: Used to report an application error
    ' 
    ' Entry Parameters
    '         Application Name
    '         Function/Method Name
    '         Error Number
    '         Error Description
    ' Exit Parameters
    ' -None
    ' 
    ' Return Value
    ' -None
    '-------------------------------------------------------------------------
    Public Sub ReportApplicationError(ByRef ApplicationName As String, ByRef ModuleName As String, ByRef ErrorNumber As String, ByRef ErrorDescription As String)
        ' Writes a complete HTML error page naming the application, module, number and
        ' description, then calls Response.End to stop further output for this request.
        Response.Write("<HTML><head><META name=""ROBOTS"" content=""NOINDEX,NOFOLLOW"">")
        Response.Write("<META HTTP-EQUIV=""content-type"" CONTENT=""text/html;charset=iso-8859-1"">")
        Response.Write("<title>System Error</title>")
        Response.Write("</head>")
        Response.Write("<BODY BGCOLOR=""#DFDFDF"">")
        Response.Write("<H1>" & ApplicationName & " - System Error</H1><BR>")
        Response.Write("<BR>This service is currently experiencing difficulties.<BR><BR>Our apologies for any inconvenience.<BR><BR>")
        Response.Write("<BR>The following error needs to be rectified:<BR><BR>")
        Response.Write(ApplicationName & " - " & ModuleName & " Error (" & ErrorNumber & ") " & ErrorDescription & ".<BR>")
        Response.Write("To resolve this problem please refer to the <a href=""http://support.example/kb/results.asp?SearchType=Term&search_string=" & Err.Number & """>CylaTia Knowledge Base</a>.")
        Response.Write("</BODY></HTML>")
        Response.End()
    End Sub
    '-------------------------------------------------------------------------
    ' 
    ' Function: GetSkinRootURL()
    ' Purpose: Used to get site skin root URL
    ' 
    ' Entry Parameters
    '         -None
    ' Exit Parameters
    ' -None
    ' 
    ' Return Value
    ' -Skin Root Path
    '-------------------------------------------------------------------------
    Public Function GetSkinRootURL()
        ' Uses the same prefix as the session skin paths but has no trailing slash.
        GetSkinRootURL = oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/skins"
    End Function
    '-------------------------------------------------------------------------
    ' 
    ' Function: ServiceEnabled(ByRef Postoffice As String, ByRef MailBox As String) As Boolean
    ' Purpose: determines if a client has webcylatiad
    ' 
    ' Entry Parameters
    '         Postoffice
    '         Mailbox
    ' Exit Parameters
    ' -None
    ' 
    ' Return Value
    ' -True 
    ' -False
    '-------------------------------------------------------------------------
    Private Function ServiceEnabled(ByRef Postoffice As String, ByRef MailBox As String) As Boolean
        On Error GoTo EH

        Dim oFeatures As Object
        oFeatures = New CylaTia.Features()
        ' True only when GetServiceStatus returns exactly 1. On an error the handler writes the
        ' error page and ends the response. The object is declared as Object, so the call is
        ' resolved at run time.
        ServiceEnabled = oFeatures.GetServiceStatus(Postoffice, MailBox) = 1
        Exit Function
EH:
        Call ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
    End Function
    '-------------------------------------------------------------------------
    ' 
    ' Function: GetSiteName() 
    ' Purpose: Get the site name of the domain. "www.site.com" for example.
    ' 
    ' Entry Parameters
    ' -None
    ' 
    ' Exit Parameters
    ' -None
    ' 
    ' Return Value
    ' -sitename
    '-------------------------------------------------------------------------
    Private Function GetSiteName() As String
        ' The Host header is the key for every per-site lookup on this page. It carries a port
        ' number when the client sends one.
        GetSiteName = Request.ServerVariables("HTTP_HOST")
    End Function
    '-------------------------------------------------------------------------
    ' 
    ' Function: GetSiteSkinName() 
    ' Purpose: Get the skin name configured for the site.
    ' 
    ' Entry Parameters
    ' -None
    ' 
    ' Exit Parameters
    ' -None
    ' 
    ' Return Value
    ' -skinname
    '-------------------------------------------------------------------------
    Private Function GetSiteSkinName() As String
        On Error GoTo EH
        Dim oFeatures As CylaTia.Features

        oFeatures = New CylaTia.Features()

        ' Looks up the fixed skin configured for the requesting host.
        GetSiteSkinName = oFeatures.GetSiteSkinName(GetSiteName())

        oFeatures = Nothing

        Exit Function
EH:
        Call ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
    End Function
    '-------------------------------------------------------------------------
    ' 
    ' Function: GetSiteLangName() 
    ' Purpose: Gets the language of the site. Basically, all postoffices
    '         within the domain use the same language.
    ' 
    ' Entry Parameters
    ' -None
    ' 
    ' Exit Parameters
    ' -None
    ' 
    ' Return Value
    ' -language
    '-------------------------------------------------------------------------
    Private Function GetSiteLangName() As String
        On Error GoTo EH
        Dim oFeatures As CylaTia.Features
        oFeatures = New CylaTia.Features()
        ' The result is lower-cased by Page_Load before it is used as a list value.
        GetSiteLangName = oFeatures.GetSiteLanguage(GetSiteName())
        oFeatures = Nothing
        Exit Function
EH:
        Call ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
    End Function
    '-------------------------------------------------------------------------
    ' 
    ' Function: GetSiteBaseName()
    ' Purpose: Gets base sitename
    ' 
    ' Entry Parameters
    '         -None
    ' 
    ' Exit Parameters
    '         -None
    ' 
    ' Return Value
    '         -base sitename
    '-------------------------------------------------------------------------
    Private Function GetSiteBaseName() As String
        On Error GoTo EH

        Dim oFeatures As CylaTia.Features
        oFeatures = New CylaTia.Features()
        ' Page_Load compares this result with DEFAULT to decide whether site-wide skin and
        ' language apply.
        GetSiteBaseName = oFeatures.GetSiteBaseName(GetSiteName())
        oFeatures = Nothing
        Exit Function
EH:
        Call ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
    End Function

    ''' <summary>
    ''' Returns fixed English text whatever LanguageID is. An unlisted TokenID returns Nothing.
    ''' </summary>
    Private Function GetLanguageToken(ByRef LanguageID As String, ByRef TokenID As String) As String
        Select Case TokenID
            Case "LOGINPROMPT"
                GetLanguageToken = "Login:"

            Case "LOGINMESSAGE"
                GetLanguageToken = "Please enter your Username and password to logon."

            Case "PASSWORDPROMPT"
                GetLanguageToken = "Password:"

            Case "COPYRIGHTMESSAGE"
                GetLanguageToken = "&copy; CylaTia Pty. Ltd., 2001-2003. All rights reserved.<BR>This computer program is protected by copyright law and international treaties.<BR>Unauthorized reproduction or distribution of this program, or any portion of it,<BR>may result in severe civil and criminal penalties."

            Case "BANNERGRAPHIC"
                ' The image path is appended to the session skin path, which already ends with
                ' "/".
                GetLanguageToken = "<IMG src='" & Session.Item("skin") & "cylatia_login.gif'>"
            Case "LANGUAGEPROMPT"
                GetLanguageToken = ""

        End Select

    End Function

    '-------------------------------------------------------------------------
    ' 
    ' Function: DisplaySkins()
    ' Purpose: Command Function to display skins under defined domain
    ' 
    ' Entry Parameters
    '         Sitename
    ' Exit Parameters
    '         -None
    ' 
    ' Return Value
    ' -none
    '-------------------------------------------------------------------------
    Private Function DisplaySkins(ByVal SiteName As String)
        ' AvailableSkins returns skin names separated by tabs, and each piece becomes a list item.
        ' For example, "default" and "blue" joined by a tab give two items. An empty result leaves
        ' the list unchanged.
        Dim sSkins As String, oFeatures As CylaTia.Features
        Dim aReturn() As String

        oFeatures = New CylaTia.Features()
        sSkins = oFeatures.AvailableSkins(SiteName, Server.MapPath(oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/skins"))

        If Len(sSkins) > 0 Then
            aReturn = Split(sSkins, vbTab)
            ddlSkins.DataSource = aReturn
            ddlSkins.DataBind()
        End If
    End Function

    '-------------------------------------------------------------------------
    ' 
    ' Function: DisplayLanguages(ByVal SiteName As String)
    ' Purpose: Command Function to display language under defined domain
    ' 
    ' Entry Parameters
    '         Sitename
    ' Exit Parameters
    '         -None
    ' 
    ' Return Value
    ' -none
    '-------------------------------------------------------------------------
    Public Function DisplayLanguages(ByVal SiteName As String)
        ' Writes a raw select element named LanguageID, the same field auto-login reads. The
        ' option markup from AvailableLanguages is written unchanged.
        Dim sLanguages As String, oFeatures As CylaTia.Features
        oFeatures = New CylaTia.Features()
        sLanguages = oFeatures.AvailableLanguages(SiteName, Server.MapPath(oPaths.GetVirtualDirectoryName(Request, "default", Application.Item("MEWebPath")) & "/default/lang"))
        If Len(sLanguages) > 0 Then
            Response.Write("<tr><td valign=top class=ME_StandardText><b>Language:</b></td><td><select SIZE=3 style=""width:160px"" class=ME_Input name=LanguageID>")
            Response.Write(sLanguages)
            Response.Write("</select></td></tr>")
        End If
    End Function

    ''' <summary>
    ''' Binds each entry's key as the list value (the language code) and its value as the visible
    ''' text. When no data comes back, a single English/"en" item is used instead.
    ''' </summary>
    Private Function FillLanguageDropDownList()
        Dim oFeatures As CylaTia.Features
        Dim osl As SortedList
        oFeatures = New CylaTia.Features
        osl = oFeatures.GetAvailableLangData
        If Not IsNothing(osl) Then
            ddlLanguages.DataSource = osl
            ddlLanguages.DataValueField = "Key"
            ddlLanguages.DataTextField = "Value"
            ddlLanguages.DataBind()
        Else
            ddlLanguages.Items.Add(New ListItem("English", "en"))
        End If
        'put in the default
        ddlLanguages.SelectedValue = "en"
        ' The session language is set here and again after the site or cookie selection, so the
        ' final value reflects the final selection.
        Session.Item("lang") = ddlLanguages.SelectedValue
    End Function

    ''' <summary>
    ''' Orders list items by their visible text without regard to case.
    ''' </summary>
    Private Class ListItemComparer
        Implements System.Collections.IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim listItemX As ListItem = CType(x, ListItem)
            Dim listItemY As ListItem = CType(y, ListItem)

            Dim caseIgnorer As New System.Collections.CaseInsensitiveComparer
            Return caseIgnorer.Compare(listItemX.Text, listItemY.Text)
        End Function
    End Class

    ''' <summary>
    ''' Copies the items into an array that grows by one per item, sorts the array, then replaces
    ''' the list contents. For example, "beta", "Alpha" become "Alpha", "beta".
    ''' </summary>
    Private Sub SortDropDownList(ByVal oDropDownList As DropDownList)
        ' Nothing to sort when the list is empty
        If oDropDownList.Items.Count <= 0 Then
            Return
        End If
        Dim items() As ListItem
        Dim i As Long = 0
        Dim item As ListItem
        For Each item In oDropDownList.Items
            ReDim Preserve items(i)
            items(i) = item
            i += 1
        Next

        Array.Sort(items, New ListItemComparer)

        ' Re-add the list items
        oDropDownList.Items.Clear()
        oDropDownList.Items.AddRange(items)
    End Sub

    ''' <summary>
    ''' Runs after Page_Load on postback, so the postoffice, skin path and captions are already set
    ''' when ProcessLogin is called.
    ''' </summary>
    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        'NOTE: On error resume next is required as the component (and apparently the class shared either worker process is not
        'reliable. Serious bug in the Microsoft code)
        On Error Resume Next
        If chkRemember.Checked = True Then
            ' The cookie is scoped to the server name and expires after 200 days. Its three
            ' subkeys are the ones Page_Load reads back.
            Response.Cookies("MEWebMail-Default").Domain = Request.ServerVariables("SERVER_NAME")
            Response.Cookies("MEWebMail-Default").Expires = Now.AddDays(200)
            Response.Cookies("MEWebMail-Default")("Username") = userID.Value
            Response.Cookies("MEWebMail-Default")("Language") = ddlLanguages.SelectedValue
            Response.Cookies("MEWebMail-Default")("Skin") = ddlSkins.SelectedValue
        Else
            ' Setting the expiry to now tells the browser to drop a cookie saved earlier.
            Response.Cookies("MEWebMail-Default").Expires = Now
        End If
        On Error Resume Next
        ' Credentials are read from the request by field name, while the language and skin come
        ' from the current list selections.
        ProcessLogin(Request("userID"), Request("userPassword"), ddlLanguages.SelectedValue, ddlSkins.SelectedValue)
    End Sub
End Class
