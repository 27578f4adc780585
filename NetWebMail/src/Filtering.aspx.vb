' Code-behind for a page that lists a mailbox's message filters and lets the user turn filtering
' on or off, or hand off to FilterDetails.aspx to add, edit or delete a filter. Page_Load checks
' the session and loads the language token map. Only on the first request does it read the
' filtering status and filter limit, set the status text, and fill the list through ListFilters.
' Postbacks rely on view state for the list and button labels. The tokens are reloaded on every
' request before any click handler runs, which btnActivate_Click needs so it can compare the
' button label against a token.
Imports System.Web.UI.WebControls

Public Class Filtering
	Inherits System.Web.UI.Page

	Public gUserName As String
	Public gPostOffice As String
	Public gAccount As String
	Public sFilteringStatus As String
	''' <summary>
	''' Set only on the first request, so it stays 0 during postbacks.
	''' </summary>
	Public gFilterLimit As Integer
	Public oLanguageTokens As CylaTia.LanguageTokens

    Protected WithEvents litFilteringStatus As System.Web.UI.WebControls.Literal
    Protected WithEvents lbxFilters As System.Web.UI.WebControls.ListBox
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents litNote As System.Web.UI.WebControls.Literal
    Protected WithEvents btnActivate As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents uscTabBar As NetWebMail.Enterprise.uscTabBarOptions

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
        Dim oOptions As New CylaTia.Options
        Dim oReg As New CylaTia.RegistryAccess
        Dim sLangFile As String

        ' Response.Redirect ends the response, so nothing below runs when the session has no user
        ' name.
        If Len(Session("AUTH_USERNAME")) <= 0 Then Response.Redirect("Timeout.aspx")

        gUserName = Session("AUTH_USERNAME")
        gPostOffice = Session("AUTH_ACCOUNT")
        gAccount = Session("AUTH_ACCOUNT")

        ' The path is the registry's application directory plus a file name holding the session
        ' language; for example, lang "en" gives ...\Webmail-enterprise.net-tokens-en.map.
        sLangFile = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLangFile)

        uscTabBar.DisplayTabBar()

        If Not Page.IsPostBack Then
            ' Only "1" counts as enabled; any other value, including an empty result, shows the
            ' disabled state.
            sFilteringStatus = oOptions.GetSystemOption("2", gAccount & "/" & gUserName, "MailBox-MailboxRulesStatus")
            gFilterLimit = oOptions.GetOptionValue("Filter Limit", "", "")
            ' A configured limit of 0 falls back to 5 filters.
            If gFilterLimit = 0 Then gFilterLimit = 5

            If sFilteringStatus = "1" Then
                EnableFiltering()
            Else
                DisableFiltering()
            End If

            ListFilters()
        End If

    End Sub
    ''' <summary>
    ''' Walks the filter store with FindFirstFilter and FindNextFilter, each returning 1 while a
    ''' filter is found, and adds one item per filter with the description as text and the entry ID
    ''' as value. It then sets the edit buttons, and the Add button from the count compared with
    ''' gFilterLimit.
    ''' </summary>
    Private Sub ListFilters()
        Dim oFilter As New CylaTia.Filter

        ' Blank fields and Status -1, with the mailbox and post office set, form the search
        ' pattern. They are reset before each FindNextFilter because a successful find leaves the
        ' matched filter's values in the object, as the Add call reads them.
        oFilter.ActionID = ""
        oFilter.CriteriaID = ""
        oFilter.FilterEntryID = ""
        oFilter.Description = ""
        oFilter.Note = ""
        oFilter.Status = -1
        oFilter.Mailbox = gUserName
        oFilter.Postoffice = gPostOffice
        If oFilter.FindFirstFilter = 1 Then
            Do
                lbxFilters.Items.Add(New ListItem(oFilter.Description, oFilter.FilterEntryID))
                oFilter.ActionID = ""
                oFilter.CriteriaID = ""
                oFilter.FilterEntryID = ""
                oFilter.Description = ""
                oFilter.Note = ""
                oFilter.Status = -1
                oFilter.Mailbox = gUserName
                oFilter.Postoffice = gPostOffice
            Loop While oFilter.FindNextFilter = 1
        End If

        If lbxFilters.Items.Count > 0 Then
            EnableEditButtons()
        ElseIf lbxFilters.Items.Count = 0 And gFilterLimit = 0 Then
            DisableFiltering()
        End If

        If lbxFilters.Items.Count = 0 Then
            DisableEditButtons()
		End If

		' With the default limit of 5, a fifth filter disables Add and shows the note, while 4
		' filters keep Add enabled and focused.
		If lbxFilters.Items.Count >= gFilterLimit Then
			btnAdd.Enabled = False
			litNote.Text = "<B>" & oLanguageTokens.GetTokenValue("[ME_TXT-NOTE]") & ":</B> " & oLanguageTokens.GetTokenValue("[ME_TXT-YouHaveReachedTheMaxNumberOfFiltersEnabled...]") & "<BR>" & oLanguageTokens.GetTokenValue("[ME_TXT-YouHaveReachedTheMaxNumberOfFiltersEnabled...]") & "<BR>"
		Else
			Dim oUtils As New CylaTia.Utilities
			oUtils.Control_SetFocus(Me.Page, Me.btnAdd)
			btnAdd.Enabled = True
		End If
    End Sub
    ''' <summary>
    ''' Status text and button label change together; btnActivate_Click later reads the label back
    ''' to learn the current state.
    ''' </summary>
    Private Sub EnableFiltering()
        litFilteringStatus.Text = oLanguageTokens.GetTokenValue("[ME_TXT-FilteringIsCurrentlyEnabled]")
        btnActivate.Text = oLanguageTokens.GetTokenValue("[ME_TXT-DisableFiltering]")
    End Sub
    Private Sub DisableFiltering()
        litFilteringStatus.Text = oLanguageTokens.GetTokenValue("[ME_TXT-FilteringIsCurrentlyDisabled]")
        btnActivate.Text = oLanguageTokens.GetTokenValue("[ME_TXT-EnableFiltering]")
    End Sub
    Private Sub EnableEditButtons()
        btnEdit.Enabled = True
        btnDelete.Enabled = True
    End Sub
    Private Sub DisableEditButtons()
        btnEdit.Enabled = False
        btnDelete.Enabled = False
    End Sub
    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnActivate.Click
        Dim oOptions As New CylaTia.Options
        ' The label, kept in view state, stands for the current state: the Disable text means
        ' filtering is on, so "0" is stored; any other label stores "1".
        If btnActivate.Text = oLanguageTokens.GetTokenValue("[ME_TXT-DisableFiltering]") Then
            oOptions.SetSystemOption("2", gAccount & "/" & gUserName, "MailBox-MailboxRulesStatus", "0")
            DisableFiltering()
        Else
            oOptions.SetSystemOption("2", gAccount & "/" & gUserName, "MailBox-MailboxRulesStatus", "1")
            EnableFiltering()
        End If
    End Sub
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' Server.Transfer runs FilterDetails.aspx within this request, passing the action and the
        ' incoming SelectedIndex through the query string.
        Server.Transfer("FilterDetails.aspx?Action=Add&SelectedIndex=" & Request("SelectedIndex"))
    End Sub
    Private Sub btnEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        ' Does nothing when no filter is selected, since SelectedIndex is then -1.
        If lbxFilters.SelectedIndex >= 0 Then
            Server.Transfer("FilterDetails.aspx?Action=Edit&FilterID=" & lbxFilters.SelectedValue & "&SelectedIndex=" & Request("SelectedIndex"))
        End If
    End Sub
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        If lbxFilters.SelectedIndex >= 0 Then
            Server.Transfer("FilterDetails.aspx?Action=Delete&FilterID=" & lbxFilters.SelectedValue & "&SelectedIndex=" & Request("SelectedIndex"))
        End If
    End Sub

End Class
