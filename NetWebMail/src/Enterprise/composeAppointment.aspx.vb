' Lets a signed-in user create a calendar appointment and, if they choose, send an email
' invitation to attendees. Page_Load checks the session, reads user options and the language token
' file, and on the first request with Mode=Add fills the sender list and the date and time
' drop-downs from a Date query value. Changing the month or year rebuilds the day list so the
' chosen day stays in range. Save checks the times and subject, builds the start and finish dates,
' stores the appointment through AddAppointment and, for invitations, drafts and sends a message
' tagged with the appointment ID. Save and Cancel then either close this popup window by script or
' transfer back to Appointments.aspx using the calendar mode kept in the session.
Option Explicit Off
Imports System.Web.UI.WebControls

Namespace Enterprise
Public Class composeAppointment
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set to the "new appointment" token text only when Mode=Add; on any other request it stays
    ''' Nothing.
    ''' </summary>
    Public gSubject As String
    Public gDate As String

    ''' <summary>
    ''' Start and finish are filled by btnSave_Click only after validation passes, just before
    ''' AddAppointment; until then they hold the Date default value.
    ''' </summary>
    Dim oEventStartDate As Date
    Dim oEventFinishDate As Date
    ''' <summary>
    ''' Copied from the session on every Page_Load; FillAndSelectFromAddress builds its address map
    ''' search from these, so Page_Load must run first.
    ''' </summary>
    Dim gPostOffice As String
    Dim gUserName As String
    ''' <summary>
    ''' Per-user "DefaultAddress" option; the alias whose stripped text equals this value is
    ''' preselected in ddlFrom.
    ''' </summary>
    Dim gDefaultAddress As String
    ''' <summary>
    ''' A session value of "1" wins; otherwise the user option decides. True means Save and Cancel
    ''' close a popup by script, false means they Server.Transfer back to the calendar.
    ''' </summary>
    Public bAllowNewWindows As Boolean

    Public oPaths As New CylaTia.WebPath
    ''' <summary>
    ''' Rebuilt on every Page_Load, including postbacks, because the Save handler also looks up
    ''' message text through it.
    ''' </summary>
    Dim oLanguageTokens As CylaTia.LanguageTokens

    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents litMessage As System.Web.UI.WebControls.Literal
    Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlFrom As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlStartTime As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtLocation As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtAttendees As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkEmailAttendees As System.Web.UI.WebControls.CheckBox
    Protected WithEvents ddlFinishTime As System.Web.UI.WebControls.DropDownList

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

