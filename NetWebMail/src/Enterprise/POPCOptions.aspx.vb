' Lets a signed-in mailbox user list, add, edit and delete the remote POP3 accounts whose mail is
' collected into that mailbox. Page_Init rebuilds the table of accounts from the POPRetriever
' store on every request, so the Edit and Delete buttons made at run time exist again when a
' postback event has to reach them. Afterwards, the single btnAction button is routed by its
' current localized caption: Add, Update or Delete, set by whichever panel is showing. Records are
' found by the key of local postoffice, mailbox, mail server, port and remote user name, carried
' between requests in table cells, labels or view state.
Namespace Enterprise
Partial Public Class POPCOptions : Inherits System.Web.UI.Page
    ''' <summary>
    ''' Local postoffice and mailbox of the signed-in user, read from session in Page_Init and
    ''' stamped on every POPRetriever lookup or write.
    ''' </summary>
    Public gPostoffice As String
    Public gUserName As String
    ''' <summary>
    ''' Localized caption source: every visible text and every caption compared in ButtonClicked
    ''' comes from here, so it must be built before anything else runs.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs before view state and postback events are processed. The token map path is the registry
    ''' application directory plus the session language, e.g. lang "en" gives
    ''' "...\Webmail-enterprise.net-tokens-en.map". ListEntries runs here rather than in Page_Load
    ''' so the dynamic row buttons are in the control tree in time to raise their Click events.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Dim strFile As String
        gUserName = Session("AUTH_USERNAME")
        gPostoffice = Session("AUTH_ACCOUNT")
        Dim oReg As New CylaTia.RegistryAccess
        strFile = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & _
            "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(strFile)
        InitializeComponent()
        ListEntries()
    End Sub

    ''' <summary>
    ''' Headers stop browsers and proxies from caching the page. The timeout check comes after
    ''' Page_Init has already run with whatever the session held; Response.Redirect ends the
    ''' response so nothing below runs for an expired session.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If
        btnCancel.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Cancel]")

        uscTabBar.DisplayTabBar()
        ' On postbacks the panel visibility and btnAction caption left by the previous request are
        ' kept through view state, which is what lets ButtonClicked decide what the action button
        ' means.
        If Not Page.IsPostBack Then
            DisplayMainPage()
        End If
    End Sub

    ''' <summary>
    ''' Returns to the list view: the action button becomes Add, the add/edit and delete panels
    ''' hide, and any validation message is cleared from view.
    ''' </summary>
    Private Sub DisplayMainPage()
        tblMain.Visible = True
        btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Add]")
        tblAdd.Visible = False
        tblDelete.Visible = False
        btnCancel.Visible = False
        liValidateStatus.Visible = False
    End Sub

    ''' <summary>
    ''' Rebuilds rows 1 onward of tblMain (row 0 is the header) from the store. All search fields
    ''' other than the local postoffice and mailbox are reset before the first find and before each
    ''' next find, so the search is scoped only to this user's mailbox.
    ''' </summary>
    Private Sub ListEntries()
        Dim oPOP As New CylaTia.POPRetriever
        With oPOP
            .APOP = -1
            .CheckEvery = -1
            .DownloadNewOnly = -1
            .LastUsed = -1
            .LeaveOnServer = -1
            .LocalMailbox = gUserName
            .LocalPostoffice = gPostoffice
            .MailServer = ""
            .Password = ""
            .Port = -1
            .Status = -1
        End With
        ' A result of 1 is treated as found; any other value ends the loop or shows the
        ' placeholder row.
        If oPOP.FindFirstPOPRetreiver = 1 Then
            If tblMain.Rows.Count > 1 Then
                Dim intCount As Integer
                For intCount = 1 To tblMain.Rows.Count - 1
                    tblMain.Rows.Remove(tblMain.Rows(intCount))
                Next
            End If
            ' Each matching record is appended as a row before the search fields are reset for the
            ' next call.
            Do
                AddDataRow(oPOP)
                With oPOP
                    .APOP = -1
                    .CheckEvery = -1
                    .DownloadNewOnly = -1
                    .LastUsed = -1
                    .LeaveOnServer = -1
                    .LocalMailbox = gUserName
                    .LocalPostoffice = gPostoffice
                    .MailServer = ""
                    .Password = ""
                    .Port = -1
                    .Status = -1
                    .UserName = ""
                End With
            Loop Until oPOP.FindNextPOPRetreiver <> 1
        Else
            ' Placeholder row spanning the whole table; its ID "EmptyRow" is how AddDataRow
            ' recognises and removes it once a real entry is added.
            Dim oCell As New System.Web.UI.WebControls.TableCell
            Dim oRow As New System.Web.UI.WebControls.TableRow
            oCell.ColumnSpan = 6
            oCell.HorizontalAlign = HorizontalAlign.Center
            oCell.Text = oLanguageTokens.GetTokenValue("[ME_TXT-TherearenoPOPretrievalsettingsconfiguredforthismailbox]")
            oRow.Cells.Add(oCell)
            oRow.ID = "EmptyRow"
            tblMain.Rows.Add(oRow)
        End If
        oPOP = Nothing
    End Sub

    ''' <summary>
    ''' Shared handler for the static buttons and every dynamic Edit/Delete button. It dispatches on
    ''' the button's displayed text, so the captions here must match the tokens assigned elsewhere
    ''' exactly. Add on btnAction means open the form when the list shows, or save when the form
    ''' shows.
    ''' </summary>
    Protected Sub ButtonClicked(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click, btnAction.Click
        Dim btnButton As System.Web.UI.WebControls.Button
        btnButton = CType(sender, System.Web.UI.WebControls.Button)
        If Not btnButton Is Nothing Then
            Select Case btnButton.Text
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Add]")
                    If tblMain.Visible Then
                        AddEntry()
                    ElseIf tblAdd.Visible Then
                        AddData()
                    End If
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
                    EditDetails(btnButton)
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Update]")
                    UpdateDetails()
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                    ' Dynamic row buttons have no ID set, so their ID differs from "btnAction" and
                    ' they open the delete confirmation; btnAction showing Delete is the
                    ' confirmation itself, handled just below.
                    If btnButton.ID <> "btnAction" Then
                        ShowDeleteDetails(btnButton)
                    End If
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Cancel]")
                    DisplayMainPage()
            End Select
            ' Runs after the Select so that btnAction with the Delete caption actually removes the
            ' record.
            If btnButton.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]") And btnButton.ID = "btnAction" Then
                DeletePOPRetriever()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches from the list to a blank add form with Cancel available.
    ''' </summary>
    Private Sub AddEntry()
        tblMain.Visible = False
        ResetTableAdd()
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Defaults for a new entry: port 110 (the standard POP3 port) and enabled. The startup script,
    ''' registered under a fixed key so it is emitted once, puts the cursor in the mail server box.
    ''' </summary>
    Private Sub ResetTableAdd()
        txtMailServer.Text = ""
        txtPort.Text = "110"
        txtUsername.Text = ""
        txtPassword.Text = ""
        chkAPOPAuth.Checked = False
        chkDownldNew.Checked = False
        chkEnabled.Checked = True
        tblAdd.Visible = True

        Dim strScript As String
        strScript = "<script language=JavaScript>" & vbCrLf
        strScript &= "var oText=document.getElementById('" & txtMailServer.UniqueID & "');" & vbCrLf
        strScript &= "if (oText != null)" & vbCrLf
        strScript &= "oText.focus();" & vbCrLf
        strScript &= "</script>"
        RegisterStartupScript("FocusScript", strScript)
    End Sub

    ''' <summary>
    ''' Saves a new account only when validation passes. Checkbox states are stored as 1 or 0, and
    ''' the port text, already checked as numeric, is converted with CLng, so "110.7" would be
    ''' stored as 111.
    ''' </summary>
    Private Sub AddData()
        If ValidateDetails() Then
            Dim oPOP As New CylaTia.POPRetriever
            With oPOP
                If chkAPOPAuth.Checked Then
                    .APOP = 1
                Else
                    .APOP = 0
                End If
                .CheckEvery = -1
                If chkDownldNew.Checked Then
                    .DownloadNewOnly = 1
                Else
                    .DownloadNewOnly = 0
                End If
                .LastUsed = -1
                If chkDownldNew.Checked Then
                    .LeaveOnServer = 1
                Else
                    .LeaveOnServer = 0
                End If
                .LocalMailbox = gUserName
                .LocalPostoffice = gPostoffice
                .MailServer = txtMailServer.Text
                .Password = txtPassword.Text
                .Port = CLng(txtPort.Text)
                If chkEnabled.Checked Then
                    .Status = 1
                Else
                    .Status = 0
                End If
                .UserName = txtUsername.Text
            End With
            ' On success the list view returns and just the new row is appended, avoiding a full
            ' reload; on failure the form stays open with the message.
            If oPOP.AddPOPRetreiver = 1 Then
                DisplayMainPage()
                AddDataRow(oPOP)
            Else
                liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Couldnotaddthisconfiguration.Makesureyouhaven'talreadyconfiguredthisaccount.]") & "</B><BR></CENTER>"
                liValidateStatus.Visible = True
            End If
            oPOP = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Appends one table row holding server, port, account, status and an action cell with Edit and
    ''' Delete buttons. Server and account text are HTML-encoded here, which is why readers of these
    ''' cells decode them before lookups.
    ''' </summary>
    Private Sub AddDataRow(ByRef oPOP As CylaTia.POPRetriever)

        ' With exactly the header plus one row, that row may be the "EmptyRow" placeholder, which
        ' must go before a real entry is added.
        If tblMain.Rows.Count = 2 Then
            If UCase(tblMain.Rows(1).ID) = "EMPTYROW" Then
                tblMain.Rows.Remove(tblMain.Rows(1))
            End If
        End If

        With oPOP
            Dim oRow As New System.Web.UI.WebControls.TableRow
            Dim oserverCell, oPortCell, oAcctCell, oStatusCell, oActionCell As New System.Web.UI.WebControls.TableCell
            Dim oEditButton, oDeleteButton As New System.Web.UI.WebControls.Button
            Dim oSpnr As New System.Web.UI.WebControls.Literal

            oserverCell.Text = Server.HtmlEncode(.MailServer)
            oRow.Cells.Add(oserverCell)
            oPortCell.Text = CStr(.Port)
            oRow.Cells.Add(oPortCell)
            oAcctCell.Text = Server.HtmlEncode(.UserName)
            oRow.Cells.Add(oAcctCell)
            If .Status = 1 Then
                oStatusCell.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]")
            Else
                oStatusCell.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")
            End If
            oRow.Cells.Add(oStatusCell)
            oActionCell.HorizontalAlign = HorizontalAlign.Right
            oActionCell.Wrap = False
            oEditButton = New System.Web.UI.WebControls.Button
            oEditButton.CssClass = "ME_Button"
            oEditButton.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
            oEditButton.Attributes.Add("style", "cursor:pointer")
            ' Both buttons use ButtonClicked, which tells them apart by caption; the rows are
            ' rebuilt in Page_Init so these handlers are attached again on each request.
            AddHandler oEditButton.Click, AddressOf ButtonClicked
            oActionCell.Controls.Add(oEditButton)

            oSpnr.Text = "&nbsp;"
            oActionCell.Controls.Add(oSpnr)

            oDeleteButton = New System.Web.UI.WebControls.Button
            oDeleteButton.CssClass = "ME_Button"
            oDeleteButton.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
            oDeleteButton.Attributes.Add("style", "cursor:pointer")
            AddHandler oDeleteButton.Click, AddressOf ButtonClicked
            oActionCell.Controls.Add(oDeleteButton)


            oRow.Cells.Add(oActionCell)

            tblMain.Rows.Add(oRow)
            oRow = Nothing : oserverCell = Nothing : oPortCell = Nothing : oAcctCell = Nothing : oStatusCell = Nothing
            oActionCell = Nothing : oEditButton = Nothing : oDeleteButton = Nothing : oSpnr = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Opens the form for the clicked row. The button sits in the action cell, whose parent is the
    ''' row, so Parent.Parent yields the row; its first three cells give the lookup key.
    ''' </summary>
    Private Sub EditDetails(ByVal oButton As System.Web.UI.WebControls.Button)
        Dim oPOP As New CylaTia.POPRetriever
        btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Update]")
        lblPrompt.Text = oLanguageTokens.GetTokenValue("[ME_TXT-PleaseupdatethedetailsfortheremotePOP3host.]")

        tblMain.Visible = False
        tblAdd.Visible = True
        btnCancel.Visible = True

        'okay so now what we do is get the details from the current row
        Dim oRow As System.Web.UI.WebControls.TableRow
        oRow = CType(oButton.Parent.Parent, System.Web.UI.WebControls.TableRow)

        If Not oRow Is Nothing Then
            With oPOP
                .LocalPostoffice = gPostoffice
                .LocalMailbox = gUserName
                .MailServer = Server.HtmlDecode(oRow.Cells(0).Text)
                .Port = CLng(oRow.Cells(1).Text)
                .UserName = Server.HtmlDecode(oRow.Cells(2).Text)
                ' Only a found record fills the form; the original server, port and user name go
                ' into view state because the user may change them in the form, and UpdateDetails
                ' still needs the old key to find the record.
                If oPOP.GetPOPRetreiver = 1 Then
                    With oPOP
                        txtMailServer.Text = .MailServer
                        txtPort.Text = CStr(.Port)
                        txtUsername.Text = .UserName
                        txtPassword.Text = .Password
                        ViewState("MailServer") = .MailServer
                        ViewState("Port") = .Port
                        ViewState("Username") = .UserName
                        'Checkboxes
                        chkAPOPAuth.Checked = (.APOP = 1)
                        chkDownldNew.Checked = (.LeaveOnServer = 1)
                        chkEnabled.Checked = (.Status = 1)
                    End With

                End If
            End With
        End If
        oPOP = Nothing
    End Sub

    'so the Data update is done.  Now, somehow we''s update the datarow
    'this time, it's easier as we already have the details, and can cross-reference the 
    'username and mailserver
    Private Sub UpdateDetails()
        ' Re-reads the stored record by the original key kept in view state, snapshots it with
        ' ClonePOP, then calls EditPOPRetreiver with the form values. The snapshot lets
        ' UpdateMainTable find the row as it was displayed before the edit.
        If ValidateDetails() Then
            Dim intAPOPAuth As Integer
            Dim intLeaveMail As Integer
            Dim intVisible As Integer
            Dim oOldPOP As CylaTia.POPRetriever
            Dim oPOP As New CylaTia.POPRetriever
            With oPOP
                'set attributes
                .APOP = -1
                .CheckEvery = -1
                .DownloadNewOnly = -1
                .LastUsed = -1
                .LeaveOnServer = -1
                .LocalPostoffice = gPostoffice
                .LocalMailbox = gUserName
                .MailServer = ViewState("MailServer")
                .Password = ""
                .Port = ViewState("Port")
                .Status = -1
                .UserName = ViewState("Username")
            End With
            If chkAPOPAuth.Checked Then
                intAPOPAuth = 1
            Else
                intAPOPAuth = 0
            End If
            If chkDownldNew.Checked Then
                intLeaveMail = 1
            Else
                intLeaveMail = 0
            End If
            If chkEnabled.Checked Then
                intVisible = 1
            Else
                intVisible = 0
            End If
            ' If the lookup or edit fails the form stays open; the message is shown because
            ' ValidateDetails already made the literal visible.
            If oPOP.GetPOPRetreiver = 1 Then
                oOldPOP = ClonePOP(oPOP)
                If oPOP.EditPOPRetreiver(gPostoffice, gUserName, txtMailServer.Text, CLng(txtPort.Text), intVisible, intLeaveMail, intAPOPAuth, txtUsername.Text, txtPassword.Text, intLeaveMail, 0, 0) = 1 Then
                    DisplayMainPage()
                    UpdateMainTable(oOldPOP, oPOP)
                Else
                    liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Couldnoteditthisconfiguration!Makesureyouhaven'talreadyconfiguredthisaccount.]") & "<BR>"
                End If
            Else
                liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotlocatethespecifiedPOPRetrieveraccount.]") & "<BR>"
            End If
            oPOP = Nothing
            oOldPOP = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills the confirmation labels from the clicked row's record. The labels hold the lookup key
    ''' that DeletePOPRetriever reads back on the next postback.
    ''' </summary>
    Private Sub ShowDeleteDetails(ByVal oButton As System.Web.UI.WebControls.Button)
        tblDelete.Visible = True
        btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
        btnCancel.Visible = True
        tblMain.Visible = False
        Dim oPOP As New CylaTia.POPRetriever
        'Get the row
        Dim oRow As System.Web.UI.WebControls.TableRow
        oRow = CType(oButton.Parent.Parent, System.Web.UI.WebControls.TableRow)

        If Not oRow Is Nothing Then
            With oPOP
                .LocalPostoffice = gPostoffice
                .LocalMailbox = gUserName
                .MailServer = Server.HtmlDecode(oRow.Cells(0).Text)
                .Port = CLng(oRow.Cells(1).Text)
                .UserName = Server.HtmlDecode(oRow.Cells(2).Text)
                If .GetPOPRetreiver = 1 Then
                    lblMailServer.Text = Server.HtmlEncode(.MailServer)
                    lblPort.Text = CStr(.Port)
                    lblUsername.Text = Server.HtmlEncode(.UserName)
                End If
            End With
        End If
        oPOP = Nothing
    End Sub

    ''' <summary>
    ''' Builds the key from the confirmation labels, decoding what ShowDeleteDetails encoded. The
    ''' clone is loaded from the store before removal so it carries the stored Status, which
    ''' RemoveDataRow matches against the status column.
    ''' </summary>
    Private Sub DeletePOPRetriever()
        Dim oNewPOP As CylaTia.POPRetriever
        Dim oPOP As New CylaTia.POPRetriever
        With oPOP
            'set attributes
            .APOP = -1
            .CheckEvery = -1
            .DownloadNewOnly = -1
            .LastUsed = -1
            .LeaveOnServer = -1
            .LocalMailbox = gUserName
            .LocalPostoffice = gPostoffice
            .MailServer = Server.HtmlDecode(lblMailServer.Text)
            .Password = ""
            .Port = CLng(lblPort.Text)
            .Status = -1
            .UserName = Server.HtmlDecode(lblUsername.Text)
        End With
        oNewPOP = ClonePOP(oPOP)
        oNewPOP.GetPOPRetreiver()
        If oPOP.RemovePOPRetreiver = 1 Then
            DisplayMainPage()
            RemoveDataRow(oNewPOP)
        Else
            liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotremovethePOPRetrieveraccount.Oneofthefieldsisincorrect.]") & "</B>"
            liValidateStatus.Visible = True
        End If
        oPOP = Nothing
        oNewPOP = Nothing
    End Sub

    ''' <summary>
    ''' Removes the first data row whose server, port, account and status text all match the record,
    ''' then adds a placeholder row when only the header is left.
    ''' </summary>
    Private Sub RemoveDataRow(ByRef oPOP As CylaTia.POPRetriever)
        Dim intCounter As Integer
        Dim oRow As System.Web.UI.WebControls.TableRow
        Dim strVisible As String
        For intCounter = 1 To tblMain.Rows.Count - 1
            oRow = tblMain.Rows(intCounter)
            With oPOP
                If .Status = 1 Then
                    strVisible = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]")
                Else
                    strVisible = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")
                End If
                ' Cells hold encoded text, so the record's values are encoded before comparing;
                ' the port cell is compared numerically.
                If oRow.Cells(0).Text = Server.HtmlEncode(.MailServer) And CDbl(oRow.Cells(1).Text) = .Port And oRow.Cells(2).Text = Server.HtmlEncode(.UserName) And oRow.Cells(3).Text = strVisible Then
                    tblMain.Rows.Remove(oRow)
                    Exit For
                End If
            End With
        Next

        If tblMain.Rows.Count = 1 Then
            Dim oCell As New System.Web.UI.WebControls.TableCell
            Dim oRow1 As New System.Web.UI.WebControls.TableRow
            oCell.ColumnSpan = 6
            oCell.HorizontalAlign = HorizontalAlign.Center
            oCell.Text = oLanguageTokens.GetTokenValue("[ME_TXT-TherearenoPOPretrievalsettingsconfiguredforthismailbox]")
            oRow1.Cells.Add(oCell)
            tblMain.Rows.Add(oRow1)
        End If
    End Sub

    ''' <summary>
    ''' Finds the row displaying the old values (server, port, account and status) and rewrites its
    ''' cells from oNewPOP's properties.
    ''' </summary>
    Private Sub UpdateMainTable(ByRef oOldPOP As CylaTia.POPRetriever, ByRef oNewPOP As CylaTia.POPRetriever)
        'compare the values with the current test values, and change where appropriate
        Dim intCounter As Integer
        Dim oRow As System.Web.UI.WebControls.TableRow
        Dim strVisible As String

        For intCounter = 1 To tblMain.Rows.Count - 1
            oRow = tblMain.Rows(intCounter)
            With oOldPOP
                If .Status = 1 Then
                    strVisible = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]")
                Else
                    strVisible = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")
                End If
                If oRow.Cells(0).Text = Server.HtmlEncode(.MailServer) And CDbl(oRow.Cells(1).Text) = .Port And oRow.Cells(2).Text = Server.HtmlEncode(.UserName) And oRow.Cells(3).Text = strVisible Then
                    With oRow.Cells
                        .Item(0).Text = Server.HtmlEncode(oNewPOP.MailServer)
                        .Item(1).Text = CStr(oNewPOP.Port)
                        .Item(2).Text = Server.HtmlEncode(oNewPOP.UserName)
                        If oNewPOP.Status = 1 Then
                            .Item(3).Text = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]")
                        Else
                            .Item(3).Text = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")
                        End If
                    End With
                End If
            End With
        Next intCounter
    End Sub

    ''' <summary>
    ''' Checks every field and collects all failing messages rather than stopping at the first. An
    ''' empty port, for example, adds both the missing-port and not-a-number messages, since
    ''' IsNumeric("") is False. The literal is always made visible; callers that succeed hide it
    ''' again via DisplayMainPage.
    ''' </summary>
    Private Function ValidateDetails() As Boolean
        ValidateDetails = True
        liValidateStatus.Text = "<CENTER><B>"
        If Len(Trim(txtMailServer.Text)) = 0 Then
            liValidateStatus.Text &= oLanguageTokens.GetTokenValue("[ME_TXT-YoumustenteramailservernameorIPaddress]") & "<BR>"
            ValidateDetails = False
        End If
        If Len(Trim(txtUsername.Text)) = 0 Then
            liValidateStatus.Text &= oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenterausername]") & "<BR>"
            ValidateDetails = False
        End If

        If Len(Trim(txtPassword.Text)) = 0 Then
            liValidateStatus.Text &= oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenterapassword]") & "<BR>"
            ValidateDetails = False
        End If
        If Len(Trim(txtPort.Text)) = 0 Then
            liValidateStatus.Text &= oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenteraportnumber]") & "<BR>"
            ValidateDetails = False
        End If


        If Not IsNumeric(txtPort.Text) Then
            liValidateStatus.Text &= oLanguageTokens.GetTokenValue("[ME_TXT-Theportmustbeanumber]") & "<BR>"
            ValidateDetails = False
        End If
        liValidateStatus.Text &= "</B></CENTER>"
        liValidateStatus.Visible = True
    End Function

    ''' <summary>
    ''' Returns a new POPRetriever with all twelve properties copied from oPOP, so later calls on
    ''' oPOP leave the snapshot unchanged.
    ''' </summary>
    Private Function ClonePOP(ByRef oPOP As CylaTia.POPRetriever) As CylaTia.POPRetriever

        Dim oData As New CylaTia.POPRetriever
        With oData
            .APOP = oPOP.APOP
            .CheckEvery = oPOP.CheckEvery
            .DownloadNewOnly = oPOP.DownloadNewOnly
            .LastUsed = oPOP.LastUsed
            .LeaveOnServer = oPOP.LeaveOnServer
            .LocalPostoffice = oPOP.LocalPostoffice
            .LocalMailbox = oPOP.LocalMailbox
            .MailServer = oPOP.MailServer
            .Password = oPOP.Password
            .Port = oPOP.Port
            .Status = oPOP.Status
            .UserName = oPOP.UserName
        End With
        ClonePOP = oData
    End Function

End Class
End Namespace
