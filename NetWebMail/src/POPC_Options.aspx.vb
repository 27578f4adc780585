' Manages the remote POP3 retrieval settings for the signed-in mailbox: it lists them in a table,
' and lets the user add, edit and delete them by switching between a main table, an entry form and
' a delete-confirmation panel. Page_Init loads the language tokens and rebuilds the rows from the
' store on every request, so the dynamic row buttons exist when postback events fire.
' ButtonClicked sends each click to the matching routine by the button's localized caption. Row
' lookups depend on the cell layout built by AddDataRow: server, port, username, status, then
' buttons.
Imports System.Web.UI.WebControls

Public Class POPCOptions
    Inherits System.Web.UI.Page


    Protected WithEvents lblPrompt As System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents txtMailServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPort As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblDetailsStatus As System.Web.UI.WebControls.Label
    Protected WithEvents tblMain As System.Web.UI.WebControls.Table
    Protected WithEvents tblAdd As System.Web.UI.WebControls.Table
    Protected WithEvents tblBottomButtons As System.Web.UI.WebControls.Table
    Protected WithEvents btnAction As System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As System.Web.UI.WebControls.Button
    Protected WithEvents chkAPOPAuth As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkDownldNew As System.Web.UI.WebControls.CheckBox
    Protected WithEvents liValidateStatus As System.Web.UI.WebControls.Literal

    ''' <summary>
    ''' Session postoffice, set in Page_Init; it is the local half of every lookup key passed to
    ''' POPRetriever.
    ''' </summary>
    Public gPostoffice As String
    ''' <summary>
    ''' Session mailbox name, set in Page_Init; it is paired with gPostoffice in every POPRetriever
    ''' call.
    ''' </summary>
    Public gUserName As String

    Protected WithEvents chkEnabled As System.Web.UI.WebControls.CheckBox
    Protected WithEvents tblDelete As System.Web.UI.WebControls.Table
    Protected WithEvents lblMailServer As System.Web.UI.WebControls.Label
    Protected WithEvents lblPort As System.Web.UI.WebControls.Label
    Protected WithEvents lblUsername As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Loaded in Page_Init before anything else runs; every caption, message and button-text
    ''' comparison on the page comes from it.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens
    Protected WithEvents uscTabBar As uscTabBarOptions

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Runs before Load and before postback events, so the user identity and tokens are ready and
    ''' ListEntries can rebuild the dynamic Edit/Delete buttons early enough for their Click
    ''' handlers to fire.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        Dim oRegistry As New CylaTia.RegistryAccess
        Dim strTokenFile As String
        gUserName = Session.Item("AUTH_USERNAME")
        gPostoffice = Session.Item("AUTH_ACCOUNT")

        ' The token file sits in the application directory read from the registry, with the
        ' session language appended; for a session lang of "en" the name ends in
        ' "Webmail-default.net-tokens-en.map".
        strTokenFile = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session.Item("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(strTokenFile)

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' Rebuilt on every request, postbacks included, because dynamically added rows and buttons
        ' are not recreated from view state on their own.
        ListEntries()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' These four settings stop the browser and proxies from caching the page, so a list shown
        ' after a change is never stale.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()

        ' An empty session user name means the session has expired, so the user is sent to the
        ' timeout page before any setting is touched.
        If Len(Session.Item("AUTH_USERNAME")) <= 0 Then Response.Redirect("Timeout.aspx")

        btnCancel.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Cancel]")
        btnClose.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Close]")
        ' Close is handled wholly in the browser and never posts back.
        btnClose.Attributes.Add("onclick", "self.close()")

        uscTabBar.DisplayTabBar()

        ' Only the first request resets the panel layout; on a postback the handler for the
        ' clicked button picks which panel to show.
        If Not Page.IsPostBack Then
            DisplayMainPage()
        End If

    End Sub

#Region " Form Routines "

    ''' <summary>
    ''' Returns to the list view: it shows the main table, resets the action button to the Add
    ''' caption that ButtonClicked dispatches on, and hides the entry form, delete panel, Cancel
    ''' button and validation message.
    ''' </summary>
    Private Sub DisplayMainPage()
        tblMain.Visible = True
        btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Add]")
        tblAdd.Visible = False
        tblDelete.Visible = False
        btnCancel.Visible = False
        liValidateStatus.Visible = False
    End Sub

