' Serves the page that adds, edits or deletes one mail filter for the signed-in mailbox, with the
' mode chosen by the Action request value on the first request. Page_Load checks the session,
' loads the localized text and fills the action and folder lists. For Edit or Delete it then reads
' the stored filter, its criteria rows and its task into the form. A single button posts back, and
' btnAction_Click picks AddFilter, SaveFilterDetails or DeleteFilter by comparing the button's
' localized caption. The filter, its criteria and its task share one ID scheme: the criteria ID,
' the filter's action ID and the task ID all equal the filter ID with FLT replaced by CRT.
' Finishing or cancelling transfers to Filtering.aspx and passes along the SelectedIndex request
' value.
Imports System.Web.UI.WebControls

Public Class FilterDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session credentials are copied into these fields on every request in Page_Load. The user
    ''' name serves as the mailbox for every data object, and the password is passed only to the
    ''' folder lookup.
    ''' </summary>
    Public gUserName As String
    ''' <summary>
    ''' Read from the same AUTH_ACCOUNT session key as gAccount, so the post office given to every
    ''' data object is the account value.
    ''' </summary>
    Public gPostOffice As String
    Public gAccount As String
    Public gPassword As String
    ''' <summary>
    ''' Rebuilt on each request from the language map file. It supplies the captions, and
    ''' btnAction_Click relies on it returning the same captions on postback that Page_Load set on
    ''' the first request.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents litMode As System.Web.UI.WebControls.Literal
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkMsgFromStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtMsgFrom As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkMsgToStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMsgCcStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMsgToOrCcStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMsgAttachmentsStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMsgSubjectStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkMsgContainsStatus As System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtMsgTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgCc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgToOrCc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgAttachments As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgContains As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlActions As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblData As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Each item's text and value are both the folder name. The list is shown only for the MOVE and
    ''' COPY actions, and its selected value is saved as the task's Values.
    ''' </summary>
    Protected WithEvents ddlFolder As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' The caption is both the label and the command: Page_Load sets it for each mode, view state
    ''' carries it across the postback, and btnAction_Click dispatches on it.
    ''' </summary>
    Protected WithEvents btnAction As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents uscTabBar As NetWebMail.Enterprise.uscTabBarOptions

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oOptions As New CylaTia.Options
        Dim sAction As String
        Dim oRegistry As New CylaTia.RegistryAccess
        Dim sReadFile As String

        ' A missing session value counts as length zero, so any request without a signed-in user
        ' name goes to Timeout.aspx. Response.Redirect with a single argument ends the response,
        ' so nothing below runs.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If

        ' These fields must be set before FillFoldersList and the filter methods run, because
        ' those methods read them instead of the session.
        gUserName = Session("AUTH_USERNAME")
        gPostOffice = Session("AUTH_ACCOUNT")
        gAccount = Session("AUTH_ACCOUNT")
        gPassword = Session("AUTH_PASSWORD")

        '****************************************************************
        'RegistryAccess object to get CylaTia directory.
        '****************************************************************

        sReadFile = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sReadFile)

        'display the top tabbar images 
        uscTabBar.DisplayTabBar()

        ' Everything below runs only on the first request. On postback the lists, captions and
        ' field values come back from view state, and the event handlers act on them.
        If (Not Page.IsPostBack) Then
            Dim sScript As String

            ' Registers a startup script that puts the cursor in the description box. The null
            ' check keeps the script from failing if no element has that id.
            sScript = "<script language=JavaScript>" & vbCrLf
            sScript = sScript & "var oText=document.getElementById('" & txtDescription.UniqueID & "');" & vbCrLf
            sScript = sScript & "if (oText != null)" & vbCrLf
            sScript = sScript & "oText.focus();" & vbCrLf
            sScript = sScript & "</script>"
            Me.RegisterStartupScript("FocusScript", sScript)

            ' Action is read from the query string or form. Any value other than Add, Edit or
            ' Delete matches no case, so the button caption stays as the markup sets it.
            sAction = Request("Action")

            ' Both lists must be filled before FillFilterData runs, because it selects the saved
            ' values by searching these items.
            FillActionsList()
            FillFoldersList()

            Select Case sAction
                Case "Add"

                    Me.btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Add]")
                    Me.litMode.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Add]")

                Case "Edit"

                    Me.btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Apply]")
                    Me.litMode.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Edit]")

                    ' The filter ID is kept in session because SaveFilterDetails and DeleteFilter
                    ' read it from there on the postback, not from the request.
                    Session("FilterID") = Request("FilterID")
                    If Len(Session("FilterID")) > 0 Then
                        FillFilterData(Session("FilterID"))
                    End If

                Case "Delete"

                    Me.btnAction.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                    Me.litMode.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")

                    Session("FilterID") = Request("FilterID")
                    If Len(Session("FilterID")) > 0 Then
                        FillFilterData(Session("FilterID"))
                    End If

                    ' The delete view shows the saved filter read-only, and the button stays
                    ' active so the user can confirm the deletion.
                    DisableFilterDetails()

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Loads the filter named by Session("FilterID") into the form; the caller passes that same
    ''' value. If GetFilter does not return 1, nothing is filled. Each criteria lookup resets the
    ''' shared Criteria object and sets one RuleID, so the CriteriaID taken from the filter is the
    ''' only field carried from one lookup to the next. A Status of 1 checks the matching box, and
    ''' any other value clears it.
    ''' </summary>
    Private Sub FillFilterData(ByVal sFilterID As String)

        Dim iRet As Integer
        Dim oFilter As CylaTia.Filter
        Dim oCriteria As CylaTia.Criteria
        Dim oTask As CylaTia.Task
        Dim oItem As ListItem


        iRet = 0
        oFilter = New CylaTia.Filter
        oCriteria = New CylaTia.Criteria
        oTask = New CylaTia.Task

        oFilter.FilterEntryID = Session("FilterID")
        oFilter.ActionID = ""
        oFilter.CriteriaID = ""
        oFilter.Description = ""
        oFilter.Note = ""
        oFilter.Status = -1
        oFilter.Mailbox = gUserName
        oFilter.Postoffice = gPostOffice

        iRet = oFilter.GetFilter
        If iRet = 1 Then
            Me.txtDescription.Text = oFilter.Description

            oCriteria.CriteriaID = oFilter.CriteriaID
            oCriteria.CriteriaType = ""
            oCriteria.Description = ""
            oCriteria.Frequency = -1
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostOffice
            oCriteria.Status = -1
            oCriteria.Values = ""
            ' Rule numbers match those AddFilter writes for each field: 7 is from, 3 is to, 4 is
            ' cc, 5 is to-or-cc, 9 is attachments, 1 is subject and 2 is body.
            oCriteria.RuleID = "7"
            iRet = oCriteria.GetCriteria
            Me.txtMsgFrom.Text = oCriteria.Values
            If oCriteria.Status = 1 Then
                Me.chkMsgFromStatus.Checked = True
            Else
                Me.chkMsgFromStatus.Checked = False
            End If

            oCriteria.CriteriaType = ""
            oCriteria.Description = ""
            oCriteria.Frequency = -1
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostOffice
            oCriteria.Status = -1
            oCriteria.Values = ""
            oCriteria.RuleID = "3"
            iRet = oCriteria.GetCriteria
            Me.txtMsgTo.Text = oCriteria.Values
            If oCriteria.Status = 1 Then
                Me.chkMsgToStatus.Checked = True
            Else
                Me.chkMsgToStatus.Checked = False
            End If

            oCriteria.CriteriaType = ""
            oCriteria.Description = ""
            oCriteria.Frequency = -1
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostOffice
            oCriteria.Status = -1
            oCriteria.Values = ""
            oCriteria.RuleID = "4"
            iRet = oCriteria.GetCriteria
            Me.txtMsgCc.Text = oCriteria.Values
            If oCriteria.Status = 1 Then
                Me.chkMsgCcStatus.Checked = True
            Else
                Me.chkMsgCcStatus.Checked = False
            End If

            oCriteria.CriteriaType = ""
            oCriteria.Description = ""
            oCriteria.Frequency = -1
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostOffice
            oCriteria.Status = -1
            oCriteria.Values = ""
            oCriteria.RuleID = "5"
            iRet = oCriteria.GetCriteria
            Me.txtMsgToOrCc.Text = oCriteria.Values
            If oCriteria.Status = 1 Then
                Me.chkMsgToOrCcStatus.Checked = True
            Else
                Me.chkMsgToOrCcStatus.Checked = False
            End If

            oCriteria.CriteriaType = ""
            oCriteria.Description = ""
            oCriteria.Frequency = -1
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostOffice
            oCriteria.Status = -1
            oCriteria.Values = ""
            oCriteria.RuleID = "9"
            iRet = oCriteria.GetCriteria
            Me.txtMsgAttachments.Text = oCriteria.Values
            If oCriteria.Status = 1 Then
                Me.chkMsgAttachmentsStatus.Checked = True
            Else
                Me.chkMsgAttachmentsStatus.Checked = False
            End If

            oCriteria.CriteriaType = ""
            oCriteria.Description = ""
            oCriteria.Frequency = -1
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostOffice
            oCriteria.Status = -1
            oCriteria.Values = ""
            oCriteria.RuleID = "1"
            iRet = oCriteria.GetCriteria
            Me.txtMsgSubject.Text = oCriteria.Values
            If oCriteria.Status = 1 Then
                Me.chkMsgSubjectStatus.Checked = True
            Else
                Me.chkMsgSubjectStatus.Checked = False
            End If

            oCriteria.CriteriaType = ""
            oCriteria.Description = ""
            oCriteria.Frequency = -1
            oCriteria.Mailbox = gUserName
            oCriteria.Postoffice = gPostOffice
            oCriteria.Status = -1
            oCriteria.Values = ""
            oCriteria.RuleID = "2"
            iRet = oCriteria.GetCriteria
            Me.txtMsgContains.Text = oCriteria.Values
            If oCriteria.Status = 1 Then
                Me.chkMsgContainsStatus.Checked = True
            Else
                Me.chkMsgContainsStatus.Checked = False
            End If

            ' The task is looked up with the criteria ID as both its task ID and its action ID,
            ' the same values AddFilter stores.
            oTask.Mailbox = gUserName
            oTask.Postoffice = gPostOffice
            oTask.TaskID = oCriteria.CriteriaID
            oTask.ActionID = oCriteria.CriteriaID
            oTask.Status = -1
            oTask.Description = ""
            oTask.Values = ""
            oTask.TaskType = ""

            iRet = oTask.GetTask
            ' If the stored task type is not one of the five list values, the first item, DELETE,
            ' is selected instead.
            oItem = Me.ddlActions.Items.FindByValue(oTask.TaskType)
            If Not IsNothing(oItem) Then
                ddlActions.SelectedValue = oTask.TaskType
            Else
                Me.ddlActions.SelectedIndex = 0
            End If
            oItem = Nothing

            ' Only move and copy need a target folder. The folder list and its label appear when
            ' the saved folder is still in the list. Otherwise the first folder is selected and
            ' visibility is left as the markup set it.
            If Me.ddlActions.SelectedValue = "MOVE" Or Me.ddlActions.SelectedValue = "COPY" Then

                oItem = Me.ddlFolder.Items.FindByValue(oTask.Values)
                If Not IsNothing(oItem) Then
                    Me.lblData.Visible = True
                    Me.ddlFolder.Visible = True
                    Me.ddlFolder.SelectedValue = oTask.Values
                Else
                    Me.ddlFolder.SelectedIndex = 0
                End If

            Else
                Me.lblData.Visible = False
                Me.ddlFolder.Visible = False

            End If
            oTask = Nothing

        End If

        oFilter = Nothing
        oCriteria = Nothing

    End Sub

    ''' <summary>
    ''' Builds the action list on the first request. The values are the task types saved in the task
    ''' record, MOVE and COPY are the ones tested elsewhere, and DELETE is preselected for a new
    ''' filter. Display text is looked up in the language tokens with the English phrase as the key.
    ''' </summary>
    Private Sub FillActionsList()
        Me.ddlActions.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("Delete the Message"), "DELETE"))
        Me.ddlActions.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("Move Message to Folder.."), "MOVE"))
        Me.ddlActions.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("Copy Message to Folder.."), "COPY"))
        Me.ddlActions.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("Move Message to Junk Mail Folder"), "JUNK"))
        Me.ddlActions.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("Move Message to Quarantine Folder"), "QUARANTINE"))
        Me.ddlActions.SelectedValue = "DELETE"
    End Sub

    ''' <summary>
    ''' Lists the mailbox's folders under the root path "\" as move and copy targets, skipping
    ''' CONTACTS, CALENDAR and INBOX whatever their letter case. The name is upper-cased only for
    ''' the test, and each item is added with its name as stored.
    ''' </summary>
    Private Sub FillFoldersList()
        Dim oMailFolders As CylaTia.MailFolders
        Dim oDS As DataSet
        Dim oRow As System.Data.DataRow
        Dim sFolder As String

        oMailFolders = New CylaTia.MailFolders

        ' A root path already held in session is handed to the folder object. Afterwards its path
        ' is written back, so later requests reuse the path found by the first lookup.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMailFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        oDS = oMailFolders.GetFolders(gPostOffice, gUserName, gPassword, "\")
        ' Only the first table of the returned data set is read, and an empty table adds no
        ' folders.
        If oDS.Tables(0).Rows.Count > 0 Then

            For Each oRow In oDS.Tables(0).Rows
                sFolder = UCase(oRow("FolderName").ToString)

                Select Case sFolder
                    Case "CONTACTS"
                    Case "CALENDAR"
                    Case "INBOX"
                    Case Else
                        ddlFolder.Items.Add(oRow("FolderName").ToString)
                End Select

            Next
        End If

        Session("POSTOFFICE_ROOT_PATH") = oMailFolders.PostofficeRootPath

    End Sub

    ''' <summary>
    ''' Makes the delete view read-only. The text boxes are not disabled; they blur themselves on
    ''' focus, so the browser still posts their values. The check boxes and both lists are disabled
    ''' outright.
    ''' </summary>
    Private Sub DisableFilterDetails()

        Me.txtDescription.Attributes.Add("onFocus", "this.blur()")
        Me.txtMsgFrom.Attributes.Add("onFocus", "this.blur()")
        Me.txtMsgTo.Attributes.Add("onFocus", "this.blur()")
        Me.txtMsgCc.Attributes.Add("onFocus", "this.blur()")
        Me.txtMsgToOrCc.Attributes.Add("onFocus", "this.blur()")
        Me.txtMsgAttachments.Attributes.Add("onFocus", "this.blur()")
        Me.txtMsgSubject.Attributes.Add("onFocus", "this.blur()")
        Me.txtMsgContains.Attributes.Add("onFocus", "this.blur()")

        chkMsgFromStatus.Enabled = False
        Me.chkMsgToStatus.Enabled = False
        Me.chkMsgCcStatus.Enabled = False
        Me.chkMsgToOrCcStatus.Enabled = False
        Me.chkMsgAttachmentsStatus.Enabled = False
        Me.chkMsgSubjectStatus.Enabled = False
        Me.chkMsgContainsStatus.Enabled = False
        Me.ddlActions.Enabled = False
        Me.ddlFolder.Enabled = False

    End Sub

    ''' <summary>
    ''' Only the description is required. When it is empty, an alert with the localized message is
    ''' registered to run when the page reloads, and focus moves to the element with id
    ''' txtDescription. The caller must stop when this returns False.
    ''' </summary>
    Private Function ValidForm() As Boolean
        Dim sStringBuilder As System.Text.StringBuilder

        If txtDescription.Text.Length <= 0 Then
            sStringBuilder = New System.Text.StringBuilder

            sStringBuilder.Append("<script language='JavaScript'>" & vbCrLf)
            sStringBuilder.Append("<!--" & vbCrLf)
            sStringBuilder.Append("alert(""" & oLanguageTokens.GetTokenValue("[ME_TXT-YouMustSpecifyAFilterDescription.]") & """);")
            sStringBuilder.Append(vbCrLf)
            sStringBuilder.Append("window.document.all(""txtDescription"").focus();")
            sStringBuilder.Append(vbCrLf)
            sStringBuilder.Append("// -->" & vbCrLf)
            sStringBuilder.Append("</script>")
            Me.RegisterStartupScript("Alert", sStringBuilder.ToString)

            sStringBuilder = Nothing

            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Maps a check box to the 1 or 0 status stored in a criteria row; FillFilterData treats only 1
    ''' as checked.
    ''' </summary>
    Private Function GetCheckBoxValue(ByRef oCheckbox As CheckBox) As Long
        If oCheckbox.Checked Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Creates a new filter with one criteria row for each rule number from 1 to 11 and one task,
    ''' all keyed from a single generated ID, then returns to the filter list. Rules 6, 8, 10 and 11
    ''' have no form fields and are written with status 0 and empty values. One Criteria object is
    ''' reused, so each block overwrites description, rule, status and values before calling
    ''' AddCriteria.
    ''' </summary>
    Private Sub AddFilter()

        Dim oFilter As CylaTia.Filter
        Dim oCriteria As CylaTia.Criteria
        Dim oTask As CylaTia.Task
        Dim sCriteriaID As String

        If ValidForm() = False Then Exit Sub

        Dim oMessage As CylaTia.Messages.MailMessage
        oMessage = New CylaTia.Messages.MailMessage

        Dim sUID As String
        ' The ID is a new message's unique ID, upper-cased, with .MAI and dashes removed and FLT
        ' put in front. For example ab-12.mai becomes FLTAB12.
        sUID = UCase(oMessage.GetUniqueMessageID)
        sUID = "FLT" & Replace(Replace(sUID, ".MAI", ""), "-", "")

        sCriteriaID = sUID

        ' Replace changes every FLT in the string, so FLTAB12 gives the criteria ID CRTAB12.
        ' SaveFilterDetails and DeleteFilter apply the same replacement to the stored filter ID to
        ' find this criteria ID again.
        sCriteriaID = Replace(sCriteriaID, "FLT", "CRT")


        oMessage = Nothing

        oFilter = New CylaTia.Filter

        oFilter.ActionID = sCriteriaID   'same as criteriaID
        oFilter.CriteriaID = sCriteriaID
        oFilter.FilterEntryID = sUID
        oFilter.Description = txtDescription.Text
        oFilter.Note = ""
        oFilter.Status = 1
        oFilter.Mailbox = gUserName
        oFilter.Postoffice = gPostOffice

        Dim iRet As Integer
        ' The filter record is written first, and its criteria and task then follow under the
        ' shared criteria ID.
        iRet = oFilter.AddFilter

        oCriteria = New CylaTia.Criteria

        oCriteria.CriteriaID = sCriteriaID
        oCriteria.CriteriaType = ""
        oCriteria.Status = 0
        oCriteria.Values = ""
        oCriteria.Mailbox = gUserName
        oCriteria.Postoffice = gPostOffice
        oCriteria.Description = "Where the Subject line contains specific words"
        oCriteria.RuleID = "1"
        oCriteria.Status = GetCheckBoxValue(Me.chkMsgSubjectStatus)
        oCriteria.Values = txtMsgSubject.Text
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the Message Body line contains specific words"
        oCriteria.RuleID = "2"
        oCriteria.Status = GetCheckBoxValue(Me.chkMsgContainsStatus)
        oCriteria.Values = txtMsgContains.Text
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the To line contains people"
        oCriteria.RuleID = "3"
        oCriteria.Status = GetCheckBoxValue(Me.chkMsgToStatus)
        oCriteria.Values = txtMsgTo.Text
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the CC line contains people"
        oCriteria.RuleID = "4"
        oCriteria.Status = GetCheckBoxValue(Me.chkMsgCcStatus)
        oCriteria.Values = txtMsgCc.Text
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the To or CC line contains people"
        oCriteria.RuleID = "5"
        oCriteria.Status = GetCheckBoxValue(Me.chkMsgToOrCcStatus)
        oCriteria.Values = txtMsgToOrCc.Text
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the message is marked as priority"
        oCriteria.Status = 0        'not used
        oCriteria.RuleID = "6"
        oCriteria.Values = ""       'not used
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the message is from the specified account"
        oCriteria.RuleID = "7"
        oCriteria.Status = GetCheckBoxValue(chkMsgFromStatus)
        oCriteria.Values = txtMsgFrom.Text
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the message size is more than limit"
        oCriteria.RuleID = "8"
        oCriteria.Status = 0        'Not used
        oCriteria.Values = ""       'Not Used
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the message has attachments"
        oCriteria.RuleID = "9"
        oCriteria.Status = GetCheckBoxValue(Me.chkMsgAttachmentsStatus)
        oCriteria.Values = txtMsgAttachments.Text
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the message has an attachment"
        oCriteria.Status = 0        'Not used
        oCriteria.RuleID = "10"
        oCriteria.Values = ""       'Not Used
        oCriteria.AddCriteria()

        oCriteria.Description = "Where the message is secure"
        oCriteria.RuleID = "11"
        oCriteria.Status = 0        'not used
        oCriteria.Values = ""       'not used
        oCriteria.AddCriteria()

        ' The task stores the selected action's display text and type. It also stores the folder
        ' list's selected value whatever the action, so a DELETE task still records a folder name
        ' when the list has items.
        oTask = New CylaTia.Task
        oTask.Mailbox = gUserName
        oTask.Postoffice = gPostOffice
        oTask.ActionID = sCriteriaID
        oTask.TaskID = sCriteriaID
        oTask.Status = 1
        oTask.Description = ddlActions.SelectedItem.Text
        oTask.Values = ddlFolder.SelectedValue
        oTask.TaskType = ddlActions.SelectedValue
        oTask.AddTask()


        oFilter = Nothing
        oCriteria = Nothing
        oTask = Nothing

        ' Server.Transfer ends this request's processing and runs Filtering.aspx, passing along
        ' the SelectedIndex value from this request.
        Server.Transfer("Filtering.aspx?SelectedIndex=" & Request("SelectedIndex"))

    End Sub

    ''' <summary>
    ''' Applies the form's edits to the filter in Session("FilterID"). EditFilter, EditCriteria and
    ''' EditTask take the new values as arguments, and the properties set before each call give the
    ''' objects their mailbox, post office and IDs. Only rules 1, 2, 3, 4, 5, 7 and 9 are rewritten
    ''' because only they have form fields, so the other rows keep what AddFilter stored.
    ''' </summary>
    Private Sub SaveFilterDetails()

        Dim iRet As Integer
        Dim oFilter As CylaTia.Filter
        Dim oCriteria As CylaTia.Criteria
        Dim oTask As CylaTia.Task
        Dim sCriteriaID As String
        Dim sFilterID As String

        If ValidForm() = False Then Exit Sub

        sFilterID = Session("FilterID")
        ' The criteria ID is recovered from the filter ID with the same FLT to CRT replacement
        ' that AddFilter used, so FLTAB12 gives CRTAB12.
        sCriteriaID = sFilterID
        sCriteriaID = Replace(sCriteriaID, "FLT", "CRT")

        oFilter = New CylaTia.Filter

        oFilter.ActionID = sCriteriaID  'same as the criteriaID
        oFilter.CriteriaID = sCriteriaID
        oFilter.FilterEntryID = sFilterID
        oFilter.Description = ""
        oFilter.Note = ""
        oFilter.Status = 1
        oFilter.Mailbox = gUserName
        oFilter.Postoffice = gPostOffice

        iRet = oFilter.EditFilter(sFilterID, 1, txtDescription.Text, sCriteriaID, "", sCriteriaID)

        oCriteria = New CylaTia.Criteria

        oCriteria.CriteriaID = sCriteriaID
        oCriteria.Mailbox = gUserName
        oCriteria.Postoffice = gPostOffice
        oCriteria.CriteriaType = ""
        oCriteria.Status = -1
        oCriteria.Values = ""
        oCriteria.Description = ""
        oCriteria.Frequency = -1

        oCriteria.RuleID = "1"
        iRet = oCriteria.EditCriteria(oCriteria.RuleID, GetCheckBoxValue(Me.chkMsgSubjectStatus), oCriteria.CriteriaID, "", "Where the Subject line contains specific words", txtMsgSubject.Text, 1)

        oCriteria.RuleID = "2"
        iRet = oCriteria.EditCriteria(oCriteria.RuleID, GetCheckBoxValue(Me.chkMsgContainsStatus), oCriteria.CriteriaID, "", "Where the Message Body line contains specific words", txtMsgContains.Text, 1)

        oCriteria.RuleID = "3"
        iRet = oCriteria.EditCriteria(oCriteria.RuleID, GetCheckBoxValue(Me.chkMsgToStatus), oCriteria.CriteriaID, "", "Where the To line contains people", txtMsgTo.Text, 1)

        oCriteria.RuleID = "4"
        iRet = oCriteria.EditCriteria(oCriteria.RuleID, GetCheckBoxValue(Me.chkMsgCcStatus), oCriteria.CriteriaID, "", "Where the CC line contains people", txtMsgCc.Text, 1)

        oCriteria.RuleID = "5"
        iRet = oCriteria.EditCriteria(oCriteria.RuleID, GetCheckBoxValue(Me.chkMsgToOrCcStatus), oCriteria.CriteriaID, "", "Where the To or CC line contains people", txtMsgToOrCc.Text, 1)

        oCriteria.RuleID = "7"
        iRet = oCriteria.EditCriteria(oCriteria.RuleID, GetCheckBoxValue(chkMsgFromStatus), oCriteria.CriteriaID, "", "Where the message is from the specified account", txtMsgFrom.Text, 1)

        oCriteria.RuleID = "9"
        iRet = oCriteria.EditCriteria(oCriteria.RuleID, GetCheckBoxValue(Me.chkMsgAttachmentsStatus), oCriteria.CriteriaID, "", "Where the message has attachments", txtMsgAttachments.Text, 1)


        oTask = New CylaTia.Task

        oTask.Mailbox = gUserName
        oTask.Postoffice = gPostOffice
        oTask.ActionID = sCriteriaID
        oTask.TaskID = sCriteriaID
        oTask.Status = 1
        oTask.Description = ""
        oTask.Values = ""
        oTask.TaskType = ""

        ' The action's type and display text and the folder value go straight to EditTask. As in
        ' AddFilter, the folder value is stored whatever action is chosen.
        iRet = oTask.EditTask(sCriteriaID, 1, sCriteriaID, ddlActions.SelectedValue, ddlActions.SelectedItem.Text, ddlFolder.SelectedValue)

        oFilter = Nothing
        oCriteria = Nothing
        oTask = Nothing

        Server.Transfer("Filtering.aspx?SelectedIndex=" & Request("SelectedIndex"))

    End Sub

    ''' <summary>
    ''' Removes the filter named in Session("FilterID") without calling ValidForm, then returns to
    ''' the filter list. Only RemoveFilter is called here, and the derived criteria ID just fills
    ''' the filter's ID fields.
    ''' </summary>
    Private Sub DeleteFilter()

        Dim iRet As Integer
        Dim oFilter As CylaTia.Filter
        Dim sCriteriaID As String
        Dim sFilterID As String

        sFilterID = Session("FilterID")
        sCriteriaID = sFilterID
        sCriteriaID = Replace(sCriteriaID, "FLT", "CRT")
        oFilter = New CylaTia.Filter

        oFilter.ActionID = sCriteriaID  'same as the criteriaID
        oFilter.CriteriaID = sCriteriaID
        oFilter.FilterEntryID = sFilterID
        oFilter.Description = ""
        oFilter.Note = ""
        oFilter.Status = -1
        oFilter.Mailbox = gUserName
        oFilter.Postoffice = gPostOffice

        iRet = oFilter.RemoveFilter

        oFilter = Nothing

        Server.Transfer("Filtering.aspx?SelectedIndex=" & Request("SelectedIndex"))

    End Sub

    ''' <summary>
    ''' Dispatches on the button's caption, compared with the same tokens Page_Load used. Each
    ''' mode's caption must be distinct, because if two tokens gave the same text, Select Case would
    ''' run only the first match.
    ''' </summary>
    Private Sub btnAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAction.Click
        Select Case Me.btnAction.Text
            Case oLanguageTokens.GetTokenValue("[ME_TXT-Add]")
                AddFilter()
            Case oLanguageTokens.GetTokenValue("[ME_TXT-Apply]")
                SaveFilterDetails()
            Case oLanguageTokens.GetTokenValue("[ME_TXT-Delete]")
                DeleteFilter()
        End Select
    End Sub

    ''' <summary>
    ''' Returns to the filter list without writing anything, keeping the SelectedIndex request
    ''' value.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Server.Transfer("Filtering.aspx?SelectedIndex=" & Request("SelectedIndex"))
    End Sub

    ''' <summary>
    ''' Raised on a postback after the user changes the action. It shows the folder picker and its
    ''' label only for MOVE and COPY and hides them for every other action.
    ''' </summary>
    Private Sub ddlActions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlActions.SelectedIndexChanged

        Select Case Me.ddlActions.SelectedValue
            Case "MOVE"
                Me.lblData.Visible = True
                Me.ddlFolder.Visible = True
            Case "COPY"
                Me.lblData.Visible = True
                Me.ddlFolder.Visible = True
            Case Else
                Me.lblData.Visible = False
                Me.ddlFolder.Visible = False
        End Select
    End Sub

End Class
