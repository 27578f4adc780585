' Shows and saves a signed-in mailbox user's preferences: default sending address, character set,
' time zone, auto signature, display name, compose format, messages per page and deleted-mail and
' window options. Page_Load first sets the page fields for account, user, default address and
' language tokens, which the private Fill/Init helpers then read. On the first request those
' helpers and Page_Load fill the controls from stored options, mailbox settings and application
' defaults. On a postback the control values are written back, several are mirrored into Session,
' and a script reloads the parent's first frame. Mailbox objects pass the post office root path to
' each other through Session("POSTOFFICE_ROOT_PATH").
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports CylaTia

Namespace Enterprise
    Partial Public Class Settings
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Login name taken from Session("AUTH_USERNAME") on each request; it forms the user half
        ''' of every "account/user" option key and names the mailbox.
        ''' </summary>
        Public gUserName As String
        ''' <summary>
        ''' Filled from Session("AUTH_ACCOUNT"), so it always holds the same value as gAccount; the
        ''' Mailbox objects use it as their post office.
        ''' </summary>
        Public gPostOffice As String
        ''' <summary>
        ''' Account half of the "account/user" option keys and the account filter for address map
        ''' searches.
        ''' </summary>
        Public gAccount As String
        ''' <summary>
        ''' Stored "DefaultAddress" option, loaded in Page_Load before
        ''' FillAndSelectDefaultAddressList so that the list can preselect the matching entry.
        ''' </summary>
        Public sDefaultAddress As String
        ''' <summary>
        ''' Set only when CanEditDisplayName allows editing; otherwise it stays Nothing for the
        ''' whole request.
        ''' </summary>
        Public sDisplayName As String

        ''' <summary>
        ''' Rebuilt on every request from the map file for Session("lang"); it supplies the
        ''' localized status messages and the compose format labels.
        ''' </summary>
        Public oLanguageTokens As LanguageTokens
        ''' <summary>
        ''' Used by FillAndSelectMessageComposeFormat; CanEditDisplayName declares its own local
        ''' Options with the same name, which hides this field inside that function.
        ''' </summary>
        Public oOptions As New Options
        Public oUtilities As New Utilities

        Const gBadChars As String = "<>"""
        ''' <summary>
        ''' Both editor constants are stored as the "MsgFormat" option value, so a stored value only
        ''' preselects a list entry if it equals one of these strings or "TEXT".
        ''' </summary>
        Private Const HTML_PINEDIT As String = "HTML-PinEdit"
        Private Const HTML_FTB As String = "HTML-FTB"

        ''' <summary>
        ''' Computed in Page_Load from the request, the folder name "enterprise" and
        ''' Application("MEWebPath").
        ''' </summary>
        Public mVirtualDirName As String
        Public oPaths As New WebPath

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

        ''' <summary>
        ''' Runs before Page_Load on every request and does nothing except call the empty designer
        ''' initializer.
        ''' </summary>
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        ''' <summary>
        ''' Shared setup runs first on every request. After that, exactly one of the two IsPostBack
        ''' branches runs: the first request only reads and displays settings, and a postback only
        ''' saves them. Because the fill helpers add list items, they must not run again on a
        ''' postback. View state already restores those items, and adding them a second time would
        ''' duplicate every entry.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim oSysOptions As New Options
            Dim oMailbox As New Mailbox
            Dim lThisValue As Int32
            Dim sRetVal As String
            Dim sOptionValue As String

            Dim sMessageDeletionMode As String
            Dim sClearDeletedItems As String
            Dim sAllowNewWindows As String
            ' Stays 0 unless the text box holds a number, so non-numeric input fails the range
            ' check below and is not saved.
            Dim lMessagesPerPage As Int64

            ' Check the user's credentials
            If Len(Session("AUTH_USERNAME")) <= 0 Then
                ' Response.Redirect with only a URL ends the response, so nothing below runs for a
                ' request that has no authenticated user name.
                Response.Redirect("Timeout.aspx")
            End If

            ' Computed on every request and kept in a page field.
            mVirtualDirName = oPaths.GetVirtualDirectoryName(Request, "enterprise", Application("MEWebPath"))

            ' These three fields must be set before any helper runs, because every helper builds
            ' its mailbox or option key from them.
            gUserName = Session("AUTH_USERNAME")
            gPostOffice = Session("AUTH_ACCOUNT")
            gAccount = Session("AUTH_ACCOUNT")

            Dim AppDir As New RegistryAccess
            Dim sApplicationDirectory As String
            ' Builds the token file path from the registry application directory. For example,
            ' Session("lang") = "en" gives "<Application
            ' Directory>\Webmail-enterprise.net-tokens-en.map".
            sApplicationDirectory = AppDir.GetRegistryString( _
                                      "SOFTWARE\CylaTia\CylaTia", _
                                      "Application Directory") & _
                                      "\Webmail-enterprise.net-tokens-" & _
                                      Session("lang") & ".map"
            oLanguageTokens = New LanguageTokens(sApplicationDirectory)

            ' System options are addressed by scope "2" and a key of the form "account/user". For
            ' example, account "ACC" and user "USR" give the key "ACC/USR".
            sDefaultAddress = oSysOptions.GetSystemOption("2", gAccount & "/" & gUserName, "DefaultAddress")

            oMailbox.Postoffice = gPostOffice
            oMailbox.Mailbox = gUserName

            ' Overrides the mailbox's root path only when an earlier call stored one in the
            ' session; otherwise the Mailbox keeps whatever path it starts with.
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If


            ' The tab bar is drawn on every request, whether it is a first load or a postback.
            uscTabBar.DisplayTabBar()


            ' Show the current settings
            '-----------------------------------------------------------
            If Page.IsPostBack = False Then
                ' The focus goes to the display name box even when that box stays hidden because
                ' editing is not allowed.
                oUtilities.Control_SetFocus(Page, txtFriendlyName)
                ' The display name label and box are made visible only when the per-user option
                ' permits editing. The same check gates saving the name on postback.
                If CanEditDisplayName() Then
                    sDisplayName = oMailbox.GetDisplayName()
                    lblFriendlyName.Visible = True
                    txtFriendlyName.Visible = True
                    txtFriendlyName.Text = sDisplayName
                End If

                ' Order matters only for the language tokens, which must already exist for the
                ' compose format labels. Each helper reads the fields that Page_Load set above.
                FillAndSelectDefaultAddressList()
                FillAndSelectCharSetList()
                FillAndSelectTimezone()
                InitAutoSignature()
                FillAndSelectMessageComposeFormat()


                ' The per-user value wins. If it is empty, the application-wide MessagesPerPage
                ' default is shown instead, and nothing is written until the user saves.
                sOptionValue = oSysOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-MessagesPerPage")
                If Len(sOptionValue) <= 0 Then
                    sOptionValue = Application("MessagesPerPage")
                End If
                txtNumberOfMessagesDisplayed.Text = sOptionValue

                ' Get the current provision for using deleted items or not
                sMessageDeletionMode = oSysOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-UseDeletedItemsFolder")
                ' The WebMail option is empty until the user first saves this page, so the legacy
                ' "Message Deletion Mode" option is used instead. Only the legacy values 0 and 1
                ' are mapped; any other value leaves the mode empty.
                If Len(sMessageDeletionMode) <= 0 Then
                    ' They havent set the options yet - see if they have the legacy options set first
                    lThisValue = oSysOptions.GetOptionValue("Message Deletion Mode", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))

                    If lThisValue = 0 Then
                        sMessageDeletionMode = "0"
                    ElseIf lThisValue = 1 Then
                        sMessageDeletionMode = "1"
                    End If
                End If

                ' Only "1" turns the option on. "0", an empty mode or any other value clears the
                ' box and stores "0" in the session.
                If sMessageDeletionMode = "1" Then
                    chkMoveDeletedMessages.Checked = True
                    Session("UseDeletedItemsFolder") = "1"
                Else
                    chkMoveDeletedMessages.Checked = False
                    Session("UseDeletedItemsFolder") = "0"
                End If

                ' OLD_FUNCTIONALITY: Clear the deleted items folder on log out
                sClearDeletedItems = oSysOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-ClearDeletedOnLogOff")
                ' As with messages per page, an unset per-user value falls back to the
                ' application-level setting.
                If Len(sClearDeletedItems) <= 0 Then
                    sClearDeletedItems = Application("ClearDeletedOnLogOff")
                End If

                ' Any value other than "1", including an empty application default, leaves the box
                ' unchecked.
                If sClearDeletedItems = "1" Then
                    ' Check the group if it is set to on
                    chkClearDeletedItems.Checked = True
                Else
                    chkClearDeletedItems.Checked = False
                End If

                ' Same fallback pattern as above. The session flag is refreshed here so other
                ' pages see the current value even before a save.
                sAllowNewWindows = oSysOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows")
                If Len(sAllowNewWindows) <= 0 Then
                    sAllowNewWindows = Application("AllowNewWindows")
                End If

                ' The session receives "1" or "0" so that later readers never see an empty flag.
                If sAllowNewWindows = "1" Then
                    ' Check the group if it is set to on
                    chkAllowNewWindows.Checked = True
                    Session("AllowNewWindows") = "1"
                Else
                    chkAllowNewWindows.Checked = False
                    Session("AllowNewWindows") = "0"
                End If
            End If

            ' Save the details
            '------------------------------------------
            If Page.IsPostBack = True Then

                ' Skipped when the user has no SMTP address maps, because SelectedItem would be
                ' Nothing on an empty list. When the list has items but none matched the stored
                ' default, the first item is selected and saved here.
                If dlDefaultAddress.Items.Count > 0 Then
                    sRetVal = oSysOptions.SetSystemOption(2, Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "DefaultAddress", dlDefaultAddress.SelectedItem.Text)
                End If

                ' 5d. Allow the user to set the character set of their mailbox
                ' NB. We set this no matter what, as it defaults to us-ascii
                sRetVal = oMailbox.SetCharset(dlCharSet.SelectedItem.Value)

                ' 5d1. Allow the user to set the timezone of their mailbox
                sRetVal = oMailbox.SetTimeZone(dlTimeZone.SelectedItem.Value)

                ' Set the Auto signature
                If chkAutoSignature.Checked = True Then
                    ' The status is written as 1 or 0 from the checkbox, and the signature text
                    ' below is saved whether or not the status is on.
                    sRetVal = oMailbox.SetAutoSignatureStatus(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 1)
                Else
                    sRetVal = oMailbox.SetAutoSignatureStatus(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0)
                End If

                ' Set the Auto signature
                sRetVal = oMailbox.SetSignature(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), txtAutoSignature.Text)

                ' sRetVal is overwritten by each save call. When the display name is editable,
                ' this block decides it last: a valid name sets 1 and an invalid name sets 0,
                ' which suppresses the success message further down.
                If CanEditDisplayName() Then
                    If oUtilities.ValidMailDisplayName(txtFriendlyName.Text) Then
                        oMailbox.SetDisplayName(txtFriendlyName.Text)
                        sRetVal = 1
                    Else
                        ' The invalid-name message is shown in place of the success message, and
                        ' the other settings saved above are not rolled back.
                        ltStatus.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Invaliddisplaynamewasspecified.]") & "</B><BR>"
                        sRetVal = 0
                    End If
                End If

                ' Set the new message default format
                oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "MsgFormat", ddlMessageFormat.SelectedValue)
                ' Mirrored into the session so compose pages in this session use the new format
                ' without reading the option again.
                Session("MsgFormat") = ddlMessageFormat.SelectedValue

                ' For example, "25" is saved. "0", "250", "abc" and an empty box fail the 1 to 100
                ' check and are ignored without any message. "12.7" passes IsNumeric and is
                ' converted to the Int64 13.
                If IsNumeric(txtNumberOfMessagesDisplayed.Text) = True Then lMessagesPerPage = txtNumberOfMessagesDisplayed.Text
                ' Uses And rather than AndAlso, so both comparisons are evaluated; with a plain
                ' Int64 this makes no difference to the result.
                If (lMessagesPerPage > 0) And (lMessagesPerPage <= 100) Then
                    oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-MessagesPerPage", lMessagesPerPage)
                    Session("MessagesPerPage") = lMessagesPerPage
                End If

                ' If they want to move deleted mail to the deleted items folder
                If chkMoveDeletedMessages.Checked = True Then
                    ' Writing "1" or "0" here means the legacy option is never consulted again for
                    ' this user, because the per-user value is no longer empty.
                    oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-UseDeletedItemsFolder", "1")
                    Session("UseDeletedItemsFolder") = "1"
                Else
                    oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-UseDeletedItemsFolder", "0")
                    Session("UseDeletedItemsFolder") = "0"
                End If

                'OLD_FUNCTIONALITY ---
                If chkClearDeletedItems.Checked = True Then
                    ' Check if we're clearing deleted items on logoff
                    oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-ClearDeletedOnLogOff", "1")
                    ' The session copy is refreshed along with the stored option; this page's
                    ' first-load branch does not set this session value.
                    Session("ClearDeletedOnLogOff") = "1"
                Else
                    oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-ClearDeletedOnLogOff", "0")
                    Session("ClearDeletedOnLogOff") = "0"
                End If

                ' Stored and mirrored the same way as the deleted-items options above.
                If chkAllowNewWindows.Checked = True Then
                    oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows", "1")
                    Session("AllowNewWindows") = "1"
                Else
                    oSysOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows", "0")
                    Session("AllowNewWindows") = "0"
                End If

                ' Update Current Session variables
                ' *********************************************************
                Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath


                ' The mailbox object is released before the status message and the frame reload
                ' script are written.
                oMailbox = Nothing

                ' The value checked here is whichever save step ran last: the display name outcome
                ' if editable, otherwise the result of SetSignature.
                If sRetVal = 1 Then
                    ltStatus.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Detailsupdatedsuccessfully.]") & "</B><BR>"

                End If

                ' Force a refresh in the mail data so the mail box refreshes itself - incase we changed the sort order
                ' *********************************************************
                Response.Write("<script language='javascript'>")
                ' Written into the response body so the browser reloads the parent window's first
                ' frame as top.aspx, which picks up the changed settings.
                Response.Write("{ window.parent.frames[0].location='top.aspx'; }")
                Response.Write("</script>")
            End If

            ' Runs on both the first-load and postback paths.
            oSysOptions = Nothing
        End Sub

        Private Sub FillAndSelectDefaultAddressList()
            Dim oAddressMap As New AddressMap


            oAddressMap.Account = gAccount
            oAddressMap.DestinationAddress = "[SF:" & gAccount & "/" & gUserName & "]"
            oAddressMap.SourceAddress = ""
            oAddressMap.Scope = ""

            ' Both find calls return 1 when a match is found; zero matches leaves the list empty.
            If oAddressMap.FindFirstAddressMap() = 1 Then
                Do
                    'Remove the smtp prefix from the display
                    If (InStr(1, oAddressMap.SourceAddress, "[SMTP:") > 0) And (InStr(1, oAddressMap.SourceAddress, "*") = 0) Then
                        ' When no entry equals the stored default, nothing is selected explicitly
                        ' and the drop-down shows its first item.
                        If sDefaultAddress = Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7) Then
                            ' If our default address is one of the addressmaps then add that to the Combobox
                            dlDefaultAddress.Items.Add(sDefaultAddress)
                            dlDefaultAddress.SelectedValue = sDefaultAddress
                        Else
                            dlDefaultAddress.Items.Add(Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7))
                        End If

                    End If

                    ' A successful find loads the matched record into these same properties, so
                    ' the search filter is restored before each FindNext.
                    oAddressMap.Account = gAccount
                    oAddressMap.DestinationAddress = "[SF:" & gAccount & "/" & gUserName & "]"
                    oAddressMap.SourceAddress = ""
                    oAddressMap.Scope = ""
                Loop While oAddressMap.FindNextAddressMap() = 1
            End If

        End Sub


        ''' <summary>
        ''' Fills the character set list and selects the mailbox's current charset. Each item's
        ''' Value, not its display text, is what SetCharset receives on save and what must equal
        ''' GetCharset's result for preselection.
        ''' </summary>
        Private Sub FillAndSelectCharSetList()
            Dim oListItem As ListItem
            Dim oMailbox As New Mailbox
            Dim Charset As String

            ' MailBox Sttings
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                ' Uses the root path shared through the session so this Mailbox addresses the same
                ' post office store as the others.
                oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If


            ' Retrieve Email Client Information
            ' ************************************

            ' add options        
            dlCharSet.Items.Add(New ListItem("ASCII", "US-ASCII"))
            ' Entries are added in a fixed order, and the first one, US-ASCII, is what the list
            ' shows when the stored charset matches none of them.
            dlCharSet.Items.Add(New ListItem("UTF-8", "UTF-8"))
            dlCharSet.Items.Add(New ListItem("Traditional Chinese (Big-5)", "Big5"))
            dlCharSet.Items.Add(New ListItem("Chinese (Simplified GB)", "GB2312"))
            dlCharSet.Items.Add(New ListItem("CNS 11643 plane 1", "x-cns11643-1"))
            dlCharSet.Items.Add(New ListItem("CNS 11643 plane 2", "x-cns11643-2"))
            dlCharSet.Items.Add(New ListItem("CP 1250 (Windows Latin-2)", "windows-1250"))
            dlCharSet.Items.Add(New ListItem("CP 1251 (Windows Cyrillic)", "windows-1251"))
            dlCharSet.Items.Add(New ListItem("CP 1252 (Windows Latin-1)", "windows-1252"))
            dlCharSet.Items.Add(New ListItem("CP 1257 (Windows BalticRim)", "windows-1257"))
            dlCharSet.Items.Add(New ListItem("CP 1258 (Windows Vietnamese)", "windows-1258"))
            dlCharSet.Items.Add(New ListItem("CP 437", "cp437"))
            dlCharSet.Items.Add(New ListItem("CP 850 (DOS Latin-1)", "cp850"))
            dlCharSet.Items.Add(New ListItem("CP 864 (DOS Arabic)", "cp864"))
            dlCharSet.Items.Add(New ListItem("CP 866", "cp866"))
            dlCharSet.Items.Add(New ListItem("CP 874", "cp874"))
            dlCharSet.Items.Add(New ListItem("EUC-JP", "EUC-JP"))
            dlCharSet.Items.Add(New ListItem("EUC-KR", "EUC-KR"))
            dlCharSet.Items.Add(New ListItem("EUC-TW", "X-EUC-TW"))
            dlCharSet.Items.Add(New ListItem("Greek CCITT", "greek-ccitt"))
            dlCharSet.Items.Add(New ListItem("HZ", "HZ-GB-2312"))
            dlCharSet.Items.Add(New ListItem("ISO 2022-JP (""JIS"")", "ISO-2022-JP"))
            dlCharSet.Items.Add(New ListItem("ISO 2022-KR (""KSC"")", "ISO-2022-KR"))
            dlCharSet.Items.Add(New ListItem("ISO 5428", "ISO_5428"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-1 (Latin-1)", "ISO-8859-1"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-2 (Latin-2)", "ISO-8859-2"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-3 (Latin-3)", "ISO-8859-3"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-4 (Latin-4)", "ISO-8859-4"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-5 (Cyrillic)", "ISO-8859-5"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-6 (arabic)", "ISO-8859-6"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-7 (Greek)", "ISO-8859-7"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-8 (Hebrew)", "ISO-8859-8"))
            dlCharSet.Items.Add(New ListItem("ISO 8859-9 (Latin-5)", "ISO-8859-9"))
            dlCharSet.Items.Add(New ListItem("ISO-8859-15 (Latin 9)", "ISO-8859-15"))
            dlCharSet.Items.Add(New ListItem("KOI8-R", "KOI8-R"))
            dlCharSet.Items.Add(New ListItem("Mac OS Arabic", "x-mac-arabic"))
            dlCharSet.Items.Add(New ListItem("Mac OS Croatian", "x-mac-croatian"))
            dlCharSet.Items.Add(New ListItem("Mac OS Cyrillic", "x-mac-cyrillic"))
            dlCharSet.Items.Add(New ListItem("Mac OS Farsi", "x-mac-farsi"))
            dlCharSet.Items.Add(New ListItem("Mac OS Greek", "x-mac-greek"))
            dlCharSet.Items.Add(New ListItem("Mac OS Hebrew", "x-mac-hebrew"))
            dlCharSet.Items.Add(New ListItem("Mac OS Icelandic", "x-mac-icelandic"))
            dlCharSet.Items.Add(New ListItem("Mac OS Latin-1", "x-mac-latin1"))
            dlCharSet.Items.Add(New ListItem("Mac OS Roman", "mac"))
            dlCharSet.Items.Add(New ListItem("Mac OS Romanian", "x-mac-romanian"))
            dlCharSet.Items.Add(New ListItem("Mac OS Thai", "x-mac-thai"))
            dlCharSet.Items.Add(New ListItem("Mac OS Turkish", "x-mac-turkish"))
            dlCharSet.Items.Add(New ListItem("Mac OS Ukrainian", "x-mac-ukrainian"))
            dlCharSet.Items.Add(New ListItem("Mac Romanian", "x-mac-centraleurroman"))
            dlCharSet.Items.Add(New ListItem("Shift-JIS", "Shift_JIS"))
            dlCharSet.Items.Add(New ListItem("Thai", "tis-620"))
            dlCharSet.Items.Add(New ListItem("VISCII", "VISCII"))
            dlCharSet.Items.Add(New ListItem("Windows Arabic", "windows-1256"))
            dlCharSet.Items.Add(New ListItem("Windows Greek", "windows-1253"))
            dlCharSet.Items.Add(New ListItem("Windows Hebrew", "windows-1255"))
            dlCharSet.Items.Add(New ListItem("Windows Thai", "windows-874"))
            dlCharSet.Items.Add(New ListItem("Windows Turkis", "windows-1254"))


            oMailbox.Postoffice = gPostOffice
            oMailbox.Mailbox = gUserName
            ' Post office and mailbox must be set before this read; they come from the page fields
            ' that Page_Load filled.
            Charset = oMailbox.GetCharset()


            ' The list is searched before SelectedValue is set, because setting it to a value that
            ' is not in the list raises an exception.
            For Each oListItem In dlCharSet.Items
                If oListItem.Value = Charset Then
                    dlCharSet.SelectedValue = Charset
                    Exit Sub
                End If
            Next
            ' Runs only when no list item matched, because the match path leaves through Exit Sub
            ' before reaching this line.
            Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath

        End Sub

        ''' <summary>
        ''' Fills the time zone list with offset labels and selects the mailbox's stored zone. The
        ''' stored and saved value is the zone name in each item's Value, such as "GMT Standard
        ''' Time", not the offset shown to the user.
        ''' </summary>
        Private Sub FillAndSelectTimezone()
            Dim oListItem As ListItem
            Dim oMailbox As New Mailbox
            Dim Timezone As String

            ' MailBox Sttings
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                ' Same session-shared root path handling as in the charset helper.
                oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If


            ' Retrieve Timezone information
            ' ************************************

            ' add options        
            dlTimeZone.Items.Add(New ListItem("(GMT-12:00) Eniwetok, Kwajalein", "Dateline Standard Time"))
            ' An unmatched stored zone leaves the first entry, "Dateline Standard Time", showing,
            ' and that value is written on the next save.
            dlTimeZone.Items.Add(New ListItem("(GMT-11:00) Midway Island, Samoa", "Samoa Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-10:00) Hawaii", "Hawaiian Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-09:00) Alaska", "Alaskan Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-08:00) Pacific Time (US & Canada); Tijuana", "Pacific Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-07:00) Arizona", "US Mountain Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-07:00) Mountain Time (US & Canada)", "Mountain Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-06:00) Central America", "Central America Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-06:00) Central Time (US & Canada)", "Central Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-06:00) Mexico City", "Mexico Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-06:00) Saskatchewan", "Canada Central Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-05:00) Bogota, Lima, Quito", "SA Pacific Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-05:00) Eastern Time (US & Canada)", "Eastern Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-05:00) Indiana (East)", "US Eastern Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-04:00) Atlantic Time (Canada)", "Atlantic Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-04:00) Caracas, La Paz", "SA Western Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-04:00) Santiago", "Pacific SA Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-03:30) Newfoundland", "Newfoundland Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-03:00) Brasilia", "E. South America Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-03:00) Buenos Aires, Georgetown", "SA Eastern Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-03:00) Greenland", "Greenland Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-02:00) Mid-Atlantic", "Mid-Atlantic Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-01:00) Azores", "Azores Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT-01:00) Cape Verde Is.", "Cape Verde Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT) Casablanca, Monrovia", "Greenwich Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT) Greenwich Mean Time : Dublin, Edinburgh, Lisbon, London", "GMT Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+01:00) Amsterdam, Berlin, Bern, Rome, Stockholm, Vienna", "W. Europe Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+01:00) Belgrade, Bratislava, Budapest, Ljubljana, Prague", "Central Europe Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+01:00) Brussels, Copenhagen, Madrid, Paris", "Romance Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+01:00) Sarajevo, Skopje, Sofija, Vilnius, Warsaw, Zagreb", "Central European Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+01:00) West Central Africa", "W. Central Africa Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+02:00) Athens, Istanbul, Minsk", "GTB Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+02:00) Bucharest", "E. Europe Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+02:00) Cairo", "Egypt Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+02:00) Harare, Pretoria", "South Africa Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+02:00) Helsinki, Riga, Tallinn", "FLE Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+02:00) Jerusalem", "Israel Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+03:00) Baghdad", "Arabic Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+03:00) Kuwait, Riyadh", "Arab Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+03:00) Moscow, St. Petersburg, Volgograd", "Russian Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+03:00) Nairobi", "E. Africa Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+03:30) Tehran", "Iran Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+04:00) Abu Dhabi, Muscat", "Arabian Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+04:00) Baku, Tbilisi, Yerevan", "Caucasus Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+04:30) Kabul", "Afghanistan Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+05:00) Ekaterinburg", "Ekaterinburg Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+05:00) Islamabad, Karachi, Tashkent", "West Asia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+05:30) Calcutta, Chennai, Mumbai, New Delhi", "India Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+05:45) Kathmandu", "Nepal Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+06:00) Almaty, Novosibirsk", "N. Central Asia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+06:00) Astana, Dhaka", "Central Asia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+06:00) Sri Jayawardenepura", "Sri Lanka Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+06:30) Rangoon", "Myanmar Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+07:00) Bangkok, Hanoi, Jakarta", "SE Asia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+07:00) Krasnoyarsk", "North Asia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+08:00) Beijing, Chongqing, Hong Kong, Urumqi", "China Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+08:00) Irkutsk, Ulaan Bataar", "North Asia East Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+08:00) Kuala Lumpur, Singapore", "Singapore Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+08:00) Perth", "W. Australia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+08:00) Taipei", "Taipei Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+09:00) Osaka, Sapporo, Tokyo", "Tokyo Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+09:00) Seoul", "Korea Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+09:00) Yakutsk", "Yakutsk Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+09:30) Adelaide", "Cen. Australia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+09:30) Darwin", "AUS Central Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+10:00) Brisbane", "E. Australia Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+10:00) Canberra, Melbourne, Sydney", "AUS Eastern Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+10:00) Guam, Port Moresby", "West Pacific Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+10:00) Hobart", "Tasmania Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+10:00) Vladivostok", "Vladivostok Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+11:00) Magadan, Solomon Is., New Caledonia", "Central Pacific Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+12:00) Auckland, Wellington", "New Zealand Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+12:00) Fiji, Kamchatka, Marshall Is.", "Fiji Standard Time"))
            dlTimeZone.Items.Add(New ListItem("(GMT+13:00) Nuku'alofa", "Tonga Standard Time"))


            oMailbox.Postoffice = gPostOffice
            oMailbox.Mailbox = gUserName
            ' The zone is read after the list is filled so the loop below can compare it with
            ' every item.
            Timezone = oMailbox.GetTimeZone()


            ' The comparison is against Value, so a stored zone is only preselected if it equals
            ' one of the names listed above exactly.
            For Each oListItem In dlTimeZone.Items
                If oListItem.Value = Timezone Then
                    dlTimeZone.SelectedValue = Timezone
                    Exit Sub
                End If
            Next
            ' As in the charset helper, this is reached only when no zone matched.
            Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath

        End Sub


        ''' <summary>
        ''' Offers the two rich-text editors and plain text, using localized labels, and selects the
        ''' user's stored "MsgFormat" value.
        ''' </summary>
        Private Sub FillAndSelectMessageComposeFormat()

            ' The localized labels depend on oLanguageTokens, which Page_Load creates before
            ' calling this helper.
            ddlMessageFormat.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-HTMLRichText]") & " - Lightweight Editor", HTML_FTB))
            ddlMessageFormat.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-HTMLRichText]") & " - Heavyweight Editor", HTML_PINEDIT))
            ddlMessageFormat.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-PlainText]"), "TEXT"))

            Dim sSelectedFormat As String

            ' Passes "TEXT" as the default format for this lookup.
            sSelectedFormat = oOptions.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "TEXT", "")
            ' FindByValue returns Nothing for an unknown stored value, which then falls back to
            ' "TEXT" instead of setting a SelectedValue that is not in the list.
            If Not (IsNothing(ddlMessageFormat.Items.FindByValue(sSelectedFormat))) Then
                ddlMessageFormat.SelectedValue = sSelectedFormat
            Else
                ddlMessageFormat.SelectedValue = "TEXT"
            End If

        End Sub

        ''' <summary>
        ''' Loads the auto signature on/off state and text into the checkbox and text box, then
        ''' stores the mailbox's root path in the session for later Mailbox objects.
        ''' </summary>
        Private Sub InitAutoSignature()
            Dim oUserConfig As New Mailbox


            oUserConfig.Postoffice = gPostOffice
            oUserConfig.Mailbox = gUserName


            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oUserConfig.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            ' Enable disable the signature checkbox
            If oUserConfig.GetAutoSignatureStatus(gAccount, gUserName) = 1 Then
                ' Only a status of exactly 1 checks the box; any other value shows it as off.
                chkAutoSignature.Checked = True
            Else
                chkAutoSignature.Checked = False
            End If

            ' Passes gPostOffice here where the status call passed gAccount; both hold the same
            ' session value.
            txtAutoSignature.Text = oUserConfig.GetSignature(gPostOffice, gUserName)

            ' Unlike the charset and time zone helpers, this always runs, so the session root path
            ' is refreshed on every first load.
            Session("POSTOFFICE_ROOT_PATH") = oUserConfig.PostofficeRootPath
            oUserConfig = Nothing

        End Sub

        ''' <summary>
        ''' Returns True only when the per-user "CanEditDisplayName" option equals 1. It is read
        ''' from storage each time it is called, once on a first load and once on a postback.
        ''' </summary>
        Private Function CanEditDisplayName() As Boolean
            ' Check to see if they can edit their display name
            Dim oOptions As New Options
            Dim lRetVal As Int32


            ' Uses a new Options instance rather than the page's oOptions field.
            lRetVal = oOptions.GetOptionValue("CanEditDisplayName", gAccount, gUserName)

            If lRetVal = 1 Then
                CanEditDisplayName = True
            Else
                CanEditDisplayName = False
            End If
        End Function

    End Class

End Namespace