#Region " Listing Records "

    ''' <summary>
    ''' Reads the mailbox's retrieval settings with a find-first/find-next cursor on a single
    ''' POPRetriever. Each record found is appended as a row through AddDataRow. If none is found,
    ''' one placeholder row with ID "EmptyRow" is added, which AddDataRow later removes.
    ''' </summary>
    Private Sub ListEntries()
        Dim oPOP As CylaTia.POPRetriever
        Dim intCount As Integer
        Dim oCell As TableCell, oRow As TableRow

        oPOP = New CylaTia.POPRetriever
        With oPOP
            ' All fields except the local mailbox and postoffice are set to -1 or empty before the
            ' find call, so the session user's identity is the only data supplied.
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
        If oPOP.FindFirstPOPRetreiver = 1 Then

            'Remove all entries in our list, except the first one
            If tblMain.Rows.Count > 1 Then
                ' Row 0 is kept as the table's first row; later rows are removed before the list
                ' is rebuilt.
                For intCount = 1 To tblMain.Rows.Count - 1
                    tblMain.Rows.Remove(tblMain.Rows(intCount))
                Next
            End If

            Do
                'Rebuild our table with the data returned
                AddDataRow(oPOP)

                ' The same object is reused by the cursor, so its fields are reset to the same
                ' starting values before each FindNextPOPRetreiver call.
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
            Loop While oPOP.FindNextPOPRetreiver() = 1
        Else
            'No POP settings exist

            oCell = New TableCell
            oRow = New TableRow
            ' Spans the columns so the message occupies the whole row.
            oCell.ColumnSpan = 6
            oCell.HorizontalAlign = HorizontalAlign.Center
            oCell.Text = oLanguageTokens.GetTokenValue("[ME_TXT-TherearenoPOPretrievalsettingsconfiguredforthismailbox]")
            oRow.Cells.Add(oCell)
            ' AddDataRow looks for this ID to tell the placeholder apart from a real setting row.
            oRow.ID = "EmptyRow"
            tblMain.Rows.Add(oRow)
        End If
        oPOP = Nothing
    End Sub

    ''' <summary>
    ''' Single handler for btnAction, btnCancel and the per-row Edit/Delete buttons, dispatching on
    ''' the button's localized text. Delete takes two clicks. A row's Delete button, whose ID is not
    ''' "btnAction", opens the confirmation through ShowDeleteDetails, which sets btnAction's
    ''' caption to Delete. Clicking btnAction then fails the ID test inside the Select but meets the
    ''' check after it, which calls DeletePOPRetriever.
    ''' </summary>
    Protected Sub ButtonClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click, btnAction.Click
        Dim oButton As Button
        oButton = sender

        If Not oButton Is Nothing Then
            Select Case oButton.Text
                ' The Add caption serves two steps: from the list it opens an empty form; when the
                ' entry form is already showing it saves the entry.
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Add]")      'Adding
                    'First make sure we're displaying the main form
                    If tblMain.Visible Then
                        AddEntry()
                    Else
                        If tblAdd.Visible Then AddData()
                    End If
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")      'Editing
                    EditDetails(oButton)
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Update]")      'Updating
                    UpdateDetails()
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")      'Delete
                    If oButton.ID <> "btnAction" Then       'We don't want this event to fire from the delete confirm button
                        ShowDeleteDetails(oButton)
                    End If
                Case oLanguageTokens.GetTokenValue("[ME_TXT-Cancel]")      'Cancel
                    DisplayMainPage()
            End Select

            ' Sits outside the Select Case so the confirm click, with ID "btnAction", reaches the
            ' delete even though the Delete case above ignores it.
            If oButton.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]") And oButton.ID = "btnAction" Then
                DeletePOPRetriever()
            End If
        End If
    End Sub

    ''' <summary>
    ''' First step of adding: it hides the list and shows the empty entry form with Cancel, while
    ''' btnAction keeps the Add caption so the next click saves through AddData.
    ''' </summary>
    Private Sub AddEntry()
        'Hide the main form and show the ADD form
        tblMain.Visible = False
        ResetTableAdd()
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Fills the entry form with the defaults for a new setting: empty text, the standard POP3 port
    ''' 110, APOP and download-new unticked, and enabled ticked. It then registers a startup script
    ''' that focuses the mail server box.
    ''' </summary>
    Private Sub ResetTableAdd()
        'Sets form objects to their defaults, and displays the ADD form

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
        ' The element is looked up by the control's UniqueID, and the null check keeps the script
        ' from failing if no element has that id.
        strScript = strScript & "var oText=document.getElementById('" & txtMailServer.UniqueID & "');" & vbCrLf
        strScript = strScript & "if (oText != null)" & vbCrLf
        strScript = strScript & "oText.focus();" & vbCrLf
        strScript = strScript & "</script>"

        RegisterStartupScript("FocusScript", strScript)
    End Sub

    ''' <summary>
    ''' Saves a new setting from the form once ValidateDetails passes. A store result other than 1
    ''' leaves the form open with an error. On success it returns to the list and appends only the
    ''' new row, without reloading the whole list.
    ''' </summary>
    Private Sub AddData()
        Dim oPOP As CylaTia.POPRetriever

        If ValidateDetails() Then
            'Connect to database and add record

            oPOP = New CylaTia.POPRetriever
            With oPOP
                'Set APOP to the correct value - if checked = 1 else = 0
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
                ' The port text is assigned straight to the property; ValidateDetails has already
                ' rejected non-numeric text.
                .Port = txtPort.Text
                If chkEnabled.Checked Then
                    .Status = 1
                Else
                    .Status = 0
                End If
                .UserName = txtUsername.Text
            End With
            If Not oPOP.AddPOPRetreiver = 1 Then
                liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Couldnotaddthisconfiguration.Makesureyouhaven'talreadyconfiguredthisaccount.]") & "</B><BR></CENTER>"
                liValidateStatus.Visible = True
            Else
                DisplayMainPage()
                AddDataRow(oPOP)
            End If
            oPOP = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Appends one setting as a table row. Cells 0 to 3 hold the HTML-encoded server, the port, the
    ''' HTML-encoded username and the localized Enabled/Disabled text. Cell 4 holds Edit and Delete
    ''' buttons wired to ButtonClicked. EditDetails, ShowDeleteDetails, RemoveDataRow and
    ''' UpdateMainTable all rely on these cell positions and on this encoding.
    ''' </summary>
    Private Sub AddDataRow(ByRef oPOP As CylaTia.POPRetriever)
        Dim oCellMailSvr As TableCell, oCellPort As TableCell, oCellUsername As TableCell, oCellActive As TableCell
        Dim oRow As TableRow, oThisPOP As CylaTia.POPRetriever, oCellLine As TableCell, oButtonEdit As Button, oButtonDelete As Button, oLiteralControl As Literal

        ' Exactly two rows means the first row plus one other, which may be the placeholder; it is
        ' removed so the new setting replaces it.
        If tblMain.Rows.Count = 2 Then
            'If our first row is the "No received found" row, remove it
            If UCase(tblMain.Rows(1).ID) = "EMPTYROW" Then
                tblMain.Rows.Remove(tblMain.Rows(1))
            End If
        End If

        oThisPOP = oPOP

        oRow = New TableRow

        oCellMailSvr = New TableCell
        oCellPort = New TableCell
        oCellUsername = New TableCell
        oCellActive = New TableCell
        oCellLine = New TableCell

        oButtonEdit = New Button
        oButtonDelete = New Button
        oLiteralControl = New Literal

        ' Encoded so that server names or usernames holding markup characters display as text;
        ' readers of these cells decode them again.
        oCellMailSvr.Text = Server.HtmlEncode(oThisPOP.MailServer)
        oRow.Cells.Add(oCellMailSvr)
        oCellPort.Text = oThisPOP.Port
        oRow.Cells.Add(oCellPort)
        oCellUsername.Text = Server.HtmlEncode(oThisPOP.UserName)
        oRow.Cells.Add(oCellUsername)
        If oThisPOP.Status = 1 Then
            oCellActive.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]")
        Else
            oCellActive.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")
        End If
        oRow.Cells.Add(oCellActive)

        oCellLine.HorizontalAlign = HorizontalAlign.Right
        oCellLine.Wrap = False

        oButtonEdit = New Button
        oButtonEdit.CssClass = "ME_Button"
        oButtonEdit.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")
        oButtonEdit.Attributes.Add("style", "cursor:pointer")
        ' The button gets no ID, so in ButtonClicked its Delete caption opens the confirmation
        ' rather than deleting straight away.
        AddHandler oButtonEdit.Click, AddressOf ButtonClicked

        oCellLine.Controls.Add(oButtonEdit)

        oLiteralControl.Text = "&nbsp;"
        oCellLine.Controls.Add(oLiteralControl)

        oButtonDelete = New Button
        oButtonDelete.CssClass = "ME_Button"
        oButtonDelete.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
        oButtonDelete.Attributes.Add("style", "cursor:pointer")
        AddHandler oButtonDelete.Click, AddressOf ButtonClicked
        oCellLine.Controls.Add(oButtonDelete)

        oRow.Cells.Add(oCellLine)

        tblMain.Rows.Add(oRow)

        oRow = Nothing
        oCellMailSvr = Nothing
        oCellPort = Nothing
        oCellUsername = Nothing
        oCellActive = Nothing
        oCellLine = Nothing
        oButtonEdit = Nothing
        oButtonDelete = Nothing
        oLiteralControl = Nothing
        oThisPOP = Nothing

    End Sub

