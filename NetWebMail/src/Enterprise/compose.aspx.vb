Namespace Enterprise
''' <summary>
''' Page for writing, replying to, forwarding and re-editing mail drafts. On the first request of a
''' visit, Page_Load picks one of three body editors and fills the form according to the Mode query
''' value. Postbacks only re-run the shared setup; the click handlers then hand the request to other
''' pages with Server.Transfer. The draft's ID travels between these steps in Session("MessageID").
''' </summary>
Public Class compose
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Public so the page markup can read it. It is taken from Session("AllowNewWindows") when that
    ''' is set, and otherwise from a system option. It decides whether Cancel closes the browser
    ''' window or transfers back to List.aspx.
    ''' </summary>
    Public bAllowNewWindows As Boolean
    ''' <summary>
    ''' The user's message format string, for example "TEXT", "HTML" or "HTML-PINEDIT". Page_Load
    ''' derives HTMLFormattingEnabled and UsePinEdit from it, and the click handlers pass it on in
    ''' their transfer URLs.
    ''' </summary>
    Public MsgFormat As String
    ''' <summary>
    ''' Used only to find the application's shared FreeTextBox support folder when the current skin
    ''' has none of its own.
    ''' </summary>
    Public oPaths As New CylaTia.WebPath
    ''' <summary>
    ''' Holds the folder the source message is read from during first-load setup. Page_Load resets
    ''' it to "\Drafts" at the end of every request, so the click handlers, which run after
    ''' Page_Load, always see "\Drafts".
    ''' </summary>
    Private RelativeFolderPath As String
    ''' <summary>
    ''' gPostOffice, gUserName and gPassword are copied from the session on every request and given
    ''' to every MailMessage this page creates; gPostOffice and gUserName also key the From-address
    ''' lookup and GetSessionKey.
    ''' </summary>
    Private gPostOffice As String
    Private gUserName As String
    Private gPassword As String
    ''' <summary>
    ''' Starts as Request("ID"). Reply, ReplyAll, Forward and new messages replace it with a fresh
    ''' unique ID, and Compose and Save keep the draft's ID. It is then stored in
    ''' Session("MessageID"), which is the only way the Send, Attachments and Save handlers learn
    ''' which draft to act on.
    ''' </summary>
    Private MessageID As String
    Private bHasAttachments As Boolean
    ''' <summary>
    ''' Sender of the loaded message. FillAndSelectFromAddress selects this address in the From list
    ''' when it matches one of the user's addresses.
    ''' </summary>
    Private From As String
    ''' <summary>
    ''' ToRecipients and CCRecipients hold the source message's lists after HTML-decoding and
    ''' StripAddressList; they feed the reply prefix, and ReplyAll also uses CCRecipients as the new
    ''' Cc.
    ''' </summary>
    Private ToRecipients As String
    Private CCRecipients As String
    Private ReplyTo As String
    ''' <summary>
    ''' The FrmMsg* fields are the values that end up in the form controls; each mode branch fills
    ''' them and the block at the end of the first-load section copies them into the text boxes and
    ''' editor.
    ''' </summary>
    Private FrmMsgBcc As String
    Private FrmMsgCc As String
    Private FrmMsgFrom As String
    Private FrmMsgSubject As String
    Private FrmMsgTo As String
    Private FrmMsgBody As String
    ''' <summary>
    ''' X-Priority value for the priority list; when it is empty after the mode branch it becomes
    ''' "3" (Normal).
    ''' </summary>
    Private FrmPriority As String
    Private Subject As String
    Private Received As String
    Private Body As String
    Private Recipient As String
    ''' <summary>
    ''' The user's DefaultAddress option; FillAndSelectFromAddress selects it when From does not
    ''' match, and adds it alone when no address map entries exist.
    ''' </summary>
    Private gDefaultAddress As String


    ''' <summary>
    ''' HTMLFormattingEnabled and UsePinEdit together select the body editor: both true gives
    ''' pinEditor, HTML only gives freeTextBox, and neither gives the plain txtMsgBody. UsePinEdit
    ''' is only ever set inside the HTML branch, so it stays False for plain text.
    ''' </summary>
    Public HTMLFormattingEnabled As Boolean
    Public UsePinEdit As Boolean

    ''' <summary>
    ''' Loaded on each request from a per-language .map file and set to Nothing once first-load
    ''' setup has finished using it.
    ''' </summary>
    Private oLanguageTokens As CylaTia.LanguageTokens
    Public oUtilities As CylaTia.Utilities
    ''' <summary>
    ''' Created on demand in GetSessionKey.
    ''' </summary>
    Private oSecurity As CylaTia.Security
    Protected WithEvents lbtSend As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtAttachmentsDetails As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtAttachmentsTop As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtSaveAsDraft As System.Web.UI.WebControls.LinkButton
    Protected WithEvents imgSend As System.Web.UI.WebControls.Image
    Protected WithEvents imgCancel As System.Web.UI.WebControls.Image
    Protected WithEvents imgSaveAsDraft As System.Web.UI.WebControls.Image
    Protected WithEvents imgAttachments As System.Web.UI.WebControls.Image
    Protected WithEvents litWindowTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents ddlPriority As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkNotify As System.Web.UI.WebControls.CheckBox
    Protected WithEvents ddlMsgFrom As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlAttachments As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtMsgTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgCc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgBcc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgBody As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Only one body editor and at most one spell launcher stay in use per request. Page_Load hides
    ''' the others and sets their fields to Nothing, so any later code touching an unchosen editor
    ''' field would throw a NullReferenceException; GetMsgBodyText follows the same flags for this
    ''' reason.
    ''' </summary>
    Protected WithEvents pinEditor As Solberix.Components.Web.pinEdit.pinEdit
    Protected WithEvents rapidSpellWebLauncher As Com.Keyoti.RapidSpell.RapidSpellWebLauncher
    Protected WithEvents rapidSpellWebLauncherFTB As Com.Keyoti.RapidSpell.RapidSpellWebLauncher
    Protected WithEvents freeTextBox As FreeTextBoxControls.FreeTextBox

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Page_Load, so the designer setup is done before any control is configured.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included. It checks the login, disables caching, loads
    ''' settings and tokens, and chooses the editor. On the first request only it fills the form
    ''' according to Mode. It always ends by fixing the folder to "\Drafts". The click handlers
    ''' depend on the fields set here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oOptions As New CylaTia.Options()
        Dim oWebPath As New CylaTia.WebPath()
        Dim oReconnect As New CylaTia.Reconnect
        Dim loginPath As String
        ' An empty AUTH_USERNAME means the session has expired. Response.Redirect with only a URL
        ' ends the response, so the rest of the method does not run; if no forms path is found,
        ' the method carries on.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            loginPath = oWebPath.GetFormsWebPath(Me.Request)
            If Not IsNothing(loginPath) Then
                oWebPath = Nothing
                Response.Redirect(loginPath + "Timeout.aspx")
            End If
        End If

        ' These four settings stop browsers and proxies from caching the compose form, so going
        ' back or reloading requests a fresh copy instead of showing stale field values.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        gPostOffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        ' May be empty for a brand-new message; the default branch then generates an ID.
        MessageID = Request("ID")
        oUtilities = New CylaTia.Utilities()
        'Get the Language Tokens
        Dim oRegistry As New CylaTia.RegistryAccess()
        ' The tokens file is built from the application directory and the session language; for
        ' lang "DE" the name ends in "\Webmail-enterprise.net-tokens-DE.map".
        Dim sAppDir As String = oRegistry.GetRegistryString _
                                    ("SOFTWARE\CylaTia\CylaTia", "Application Directory")
        Dim sLanguageTokensFile As String = sAppDir + "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensFile)

        ' Handle any keep-alives
        Dim sReconnectPage As String = oWebPath.GetFormsWebPath(Request) + "Reconnect.aspx"
        ' Registers the keep-alive with the session timeout, the Reconnect.aspx URL, a localized
        ' warning text and a sound file taken from the current skin folder.
        oReconnect.KeepAlive(Page, Session.Timeout, sReconnectPage, oLanguageTokens.GetTokenValue("[ME_TXT-YourSessionIsAboutToTimeOut...]"), Session("skin") & "newemail.wav")
        ' A non-empty session value wins over the system option, and only "1" counts as true.
        ' Unlike MsgFormat, the looked-up option is not written back to the session.
        If Len(Session("AllowNewWindows")) > 0 Then
            bAllowNewWindows = (Session("AllowNewWindows") = "1")
        Else
            bAllowNewWindows = (oOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1")
        End If
        If Len(Session("MsgFormat")) > 0 Then
            MsgFormat = Session("MsgFormat")
        Else
            MsgFormat = oOptions.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "TEXT", "")
        End If

        ' InStr returns a position, so any non-zero match is True. For "html-pinedit", the
        ' upper-cased text contains "HTML", Split gives "html" and "pinedit", and tokens(1)
        ' upper-cased is "PINEDIT", so pinEditor is used. "HTML" alone yields one token,
        ' UsePinEdit stays False, and freeTextBox is used.
        If InStr(UCase(MsgFormat), "HTML") Then
            HTMLFormattingEnabled = True
            Dim tokens() As String = Split(MsgFormat, "-")

            ' Is Pinedit enabled ?
            If tokens.Length > 1 Then
                If UCase(tokens(1)) = "PINEDIT" Then
                    UsePinEdit = True
                Else
                    UsePinEdit = False
                End If
            End If
        Else
            HTMLFormattingEnabled = False
        End If

        Session("MsgFormat") = MsgFormat

        ' The pinEditor license and toolbar layout are only assigned when that editor is chosen,
        ' before its field might otherwise be cleared below.
        If UsePinEdit Then
            pinEditor.LicenseKey = "YOUR-PINEDIT-LICENSE-KEY"
            pinEditor.Toolbar = "T01SE04SE0576SE64SE060708SE0910SE11601213141516175767;T5620212223242526SE27282930SE31323334SE18SE3536;T48686958"
        End If

        ' Hides and releases every control not needed for the chosen editor. In the FreeTextBox
        ' case, freeTextBox is made visible later, in the first-load block.
        If HTMLFormattingEnabled Then
            rapidSpellWebLauncher.Visible = False
            rapidSpellWebLauncher = Nothing
            txtMsgBody.Visible = False

            If UsePinEdit Then
                pinEditor.Visible = True
                freeTextBox.Visible = False
                freeTextBox = Nothing
                rapidSpellWebLauncherFTB.Visible = False
                rapidSpellWebLauncherFTB = Nothing
            Else
                pinEditor.Visible = False
                pinEditor = Nothing
            End If
        Else
            pinEditor.Visible = False
            pinEditor = Nothing
            freeTextBox.Visible = False
            freeTextBox = Nothing
            txtMsgBody.Visible = True
        End If
        ' Everything below is first-request setup. On postbacks the controls keep their posted and
        ' view-state values, and only the click handlers act.
        If Not (Me.IsPostBack) Then
            ' Saves the caller's list page, sort and filter so that Cancel can return to the same
            ' list view.
            If Not IsNothing(Request("Page")) Then
                Session("Page") = Request("Page")
            End If
            If Not IsNothing(Request("SortMode")) Then
                Session("SortMode") = Request("SortMode")
            End If
            If Not IsNothing(Request("FilteredView")) Then
                Session("FilteredView") = Request("FilteredView")
            End If
            If HTMLFormattingEnabled Then
                If Not UsePinEdit Then

                    ' The spell launcher license key is read from the appSettings entry
                    ' "rsweb-license-key".
                    rapidSpellWebLauncherFTB.LicenseKey = System.Configuration.ConfigurationSettings.AppSettings("rsweb-license-key")
                    Dim sHideWebLauncher As String
                    ' The launcher control itself is hidden in the browser by a startup script,
                    ' because in FreeTextBox mode spell checking is started from the toolbar
                    ' button built below.
                    sHideWebLauncher = "<script language=JavaScript>"
                    sHideWebLauncher = sHideWebLauncher & "document.all.rapidSpellWebLauncherFTB.style.visibility=""hidden"""
                    sHideWebLauncher = sHideWebLauncher & "</script>"
                    RegisterStartupScript("HideRSWebLauncher", sHideWebLauncher)

                    freeTextBox.Visible = True
                    ' Turning off string-based toolbar generation makes the editor use only the
                    ' five toolbars assembled by hand below.
                    freeTextBox.AutoGenerateToolbarsFromString = False
                    freeTextBox.ToolbarStyleConfiguration = FreeTextBoxControls.ToolbarStyleConfiguration.OfficeXP
                    freeTextBox.ToolbarImagesLocation = FreeTextBoxControls.ResourceLocation.SupportFolderRelative
                    ' Editor colours come from the ME_FreeTextBox rule in the skin's me.css; the
                    ' "background-color" and "background-tab-off" values are converted with
                    ' ColorTranslator.FromHtml.
                    Dim oCSS As New CylaTia.CSS.CSS
                    oCSS.Load(Server.MapPath(Session("skin") & "me.css"))
                    freeTextBox.BackColor = System.Drawing.ColorTranslator.FromHtml(oCSS.GetAttribute("ME_FreeTextBox", "background-color"))
                    freeTextBox.GutterBackColor = System.Drawing.ColorTranslator.FromHtml(oCSS.GetAttribute("ME_FreeTextBox", "background-tab-off"))
                    ' delete.gif serves as a probe file: if the skin contains it, the skin's own
                    ' Editor/FreeTextBox folder is used, otherwise the shared FreeTextBox folder
                    ' under the application's virtual directory.
                    Dim sFreeTextEditorImage As String = Session("skin") & "Editor/FreeTextBox/images/delete.gif"
                    If oUtilities.FileExists(Server.MapPath(sFreeTextEditorImage)) = True Then
                        freeTextBox.SupportFolder = Session("skin") & "Editor/FreeTextBox/"
                    Else
                        freeTextBox.SupportFolder = oPaths.GetVirtualDirectoryName(Request, "enterprise", Application("MEWebPath")) + "/FreeTextBox/"
                    End If

                    ' Add the Spellcheck Button
                    Dim oSpellCheck As New FreeTextBoxControls.ToolbarButton
                    oSpellCheck.ButtonImage = "spellcheck"
                    oSpellCheck.Title = oLanguageTokens.GetTokenValue("[ME_TXT-CheckSpelling]")
                    oSpellCheck.ScriptBlock = "popUpCheckSpelling" & rapidSpellWebLauncherFTB.ID & "('rapidSpellWL');"

                    ' oToolbar2 is filled first, but the toolbars are added to the editor in the
                    ' order oToolbar to oToolbar5, so the print, spelling and clipboard bar
                    ' appears first.
                    Dim oToolbar As New FreeTextBoxControls.Toolbar
                    Dim oToolbar2 As New FreeTextBoxControls.Toolbar
                    Dim oToolbar3 As New FreeTextBoxControls.Toolbar
                    Dim oToolbar4 As New FreeTextBoxControls.Toolbar
                    Dim oToolbar5 As New FreeTextBoxControls.Toolbar

                    ' Paragraph and font menus
                    oToolbar2.Items.Add(New FreeTextBoxControls.ParagraphMenu())
                    oToolbar2.Items.Add(New FreeTextBoxControls.FontFacesMenu())
                    oToolbar2.Items.Add(New FreeTextBoxControls.FontSizesMenu())
                    ' Font colors
                    oToolbar2.Items.Add(New FreeTextBoxControls.FontForeColorsMenu())
                    oToolbar2.Items.Add(New FreeTextBoxControls.FontForeColorPicker())
                    oToolbar2.Items.Add(New FreeTextBoxControls.FontBackColorsMenu())
                    oToolbar2.Items.Add(New FreeTextBoxControls.FontBackColorPicker())

                    ' Print/preview, cut/copy/paste, undo/redo
                    oToolbar.Items.Add(New FreeTextBoxControls.Print())
                    oToolbar.Items.Add(New FreeTextBoxControls.Preview())
                    oToolbar.Items.Add(New FreeTextBoxControls.ToolbarSeparator())
                    oToolbar.Items.Add(oSpellCheck)
                    oToolbar.Items.Add(New FreeTextBoxControls.ToolbarSeparator())
                    oToolbar.Items.Add(New FreeTextBoxControls.Cut())
                    oToolbar.Items.Add(New FreeTextBoxControls.Copy())
                    oToolbar.Items.Add(New FreeTextBoxControls.Paste())
                    oToolbar.Items.Add(New FreeTextBoxControls.Delete())
                    oToolbar.Items.Add(New FreeTextBoxControls.ToolbarSeparator())
                    oToolbar.Items.Add(New FreeTextBoxControls.Undo())
                    oToolbar.Items.Add(New FreeTextBoxControls.Redo())

                    ' Bold/Italic etc
                    oToolbar3.Items.Add(New FreeTextBoxControls.Bold())
                    oToolbar3.Items.Add(New FreeTextBoxControls.Italic())
                    oToolbar3.Items.Add(New FreeTextBoxControls.Underline())
                    oToolbar3.Items.Add(New FreeTextBoxControls.StrikeThrough())
                    oToolbar3.Items.Add(New FreeTextBoxControls.SuperScript())
                    oToolbar3.Items.Add(New FreeTextBoxControls.SubScript())
                    oToolbar3.Items.Add(New FreeTextBoxControls.RemoveFormat())

                    ' Justification left/right, numbering
                    oToolbar4.Items.Add(New FreeTextBoxControls.JustifyLeft())
                    oToolbar4.Items.Add(New FreeTextBoxControls.JustifyRight())
                    oToolbar4.Items.Add(New FreeTextBoxControls.JustifyCenter())
                    oToolbar4.Items.Add(New FreeTextBoxControls.JustifyFull())
                    oToolbar4.Items.Add(New FreeTextBoxControls.ToolbarSeparator())
                    oToolbar4.Items.Add(New FreeTextBoxControls.BulletedList())
                    oToolbar4.Items.Add(New FreeTextBoxControls.NumberedList())
                    oToolbar4.Items.Add(New FreeTextBoxControls.Indent())
                    oToolbar4.Items.Add(New FreeTextBoxControls.Outdent())
                    oToolbar4.Items.Add(New FreeTextBoxControls.ToolbarSeparator())
                    oToolbar4.Items.Add(New FreeTextBoxControls.CreateLink())
                    oToolbar4.Items.Add(New FreeTextBoxControls.Unlink())
                    oToolbar4.Items.Add(New FreeTextBoxControls.InsertImage())

                    ' Table toolbar
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertTable())
                    oToolbar5.Items.Add(New FreeTextBoxControls.EditTable())
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertTableRowBefore())
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertTableRowAfter())
                    oToolbar5.Items.Add(New FreeTextBoxControls.DeleteTableRow())
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertTableColumnBefore())
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertTableColumnAfter())
                    oToolbar5.Items.Add(New FreeTextBoxControls.DeleteTableColumn())

                    oToolbar5.Items.Add(New FreeTextBoxControls.ToolbarSeparator())
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertRule())
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertDate())
                    oToolbar5.Items.Add(New FreeTextBoxControls.InsertTime())
                    oToolbar5.Items.Add(New FreeTextBoxControls.SelectAll())

                    ' The display order of the toolbars follows these Add calls.
                    freeTextBox.Toolbars.Add(oToolbar)
                    freeTextBox.Toolbars.Add(oToolbar2)
                    freeTextBox.Toolbars.Add(oToolbar3)
                    freeTextBox.Toolbars.Add(oToolbar4)
                    freeTextBox.Toolbars.Add(oToolbar5)

                    Dim sConfigurationFolder As String

                    ' Dictionary paths are built under the configuration directory read from the
                    ' registry.
                    sConfigurationFolder = oRegistry.GetRegistryString _
                                        ("SOFTWARE\CylaTia\CylaTia", "Configuration Directory")

                    ' UCase makes the language check case-insensitive, so "de" and "DE" both
                    ' match. DE, ES and FR set the main and user dictionaries, the GUI and parser
                    ' language and the editor culture; the IT case assigns only the GUI and parser
                    ' languages and the culture. Any other value, an empty one included, falls
                    ' through to US English.
                    Select Case UCase(Session("lang"))
                        Case "DE"
                            rapidSpellWebLauncherFTB.DictFile = sConfigurationFolder + "\dictionaries\German\german.dict"
                            rapidSpellWebLauncherFTB.UserDictionaryFile = sConfigurationFolder + "\dictionaries\German\german.dict"
                            rapidSpellWebLauncherFTB.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.German
                            rapidSpellWebLauncherFTB.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.German
                            freeTextBox.Language = "de-DE"
                        Case "ES"
                            rapidSpellWebLauncherFTB.DictFile = sConfigurationFolder + "\dictionaries\Spanish\spanish.dict"
                            rapidSpellWebLauncherFTB.UserDictionaryFile = sConfigurationFolder + "\dictionaries\Spanish\spanish.dict"
                            rapidSpellWebLauncherFTB.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.Spanish
                            rapidSpellWebLauncherFTB.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.Spanish
                            freeTextBox.Language = "es-ES"
                        Case "FR"
                            rapidSpellWebLauncherFTB.DictFile = sConfigurationFolder + "\dictionaries\French\french.dict"
                            rapidSpellWebLauncherFTB.UserDictionaryFile = sConfigurationFolder + "\dictionaries\French\french.dict"
                            rapidSpellWebLauncherFTB.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.French
                            rapidSpellWebLauncherFTB.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.French
                            freeTextBox.Language = "fr-FR"
                        Case "IT"
                            rapidSpellWebLauncherFTB.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.Italian
                            rapidSpellWebLauncherFTB.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.Italian
                            freeTextBox.Language = "it-IT"

                        Case Else
                            rapidSpellWebLauncherFTB.DictFile = sConfigurationFolder + "\dictionaries\US-English\us-english-v2-whole.dict"
                            rapidSpellWebLauncherFTB.UserDictionaryFile = sConfigurationFolder + "\dictionaries\US-English\us-english-v2-whole.dict"
                            rapidSpellWebLauncherFTB.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.USEnglish
                            rapidSpellWebLauncherFTB.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.USEnglish
                            freeTextBox.Language = "en-US"
                    End Select
                End If
            Else
                'plain text email : use spellcheck
                rapidSpellWebLauncher.LicenseKey = System.Configuration.ConfigurationSettings.AppSettings("rsweb-license-key")
                rapidSpellWebLauncher.ToolTip = oLanguageTokens.GetTokenValue("[ME_TXT-CheckSpelling]")
                rapidSpellWebLauncher.WarnDuplicates = True
                Dim buttonSpell As Com.Keyoti.RapidSpell.RSButton
                buttonSpell = rapidSpellWebLauncher.Button
                buttonSpell.CssClass = "ME_Button"
                buttonSpell.Value = oLanguageTokens.GetTokenValue("[ME_TXT-CheckSpelling]")

                Dim sConfigurationFolder As String

                sConfigurationFolder = oRegistry.GetRegistryString _
                                    ("SOFTWARE\CylaTia\CylaTia", "Configuration Directory")
                ' Same language mapping as the FreeTextBox branch, without an editor culture to
                ' set.
                Select Case UCase(Session("lang"))
                    Case "DE"
                        rapidSpellWebLauncher.DictFile = sConfigurationFolder + "\dictionaries\German\german.dict"
                        rapidSpellWebLauncher.UserDictionaryFile = sConfigurationFolder + "\dictionaries\German\german.dict"
                        rapidSpellWebLauncher.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.German
                        rapidSpellWebLauncher.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.German
                    Case "ES"
                        rapidSpellWebLauncher.DictFile = sConfigurationFolder + "\dictionaries\Spanish\spanish.dict"
                        rapidSpellWebLauncher.UserDictionaryFile = sConfigurationFolder + "\dictionaries\Spanish\spanish.dict"
                        rapidSpellWebLauncher.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.Spanish
                        rapidSpellWebLauncher.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.Spanish
                    Case "FR"
                        rapidSpellWebLauncher.DictFile = sConfigurationFolder + "\dictionaries\French\french.dict"
                        rapidSpellWebLauncher.UserDictionaryFile = sConfigurationFolder + "\dictionaries\French\french.dict"
                        rapidSpellWebLauncher.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.French
                        rapidSpellWebLauncher.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.French
                    Case "IT"
                        rapidSpellWebLauncher.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.Italian
                        rapidSpellWebLauncher.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.Italian

                    Case Else
                        rapidSpellWebLauncher.DictFile = sConfigurationFolder + "\dictionaries\US-English\us-english-v2-whole.dict"
                        rapidSpellWebLauncher.UserDictionaryFile = sConfigurationFolder + "\dictionaries\US-English\us-english-v2-whole.dict"
                        rapidSpellWebLauncher.GuiLanguage = Com.Keyoti.RapidSpell.LanguageType.USEnglish
                        rapidSpellWebLauncher.LanguageParser = Com.Keyoti.RapidSpell.LanguageType.USEnglish
                End Select
            End If
            ' Puts the cursor in the To box when the page opens.
            oUtilities.Control_SetFocus(Page, txtMsgTo)

            ' Session("skin") is a path prefix, so each image URL is the skin folder followed by
            ' the file name.
            imgSend.ImageUrl = Session("skin") & "send.gif"
            imgCancel.ImageUrl = Session("skin") & "cancel.gif"
            imgSaveAsDraft.ImageUrl = Session("skin") & "save.gif"
            imgAttachments.ImageUrl = Session("skin") & "attachments_off.gif"

            ' The priority items must exist before any SelectedValue is set, which happens in the
            ' Save branch and again at SelectMessagePriority below.
            FillMessagePriorityDropDownList()
            ' Mode selects how the form is filled: Reply, ReplyAll or Forward start a new draft
            ' from an existing message, Compose reopens a draft, Save stores the posted form and
            ' reloads it, and anything else starts a blank message.
            Dim CompMode As String = Request("Mode")
            If CompMode = "Reply" Then
                'Get message details into here...
                Dim oMsg As New CylaTia.Messages.MailMessage()
                oMsg.Postoffice = gPostOffice
                oMsg.UserName = gUserName
                oMsg.Password = gPassword
                oMsg.MessageID = MessageID
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If
                ' A missing Folder defaults to "\Drafts" here; only Forward defaults to "\Inbox".
                If Request("Folder") = "" Then
                    RelativeFolderPath = "\Drafts"
                Else
                    RelativeFolderPath = Request("Folder")
                End If
                oMsg.RelativeFolderPath = RelativeFolderPath
                oMsg.MarkAsRead = -1
                oMsg.FlagStatus = 1

                ' The plain-text flag and ComposeMode are always opposite, and every branch that
                ' loads a message sets them the same way.
                If HTMLFormattingEnabled Then
                    oMsg.HTMLFormattingEnabled = True
                    oMsg.ComposeMode = False
                Else
                    oMsg.HTMLFormattingEnabled = False
                    oMsg.ComposeMode = True
                End If
                oMsg.CurrentLanguage = Session("lang")
                oMsg.CurrentBase = "enterprise"

                ' A successful load caches the post office root path in the session, so later
                ' MailMessage objects on this and other requests skip finding it again.
                If oMsg.GetMessage(True) Then
                    Session("POSTOFFICE_ROOT_PATH") = oMsg.PostofficeRootPath
                    From = oMsg.FromRecipients
                    ReplyTo = oMsg.ReplyTo
                    ' The recipient lists are HTML-decoded before StripAddressList is applied, and
                    ' they are used only to build the quoted reply prefix.
                    ToRecipients = oMsg.StripAddressList(Server.HtmlDecode(oMsg.ToRecipients))
                    CCRecipients = oMsg.StripAddressList(Server.HtmlDecode(oMsg.CCRecipients))
                    Subject = oMsg.Subject
                    Received = oMsg.MessageDate
                    Body = oMsg.Body
                    Recipient = oMsg.Recipient

                    ' The reply gets a new unique ID; the original ID is no longer used once the
                    ' message text has been read.
                    MessageID = oMsg.GetUniqueMessageID()
                    If HTMLFormattingEnabled Then
                        ' The body is the signature, then the reply prefix, then the original
                        ' body. In HTML mode each CRLF becomes <BR>, so a signature "A" + CRLF +
                        ' "B" (returned with two leading CRLFs) yields "<BR><BR>A<BR>B<BR>" before
                        ' the prefix; plain mode joins with CR LF instead.
                        FrmMsgBody = Replace(GetAutoSignatureContent(), vbCrLf, "<BR>") & "<BR>" & oMsg.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received) & Body
                    Else
                        FrmMsgBody = GetAutoSignatureContent() & vbCr & vbLf & oMsg.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received) & Body
                    End If
                    gDefaultAddress = GetDefaultSender()
                    ' Keeps subjects that already start with "RE:" in any case, so "re: Plans"
                    ' stays as it is and "Plans" becomes "Re: Plans".
                    If UCase(Left(Subject, 3)) = "RE:" Then
                        FrmMsgSubject = Subject
                    Else
                        FrmMsgSubject = "Re: " & Subject
                    End If
                    ' Reply addresses only the original's Reply-To value.
                    FrmMsgTo = ReplyTo
                    ' Replies start with an empty, disabled attachment list.
                    ddlAttachments.Enabled = False
                    ddlAttachments.Items.Add("(No Attachments)")
                    litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]") + " - " & Subject
                Else
                    ' When the message cannot be loaded, a localized notice with a link to
                    ' read.aspx?Mode=Close is written, and Response.End stops the rest of the page
                    ' from running.
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]") + "<BR>")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]") + " <a href='read.aspx?Mode=Close'>")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Here]") + "</a> ")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]"))
                    Response.End()
                End If

                oMsg = Nothing


            ElseIf CompMode = "ReplyAll" Then
                Dim oMsg As New CylaTia.Messages.MailMessage()
                ' ReplyAll follows the Reply setup, with different recipient handling after the
                ' load.
                MessageID = Request("ID")
                oMsg.MarkAsRead = -1
                oMsg.Postoffice = gPostOffice
                oMsg.UserName = gUserName
                oMsg.Password = gPassword
                oMsg.MessageID = MessageID
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If
                If Request("Folder") = "" Then
                    RelativeFolderPath = "\Drafts"
                Else
                    RelativeFolderPath = Request("Folder")
                End If
                oMsg.RelativeFolderPath = RelativeFolderPath

                oMsg.MarkAsRead = -1
                oMsg.FlagStatus = 1

                If HTMLFormattingEnabled Then
                    oMsg.HTMLFormattingEnabled = True
                    oMsg.ComposeMode = False
                Else
                    oMsg.HTMLFormattingEnabled = False
                    oMsg.ComposeMode = True
                End If
                oMsg.CurrentLanguage = Session("lang")
                oMsg.CurrentBase = "enterprise"

                If oMsg.GetMessage(True) Then
                    Session("POSTOFFICE_ROOT_PATH") = oMsg.PostofficeRootPath
                    From = oMsg.FromRecipients
                    ToRecipients = oMsg.StripAddressList(Server.HtmlDecode(oMsg.ToRecipients))
                    CCRecipients = oMsg.StripAddressList(Server.HtmlDecode(oMsg.CCRecipients))
                    Subject = oMsg.Subject
                    Received = oMsg.MessageDate
                    Body = oMsg.Body
                    ReplyTo = oMsg.ReplyTo
                    Recipient = oMsg.Recipient
                    MessageID = oMsg.GetUniqueMessageID()
                    FrmMsgTo = oMsg.FromRecipientsEmail
                    FrmMsgSubject = "Re: " & Subject
                    FrmMsgCc = CCRecipients

                    gDefaultAddress = GetDefaultSender()
                    If Len(oMsg.ReplyToEmail) > 0 Then
                        FrmMsgTo = FrmMsgTo + "," + oMsg.ReplyToEmail
                    End If
                    If HTMLFormattingEnabled Then
                        FrmMsgBody = Replace(GetAutoSignatureContent(), vbCrLf, "<BR>") & "<BR>" & oMsg.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received) & Body
                    Else
                        FrmMsgBody = GetAutoSignatureContent() & vbCr & vbLf & oMsg.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received) & Body
                    End If
                    ddlAttachments.Enabled = False
                    ddlAttachments.Items.Add("(No Attachments)")
                    litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]") + " - " & Subject
                Else
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]") + "<BR>")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]") + " <a href='read.aspx?Mode=Close'>" + oLanguageTokens.GetTokenValue("[ME_TXT-Here]") + "</a> " + oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]"))
                    Response.End()
                End If

                oMsg = Nothing
            ElseIf CompMode = "Forward" Then
                If Request("Folder") = "" Then
                    RelativeFolderPath = "\Inbox"
                Else
                    RelativeFolderPath = Request("Folder")
                End If
                Dim oMsg As New CylaTia.Messages.MailMessage()
                MessageID = Request("ID")
                oMsg.MarkAsRead = -1
                oMsg.Postoffice = gPostOffice
                oMsg.UserName = gUserName
                'Retrieve the message content
                oMsg.Postoffice = gPostOffice
                oMsg.UserName = gUserName
                oMsg.Password = gPassword
                oMsg.MessageID = MessageID
                oMsg.RelativeFolderPath = RelativeFolderPath
                oMsg.FlagStatus = 1
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If
                If HTMLFormattingEnabled Then
                    oMsg.HTMLFormattingEnabled = True
                    oMsg.ComposeMode = False
                Else
                    oMsg.HTMLFormattingEnabled = False
                    oMsg.ComposeMode = True
                End If
                oMsg.CurrentLanguage = Session("lang")
                oMsg.CurrentBase = "enterprise"
                If oMsg.GetMessage(True) Then
                    Session("POSTOFFICE_ROOT_PATH") = oMsg.PostofficeRootPath

                    Dim sSourceMessagePathAndFile As String = oMsg.GetPostofficeRootPath() & "\MAILROOT\" & gUserName & RelativeFolderPath & "\" & MessageID
                    MessageID = oMsg.GetUniqueMessageID()
                    Dim sDestMessagePathAndFile As String = oMsg.GetPostofficeRootPath & "\MAILROOT\" & gUserName & "\Drafts\" & MessageID

                    ' Both paths are handed to CopyForwardFile; the new draft ID is what Send and
                    ' the attachment pages will later receive through Session("MessageID").
                    oMsg.CopyForwardFile(sSourceMessagePathAndFile, sDestMessagePathAndFile)
                    From = oMsg.FromRecipients
                    ToRecipients = oMsg.StripAddressList(Server.HtmlDecode(oMsg.ToRecipients))
                    CCRecipients = oMsg.StripAddressList(Server.HtmlDecode(oMsg.CCRecipients))
                    Subject = oMsg.Subject
                    Received = oMsg.MessageDate
                    Body = oMsg.Body
                    Recipient = oMsg.Recipient
                    gDefaultAddress = GetDefaultSender()
                    FrmMsgTo = Server.HtmlEncode(oMsg.StripAddressList(From))
                    ' Forwards always get "FW: " prepended, with no check for an existing prefix.
                    FrmMsgSubject = "FW: " & Subject
                    FrmMsgTo = ""
                    If HTMLFormattingEnabled Then
                        FrmMsgBody = Replace(GetAutoSignatureContent(), vbCrLf, "<BR>") & "<BR>" & oMsg.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received) & Body
                    Else
                        FrmMsgBody = GetAutoSignatureContent() & vbCr & vbLf & oMsg.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received) & Body
                    End If
                    ' Attachment names are listed only when the source message has attachments;
                    ' otherwise the usual disabled placeholder is shown.
                    If oMsg.Attachment Then
                        LoadAttachmentsDropDownList(oMsg)
                    Else
                        ddlAttachments.Enabled = False
                        ddlAttachments.Items.Add("(No Attachments)")
                    End If
                    litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]") + " - " & Subject
                Else
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]") + "<BR>")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]") + " <a href='read.aspx?Mode=Close'>" + oLanguageTokens.GetTokenValue("[ME_TXT-Here]") + "</a> " + oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]"))
                    Response.End()
                End If
                oMsg = Nothing
            ElseIf CompMode = "Compose" Then
                ' Compose reopens a stored draft by its ID. Its fields are taken unchanged, with
                ' no signature or prefix added.
                MessageID = Request("ID")
                If Request("Folder") = "" Then
                    RelativeFolderPath = "\Drafts"
                Else
                    RelativeFolderPath = Request("Folder")
                End If
                Dim oMsg As New CylaTia.Messages.MailMessage()
                oMsg.MarkAsRead = -1

                'Retrieve the draft message content for Editing...
                oMsg.Postoffice = gPostOffice
                oMsg.UserName = gUserName
                oMsg.Password = gPassword
                oMsg.MessageID = MessageID
                oMsg.RelativeFolderPath = RelativeFolderPath
                oMsg.MarkAsRead = -1
                oMsg.FlagStatus = 1

                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If
                If HTMLFormattingEnabled Then
                    oMsg.HTMLFormattingEnabled = True
                    oMsg.ComposeMode = False
                Else
                    oMsg.HTMLFormattingEnabled = False
                    oMsg.ComposeMode = True
                End If
                oMsg.CurrentLanguage = Session("lang")
                oMsg.CurrentBase = "enterprise"

                If oMsg.GetMessage(True) Then
                    Session("POSTOFFICE_ROOT_PATH") = oMsg.PostofficeRootPath
                    From = oMsg.FromRecipients
                    FrmMsgSubject = oMsg.Subject
                    Received = oMsg.Received
                    FrmMsgBody = oMsg.Body
                    Recipient = oMsg.Recipient
                    FrmMsgTo = oMsg.StripAddressList(oMsg.ToRecipients)
                    FrmMsgCc = oMsg.StripAddressList(oMsg.CCRecipients)
                    FrmMsgBcc = oMsg.StripAddressList(oMsg.BCCRecipients)
                    ' A missing header leaves FrmPriority empty, and it is then defaulted to "3"
                    ' below.
                    FrmPriority = oMsg.GetHeaderField("X-Priority")
                    litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsg]") + " - " & FrmMsgSubject
                    ' The read-receipt box is ticked exactly when the draft carries a
                    ' Disposition-Notification-To header.
                    If Len(oMsg.GetHeaderField("Disposition-Notification-To")) > 0 Then
                        chkNotify.Checked = True
                    Else
                        chkNotify.Checked = False
                    End If
                    If oMsg.Attachment Then
                        LoadAttachmentsDropDownList(oMsg)
                    Else
                        ddlAttachments.Enabled = False
                        ddlAttachments.Items.Add("(No Attachments)")
                    End If
                Else
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]") + "<BR>")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]") + " <a href='read.aspx?Mode=Close'>" + oLanguageTokens.GetTokenValue("[ME_TXT-Here]") + "</a> " + oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]"))
                    Response.End()
                End If
                oMsg = Nothing
            ElseIf CompMode = "Save" Then
                'User has hit the Save Button, so save to the current Draft File with the current values,
                'then redirect for the New Request
                Dim mbx As New CylaTia.Mailbox
                ' Save is reached from lbtSaveAsDraftTop_Click via Server.Transfer. During a
                ' transfer Context.Handler still refers to the page instance that handled the
                ' click, so its GetMsgBodyText reads the body from the editor that was actually
                ' posted.
                Dim sFromDomainSignature As String
                mbx.Postoffice = Session("AUTH_ACCOUNT")
                mbx.Mailbox = Session("AUTH_USERNAME")
                Dim _composer As compose = CType(Context.Handler, compose)
                If Not (_composer Is Nothing) Then
                    sFromDomainSignature = _composer.GetMsgBodyText
                End If
                ' The ID and Folder come from the transfer URL built by the Save click handler,
                ' which passes Session("MessageID") and "\Drafts".
                MessageID = Request("ID")
                If Request("Folder") = "" Then
                    RelativeFolderPath = "\Drafts"
                Else
                    RelativeFolderPath = Request("Folder")
                End If
                Dim oMsg As New CylaTia.Messages.MailMessage()
                oMsg.Postoffice = gPostOffice
                oMsg.UserName = gUserName
                oMsg.Password = gPassword
                oMsg.MessageID = MessageID
                oMsg.RelativeFolderPath = RelativeFolderPath
                ' The other fields are read straight from the posted form by control name, which
                ' Server.Transfer keeps available to this request.
                oMsg.FromRecipients = Request.Form("ddlMsgFrom")
                oMsg.CCRecipients = Request.Form("txtMsgCc")
                oMsg.ToRecipients = Request.Form("txtMsgTo")
                oMsg.BCCRecipients = Request.Form("txtMsgBcc")
                oMsg.Subject = Request.Form("txtMsgSubject")
                ' The saved draft is stamped with the current time in mail format and with the
                ' mailbox's character set.
                oMsg.Received = oUtilities.Date_FormatMailTime(Now)
                oMsg.FlagStatus = 0
                oMsg.CharSet = mbx.GetCharset()
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If
                If HTMLFormattingEnabled Then
                    oMsg.HTMLFormattingEnabled = True
                    ' Looks for "<BODY>" only in the first 200 characters, as a case-sensitive
                    ' match. When it is found, only the text GetSubString returns between "<BODY>"
                    ' and "</BODY>" is stored; otherwise the whole editor text is stored.
                    If InStr(1, Left(sFromDomainSignature, 200), "<BODY>") Then
                        oMsg.Body = oUtilities.GetSubString(sFromDomainSignature, "<BODY>", "</BODY>")
                    Else
                        oMsg.Body = sFromDomainSignature
                    End If
                Else
                    oMsg.HTMLFormattingEnabled = False
                    oMsg.Body = sFromDomainSignature
                End If

                ' The headers are adjusted only after the message details have been saved.
                oMsg.Compose_SaveMessageDetails(True)
                Session("POSTOFFICE_ROOT_PATH") = oMsg.PostofficeRootPath
                ' The raw list value goes into X-Priority, and a matching word goes into
                ' X-MSMail-Priority: "1" gives High, "3" Normal and "5" Low. Any other value adds
                ' only X-Priority.
                oMsg.AddHeader("X-Priority", (Request.Form("ddlPriority")))
                Select Case Request.Form("ddlPriority")
                    Case "1"
                        oMsg.AddHeader("X-MSMail-Priority", "High")
                    Case "3"
                        oMsg.AddHeader("X-MSMail-Priority", "Normal")
                    Case "5"
                        oMsg.AddHeader("X-MSMail-Priority", "Low")
                End Select
                If UCase(Request.Form("chkNotify")) = "ON" Then
                    oMsg.AddHeader("Disposition-Notification-To", "<" + oMsg.FromRecipients + ">")
                Else
                    oMsg.RemoveHeader("Disposition-Notification-To")
                End If
                ' A fresh MailMessage reloads the draft just saved, so the form shows what was
                ' stored rather than what was posted.
                oMsg = New CylaTia.Messages.MailMessage()
                oMsg.MarkAsRead = -1
                oMsg.Postoffice = gPostOffice
                oMsg.UserName = gUserName
                oMsg.Password = gPassword
                oMsg.MessageID = MessageID
                oMsg.RelativeFolderPath = RelativeFolderPath
                oMsg.FlagStatus = 1
                If HTMLFormattingEnabled Then
                    oMsg.HTMLFormattingEnabled = True
                    oMsg.ComposeMode = False
                Else
                    oMsg.HTMLFormattingEnabled = False
                    oMsg.ComposeMode = True
                End If
                oMsg.CurrentLanguage = Session("lang")
                oMsg.CurrentBase = "enterprise"
                If oMsg.GetMessage(True) Then
                    Session("POSTOFFICE_ROOT_PATH") = oMsg.PostofficeRootPath
                    From = oMsg.FromRecipients
                    Recipient = oMsg.Recipient
                    FrmMsgTo = oMsg.StripAddressList(oMsg.ToRecipients)
                    FrmMsgCc = oMsg.StripAddressList(oMsg.CCRecipients)
                    FrmMsgBcc = oMsg.StripAddressList(oMsg.BCCRecipients)
                    FrmMsgSubject = oMsg.Subject
                    FrmMsgBody = oMsg.Body
                    litWindowTitle.Text = "Compose-" & FrmMsgSubject
                    gDefaultAddress = GetDefaultSender()
                    ' Maps a word value of the header back to the list values. A numeric header
                    ' such as "1" matches none of the three branches and is selected later through
                    ' FrmPriority at SelectMessagePriority.
                    Dim sPriority As String = oMsg.GetHeaderField("X-Priority")
                    FrmPriority = sPriority
                    If sPriority = "High" Then
                        ddlPriority.SelectedValue = "1"
                    ElseIf sPriority = "Normal" Then
                        ddlPriority.SelectedValue = "3"
                    ElseIf sPriority = "Low" Then
                        ddlPriority.SelectedValue = "5"
                    End If
                    If Len(oMsg.GetHeaderField("Disposition-Notification-To")) > 0 Then
                        chkNotify.Checked = True
                    Else
                        chkNotify.Checked = False
                    End If
                    If oMsg.Attachment Then
                        LoadAttachmentsDropDownList(oMsg)
                    Else
                        ddlAttachments.Enabled = False
                        ddlAttachments.Items.Add("(No Attachments)")
                    End If
                Else
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]") + "<BR>")
                    Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]") + " <a href='read.aspx?Mode=Close'>" + oLanguageTokens.GetTokenValue("[ME_TXT-Here]") + "</a> " + oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]"))
                    Response.End()
                End If
                oMsg = Nothing

            Else

                ' A new message may be pre-filled from request values MsgTo, MsgCc, MsgBcc,
                ' MsgSubject and MsgBody, with the signature placed before any supplied body.
                If Request("Folder") = "" Then
                    RelativeFolderPath = "\Drafts"
                Else
                    RelativeFolderPath = Request("Folder")
                End If

                MessageID = Request("ID")

                FrmMsgFrom = Request("MsgFrom")
                FrmMsgTo = Request("MsgTo")
                FrmMsgCc = Request("MsgCc")

                FrmMsgBcc = Request("MsgBcc")
                FrmMsgSubject = Request("MsgSubject")

                'Replace used to convert <CR> to <cr><lf>
                If HTMLFormattingEnabled Then
                    FrmMsgBody = Replace(GetAutoSignatureContent(), vbCrLf, "<BR>") & "<BR>" & Request("MsgBody")
                Else
                    FrmMsgBody = GetAutoSignatureContent() & vbCr & vbLf & Request("MsgBody")
                End If
                gDefaultAddress = GetDefaultSender()

                litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsgWindowTitle]")
                ddlAttachments.Enabled = False
                ddlAttachments.Items.Add("(No Attachments)")
                ' With no ID supplied, a fresh MailMessage is created only to generate a unique ID
                ' for the new draft.
                If MessageID = "" Then
                    Dim oMsg As Object = New CylaTia.Messages.MailMessage()
                    MessageID = oMsg.GetUniqueMessageID()
                    oMsg = Nothing
                End If
            End If

            ' The tokens are no longer needed once titles and notices have been set.
            oLanguageTokens = Nothing
            ' Must be stored before the page is sent, because every click handler builds its URL
            ' from Session("MessageID").
            Session("MessageID") = MessageID

            ' Falls back to Normal so SelectMessagePriority always receives one of the three list
            ' values when no header was found.
            If Len(FrmPriority) <= 0 Then
                FrmPriority = "3"
            End If
            SelectMessagePriority(FrmPriority)

            ' Must run after the mode branches, because the selected sender depends on From and
            ' gDefaultAddress as they set them.
            FillAndSelectFromAddress()
            txtMsgTo.Text = FrmMsgTo
            txtMsgCc.Text = FrmMsgCc
            txtMsgBcc.Text = FrmMsgBcc
            txtMsgSubject.Text = FrmMsgSubject
            ' The body goes into whichever editor Page_Load kept. pinEditor is switched to HTML
            ' text mode first so the markup is taken as HTML.
            If HTMLFormattingEnabled Then
                If UsePinEdit Then
                    pinEditor.TextMode = Solberix.Components.Web.pinEdit.pinEdit.enTextMode.HTML
                    pinEditor.Text = FrmMsgBody
                Else
                    freeTextBox.Text = FrmMsgBody
                End If
            Else
                txtMsgBody.Text = FrmMsgBody
            End If
        End If
        ' Runs on every request, so later transfers always name the Drafts folder whatever folder
        ' the source message came from; the session copy is what the Send handler URL-encodes.
        RelativeFolderPath = "\Drafts"
        Session("RelativeFolderPath") = RelativeFolderPath ' Retain the folder for submitting...
    End Sub

    ''' <summary>
    ''' Reads the DefaultAddress option under scope "2" for the key account + "/" + user; for
    ''' account "po1" and user "u1" the key is "po1/u1".
    ''' </summary>
    Private Function GetDefaultSender() As String
        Dim oOptions As New CylaTia.Options()
        GetDefaultSender = oOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "DefaultAddress")
    End Function
    ''' <summary>
    ''' Same lookup pattern as GetDefaultSender, for the ReplyTo option.
    ''' </summary>
    Private Function GetReplyTo() As String
        Dim oOptions As New CylaTia.Options()
        GetReplyTo = oOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "ReplyTo")
    End Function
    ''' <summary>
    ''' Returns an empty string unless the mailbox's auto-signature status is exactly 1. Otherwise
    ''' it returns two CRLFs followed by the signature, which callers place at the top of the body;
    ''' HTML callers turn those CRLFs into &lt;BR&gt;.
    ''' </summary>
    Private Function GetAutoSignatureContent() As String
        Dim mbx As New CylaTia.Mailbox
        Dim _AutoSign As Integer
        Dim sSignature As String

        mbx.Postoffice = Session("AUTH_ACCOUNT")
        mbx.Mailbox = Session("AUTH_USERNAME")
        _AutoSign = mbx.GetAutoSignatureStatus(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))
        If _AutoSign = 1 Then
            sSignature = vbCrLf + vbCrLf + mbx.GetSignature(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))
        Else
            sSignature = ""
        End If
        GetAutoSignatureContent = sSignature
    End Function

    ''' <summary>
    ''' Lists the user's sender addresses from the address map entries whose destination is
    ''' "[SF:postoffice/user]".
    ''' </summary>
    Private Sub FillAndSelectFromAddress()
        Dim oAddressMap As New CylaTia.AddressMap
        Dim SourceAddress As String
        oAddressMap.Account = gPostOffice
        oAddressMap.DestinationAddress = "[SF:" + gPostOffice + "/" + gUserName + "]"
        oAddressMap.SourceAddress = ""
        oAddressMap.Scope = ""
        If oAddressMap.FindFirstAddressMap = 1 Then
            Do
                If (InStr(1, oAddressMap.SourceAddress, "[SMTP:") > 0 And InStr(1, oAddressMap.SourceAddress, "*") = 0) Then
                    SourceAddress = Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7)
                    ddlMsgFrom.Items.Add(SourceAddress)
                    If Len(From) > 0 And From = SourceAddress Then
                        ddlMsgFrom.SelectedValue = From
                    ElseIf gDefaultAddress = SourceAddress Then
                        ddlMsgFrom.SelectedValue = gDefaultAddress
                    End If
                End If
                ' The search fields are reset to the original criteria before each
                ' FindNextAddressMap, because the found entry's values are read back from the same
                ' properties, as SourceAddress is above.
                oAddressMap.Account = gPostOffice
                oAddressMap.DestinationAddress = "[SF:" + gPostOffice + "/" + gUserName + "]"
                oAddressMap.SourceAddress = ""
                oAddressMap.Scope = ""
            Loop Until oAddressMap.FindNextAddressMap <> 1
        ElseIf gDefaultAddress <> "" Then
            ddlMsgFrom.Items.Add(gDefaultAddress)
            ddlMsgFrom.SelectedValue = gDefaultAddress
        End If
    End Sub

    ''' <summary>
    ''' The values 1, 3 and 5 match the X-Priority numbers and the High, Normal and Low mapping used
    ''' when saving.
    ''' </summary>
    Private Sub FillMessagePriorityDropDownList()
        ddlPriority.Items.Add(New ListItem("High", "1"))
        ddlPriority.Items.Add(New ListItem("Normal", "3"))
        ddlPriority.Items.Add(New ListItem("Low", "5"))
    End Sub

    ''' <summary>
    ''' Setting SelectedValue to a value not in the list raises ArgumentOutOfRangeException, so
    ''' callers pass "1", "3" or "5".
    ''' </summary>
    Private Sub SelectMessagePriority(ByVal sPriority As String)
        ddlPriority.SelectedValue = sPriority
    End Sub

    ''' <summary>
    ''' Adds one item per row of the dataset's first table, using its ContentDepositionFileName
    ''' column. A Nothing dataset gives the disabled placeholder, while an empty table leaves the
    ''' list empty and enabled.
    ''' </summary>
    Private Sub LoadAttachmentsDropDownList(ByRef oMessage As CylaTia.Messages.MailMessage)
        Dim oDataset As DataSet
        Dim oRow As DataRow
        oDataset = oMessage.GetAttachments

        If Not IsNothing(oDataset) Then
            For Each oRow In oDataset.Tables(0).Rows
                ddlAttachments.Items.Add(oRow("ContentDepositionFileName"))
            Next oRow
        Else
            ddlAttachments.Items.Add("(No Attachments)")
            ddlAttachments.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Public so that the Save branch, running in the transferred request, can read the body from
    ''' the posting page instance. It picks the editor with the same flags Page_Load used.
    ''' FreeTextBox's "&lt;br /&gt;" is rewritten as "&lt;BR&gt;", the form used in the signature
    ''' handling.
    ''' </summary>
    Public ReadOnly Property GetMsgBodyText() As String
        Get
            If HTMLFormattingEnabled Then
                If UsePinEdit Then
                    Return pinEditor.Text
                End If
                Return Replace(freeTextBox.Text, "<br />", "<BR>")
            End If
            Return txtMsgBody.Text
        End Get
    End Property

    ''' <summary>
    ''' Sends the draft identified by Session("MessageID") through Resolve.aspx. Server.Transfer
    ''' keeps the posted form available to that page, and the folder is the "\Drafts" value stored
    ''' by Page_Load.
    ''' </summary>
    Private Sub lbtSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtSend.Click
        Server.Transfer("Resolve.aspx?ID=" & Session("MessageID") & "&FormAction=Send&ComposeMode=General&Folder=" & Server.UrlEncode(Session("RelativeFolderPath")))
    End Sub

    ''' <summary>
    ''' In new-window mode the handler writes a script that closes the window. Otherwise it
    ''' transfers to List.aspx with the return folder and the paging, sort and filter state saved on
    ''' first load; with no ReturnFolder it shows the Inbox with the saved page only.
    ''' </summary>
    Private Sub lbtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtCancel.Click
        Dim sReturnFolder As String = Request("ReturnFolder")
        If bAllowNewWindows Then
            Response.Write("<script language='javascript'>")
            Response.Write("{ self.close(); }")
            Response.Write("</script>")
        Else
            If Len(sReturnFolder) > 0 Then
                Server.Transfer("List.aspx?ID=" & Server.UrlEncode(sReturnFolder) & "&Page=" & Session("Page") & "&SortMode=" & Session("SortMode") & "&FilteredView=" + Session("FilteredView"))
            Else
                Server.Transfer("List.aspx?ID=" & Server.UrlEncode("\Inbox") & "&Page=" & Session("Page")) ' generates the List View = INBOX
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the attachment manager for the current draft; RelativeFolderPath is already "\Drafts"
    ''' here because Page_Load ran first.
    ''' </summary>
    Private Sub lbtAttachmentsTop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtAttachmentsTop.Click
        Server.Transfer("ListAttachments.aspx?Mode=Compose&ID=" & Session("MessageID") & "&MsgFormat=" & MsgFormat & "&FormAction=Send&ComposeMode=General&Folder=" & Server.UrlEncode(RelativeFolderPath) & "&Page=" & Request("Page"))
    End Sub
    ''' <summary>
    ''' Transfers back to this page with Mode=Save, which runs the Save branch of Page_Load against
    ''' the same draft ID.
    ''' </summary>
    Private Sub lbtSaveAsDraftTop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtSaveAsDraft.Click
        Server.Transfer("compose.aspx?Mode=Save&ID=" & Session("MessageID") & "&MsgFormat=" & MsgFormat & "&FormAction=Send&ComposeMode=General&Folder=" & Server.UrlEncode(RelativeFolderPath))
    End Sub

    ''' <summary>
    ''' Builds the same ListAttachments URL as lbtAttachmentsTop_Click, so both links behave
    ''' identically.
    ''' </summary>
    Private Sub lbtAttachmentsDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtAttachmentsDetails.Click
        Server.Transfer("ListAttachments.aspx?Mode=Compose&ID=" & Session("MessageID") & "&MsgFormat=" & MsgFormat & "&FormAction=Send&ComposeMode=General&Folder=" & Server.UrlEncode(RelativeFolderPath) & "&Page=" & Request("Page"))
    End Sub

    ''' <summary>
    ''' Public so the page markup can call it. It needs gPostOffice and gUserName, so it must run
    ''' after Page_Load, and it creates a new Security object on each call.
    ''' </summary>
    Public Function GetSessionKey() As String
        oSecurity = New CylaTia.Security()
        GetSessionKey = oSecurity.GetSessionKey(gPostOffice, gUserName)

    End Function


End Class

End Namespace
