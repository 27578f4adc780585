Imports System.Web.HttpCookie
Imports System.Web.UI.WebControls

Namespace Enterprise
    ''' <summary>
    ''' Login form. It chooses the skin and language for the requesting host, restores remembered
    ''' settings from a cookie and authenticates through the mail library's Login object. On success
    ''' it fills the session and redirects to the language-specific start page.
    ''' </summary>
    Public Class login
        Inherits System.Web.UI.Page

        Protected WithEvents ltBannerGraphics As uscLanguageToken

        Protected WithEvents subform As System.Web.UI.HtmlControls.HtmlForm
        Protected WithEvents ddlLanguages As System.Web.UI.WebControls.DropDownList
        ''' <summary>
        ''' Set only when the host's base name is "ENTERPRISE". While empty, the user chooses the
        ''' skin and language from the dropdowns.
        ''' </summary>
        Private SiteSkinName As String
        Private SiteLanguage As String
        ''' <summary>
        ''' Appended after "@" to usernames typed without a post office.
        ''' </summary>
        Private SiteDefaultPostoffice As String
        Public oLanguageTokens As CylaTia.LanguageTokens
        ''' <summary>
        ''' Default virtual directory, replaced in Page_Load by the value GetVirtualDirectoryName
        ''' works out.
        ''' </summary>
        Private mVirtualDirName As String = "/mewebmail"
        Public oPaths As New CylaTia.WebPath
        Public oUtilities As New CylaTia.Utilities

        Protected WithEvents ddlSkins As System.Web.UI.WebControls.DropDownList

        Protected WithEvents Usclanguagetoken1 As uscLanguageToken
        Protected WithEvents Usclanguagetoken2 As uscLanguageToken
        Protected WithEvents Usclanguagetoken3 As uscLanguageToken
        Protected WithEvents Usclanguagetoken4 As uscLanguageToken
        Protected WithEvents chkRemember As System.Web.UI.WebControls.CheckBox
        Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
        Protected WithEvents btnLogin As System.Web.UI.WebControls.Button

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

        ''' <summary>
        ''' On Error Resume Next covers the whole method, so a failing statement moves on to the
        ''' next one. For example, a cookie value that is missing from a dropdown's list leaves the
        ''' earlier selection in place.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim oFeatures As New CylaTia.Features
            On Error Resume Next
            mVirtualDirName = oPaths.GetVirtualDirectoryName(Request, "enterprise", Application("MEWebPath"))

            ' disable caching of the response
            Response.CacheControl = "no-cache"
            Response.AddHeader("Pragma", "no-cache")
            Response.Expires = 0
            Response.ExpiresAbsolute = Now()

            ' A site configured as "ENTERPRISE" (in any case) fixes both skin and language, taking
            ' them from the site features.
            If UCase(Me.GetSiteBaseName()) = "ENTERPRISE" Then
                SiteSkinName = GetSiteSkinName()
                SiteLanguage = LCase(Me.GetSiteLangName())
            End If

            SiteDefaultPostoffice = oFeatures.GetSitePostoffice(Me.GetSiteName())

            If Me.Page.IsPostBack = False Then

                ' With no fixed skin, ddlSkins is filled from the skins available to the site.
                ' Otherwise the fixed skin is its only item.
                If SiteSkinName = "" Then
                    GetDisplaySkins()
                Else
                    ddlSkins.Items.Add(SiteSkinName)
                    ddlSkins.SelectedValue = SiteSkinName

                End If

                ' Automatic login takes the user ID and password from the posted form, and the
                ' language and skin from any request collection. ProcessLogin ends in a redirect
                ' or an error page, and Exit Sub skips the form setup below.
                If Request("Method") = "Auto" Then
                    ' allow the user to login automatically
                    Dim sCurrentDID As String
                    Dim sCurrentPassword As String
                    Dim sCurrentLanguage As String
                    Dim sCurrentSkin As String

                    sCurrentDID = Request.Form("UserID")
                    sCurrentPassword = Request.Form("Password")
                    sCurrentLanguage = Request("LanguageID")
                    sCurrentSkin = Request("Skin")

                    Call ProcessLogin(sCurrentDID, sCurrentPassword, sCurrentLanguage, sCurrentSkin)
                    Exit Sub

                End If

                ' The language starts as "en" or the site language. Later, a remember-me cookie
                ' can override it.
                FillLanguageDropDownList()

                If SiteLanguage = "" Then
                    ddlLanguages.SelectedValue = "en"
                Else
                    ddlLanguages.SelectedValue = SiteLanguage
                End If

                ' A remember-me cookie restores the username, skin and language, and ticks the
                ' box. Focus then goes to the password when a username was restored.
                If Not IsNothing(Request.Cookies("MEWebMail-Enterprise")) Then
                    On Error Resume Next
                    txtUsername.Text = Request.Cookies("MEWebMail-Enterprise")("Username").ToString
                    ddlSkins.SelectedValue = Request.Cookies("MEWebMail-Enterprise")("Skin")
                    ddlLanguages.SelectedValue = Request.Cookies("MEWebMail-Enterprise")("Language")
                    chkRemember.Checked = True
                    On Error Resume Next
                    If Len(txtUsername.Text) > 0 Then
                        oUtilities.Control_SetFocus(Page, txtPassword)
                    Else
                        oUtilities.Control_SetFocus(Page, txtUsername)
                    End If
                ElseIf Len(Session("AUTH_USERNAME")) > 0 Then
                    txtUsername.Text = Session("AUTH_USERNAME")
                    oUtilities.Control_SetFocus(Page, txtPassword)
                Else
                    oUtilities.Control_SetFocus(Page, txtUsername)
                End If
                oFeatures = Nothing

            End If
            ' determine the skin for this site

            If Len(SiteSkinName) > 0 Then
                ' A fixed site skin wins. Otherwise the request's "skin" cookie is used, but only
                ' if it names an existing folder under the skins directory. Failing both, the
                ' "enterprise" skin folder is used.
                Session("skin") = mVirtualDirName & "/enterprise/skins/" & SiteSkinName & "/"
            Else
                If Len(IIf(IsNothing(Response.Cookies("skin").Value), "", Request.Cookies("skin")?.Value())) > 0 AndAlso IsSubfolderName(mVirtualDirName & "/enterprise/skins", IIf(IsNothing(Response.Cookies("skin").Value), "", Request.Cookies("skin")?.Value())) Then
                    Session("skin") = mVirtualDirName & "/enterprise/skins/" & IIf(IsNothing(Response.Cookies("skin").Value), "", Request.Cookies("skin")?.Value()) & "/"
                Else
                    Session("skin") = mVirtualDirName & "/enterprise/skins/enterprise/"
                End If
            End If

            ' On a postback this is the language chosen in the form. Labels are then localized
            ' from that language's token map.
            Session("lang") = ddlLanguages.SelectedValue
            Dim oRegistry As New CylaTia.RegistryAccess
            Dim strLanguageFolder As String
            strLanguageFolder = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & ddlLanguages.SelectedValue & ".map"
            oLanguageTokens = New CylaTia.LanguageTokens(strLanguageFolder)
            chkRemember.Text = oLanguageTokens.GetTokenValue("[ME_TXT-RememberMySettings]")
            btnLogin.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Login]")

        End Sub

        Function GetSkinRootURL()
            Return mVirtualDirName & "/enterprise/skins"

        End Function

        ''' <summary>
        ''' Accepts only a single folder name that exists under the mapped base URL. It rejects
        ''' empty, ".", "..", any slash, backslash or colon, and any invalid path character. For
        ''' example, "blue" passes if skins\blue exists, while "..\x" fails. Skins and language IDs
        ''' are both checked with it.
        ''' </summary>
        Private Function IsSubfolderName(ByVal sBaseUrl As String, ByVal sName As String) As Boolean
            If Len(sName) = 0 OrElse sName = "." OrElse sName = ".." Then
                Return False
            End If
            If sName.IndexOfAny(New Char() {"/"c, "\"c, ":"c}) >= 0 OrElse sName.IndexOfAny(System.IO.Path.InvalidPathChars) >= 0 Then
                Return False
            End If
            Return System.IO.Directory.Exists(System.IO.Path.Combine(Server.MapPath(sBaseUrl), sName))
        End Function

        Private Sub ProcessLogin(ByVal sUsername As String, ByVal sPassword As String, ByVal sLangID As String, ByVal sSkin As String)
            Dim loginComObject As CylaTia.Login
            Dim sCurrentAccount As String
            Dim lReturnCode As Long
            Dim iPos As Integer
            Dim iCurrentStatus As Long
            Dim oFolders As CylaTia.MailFolders

            'Load the user login...

            loginComObject = New CylaTia.Login
            ' A bare name is qualified with the site's default post office. For example, "user1"
            ' with post office "po1" becomes "user1@po1". A name that already contains "@" is used
            ' as typed.
            If InStr(1, sUsername, "@") <> 0 Then
                'The user name is already in the format userid@postoffice
                loginComObject.UserName = sUsername
            Else
                If Len(SiteDefaultPostoffice) > 0 Then
                    loginComObject.UserName = sUsername & "@" & SiteDefaultPostoffice
                Else
                    loginComObject.UserName = sUsername
                End If

            End If

            loginComObject.Password = sPassword
            loginComObject.Description = ""
            loginComObject.Account = ""
            loginComObject.Rights = ""
            loginComObject.Status = 1

            ' A return code of 1 means success. A return of -1 shows the configuration error page,
            ' and ReportApplicationError ends the response there.
            lReturnCode = loginComObject.GetLogin()

            If (lReturnCode = -1) Then
                Me.ReportApplicationError("CylaTia WebMail", "MEWebMail::oLogin.GetLogin", "ME-WM-002", "Problem Accessing Configuration Repository. Please check Permissions to Configuration Repository")
            End If

            iPos = InStr(1, loginComObject.UserName, "@")
            iCurrentStatus = loginComObject.Status

            ' Success needs the UserName, as held after GetLogin, to contain "@". Only the part
            ' before it is stored, so "user1@po1" gives AUTH_USERNAME "user1". The account itself
            ' comes from the Login object.
            If (iPos > 0 And lReturnCode = 1 And Len(sUsername) > 0) Then
                Session("AUTH_USERNAME") = Left(loginComObject.UserName, InStr(1, loginComObject.UserName, "@") - 1)
                Session("AUTH_PASSWORD") = loginComObject.Password
                Session("AUTH_RIGHTS") = loginComObject.Rights
                sCurrentAccount = loginComObject.Account
            Else
                'Not logged in, so only the entered user name is kept
                Session("AUTH_USERNAME") = sUsername

            End If

            ' A non-empty password is also required here, so an empty password goes to
            ' Failure.aspx even if GetLogin returned 1.
            If (lReturnCode = 1 And Len(sPassword) > 0 And Len(sUsername) > 0) Then

                Session("AUTH_ACCOUNT") = sCurrentAccount
                Session("POSTOFFICE") = sCurrentAccount
                Session("VALID") = True

                ' The mailbox must have its e-mail service enabled before folders are prepared.
                ' Otherwise the user is sent to Failure.aspx.
                If Me.ServiceEnabled(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then

                    oFolders = New CylaTia.MailFolders
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If
                    ' Folders are initialised with the cached post office root path, if there is
                    ' one, and the resulting path is cached for the other pages.
                    oFolders.InitialiseFolders(Session("POSTOFFICE"), Session("AUTH_USERNAME"), Session("AUTH_PASSWORD"))
                    Session("POSTOFFICE_ROOT_PATH") = oFolders.PostofficeRootPath
                    oFolders = Nothing

                    ' A requested skin is used only if it is an existing skin folder; otherwise
                    ' the skin selected in the dropdown is used.
                    If Len(sSkin) <= 0 OrElse Not IsSubfolderName(mVirtualDirName & "/enterprise/skins", sSkin) Then
                        Session("skin") = mVirtualDirName & "/enterprise/skins/" & ddlSkins.SelectedValue & "/"
                    Else
                        Session("skin") = mVirtualDirName & "/enterprise/skins/" & sSkin & "/"
                    End If
                    Session("offset") = Request.Form("offset")
                    ' A language ID that is not an existing folder under lang is dropped. An empty
                    ' language then redirects to default.aspx relative to this page instead of the
                    ' language's Forms folder.
                    If Len(sLangID) > 0 AndAlso Not IsSubfolderName(mVirtualDirName & "/enterprise/lang", sLangID) Then
                        sLangID = ""
                    End If
                    Session("lang") = sLangID

                    If Len(Session("lang")) > 0 Then
                        Response.Redirect(mVirtualDirName & "/enterprise/lang/" & Session("lang") & "/Forms/default.aspx")
                    Else
                        Response.Redirect("default.aspx")
                    End If

                Else
                    Response.Redirect("Failure.aspx")
                End If

            Else ' Username and password not set...
                Response.Redirect("Failure.aspx")
            End If


        End Sub

        ''' <summary>
        ''' Fills ddlSkins as a side effect when no site skin is fixed. The return value is not used
        ''' by Page_Load.
        ''' </summary>
        Private Function GetDisplaySkins()

            If Len(SiteSkinName) > 0 Then

                Return Nothing
            Else
                Return DisplaySkins(Me.GetSiteName)

            End If

        End Function

        ''' <summary>
        ''' Writes a standalone error page with the module, error number and description, plus a
        ''' knowledge-base link keyed by the current Err.Number. Response.End then stops the
        ''' request, so no code after the call runs.
        ''' </summary>
        Public Sub ReportApplicationError(ByRef ApplicationName As String, ByRef ModuleName As String, ByRef ErrorNumber As String, ByRef ErrorDescription As String)

            Response.Write("<HTML><head><META name=""ROBOTS"" content=""NOINDEX,NOFOLLOW"">")
            Response.Write("<META HTTP-EQUIV=""content-type"" CONTENT=""text/html;charset=iso-8859-1"">")
            Response.Write("<title>System Error</title>")
            Response.Write("</head>")
            Response.Write("<BODY BGCOLOR=""#DFDFDF"">")
            Response.Write("<H1>" & ApplicationName & " - System Error</H1><BR>")
            Response.Write("<BR>This service is currently experiencing difficulties.<BR><BR>Our apologies for any inconvenience.<BR><BR>")
            Response.Write("<BR>The following error needs to be rectified:<BR><BR>")
            Response.Write(ApplicationName & " - " & ModuleName & " Error (" & ErrorNumber & ") " & ErrorDescription & ".<BR>")
            Response.Write("To resolve this problem please refer to the <a href=""" & "http://www.cylatia.example/kb/results.asp?SearchType=Term&search_string=" & CStr(Err.Number) & """>" & "CylaTia Knowledge Base" & "</a>.")
            Response.Write("</BODY></HTML>")

            Response.End()

        End Sub

        ''' <summary>
        ''' A service status of exactly 1 means enabled; any other value returns False.
        ''' </summary>
        Private Function ServiceEnabled(ByRef Postoffice As String, ByRef MailBox As String) As Boolean
            On Error Resume Next

            Dim bBrand As Object

            Dim oServices As Object

            oServices = New CylaTia.Features

            If Err.Number <> 0 Then
                Me.ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
            End If
            bBrand = oServices.GetServiceStatus(Postoffice, MailBox)


            ' Pass the e-mail service status to the UI
            If (bBrand = 1) Then
                Return True
            Else
                Return False
            End If

        End Function

        Private Function GetSiteName() As String

            Return Request.ServerVariables("HTTP_HOST") ' Returns name of site. Currently evaluated via HTTP_HOST

        End Function

        ''' <summary>
        ''' Looks up the skin configured for this host under the "Enterprise" key.
        ''' </summary>
        Private Function GetSiteSkinName() As String
            Dim oFeatures As New CylaTia.Features

            If Err.Number <> 0 Then
                Me.ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
            End If

            GetSiteSkinName = oFeatures.GetSiteSkinName(Me.GetSiteName, "Enterprise")

            oFeatures = Nothing

        End Function

        ''' <summary>
        ''' Returns the language configured for this host. Page_Load lower-cases it to match the
        ''' dropdown values.
        ''' </summary>
        Private Function GetSiteLangName() As String
            On Error Resume Next

            Dim oFeatures As New CylaTia.Features

            If Err.Number <> 0 Then
                Me.ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
            End If

            GetSiteLangName = oFeatures.GetSiteLanguage(Me.GetSiteName)

            oFeatures = Nothing

        End Function

        ''' <summary>
        ''' Page_Load compares this base name with "ENTERPRISE" to decide whether the skin and
        ''' language are fixed by the site.
        ''' </summary>
        Private Function GetSiteBaseName() As String
            On Error Resume Next

            Dim oFeatures As New CylaTia.Features

            If Err.Number <> 0 Then
                Me.ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
            End If

            GetSiteBaseName = oFeatures.GetSiteBaseName(Me.GetSiteName)

            oFeatures = Nothing

        End Function

        ''' <summary>
        ''' Returns fixed English text for the known token IDs. The banner token builds an image tag
        ''' from the session skin. Unknown IDs fall through and return Nothing.
        ''' </summary>
        Private Function GetLanguageToken(ByRef LanguageID As String, ByRef TokenID As Object) As String

            Select Case TokenID

                Case "LOGINPROMPT"
                    Return "Login:"
                Case "LOGINMESSAGE"
                    Return "Please enter your Username and password to logon."
                Case "PASSWORDPROMPT"
                    Return "Password:"
                Case "COPYRIGHTMESSAGE"
                    Return "&copy; CylaTia Pty. Ltd., 2001-2003. All rights reserved.<BR>This computer program is protected by copyright law and international treaties.<BR>Unauthorized reproduction or distribution of this program, or any portion of it,<BR>may result in severe civil and criminal penalties."
                Case "BANNERGRAPHIC"
                    Return "<IMG src='" & Session("skin") & "cylatia_login.gif'>"
                Case "LANGUAGEPROMPT"
                    Return ""

            End Select

        End Function

        ''' <summary>
        ''' AvailableSkins returns skin names separated by tabs. Several names are data-bound into
        ''' ddlSkins; a single name is added directly.
        ''' </summary>
        Private Function DisplaySkins(ByVal SiteName As String)
            Dim oFeatures As New CylaTia.Features
            Dim strReturnList As String
            Dim arrSkinData() As String




            strReturnList = oFeatures.AvailableSkins(SiteName, Server.MapPath(mVirtualDirName & "/enterprise/skins"))

            If Len(strReturnList) > 0 Then

                arrSkinData = Split(strReturnList, Chr(9))

                If arrSkinData.Length > 1 Then
                    ddlSkins.DataSource = arrSkinData
                    ddlSkins.DataBind()
                Else
                    ddlSkins.Items.Add(arrSkinData(0))
                End If


                ' InStr returns 0 when the text is absent, so both conditions hold and both
                ' selections are attempted in turn. A value not in the list raises an error that
                ' is skipped. When both spellings exist, "Enterprise" is the one left selected.
                On Error Resume Next
                If InStr(1, strReturnList, "enterprise") >= 0 Then
                    ddlSkins.SelectedValue = "enterprise"
                End If
                On Error Resume Next
                If InStr(1, strReturnList, "Enterprise") >= 0 Then
                    ddlSkins.SelectedValue = "Enterprise"
                End If

            End If

        End Function

        ''' <summary>
        ''' Writes a list box named LanguageID straight into the response, using option markup that
        ''' the features object supplies. Automatic login reads that same name from the request.
        ''' </summary>
        Function DisplayLanguages(ByVal SiteName As String)

            Dim oFeatures As New CylaTia.Features
            Dim sLanguageList As String

            ' Set the value in the section on the top of the screen

            sLanguageList = oFeatures.AvailableLanguages(SiteName, Server.MapPath(mVirtualDirName & "/enterprise/lang"))

            If Len(sLanguageList) > 0 Then
                Response.Write("<tr><td valign=top class=ME_StandardText><b>Language:</b></td><td><select SIZE=3 style=""width:160px"" class=ME_Input name=LanguageID>")
                Response.Write(sLanguageList)
                Response.Write("</select></td></tr>")
            End If

        End Function

        ''' <summary>
        ''' Orders list items by their display text, ignoring case. SortDropDownList uses it.
        ''' </summary>
        Private Class ListItemComparer
            Implements IComparer
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements _
              IComparer.Compare
                Dim itemX As System.Web.UI.WebControls.ListItem = _
                  CType(x, System.Web.UI.WebControls.ListItem)
                Dim itemY As System.Web.UI.WebControls.ListItem = _
                  CType(y, System.Web.UI.WebControls.ListItem)
                Dim c As CaseInsensitiveComparer = New CaseInsensitiveComparer()
                Return c.Compare(itemX.Text, itemY.Text)
            End Function
        End Class 'ListItemComparer

        ''' <summary>
        ''' Binds language codes (keys) as item values and display names (values) as item text. If
        ''' there is no data, English with "en" is used. "en" is always selected and stored in the
        ''' session; Page_Load may replace it afterwards.
        ''' </summary>
        Private Function FillLanguageDropDownList()
            Dim oFeatures As CylaTia.Features = New CylaTia.Features()
            Dim oSortedList As System.Collections.SortedList = oFeatures.GetAvailableLangData()
            If Not IsNothing(oSortedList) Then
                ddlLanguages.DataSource = oSortedList
                ddlLanguages.DataValueField = "Key"
                ddlLanguages.DataTextField = "Value"
                ddlLanguages.DataBind()
            Else
                ddlLanguages.Items.Add(New ListItem("English", "en"))
            End If
            ddlLanguages.SelectedValue = "en"
            Session("lang") = ddlLanguages.SelectedValue

        End Function

        ''' <summary>
        ''' Copies the items into an array, growing it one slot per item, then sorts it by text and
        ''' replaces the list's items. An empty list returns early, before the array is ever
        ''' created.
        ''' </summary>
        Private Sub SortDropDownList(ByVal oDropDownList As DropDownList)
            Dim sortMe() As System.Web.UI.WebControls.ListItem, i As Long
            Dim item As System.Web.UI.WebControls.ListItem

            If oDropDownList.Items.Count <= 0 Then
                Exit Sub
            End If


            For Each item In oDropDownList.Items
                ReDim Preserve sortMe(i)
                sortMe(i) = item
                i = i + 1
            Next

            System.Array.Sort(sortMe, New ListItemComparer())


            oDropDownList.Items.Clear()
            oDropDownList.Items.AddRange(sortMe)

        End Sub

        Private Sub ddlLanguages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlLanguages.SelectedIndexChanged

        End Sub

        ''' <summary>
        ''' Page_Load has already set the session skin and language for this postback, and
        ''' ProcessLogin may replace both. Ticking the box saves the username, language and skin
        ''' (not the password) in a 200-day cookie for this server name. Unticking it expires the
        ''' cookie now, which removes it from the browser.
        ''' </summary>
        Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
            On Error Resume Next
            If chkRemember.Checked = True Then
                Response.Cookies("MEWebMail-Enterprise").Domain = Request.ServerVariables("SERVER_NAME")
                Response.Cookies("MEWebMail-Enterprise").Expires = Now.AddDays(200)
                Response.Cookies("MEWebMail-Enterprise")("Username") = txtUsername.Text
                Response.Cookies("MEWebMail-Enterprise")("Language") = ddlLanguages.SelectedValue
                Response.Cookies("MEWebMail-Enterprise")("Skin") = ddlSkins.SelectedValue
            Else
                Response.Cookies("MEWebMail-Enterprise").Expires = Now
            End If
            On Error Resume Next
            ProcessLogin(txtUsername.Text, txtPassword.Text, ddlLanguages.SelectedValue, ddlSkins.SelectedValue)
        End Sub
    End Class

End Namespace