#End Region


#Region " Editing/Updating Records "

    ''' <summary>
    ''' Opens the form for editing the row whose Edit button was clicked, with the full record read
    ''' from the store. The original server, port and username are kept in view state because the
    ''' user may change all three text boxes, and UpdateDetails needs the old values to find the
    ''' record.
    ''' </summary>
    Private Sub EditDetails(ByVal oButton As Button)
        'First we need to find the details for the selected mapping
        Dim oPOP As CylaTia.POPRetriever, oRow As TableRow
        oPOP = New CylaTia.POPRetriever

        btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Update]")
        lblPrompt.Text = oLanguageTokens.GetTokenValue("[ME_TXT-PleaseupdatethedetailsfortheremotePOP3host.]")
        tblMain.Visible = False
        tblAdd.Visible = True
        btnCancel.Visible = True

        ' The button sits in a cell that sits in the row, so its parent's parent is the row.
        oRow = oButton.Parent.Parent
        If Not oRow Is Nothing Then
            With oPOP
                .LocalPostoffice = gPostoffice
                .LocalMailbox = gUserName
                ' Cells hold encoded text, so the server and username are decoded before they are
                ' used as lookup keys.
                .MailServer = Server.HtmlDecode(oRow.Cells(0).Text)
                .Port = oRow.Cells(1).Text
                .UserName = Server.HtmlDecode(oRow.Cells(2).Text)

                If oPOP.GetPOPRetreiver = 1 Then
                    txtMailServer.Text = .MailServer
                    txtPort.Text = .Port
                    txtUsername.Text = .UserName
                    txtPassword.Text = .Password
                    Me.ViewState.Add("MailServer", .MailServer)
                    Me.ViewState.Add("Port", .Port)
                    Me.ViewState.Add("Username", .UserName)

                    chkAPOPAuth.Checked = (.APOP = 1)
                    ' The download-new box is loaded from LeaveOnServer rather than
                    ' DownloadNewOnly.
                    chkDownldNew.Checked = (.LeaveOnServer = 1)
                    chkEnabled.Checked = (.Status = 1)
                End If
            End With
        End If

        oPOP = Nothing
    End Sub

    ''' <summary>
    ''' Saves an edit. It finds the original record from the key kept in view state by EditDetails
    ''' and keeps a copy of it as found. It then writes the form values through EditPOPRetreiver. On
    ''' success the list row is matched with that pre-edit copy and its cells are rewritten from the
    ''' object the edit was called on.
    ''' </summary>
    Private Sub UpdateDetails()
        Dim oOldPOP As CylaTia.POPRetriever, oNewPOP As CylaTia.POPRetriever, intAPOP As Integer
        Dim intDownloadNewOnly As Integer, intStatus As Integer

        If ValidateDetails() Then
            'Find the old POP retrieval record
            oOldPOP = New CylaTia.POPRetriever
            With oOldPOP
                .APOP = -1
                .CheckEvery = -1
                .DownloadNewOnly = -1
                .LastUsed = -1
                .LeaveOnServer = -1
                .LocalPostoffice = gPostoffice
                .LocalMailbox = gUserName
                .MailServer = Me.ViewState("MailServer")
                .Password = ""
                .Port = Me.ViewState("Port")
                .Status = -1
                .UserName = Me.ViewState("Username")
            End With

            ' Each checkbox becomes 1 or 0 for the edit call.
            If chkAPOPAuth.Checked Then intAPOP = 1 Else intAPOP = 0
            If chkDownldNew.Checked Then intDownloadNewOnly = 1 Else intDownloadNewOnly = 0
            If chkEnabled.Checked Then intStatus = 1 Else intStatus = 0

            If oOldPOP.GetPOPRetreiver = 1 Then
                'We have a matching record
                oNewPOP = ClonePOP(oOldPOP)

                If oOldPOP.EditPOPRetreiver(gPostoffice, gUserName, txtMailServer.Text, txtPort.Text, intStatus, intDownloadNewOnly, intAPOP, txtUsername.Text, txtPassword.Text, intDownloadNewOnly, 0, 0) <> 1 Then
                    liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-Couldnoteditthisconfiguration!Makesureyouhaven'talreadyconfiguredthisaccount.]") & "<BR>"
                Else
                    DisplayMainPage()
                    UpdateMainTable(oNewPOP, oOldPOP)
                End If
            Else
                'POP record not found
                liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotlocatethespecifiedPOPRetrieveraccount.]") & "<BR>"
            End If
            oOldPOP = Nothing
            oNewPOP = Nothing
        End If
    End Sub

