' Lets a signed-in webmail user view and change mailbox settings: the default sending address,
' character set, time zone, auto-signature, display name and compose format. On the first request
' Page_Load reads the session identity, loads language tokens, and calls the FillAndSelect and
' Init helpers; each helper fills one control and selects the stored value. On a postback those
' helpers are skipped, and Page_Load writes each control's value back through Options and Mailbox
' objects. The helpers that build a Mailbox share the session key POSTOFFICE_ROOT_PATH: each
' copies it into its Mailbox when it is set and may store the mailbox's path back afterwards.
' Every postback ends by writing a script that reloads the opener window with top.aspx.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic


Public Class Settings
    Inherits System.Web.UI.Page

    Public gUserName As String
    ''' <summary>
    ''' gPostOffice and gAccount are both loaded from the session's AUTH_ACCOUNT, so post office
    ''' arguments and account arguments receive the same string.
    ''' </summary>
    Public gPostOffice As String
    Public gAccount As String
    ''' <summary>
    ''' Filled in Page_Load before FillAndSelectDefaultAddressList runs, because that method
    ''' compares each found address with it to choose the preselected entry.
    ''' </summary>
    Public sDefaultAddress As String
    ''' <summary>
    ''' Only assigned on a first load when CanEditDisplayName allows editing; otherwise it stays
    ''' Nothing.
    ''' </summary>
    Public sDisplayName As String

    ''' <summary>
    ''' Created at the start of each Page_Load, before any helper runs.
    ''' FillAndSelectMessageComposeFormat and the status messages look up text through it, so it
    ''' must exist first.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens
    ''' <summary>
    ''' FillAndSelectMessageComposeFormat uses this field instance. Page_Load declares its own local
    ''' oOptions that hides it, so the saves in Page_Load go through the local object instead.
    ''' </summary>
    Public oOptions As New CylaTia.Options
    Public oUtilities As New CylaTia.Utilities

    ' Define any characters that can cause cross-site scripting security issues.
    Const gBadChars As String = "<>"""

    ' Defines the HTML-PinEdit Editor
    Private Const HTML_PINEDIT As String = "HTML-PinEdit"
    ''' <summary>
    ''' Both editor constants are stored as MsgFormat values for the two HTML compose choices; the
    ''' plain-text choice uses the literal TEXT.
    ''' </summary>
    Private Const HTML_FTB As String = "HTML-FTB"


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