#End Region

    ''' <summary>
    ''' Runs on every request. Postback event handlers run after it, so the fields it sets are ready
    ''' for them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oRegistry As CylaTia.RegistryAccess
        Dim sLanguageFile As String
        Dim sMode As String
        Dim oOptions As New CylaTia.Options
        Dim oPaths As CylaTia.WebPath

        ' Check the session
        If Len(Session.Item("AUTH_USERNAME")) <= 0 Then
            ' Session has expired
            oPaths = New CylaTia.WebPath
            ' Response.Redirect with one argument ends the response, so nothing below runs for an
            ' expired session; if no forms path is found, execution falls through with empty
            ' session values.
            Dim sintraMailPath As String = oPaths.GetFormsWebPath(Request)
            If Not IsNothing(sintraMailPath) Then
                oPaths = Nothing
                Response.Redirect(sintraMailPath & "Timeout.aspx")
            End If
        End If

        ' Read from the session each request rather than relying on the fields surviving between
        ' requests.
        gPostOffice = Session.Item("POSTOFFICE")
        gUserName = Session.Item("AUTH_USERNAME")

        ' The option key is "account/username", the same key form used for the new-windows option
        ' below.
        gDefaultAddress = oOptions.GetSystemOption(2, Session.Item("AUTH_ACCOUNT") & "/" & Session.Item("AUTH_USERNAME"), "DefaultAddress")
        ' A non-empty session entry takes priority, so the stored option is only read when the
        ' session does not hold it.
        If Len(Session.Item("AllowNewWindows")) > 0 Then
            bAllowNewWindows = (Session.Item("AllowNewWindows") = "1")
        Else
            bAllowNewWindows = (oOptions.GetSystemOption(2, Session.Item("AUTH_ACCOUNT") & "/" & Session.Item("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1")
        End If

        ' Get the language tokens for the screen strings.
        oRegistry = New CylaTia.RegistryAccess
        ' The token file name ends with the session language code; for a code "en" the path ends
        ' in "\Webmail-enterprise.net-tokens-en.map".
        sLanguageFile = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session.Item("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageFile)

        ' Lists are only filled on the first request; on postback the drop-downs keep their items
        ' and selections through view state.
        If Page.IsPostBack = False Then
            ' Only in same-window mode is the calendar mode captured, because only that mode
            ' returns by Server.Transfer and needs it in the query.
            If bAllowNewWindows = False Then
                Dim oEnterprise As Appointments

                Try
                    ' When the request arrived by Server.Transfer from the Appointments page,
                    ' Context.Handler is that page; any other handler fails the conversion, which
                    ' is caught and treated as Nothing.
                    oEnterprise = Me.Context.Handler
                Catch Ex As Exception
                    oEnterprise = Nothing
                End Try

                If Not IsNothing(oEnterprise) Then
                    ' Remembered in the session so Save and Cancel can send the user back to the
                    ' same calendar view.
                    Session.Item("CalendarMode") = oEnterprise.GetCalendarMode.ToString
                End If
            End If

            ' Add some mouse-over popups
            chkEmailAttendees.Attributes.Add("ALT", "Send an email to all")

            ' Only Mode=Add fills the lists; any other mode leaves the from, date and time
            ' drop-downs empty.
            If Len(Request.Item("Mode")) > 0 Then
                sMode = Request.Item("Mode")
                If sMode = "Add" Then
                    gSubject = oLanguageTokens.GetTokenValue("[ME_TXT-NewAppointment]")
                    ' We are adding a new appointment, populate 
                    ' the from addresses and the date details.
                    FillAndSelectFromAddress()
                    ' With no Date value LoadDateDetails does nothing, so the date and time lists
                    ' also stay empty.
                    LoadDateDetails(Request.Item("Date"))
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Walks every address map entry pointing at this user's mailbox and adds each plain SMTP alias
    ''' to ddlFrom.
    ''' </summary>
    Private Sub FillAndSelectFromAddress()
        ' **********************************************
        ' Purpose:          Display a list of aliases that the user has 
        '                   access to, and select the default
        '                   from address for the user.
        ' Inputs:           None           
        ' Outputs:          A list of from addresses (aliases) and the
        '                   correct default alias.
        ' **********************************************
        Dim oAddressMap As New CylaTia.AddressMap

        oAddressMap.Account = gPostOffice
        ' The destination is the user's mailbox in the form "[SF:postoffice/user]"; blank source
        ' and scope act as the search filter.
        oAddressMap.DestinationAddress = "[SF:" & gPostOffice & "/" & gUserName & "]"
        oAddressMap.SourceAddress = ""
        oAddressMap.Scope = ""

        ' A return of 1 means an entry was found; the loop then runs once per entry until
        ' FindNextAddressMap stops returning 1.
        If oAddressMap.FindFirstAddressMap = 1 Then
            Do
                ' Skips non-SMTP entries and wildcard entries, which cannot be used as a sender
                ' address.
                If InStr(1, oAddressMap.SourceAddress, "[SMTP:") > 0 And InStr(1, oAddressMap.SourceAddress, "*") = 0 Then
                    ddlFrom.Items.Add(Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7))
                    If gDefaultAddress = Mid(oAddressMap.SourceAddress, 7, Len(oAddressMap.SourceAddress) - 7) Then
                        ddlFrom.SelectedValue = gDefaultAddress
                    End If
                End If
                ' The search properties are restored before each FindNextAddressMap, since the
                ' found entry's values (such as SourceAddress) are read back from the same
                ' properties.
                oAddressMap.Account = gPostOffice
                oAddressMap.DestinationAddress = "[SF:" & gPostOffice & "/" & gUserName & "]"
                oAddressMap.SourceAddress = ""
                oAddressMap.Scope = ""
            Loop While oAddressMap.FindNextAddressMap = 1
        End If
    End Sub

    ''' <summary>
    ''' Item text and value are both the day number as a string, "1" up to the month's length, so a
    ''' day can be selected with its number.
    ''' </summary>
    Private Sub LoadDays(ByVal iNumberOfDays As Integer)
        Dim iDayIndex As Integer

        ddlDay.Items.Clear()
        For iDayIndex = 1 To iNumberOfDays
            ddlDay.Items.Add(iDayIndex)
        Next
    End Sub

    ''' <summary>
    ''' Display text comes from the language tokens while values stay "1" to "12", so selection by
    ''' month number works in any language.
    ''' </summary>
    Private Sub LoadMonths()
        ddlMonth.Items.Clear()
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-January]"), "1"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-February]"), "2"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-March]"), "3"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-April]"), "4"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-May]"), "5"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-June]"), "6"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-July]"), "7"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-August]"), "8"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-September]"), "9"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-October]"), "10"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-November]"), "11"))
        ddlMonth.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-December]"), "12"))
    End Sub

    ''' <summary>
    ''' For a given year Y the list runs from Y-5 to Y+50, 56 entries, replacing any earlier items.
    ''' </summary>
    Private Sub LoadYear(ByVal iYear As Integer)
        Dim iIndex As Integer
        Dim iLowerLimit As Integer
        Dim iUpperLimit As Integer

        ddlYear.Items.Clear()

        iLowerLimit = iYear - 5
        iUpperLimit = iYear + 50

        For iIndex = iLowerLimit To iUpperLimit
            ddlYear.Items.Add(iIndex)
        Next iIndex

    End Sub

    ''' <summary>
    ''' Appends 48 half-hour slots without clearing the list: index 0 gives "00:00", index 1
    ''' "00:30", index 2 bumps the hour to "01:00", and index 47 ends at "23:30".
    ''' </summary>
    Private Sub LoadHours(ByRef oList As DropDownList)
        Dim iListIndex As Integer
        Dim sHour As String

        sHour = "00"
        Dim sMinute As String = "00"
        Dim iHourCount As Integer = 0

        For iListIndex = 0 To 47
            If iListIndex <> 0 And iListIndex Mod 2 > 0 Then
                sMinute = "30"
            ElseIf iListIndex > 0 And iListIndex Mod 2 = 0 Then
                sMinute = "00"
                iHourCount = iHourCount + 1
            End If

            sHour = Format(iHourCount, "00")
            oList.Items.Add(sHour & ":" & sMinute)
        Next iListIndex
    End Sub

    ''' <summary>
    ''' Date.DaysInMonth accounts for leap years, so February gets 29 days in a leap year; a month
    ''' outside 1 to 12 throws.
    ''' </summary>
    Sub InitDaysOfMonth(ByVal iYear As Integer, ByVal iMonth As Integer)
        Dim iDaysInMonth As Integer

        iDaysInMonth = Date.DaysInMonth(iYear, iMonth)
        LoadDays(iDaysInMonth)
    End Sub

    Private Sub InitDateDropDownLists(ByVal iYear As Integer, ByVal iMonth As Integer)
        LoadMonths()
        InitDaysOfMonth(iYear, iMonth)
        LoadYear(iYear)
    End Sub

    ''' <summary>
    ''' Expects Date as "year-month-day-hour-minute" with at least five parts. The minute must be 00
    ''' or 30 to match a LoadHours slot, because setting SelectedValue to a value not in a list
    ''' throws.
    ''' </summary>
    Private Sub LoadDateDetails(ByVal sDate As String)
        Dim sDateDetails() As String
        Dim sYear As String
        Dim sMonth As String
        Dim sDay As String
        Dim sHour As String
        Dim sMinute As String

        If Len(sDate) > 0 Then
            sDateDetails = Split(sDate, "-")

            sYear = sDateDetails(0)
            sMonth = sDateDetails(1)
            sDay = sDateDetails(2)
            sHour = sDateDetails(3)
            sMinute = sDateDetails(4)

            ' The string parts are converted implicitly to integers here; the day list length
            ' depends on both year and month.
            InitDateDropDownLists(sYear, sMonth)
            ' Each time list is filled once here, because LoadHours adds items without clearing.
            LoadHours(ddlStartTime)
            LoadHours(ddlFinishTime)

            ' CInt turns values such as "03" into 3 so they match the unpadded list values.
            ddlYear.SelectedValue = CInt(sYear)
            ddlMonth.SelectedValue = CInt(sMonth)
            ddlDay.SelectedValue = CInt(sDay)
            ' Hour and minute are used as given, so they must already be two digits, as in "09"
            ' and "30", to match a slot such as "09:30".
            ddlStartTime.SelectedValue = sHour & ":" & sMinute

            ' The finish time defaults to one hour after the start: "14:30" gives "15:30". From
            ' hour 23 onward there is no later slot on the same day, so finish is set to "00:00".
            If CInt(Split(ddlStartTime.SelectedValue, ":")(0)) >= 23 Then
                ddlFinishTime.SelectedValue = "00:00"
            Else
                ddlFinishTime.SelectedValue = Format(CInt(sHour) + 1, "00") & ":" & sMinute
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the current day first because rebuilding the list clears the selection, then caps it
    ''' at the new month length, so day 31 becomes 30 after picking a 30-day month.
    ''' </summary>
    Private Sub UpdateDaySelection()
        Dim iDaySelection As Integer = CInt(ddlDay.SelectedValue)

        InitDaysOfMonth(ddlYear.SelectedValue, ddlMonth.SelectedValue)
        If iDaySelection > ddlDay.Items.Count Then
            iDaySelection = ddlDay.Items.Count
        End If
        ddlDay.SelectedValue = iDaySelection
    End Sub

    ''' <summary>
    ''' Only meaningful after a Save that passed validation; before that the default Date is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property GetEventStartDate() As Date
        Get
            Return oEventStartDate
        End Get
    End Property

    Public ReadOnly Property GetEventFinishDate() As Date
        Get
            Return oEventFinishDate
        End Get
    End Property

    Public ReadOnly Property GetEventDescription() As String
        Get
            Return txtDescription.Text
        End Get
    End Property

    Public ReadOnly Property GetEventNotes() As String
        Get
            Return txtNotes.Text
        End Get
    End Property

    Public ReadOnly Property GetEventLocation() As String
        Get
            Return txtLocation.Text
        End Get
    End Property

    ''' <summary>
    ''' Both month and year changes rebuild the day list, since either can change the number of
    ''' days.
    ''' </summary>
    Private Sub ddlMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlMonth.SelectedIndexChanged
        UpdateDaySelection()
    End Sub

    Private Sub ddlYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlYear.SelectedIndexChanged
        UpdateDaySelection()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim sAppointmentID As String
        Dim iReturn As Integer
        Dim oMessage As CylaTia.Messages.MailMessage
        Dim sAttendeeList As String
        Dim sOrganiser As String
        Dim oUtilities As New CylaTia.Utilities
        Dim sMessage As String
        Dim sScript As String
        Dim oOptions As CylaTia.Options

        ' CDate on "HH:mm" strings compares the two times on the same day, so equal times such as
        ' 10:00 to 10:00 are rejected as well as earlier finishes.
        If CDate(ddlFinishTime.SelectedValue) <= CDate(ddlStartTime.SelectedValue) Then
            ' Meetings cannot have 0, or negative, duration 
            litMessage.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-MeetingStartTimeMustBeBeforeFinishTime]") & ".</B><BR><BR>"
        ElseIf Len(txtDescription.Text) <= 0 Then
            ' Appointments must have a subject
            litMessage.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-AppointmentMustHaveSubject]") & ".</B><BR><BR>"
        Else
            ' Start and finish share the selected year, month and day; only hour and minute
            ' differ, so an appointment cannot run past midnight.
            oEventStartDate = New Date(ddlYear.SelectedValue, ddlMonth.SelectedValue, ddlDay.SelectedValue, oUtilities.Time_GetHour(ddlStartTime.SelectedValue), oUtilities.Time_GetMinute(ddlStartTime.SelectedValue), 0)
            oEventFinishDate = New Date(ddlYear.SelectedValue, ddlMonth.SelectedValue, ddlDay.SelectedValue, oUtilities.Time_GetHour(ddlFinishTime.SelectedValue), oUtilities.Time_GetMinute(ddlFinishTime.SelectedValue), 0)
            oOptions = New CylaTia.Options
            ' Invitations are only prepared when the box is ticked and the user is allowed to
            ' send; otherwise the appointment is saved with no message.
            If chkEmailAttendees.Checked And oOptions.CanSend(Session.Item("POSTOFFICE"), Session.Item("AUTH_USERNAME")) Then
                oMessage = New CylaTia.Messages.MailMessage
                ' Add appointment information to the invitation message
                oMessage.Postoffice = Session.Item("POSTOFFICE")
                oMessage.UserName = Session.Item("AUTH_USERNAME")
                oMessage.Password = Session.Item("AUTH_PASSWORD")
                ' The invitation begins as a new draft with its own message ID in the Drafts
                ' folder.
                oMessage.MessageID = oMessage.GetUniqueMessageID
                oMessage.RelativeFolderPath = "/Drafts"
                oMessage.ComposeMode = True

                ' Set the send to list
                oMessage.ToRecipients = txtAttendees.Text
                ' The formatted attendee header is kept for reuse when the recipients are set
                ' again before sending.
                sAttendeeList = oMessage.FormatRecipientHeader(txtAttendees.Text)
                ' If the attendees cannot be resolved, nothing is saved to the calendar and only
                ' an error message is shown.
                If oMessage.ResolveRecipients Then
                    ' Set the from list
                    sOrganiser = oMessage.FormatRecipientHeader(ddlFrom.SelectedValue)

                    ' Save the message details to draft (this is so the appointment resolves any
                    ' body/subject information)
                    oMessage.Compose_SaveMessageDetails(True)

                    ' Create the appointment body - this gets used as the invitiation message
                    sMessage = "Meeting Organiser: " & ddlFrom.SelectedValue & vbCrLf
                    sMessage = sMessage & "Attendees: " & txtAttendees.Text & vbCrLf
                    sMessage = sMessage & "Start Time: " & ddlStartTime.SelectedValue & vbCrLf
                    sMessage = sMessage & "Finish Time: " & ddlFinishTime.SelectedValue & vbCrLf
                    sMessage = sMessage & "Location: " & txtLocation.Text & vbCrLf & vbCrLf
                    sMessage = sMessage & "Notes: " & vbCrLf & "======" & vbCrLf & vbCrLf & txtNotes.Text
                    ' Subject and body are set before the second resolve, so the sent invitation
                    ' carries the appointment details as plain text.
                    oMessage.Subject = "[Appointment]: " & txtDescription.Text
                    oMessage.Body = sMessage

                    If oMessage.ResolveRecipients Then
                        ' Add the appointment to the calendar
                        sAppointmentID = AddAppointment(oEventStartDate, oEventFinishDate)

                        ' Set the send to list
                        oMessage.FromRecipients = sOrganiser
                        oMessage.ToRecipients = sAttendeeList
                        oMessage.FlagStatus = 0
                        oMessage.Compose_SaveMessageDetails(True)

                        ' These headers link the invitation to the organiser, the attendees and
                        ' the stored appointment ID.
                        oMessage.AddHeader("X-ME-Invitations", ddlFrom.SelectedValue)
                        oMessage.AddHeader("X-ME-Attendees", txtAttendees.Text)
                        oMessage.AddHeader("X-ME-MSMail-Priority", "Normal")
                        oMessage.AddHeader("X-ME-AppointmentID", sAppointmentID)
                        iReturn = oMessage.SendMessage

                        ' In popup mode the script sends the opener back to the calendar view and
                        ' closes this window; otherwise the request moves server-side to the
                        ' calendar.
                        If bAllowNewWindows Then
                            ' Refresh the calendar in the opener and close this window
                            sScript = "<script language='JavaScript'>"
                            sScript = sScript & "window.opener.location='Appointments.aspx?Mode=" & Session.Item("CalendarMode") & "';"
                            sScript = sScript & "self.close();"
                            sScript = sScript & "</script>"

                            ' Registering under a fixed key means the block is emitted at most
                            ' once per page render.
                            RegisterClientScriptBlock("CloseScript", sScript)
                        Else
                            Server.Transfer("Appointments.aspx?Mode=" & Session.Item("CalendarMode"))
                        End If
                    Else
                        litMessage.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldNotResolveRecipients/Attendees]") & ".</B>"
                    End If
                Else
                    litMessage.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-CouldNotResolveRecipients/Attendees]") & ".</B>"
                End If
            Else
                ' Add the appointment to the calendar
                sAppointmentID = AddAppointment(oEventStartDate, oEventFinishDate)

                If bAllowNewWindows Then
                    ' Refresh the calendar in the opener and close this window
                    sScript = "<script language='JavaScript'>"
                    sScript = sScript & "window.opener.location='Appointments.aspx?Mode=" & Session.Item("CalendarMode") & "';"
                    sScript = sScript & "self.close();"
                    sScript = sScript & "</script>"

                    RegisterClientScriptBlock("CloseScript", sScript)
                Else
                    Server.Transfer("Appointments.aspx?Mode=" & Session.Item("CalendarMode"))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the appointment in two steps: WMAppointment creates the calendar message and provides
    ''' its ID, then WMAppointmentItem fills in subject, notes and times under that same ID. The ID
    ''' must exist before the item is added, and it is returned for the invitation header.
    ''' </summary>
    Private Function AddAppointment(ByVal oStartTime As Date, ByVal oFinishTime As Date) As String
        Dim oMessage As CylaTia.WMAppointment
        Dim sMessageID As String
        Dim oAppointment As CylaTia.WMAppointmentItem

        oMessage = New CylaTia.WMAppointment
        ' Add appointment information to the appointment
        oAppointment = New CylaTia.WMAppointmentItem

        ' Both objects take the session time zone offset, post office and mailbox so they address
        ' the same calendar.
        oMessage.TimezoneOffset = Session.Item("offset")
        oMessage.Postoffice = Session.Item("POSTOFFICE")
        oMessage.Mailbox = Session.Item("AUTH_USERNAME")
        oMessage.StartDate = oStartTime
        oMessage.FinishDate = oFinishTime
        oMessage.AddAppointment()
        sMessageID = oMessage.MessageID
        oMessage = Nothing

        oAppointment.TimezoneOffset = Session.Item("offset")
        oAppointment.Postoffice = Session.Item("POSTOFFICE")
        oAppointment.Mailbox = Session.Item("AUTH_USERNAME")
        oAppointment.MessageID = sMessageID
        oAppointment.StartTime = oStartTime
        oAppointment.FinishTime = oFinishTime
        oAppointment.Subject = txtDescription.Text
        oAppointment.MessageBody = txtNotes.Text
        oAppointment.AddAppointmentItem()
        ' The location is written as a header after the item has been added.
        oAppointment.SetHeader("X-Location", txtLocation.Text)
        oAppointment = Nothing

        AddAppointment = sMessageID
    End Function

    ''' <summary>
    ''' In popup mode the close script is written straight into the response; otherwise the user
    ''' goes back to the calendar view stored in the session, with an empty Mode if none was
    ''' captured.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If bAllowNewWindows Then
            Response.Write("<script language='javascript'>")
            Response.Write("{ self.close(); }")
            Response.Write("</script>")
        Else
            Server.Transfer("Appointments.aspx?Mode=" & Session.Item("CalendarMode"))
        End If
    End Sub

End Class
End Namespace