#End Region


#Region " Deleting "

    ''' <summary>
    ''' First step of a delete. It shows the confirmation panel with the record's server, port and
    ''' username, and gives btnAction the Delete caption. DeletePOPRetriever later reads the key
    ''' back from these labels, so they carry it between the two postbacks.
    ''' </summary>
    Private Sub ShowDeleteDetails(ByVal oButton As Button)
        Dim oPOP As CylaTia.POPRetriever, oRow As TableRow
        tblDelete.Visible = True
        btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
        btnCancel.Visible = True
        tblMain.Visible = False

        oPOP = New CylaTia.POPRetriever

        oRow = oButton.Parent.Parent
        If Not oRow Is Nothing Then
            With oPOP
                .LocalPostoffice = gPostoffice
                .LocalMailbox = gUserName
                .MailServer = Server.HtmlDecode(oRow.Cells(0).Text)
                .Port = oRow.Cells(1).Text
                .UserName = Server.HtmlDecode(oRow.Cells(2).Text)

                If oPOP.GetPOPRetreiver = 1 Then
                    'POP record successfully returned
                    lblMailServer.Text = Server.HtmlEncode(.MailServer)
                    lblPort.Text = .Port
                    lblUsername.Text = Server.HtmlEncode(.UserName)
                End If
            End With
        End If

        oPOP = Nothing
    End Sub

    ''' <summary>
    ''' Removes the setting shown on the confirmation panel. A separate copy is loaded from the
    ''' store before removal so that its Status is known. RemoveDataRow needs that Status to match
    ''' the status column of the list row.
    ''' </summary>
    Private Sub DeletePOPRetriever()
        Dim oOldPOP As CylaTia.POPRetriever, oNewPOP As CylaTia.POPRetriever

        'First we get a copy of the existing POP details
        oOldPOP = New CylaTia.POPRetriever
        With oOldPOP
            .APOP = -1
            .CheckEvery = -1
            .DownloadNewOnly = -1
            .LastUsed = -1
            .LeaveOnServer = -1
            .LocalMailbox = gUserName
            .LocalPostoffice = gPostoffice
            ' The key is decoded from the confirmation labels filled by ShowDeleteDetails.
            .MailServer = Server.HtmlDecode(lblMailServer.Text)
            .Password = ""
            .Port = lblPort.Text
            .Status = -1
            .UserName = Server.HtmlDecode(lblUsername.Text)
        End With

        'Now create a clone into the new POP details collection
        oNewPOP = ClonePOP(oOldPOP)

        'Get data from the database for the POP details
        oNewPOP.GetPOPRetreiver()
        'Remove the POP details in the database
        If oOldPOP.RemovePOPRetreiver <> 1 Then
            liValidateStatus.Text = "<CENTER><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldnotremovethePOPRetrieveraccount.Oneofthefieldsisincorrect.]") & "</B>"
            liValidateStatus.Visible = True
        Else
            DisplayMainPage()
            RemoveDataRow(oNewPOP)
        End If
        oOldPOP = Nothing
        oNewPOP = Nothing
    End Sub

    ''' <summary>
    ''' Removes the list row whose server, port, username and status text all match the given
    ''' record. Only the first match is removed, and Exit For stops the loop once the row collection
    ''' has shrunk. If only the first row remains, a placeholder message row is added back.
    ''' </summary>
    Private Sub RemoveDataRow(ByRef oPOP As CylaTia.POPRetriever)
        Dim oRow As TableRow, intCount As Integer, strStatus As String, oCell As TableCell

        For intCount = 1 To tblMain.Rows.Count - 1
            'Find the row that matches the POP details
            oRow = tblMain.Rows(intCount)
            With oPOP
                If .Status = 1 Then strStatus = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]") Else strStatus = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")

                ' Stored values are encoded before comparing because the cells hold encoded text;
                ' the port is compared without encoding, as AddDataRow wrote it.
                If oRow.Cells(0).Text = Server.HtmlEncode(.MailServer) _
                And oRow.Cells(1).Text = .Port _
                And oRow.Cells(2).Text = Server.HtmlEncode(.UserName) _
                And oRow.Cells(3).Text = strStatus Then

                    'matching Row.  Now remove the row (table, row index)
                    tblMain.Rows.Remove(oRow)
                    Exit For
                End If
            End With
        Next

        'Check to see if we've deleted the last row, if so, display a blank table
        If tblMain.Rows.Count = 1 Then
            'Rebuild our "empty row"
            oCell = New TableCell
            oRow = New TableRow

            oCell.ColumnSpan = 6
            oCell.HorizontalAlign = HorizontalAlign.Center
            oCell.Text = oLanguageTokens.GetTokenValue("[ME_TXT-TherearenoPOPretrievalsettingsconfiguredforthismailbox]")
            oRow.Cells.Add(oCell)
            tblMain.Rows.Add(oRow)
        End If

    End Sub

#End Region


#Region " Auxilary Routines "

    ''' <summary>
    ''' Rewrites the cells of every row matching the first argument's server, port, username and
    ''' status with the second argument's values. UpdateDetails passes the pre-edit copy first and
    ''' the edited object second. Rows that match nothing are left unchanged.
    ''' </summary>
    Private Sub UpdateMainTable(ByRef oOldPOP As CylaTia.POPRetriever, ByRef oNewPOP As CylaTia.POPRetriever)
        Dim oRow As TableRow, intCount As Integer, strStatus As String, oCellCollection As TableCellCollection

        For intCount = 1 To tblMain.Rows.Count - 1
            'Now using the oOldPOP details - find the table to update and change the data...
            'First find the row to update
            oRow = tblMain.Rows(intCount)

            With oOldPOP
                If .Status = 1 Then strStatus = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]") Else strStatus = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")

                If oRow.Cells(0).Text = Server.HtmlEncode(.MailServer) _
                And oRow.Cells(1).Text = .Port _
                And oRow.Cells(2).Text = Server.HtmlEncode(.UserName) _
                And oRow.Cells(3).Text = strStatus Then

                    'This row needs to be updated
                    oCellCollection = oRow.Cells

                    oCellCollection(0).Text = Server.HtmlEncode(oNewPOP.MailServer)
                    oCellCollection(1).Text = oNewPOP.Port
                    oCellCollection(2).Text = Server.HtmlEncode(oNewPOP.UserName)

                    If oNewPOP.Status = 1 Then
                        oCellCollection(3).Text = oLanguageTokens.GetTokenValue("[ME_TXT-Enabled]")
                    Else
                        oCellCollection(3).Text = oLanguageTokens.GetTokenValue("[ME_TXT-Disabled]")
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Checks the entry form and returns False if any rule fails, building one message per failure.
    ''' The literal is made visible even when every check passes. An empty port fails two rules at
    ''' once, because IsNumeric("") is False, so both the missing-port and the must-be-a-number
    ''' messages appear.
    ''' </summary>
    Private Function ValidateDetails() As Boolean
        ValidateDetails = True

        liValidateStatus.Text = "<CENTER><B>"
        ' Trim means a field holding only spaces counts as empty.
        If Len(Trim(txtMailServer.Text)) = 0 Then
            liValidateStatus.Text += oLanguageTokens.GetTokenValue("[ME_TXT-YoumustenteramailservernameorIPaddress]") & "<BR>"
            ValidateDetails = False
        End If
        If Len(Trim(txtUsername.Text)) = 0 Then
            liValidateStatus.Text += oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenterausername]") & "<BR>"
            ValidateDetails = False
        End If
        If Len(Trim(txtPassword.Text)) = 0 Then
            liValidateStatus.Text += oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenterapassword]") & "<BR>"
            ValidateDetails = False
        End If
        If Len(Trim(txtPort.Text)) = 0 Then
            liValidateStatus.Text += oLanguageTokens.GetTokenValue("[ME_TXT-Youmustenteraportnumber]") & "<BR>"
            ValidateDetails = False
        End If
        If Not IsNumeric(txtPort.Text) Then
            liValidateStatus.Text += oLanguageTokens.GetTokenValue("[ME_TXT-Theportmustbeanumber]") & "<BR>"
            ValidateDetails = False
        End If
        liValidateStatus.Text += "</B></CENTER>"
        liValidateStatus.Visible = True
    End Function

    ''' <summary>
    ''' Builds a new POPRetriever with each field copied from the source. Later changes to either
    ''' object's properties then do not show in the other, which UpdateDetails and
    ''' DeletePOPRetriever rely on.
    ''' </summary>
    Private Function ClonePOP(ByRef oPOP As CylaTia.POPRetriever) As CylaTia.POPRetriever
        ClonePOP = New CylaTia.POPRetriever

        With ClonePOP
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
    End Function

#End Region


#End Region

End Class