#Region " Web Form Controls "

    Protected WithEvents ltTabBar As Web.UI.WebControls.Literal
    Protected WithEvents dlDefaultAddress As System.Web.UI.WebControls.DropDownList

    Protected WithEvents dlCharSet As System.Web.UI.WebControls.DropDownList
    Protected WithEvents dlTimeZone As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkAutoSignature As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtAutoSignature As System.Web.UI.WebControls.TextBox
    Protected WithEvents ltStatus As System.Web.UI.WebControls.Literal
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents lblFriendlyName As Label
    Protected WithEvents ddlMessageFormat As DropDownList
    Protected WithEvents txtFriendlyName As TextBox
    ''' <summary>
    ''' DisplayTabBar is called on this control on every request, postback or not.
    ''' </summary>
    Protected WithEvents uscTabBar As uscTabBarOptions

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim oSession As CylaTia.Session
        Dim oOptions As New CylaTia.Options()
        Dim bResult As String
        Dim oMailbox As New CylaTia.Mailbox()

        '----------------------------------------------
        ' Now, get the usernam
        If (Len(Session("AUTH_USERNAME")) <= 0) Then
            ' Response.Redirect with a single argument ends the current request, so none of the
            ' code below runs without a user name.
            Response.Redirect("Timeout.aspx")
        End If
        gUserName = Session("AUTH_USERNAME")
        gPostOffice = Session("AUTH_ACCOUNT")
        gAccount = Session("AUTH_ACCOUNT")
        '----------------------------------------------
        Dim oReg As New CylaTia.RegistryAccess()
        ' The token file path is the registry Application Directory, then
        ' \Webmail-default.net-tokens-, then the session lang value, then .map; a lang of xx gives
        ' ...\Webmail-default.net-tokens-xx.map.
        oLanguageTokens = New CylaTia.LanguageTokens(oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map")

        '----------------------------------------------------------
        ' Setup neccesary session values
        '----------------------------------------------------------
        sDefaultAddress = oOptions.GetSystemOption(2, gAccount + "/" + gUserName, "DefaultAddress")
        ' Post office, mailbox name and optional root path are set here before any Get or Set
        ' call, matching the setup each helper does on its own Mailbox.
        oMailbox.Postoffice = gPostOffice
        oMailbox.Mailbox = gUserName
        ' Len of a missing session entry is 0, so an absent key and an empty one both leave the
        ' mailbox's own root path in place.
        If (Len(Session("POSTOFFICE_ROOT_PATH")) > 0) Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        uscTabBar.DisplayTabBar()

        ' The fill methods run only on the first request. On a postback the save code reads the
        ' items and selections posted back from the earlier render and does not rebuild the lists.
        If Not Page.IsPostBack() Then
            oUtilities.Control_SetFocus(Page, txtFriendlyName)

            ' The name label and text box are made visible only when the option allows editing.
            If CanEditDisplayName() = True Then
                sDisplayName = oMailbox.GetDisplayName()

                lblFriendlyName.Visible = True
                txtFriendlyName.Visible = True

                txtFriendlyName.Text = sDisplayName
            End If


            ' Call order matters: sDefaultAddress is already read for the first call, and
            ' oLanguageTokens already exists for FillAndSelectMessageComposeFormat.
            FillAndSelectDefaultAddressList()
            FillAndSelectCharSetList()
            FillAndSelectTimezone()
            InitAutoSignature()
            FillAndSelectMessageComposeFormat()

        End If

        If Page.IsPostBack() Then
            ' The address list is empty when no SMTP mapping was found, and SelectedItem would
            ' then be Nothing, so the default address is saved only when at least one item exists.
            If dlDefaultAddress.Items.Count > 0 Then
                ' This write uses the same group 2 and account/user key that Page_Load reads
                ' DefaultAddress from. Item text equals item value because the items were added as
                ' plain strings.
                bResult = oOptions.SetSystemOption(2, Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "DefaultAddress", dlDefaultAddress.SelectedItem.Text)
            End If

            ' bResult is overwritten by every call that follows, so only the last assignment
            ' decides whether the success message appears.
            bResult = oMailbox.SetCharset(dlCharSet.SelectedItem.Value)
            bResult = oMailbox.SetTimeZone(dlTimeZone.SelectedItem.Value)

            If (chkAutoSignature.Checked = True) Then
                ' The stored flag is 1 for checked and 0 for unchecked, matching
                ' InitAutoSignature, which treats only 1 as checked.
                bResult = oMailbox.SetAutoSignatureStatus(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 1)
            Else
                bResult = oMailbox.SetAutoSignatureStatus(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0)
            End If
            ' The signature text is saved even when the box is unchecked, so the text is kept for
            ' when the user turns the signature on again.
            bResult = oMailbox.SetSignature(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), txtAutoSignature.Text)

            'now save the display name, if we are allowed to
            If CanEditDisplayName() = True Then
                ' On a valid name bResult becomes 1. On an invalid name the error goes into
                ' ltStatus and bResult becomes 0, which suppresses the success message so the
                ' error stays shown. When editing is not allowed, bResult keeps the SetSignature
                ' result instead.
                If oUtilities.ValidMailDisplayName(txtFriendlyName.Text) Then
                    oMailbox.SetDisplayName(txtFriendlyName.Text)
                    bResult = 1
                Else
                    ltStatus.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Invaliddisplaynamewasspecified.]") & "</B><BR>"
                    bResult = 0
                End If
            End If

            ' The compose format is saved as a user option and also copied into
            ' Session("MsgFormat"), so other pages in the same login can read the new value from
            ' the session.
            oOptions.SetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "MsgFormat", ddlMessageFormat.SelectedValue)
            Session("MsgFormat") = ddlMessageFormat.SelectedValue

            ' The mailbox's root path is written back so later helpers and requests copy it from
            ' the session.
            Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath

            oMailbox = Nothing
            oOptions = Nothing

            ' For example, an editable, valid display name sets bResult to 1 and the success
            ' message appears; an invalid one sets 0 and only the error remains.
            If bResult = 1 Then
                ltStatus.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Detailsupdatedsuccessfully.]") & "</B><BR>"
            End If

            ' refresh parent (main window)
            Response.Write("<script language='javascript'>")
            ' The script is written on every postback, including when the display name was
            ' rejected, so the opener reloads top.aspx either way.
            Response.Write("{ window.opener.location='top.aspx'; }")
            Response.Write("</script>")
        End If

    End Sub

    ''' <summary>
    ''' Fills the default-address list with the SMTP addresses that the address map routes to this
    ''' user's mailbox, and selects the one stored as DefaultAddress.
    ''' </summary>
    Private Sub FillAndSelectDefaultAddressList()
        Dim oSession As CylaTia.Session
        Dim oAddressMap As New CylaTia.AddressMap

        oAddressMap.Account = gAccount

        ' The search targets the mailbox form [SF:account/user]; account sales and user jo give
        ' [SF:sales/jo]. Empty source and scope values leave those fields open.
        oAddressMap.DestinationAddress = "[SF:" + gAccount + "/" + gUserName + "]"
        oAddressMap.SourceAddress = ""
        oAddressMap.Scope = ""

        ' A return of 1 means a mapping was found. Any other value leaves the list empty, and
        ' Page_Load then skips saving DefaultAddress on postback.
        If (oAddressMap.FindFirstAddressMap() = 1) Then
            Do
                ' InStr returns a 1-based position, or 0 when the text is absent. This test
                ' compares each position to zero.
                If (InStr(1, oAddressMap.SourceAddress, "[SMTP:") > 0 AndAlso InStr(1, oAddressMap.SourceAddress, "*") = 0) Then
                    ' got a smtp address
                    ' see if current address is their one, if so, display it first
                    If (sDefaultAddress = Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7)) Then
                        dlDefaultAddress.Items.Add(sDefaultAddress)
                        dlDefaultAddress.SelectedValue = sDefaultAddress
                    Else
                        dlDefaultAddress.Items.Add(Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7))
                    End If
                End If
                ' After each find, the properties are read back as the matched entry, so the
                ' search criteria are restored here before FindNextAddressMap continues the same
                ' search.
                oAddressMap.Account = gAccount
                oAddressMap.DestinationAddress = "[SF:" + gAccount + "/" + gUserName + "]"
                oAddressMap.SourceAddress = ""
                oAddressMap.Scope = ""
            Loop While oAddressMap.FindNextAddressMap() = 1
        End If

    End Sub

    ''' <summary>
    ''' Builds a fixed list whose item values are the charset names passed to SetCharset, then
    ''' selects the one the mailbox currently stores.
    ''' </summary>
    Private Sub FillAndSelectCharSetList()
        Dim oMailbox As New CylaTia.Mailbox()
        Dim lItem As ListItem

        If (Len(Session("POSTOFFICE_ROOT_PATH")) > 0) Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        ' When no stored charset matches, nothing is selected explicitly and the dropdown shows
        ' its first item, ASCII, which is what a postback would save.
        dlCharSet.Items.Add(New ListItem("ASCII", "US-ASCII"))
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

        '----------------------------------------------------------
        ' Get the charset value
        '----------------------------------------------------------
        oMailbox.Postoffice = gPostOffice
        oMailbox.Mailbox = gUserName
        ' GetCharset is read only after the item list is complete, because the loop below searches
        ' those items.
        Dim txtCharset As String = oMailbox.GetCharset()

        '----------------------------------------------------------
        ' Select the charset value in the drop down list
        '----------------------------------------------------------
        For Each lItem In dlCharSet.Items
            ' A match selects the item and returns immediately, skipping the session write at the
            ' end of the method.
            If lItem.Value = txtCharset Then
                dlCharSet.SelectedValue = txtCharset
                Exit Sub
            End If
        Next

        ' Reached only when the stored charset matched no item; only then is the mailbox's root
        ' path copied into the session.
        Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath
    End Sub

    ''' <summary>
    ''' Builds a fixed list of time zones, where each label is display text and each value is the
    ''' Windows time zone identifier passed to SetTimeZone, then selects the stored one.
    ''' </summary>
    Private Sub FillAndSelectTimezone()
        Dim oMailbox As New CylaTia.Mailbox()
        Dim lItem As ListItem

        If (Len(Session("POSTOFFICE_ROOT_PATH")) > 0) Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        ' With no matching stored value, the first entry (GMT-12:00) is what the dropdown shows,
        ' and what a postback would save.
        dlTimeZone.Items.Add(New ListItem("(GMT-12:00) Eniwetok, Kwajalein", "Dateline Standard Time"))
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


        '----------------------------------------------------------
        ' Get the timezone value
        '----------------------------------------------------------
        oMailbox.Postoffice = gPostOffice
        oMailbox.Mailbox = gUserName
        ' The stored time zone is compared with item values, not labels, so it must equal one of
        ' the identifier strings above to be selected.
        Dim txtTimeZone As String = oMailbox.GetTimeZone()

        '----------------------------------------------------------
        ' Select the timezone value in the drop down list
        '----------------------------------------------------------
        For Each lItem In dlTimeZone.Items
            ' As in the charset method, a match returns right away and the root path is not
            ' written back to the session.
            If lItem.Value = txtTimeZone Then
                dlTimeZone.SelectedValue = txtTimeZone
                Exit Sub
            End If
        Next

        ' Runs only when the stored time zone matched no item.
        Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath
    End Sub

    ''' <summary>
    ''' Offers three compose formats and selects the user's stored MsgFormat, falling back to plain
    ''' text.
    ''' </summary>
    Private Sub FillAndSelectMessageComposeFormat()

        ' Item labels come from the language tokens plus an editor suffix; the values are the
        ' constants that Page_Load stores back as MsgFormat.
        ddlMessageFormat.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-HTMLRichText]") & " - Lightweight Editor", HTML_FTB))
        ddlMessageFormat.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-HTMLRichText]") & " - Heavyweight Editor", HTML_PINEDIT))
        ddlMessageFormat.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-PlainText]"), "TEXT"))

        ' The call passes TEXT as one of its arguments; whatever string comes back is checked
        ' against the three item values below.
        Dim msgFormat As String = oOptions.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "TEXT", "")

        ' FindByValue returns Nothing for a value outside the three items, and such a stored value
        ' selects TEXT instead of failing on SelectedValue.
        If Not IsNothing(ddlMessageFormat.Items.FindByValue(msgFormat)) Then
            ddlMessageFormat.SelectedValue = msgFormat
        Else
            ddlMessageFormat.SelectedValue = "TEXT"
        End If

    End Sub


    ''' <summary>
    ''' Sets the checkbox from the stored auto-signature status and loads the signature text into
    ''' the text box.
    ''' </summary>
    Private Sub InitAutoSignature()
        ' populate the auto signature they are using
        Dim lRes As Long
        Dim oMailbox As New CylaTia.Mailbox()

        oMailbox.Postoffice = gPostOffice
        oMailbox.Mailbox = gUserName

        If (Len(Session("POSTOFFICE_ROOT_PATH")) > 0) Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        ' Only a status of 1 checks the box; 0 or any other value leaves it unchecked.
        If (oMailbox.GetAutoSignatureStatus(gAccount, gUserName) = 1) Then
            chkAutoSignature.Checked = True
        Else
            chkAutoSignature.Checked = False
        End If

        ' The signature is read with gPostOffice while the status uses gAccount; both hold the
        ' same session value.
        txtAutoSignature.Text = oMailbox.GetSignature(gPostOffice, gUserName)
        ' Unlike the charset and time zone methods, this method always writes the root path back
        ' to the session.
        Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath
        oMailbox = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only when the CanEditDisplayName option for this account and user is 1; any
    ''' other value gives False.
    ''' </summary>
    Private Function CanEditDisplayName() As Boolean
        Dim oOptions As New CylaTia.Options()
        Dim lRes As Integer

        ' The option is looked up on each call, and Page_Load calls this on the first load and
        ' again on a postback, so a change to the option between requests applies to the save as
        ' well.
        lRes = oOptions.GetOptionValue("CanEditDisplayName", gAccount, gUserName)

        oOptions = Nothing

        If lRes = 1 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
