' Loads one calendar appointment into a form of drop-down lists and text boxes, and writes edits
' back through the CylaTia appointment objects. Page_Load reads the credentials, message ID,
' window option and language tokens on every request. Only on first load does it fetch the item
' and fill the form, through InitDateDetails, which must populate the month, day, year and
' half-hour time lists before any value is selected. Changing the month or year rebuilds the day
' list through UpdateDaySelection. Update moves the calendar entry, rewrites the item's headers
' through ReplaceHeaderValue and saves it; Delete removes it; afterwards each either closes the
' popup by script or transfers to the calendar page.
Imports System.Web.UI.WebControls

Namespace Enterprise

    ''' <summary>
    ''' Shows one appointment, chosen by the ID query value, from the signed-in user's mailbox (or,
    ''' with a connection's URI, from the other mailbox after uscAccess's read check).
    ''' Update saves it, Delete removes it, and Close leaves it unchanged. All three return to
    ''' Appointments.aspx in the calendar mode stored in session.
    ''' </summary>
    Public Class readAppointment
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Set in Page_Load on every request, including postbacks, so the button handlers, which
        ''' run after Page_Load, address the same appointment.
        ''' </summary>
        Private gMessageID As String
        ''' <summary>
        ''' Copied from session on each request; the Update and Delete handlers use these instead of
        ''' uscAccess's selected mailbox.
        ''' </summary>
        Private gPostOffice As String
        Private gUsername As String
        Private gPassword As String
        ''' <summary>
        ''' True when the page runs in its own window. The buttons then answer with script that
        ''' closes it, and otherwise they answer with Server.Transfer. Recomputed in every
        ''' Page_Load.
        ''' </summary>
        Public bAllowNewWindows As Boolean
        ''' <summary>
        ''' Built in Page_Load before any list is filled, because LoadMonths and the validation
        ''' messages look up display text through it.
        ''' </summary>
        Private oLanguageTokens As CylaTia.LanguageTokens

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

        Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button
        Protected WithEvents btnDelete As System.Web.UI.WebControls.Button
        Protected WithEvents btnClose As System.Web.UI.WebControls.Button
        Protected WithEvents litMessage As System.Web.UI.WebControls.Literal

        Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblAttendees As System.Web.UI.WebControls.Label

        ''' <summary>
        ''' Item values are "1" to "12", whatever the display text; Page_Load selects by these
        ''' values and btnUpdate_Click passes them to MonthName.
        ''' </summary>
        Protected WithEvents ddlMonth As System.Web.UI.WebControls.DropDownList

        Protected WithEvents ddlDay As System.Web.UI.WebControls.DropDownList
        Protected WithEvents ddlYear As System.Web.UI.WebControls.DropDownList

        ''' <summary>
        ''' Items are "HH:mm" strings from LoadHours, on half-hour steps.
        ''' </summary>
        Protected WithEvents ddlStartTime As System.Web.UI.WebControls.DropDownList
        Protected WithEvents ddlFinishTime As System.Web.UI.WebControls.DropDownList


        Protected WithEvents txtLocation As System.Web.UI.WebControls.TextBox
        Protected WithEvents txtNotes As System.Web.UI.WebControls.TextBox
        Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
        ''' <summary>
        ''' CheckAccess must run before SelectedMailbox is read, as Page_Load does.
        ''' </summary>
        Protected WithEvents uscAccess As uscAccess

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

#End Region

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim oOptions As New CylaTia.Options
            Dim oRegistry As CylaTia.RegistryAccess

            ' ----------------------------------------------------------- '
            ' Get the active web path
            ' ----------------------------------------------------------- '
            Dim oWebPath As New CylaTia.WebPath
            Dim strWebPath As String
            Dim oAppointment As CylaTia.WMAppointmentItem

            ' Is the user logged in ?
            If Len(Session("AUTH_USERNAME")) <= 0 Then
                ' primary web path
                strWebPath = oWebPath.GetFormsWebPath(Request)
                ' No user logged in: send to timeout page
                If Not IsNothing(strWebPath) Then
                    oWebPath = Nothing
                    ' Response.Redirect with one argument ends the response, so a request with no
                    ' session user stops here whenever a forms path was found.
                    Response.Redirect(strWebPath & "Timeout.aspx")
                End If
            End If

            ' Read on postbacks too, because the click handlers rely on these fields.
            gPostOffice = CType(Session("POSTOFFICE"), String)
            gUsername = CType(Session("AUTH_USERNAME"), String)
            gPassword = CType(Session("AUTH_PASSWORD"), String)

            ' Request.Item searches the query string first, then form, cookies and server
            ' variables.
            gMessageID = Request.Item("ID")

            Dim strLanguageFile As String

            ' A session value wins. Without one, the per-user system option keyed
            ' "account/username" decides, and only "1" enables new windows.
            If Len(Session("AllowNewWindows")) > 0 Then
                bAllowNewWindows = (Session("AllowNewWindows") = "1")
            Else
                bAllowNewWindows = (oOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1")
            End If

            oRegistry = New CylaTia.RegistryAccess

            ' Path is the registry application directory plus the session language code, so lang
            ' "en" gives "...\Webmail-enterprise.net-tokens-en.map".
            strLanguageFile = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
            oLanguageTokens = New CylaTia.LanguageTokens(strLanguageFile)
            oOptions = Nothing

            ' The form is filled only on first load, so the user's edits in the lists and text
            ' boxes survive postbacks.
            If Page.IsPostBack = False Then

                If Len(gMessageID) > 0 Then
                    oAppointment = New CylaTia.WMAppointmentItem
                    ' If the message id has been specified then read the appointment
                    oAppointment.Postoffice = gPostOffice
                    ' Sets up the mailbox to read from before SelectedMailbox is copied into the
                    ' item.
                    uscAccess.CheckAccess()
                    oAppointment.Mailbox = uscAccess.SelectedMailbox
                    oAppointment.MessageID = gMessageID

                    ' Only a result of 1 fills the form. On any other result the lists stay empty,
                    ' which is why the Delete and Close handlers check ddlYear.Items.Count.
                    If oAppointment.GetAppointmentItem(gMessageID) = 1 Then
                        Dim strMinutes As String
                        Dim strHours As String
                        Dim strAppointmentTime As String
                        Dim dtStart As DateTime
                        Dim dtFinish As DateTime

                        txtDescription.Text = oAppointment.GetHeader("Subject")

                        ' hide attendees
                        lblAttendees.Text = "(Private Appointment)"

                        strAppointmentTime = oAppointment.GetHeader("X-StartTime")

                        If Len(strAppointmentTime) > 0 Then
                            ' CType parses with the current culture; btnUpdate_Click writes this
                            ' header as "HH:mm dd MMM, yyyy".
                            dtStart = CType(strAppointmentTime, DateTime)
                            ' Shifts the stored time by the session offset. btnUpdate_Click
                            ' applies the negated offset before writing, so the two conversions
                            ' undo each other.
                            dtStart = oAppointment.ApplyTimeZoneOffsetToDate(dtStart, "", CType(Session("offset"), Integer))
                        Else
                            ' A missing header falls back to the server's current time.
                            dtStart = Now()
                        End If

                        ' The lists must exist before SelectedValue is set below, because setting
                        ' a value that no item has throws.
                        InitDateDetails(dtStart)

                        strAppointmentTime = oAppointment.GetHeader("X-FinishTime")

                        If Len(strAppointmentTime) > 0 Then
                            ' Same parse and offset as the start time; a missing finish header
                            ' also falls back to now.
                            dtFinish = CType(strAppointmentTime, DateTime)
                            dtFinish = oAppointment.ApplyTimeZoneOffsetToDate(dtFinish, "", CType(Session("offset"), Integer))
                        Else
                            dtFinish = Now()
                        End If

                        ' Builds "HH:mm" strings to match the LoadHours items. Minutes are rounded
                        ' down to the half hour, so 9:30 and 9:40 both give "09:30".
                        strHours = Format(dtStart.Hour, "00")
                        strMinutes = Format((dtStart.Minute \ 30) * 30, "00")
                        Dim strStartTime As String = strHours & ":" & strMinutes

                        strHours = Format(dtFinish.Hour, "00")
                        strMinutes = Format((dtFinish.Minute \ 30) * 30, "00")
                        Dim strFinishTime As String = strHours & ":" & strMinutes

                        ' The integers become strings such as "7", which match the unpadded day
                        ' items and the year items that LoadYear built around this same year.
                        ddlYear.SelectedValue = dtStart.Year
                        ddlMonth.SelectedValue = dtStart.Month
                        ddlDay.SelectedValue = dtStart.Day
                        ddlStartTime.SelectedValue = strStartTime
                        ddlFinishTime.SelectedValue = strFinishTime

                        ' Location and notes come straight from the item, with no conversion.
                        txtLocation.Text = oAppointment.GetHeader("X-Location")

                        lblStatus.Text = "(Confirmed)"
                        txtNotes.Text = oAppointment.MessageBody

                    End If
                End If


            End If
        End Sub

        ''' <summary>
        ''' Called only on first load; LoadHours appends to its list without clearing it.
        ''' </summary>
        Private Sub InitDateDetails(ByVal StartDate As DateTime)
            InitDateDropDownLists(StartDate.Year, StartDate.Month)
            LoadHours(ddlStartTime)
            LoadHours(ddlFinishTime)
        End Sub

        ''' <summary>
        ''' Months, days and years are built from the start date's year and month, so the day list
        ''' matches that month's length.
        ''' </summary>
        Private Sub InitDateDropDownLists(ByVal iYear As Integer, ByVal iMonth As Integer)
            ' Load the month drop down list
            LoadMonths()
            InitDaysOfMonth(iYear, iMonth)
            LoadYear(iYear)
        End Sub

        ''' <summary>
        ''' DaysInMonth accounts for leap years, giving 29 for February in a leap year and 28
        ''' otherwise.
        ''' </summary>
        Private Sub InitDaysOfMonth(ByVal iYear As Integer, ByVal iMonth As Integer)

            Dim iNumberOfDays As Integer
            Dim dtToday As DateTime
            dtToday = New DateTime

            ' Get the number of days in the month passed in
            iNumberOfDays = DateTime.DaysInMonth(iYear, iMonth)
            LoadDays(iNumberOfDays)

        End Sub

        ''' <summary>
        ''' Items are the unpadded numbers "1" up to the given count; UpdateDaySelection relies on
        ''' the item count being the last day.
        ''' </summary>
        Private Sub LoadDays(ByVal iNumberOfDays As Integer)
            Dim i As Integer
            ddlDay.Items.Clear()

            For i = 1 To iNumberOfDays
                ddlDay.Items.Add(CStr(i))
            Next
        End Sub

        ''' <summary>
        ''' Clears first, so a repeat call does not duplicate months.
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
        ''' For a year Y this builds Y-5 through Y+50, 56 items, so the appointment's own year is
        ''' always present.
        ''' </summary>
        Private Sub LoadYear(ByVal iYear As Integer)
            Dim i As Integer

            ddlYear.Items.Clear()

            For i = iYear - 5 To iYear + 50
                ddlYear.Items.Add(CStr(i))
            Next
        End Sub

        ''' <summary>
        ''' Builds 48 half-hour entries. i=0 gives "00:00"; odd i keeps the hour and sets "30" (i=1
        ''' gives "00:30"); even i above 0 adds an hour and sets "00" (i=2 gives "01:00"). i=47 ends
        ''' at "23:30".
        ''' </summary>
        Private Sub LoadHours(ByRef oList As DropDownList)
            Dim i As Integer
            Dim strHours As String
            Dim strMinutes As String

            strHours = "00"
            strMinutes = "00"

            Dim iHoursCount As Integer = 0

            For i = 0 To 47
                If (Not i = 0 And i Mod 2 > 0) Then
                    ' First one should be 00:30
                    strMinutes = "30"
                ElseIf (i > 0 And i Mod 2 = 0) Then
                    strMinutes = "00"
                    iHoursCount += 1
                End If


                ' Pad the hours string
                strHours = Format(iHoursCount, "00")
                oList.Items.Add(strHours & ":" & strMinutes)
            Next

        End Sub

        ''' <summary>
        ''' Rebuilds the day list for the chosen month and year and keeps the chosen day, clamped to
        ''' the new month's length. For example, day 31 with April selected becomes 30.
        ''' </summary>
        Private Sub UpdateDaySelection()
            Dim iDay As Integer

            ' Read before InitDaysOfMonth clears the list, which would lose the selection.
            iDay = CType(ddlDay.SelectedValue, Integer)
            InitDaysOfMonth(CType(ddlYear.SelectedValue, Integer), CType(ddlMonth.SelectedValue, Integer))
            If iDay > ddlDay.Items.Count Then
                iDay = ddlDay.Items.Count
            End If
            ddlDay.SelectedValue = CStr(iDay)
        End Sub

        ''' <summary>
        ''' Runs when a postback carries a changed month, after Page_Load.
        ''' </summary>
        Private Sub ddlMonth_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlMonth.SelectedIndexChanged
            UpdateDaySelection()
        End Sub

        Private Sub ddlYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlYear.SelectedIndexChanged
            UpdateDaySelection()
        End Sub

        ''' <summary>
        ''' Treats HeaderBlock as lines of "Tag: value" ending in CRLF and returns it with Tag's
        ''' line set to HeaderValue. If the tag is missing, the line is appended; an empty block
        ''' becomes that single line. For example, "Subject: Old" with tag Subject and value "New"
        ''' gives "Subject: New" plus CRLF.
        ''' </summary>
        Private Function ReplaceHeaderValue(ByVal HeaderBlock As String, ByVal HeaderTag As String, ByVal HeaderValue As String) As String
            Dim strBuffer As String
            Dim oUtilities As CylaTia.Utilities

            oUtilities = New CylaTia.Utilities

            ' A header value occupies a single line
            HeaderValue = Replace(Replace(CStr(HeaderValue), vbCr, ""), vbLf, "")

            If Len(HeaderBlock) > 0 Then
                ' Ensures the last header line also ends in CRLF, so the CRLF-terminated line
                ' searched for below can match it.
                If Strings.Right(HeaderBlock, 2) <> vbCrLf Then
                    HeaderBlock = HeaderBlock & vbCrLf
                End If
                strBuffer = oUtilities.GetSubString(HeaderBlock, HeaderTag & ": ", vbCrLf)

                If InStr(1, HeaderBlock, HeaderTag & ": ") > 0 Then
                    ' Replace swaps every exact occurrence of the old "Tag: value" line.
                    ReplaceHeaderValue = Replace(HeaderBlock, HeaderTag & ": " & strBuffer & vbCr & vbLf, HeaderTag & ": " & HeaderValue & vbCr & vbLf)
                Else
                    ReplaceHeaderValue = HeaderBlock & HeaderTag & ": " & HeaderValue & vbCr & vbLf
                End If
            Else
                ReplaceHeaderValue = HeaderTag & ": " & HeaderValue & vbCr & vbLf
            End If


        End Function

        ''' <summary>
        ''' Validates the times and subject, moves the calendar entry, then rewrites the stored
        ''' item's headers and body and saves it. After saving, it either closes the popup and
        ''' reloads the opener or transfers to the calendar page. On a validation failure it shows a
        ''' message and keeps the form.
        ''' </summary>
        Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
            Dim dtStartDate As DateTime
            Dim dtFinishDate As DateTime

            Dim oAppointment As CylaTia.WMAppointment
            Dim oAppointmentMessage As CylaTia.WMAppointmentItem
            Dim dtStart As DateTime
            Dim dtFinish As DateTime
            Dim strScript As String

            ' Builds text such as "09:30 " + month name + " 7, " + year and parses it in the
            ' current culture. Start and finish share the selected day and differ only in time.
            dtStartDate = CType(ddlStartTime.SelectedValue & " " & MonthName(CType(ddlMonth.SelectedValue, Integer)) & " " & ddlDay.SelectedValue & ", " & ddlYear.SelectedValue, DateTime)
            dtFinishDate = CType(ddlFinishTime.SelectedValue & " " & MonthName(CType(ddlMonth.SelectedValue, Integer)) & " " & ddlDay.SelectedValue & ", " & ddlYear.SelectedValue, DateTime)

            ' Compares the time strings alone, so "10:30" after "09:00" passes, while equal times
            ' are rejected.
            If CType(ddlFinishTime.SelectedValue, DateTime) > CType(ddlStartTime.SelectedValue, DateTime) Then

                If Len(txtDescription.Text) > 0 Then
                    oAppointmentMessage = New CylaTia.WMAppointmentItem
                    oAppointment = New CylaTia.WMAppointment

                    ' work out the new time string given the appointment has been moved on the calendar
                    ' but retains it's start/finish times

                    oAppointmentMessage.TimezoneOffset = CType(Session("offset"), String)

                    oAppointment.TimezoneOffset = CType(Session("offset"), String)

                    ' grab the start and finish times
                    oAppointmentMessage.Postoffice = gPostOffice
                    oAppointmentMessage.Mailbox = gUsername
                    oAppointmentMessage.MessageID = gMessageID

                    ' Read the header information for the appointment
                    dtStart = CType(oAppointmentMessage.GetHeader("X-StartTime"), DateTime)
                    dtFinish = CType(oAppointmentMessage.GetHeader("X-FinishTime"), DateTime)

                    ' On a zero result nothing is saved and no message is shown.
                    If oAppointmentMessage.GetAppointmentItem(gMessageID) <> 0 Then
                        oAppointment.Postoffice = gPostOffice
                        oAppointment.Mailbox = gUsername
                        oAppointment.MessageID = gMessageID

                        ' Order of these functions is important
                        oAppointment.StartDate = dtStart
                        oAppointment.FinishDate = dtFinish

                        ' Now update the calendar
                        oAppointment.MoveAppointment(dtStartDate, dtFinishDate)

                        oAppointmentMessage.MessageID = gMessageID

                        Dim dtAppointmentStart As DateTime
                        Dim dtAppointmentFinish As DateTime

                        ' Negating the session offset reverses the shift Page_Load applied, so the
                        ' headers keep the stored zone.
                        dtAppointmentStart = oAppointmentMessage.ApplyTimeZoneOffsetToDate(dtStartDate, "", CInt(Session("offset")) * -1)
                        dtAppointmentFinish = oAppointmentMessage.ApplyTimeZoneOffsetToDate(dtFinishDate, "", CInt(Session("offset")) * -1)

                        ' Written as "HH:mm dd MMM, yyyy", which Page_Load parses back into the
                        ' lists.
                        oAppointmentMessage.Headers = ReplaceHeaderValue(oAppointmentMessage.Headers, "X-StartTime", _
                                                                        dtAppointmentStart.ToString("HH:mm dd MMM, yyyy"))
                        oAppointmentMessage.Headers = ReplaceHeaderValue(oAppointmentMessage.Headers, "X-FinishTime", _
                                                                        dtAppointmentFinish.ToString("HH:mm dd MMM, yyyy"))
                        oAppointmentMessage.Headers = ReplaceHeaderValue(oAppointmentMessage.Headers, "Subject", _
                                                                        txtDescription.Text)

                        oAppointmentMessage.Headers = ReplaceHeaderValue(oAppointmentMessage.Headers, "X-Location", _
                                                                        txtLocation.Text)

                        oAppointmentMessage.MessageBody = txtNotes.Text
                        ' Saves the headers and body set above.
                        oAppointmentMessage.UpdateAppointmentItem()

                        If bAllowNewWindows = True Then
                            strScript = "<script language='JavaScript'>"
                            ' Reloads the opener's calendar in the session's calendar mode and
                            ' then closes this window.
                            strScript = strScript + "window.opener.location='Appointments.aspx?Mode=" & Session("CalendarMode") & "';"
                            strScript = strScript + "self.close();"
                            strScript = strScript + "</script>"
                            RegisterClientScriptBlock("CloseScript", strScript)
                        Else
                            ' Server.Transfer stops this page and renders Appointments.aspx in the
                            ' same request.
                            Server.Transfer("Appointments.aspx?Mode=" & Session("CalendarMode"))
                        End If
                    End If
                Else
                    litMessage.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-AppointmentMustHaveSubject]") & ".</B><BR><BR>"
                End If
            Else
                ' Reached when the finish time is not later than the start time.
                litMessage.Text = "<BR><B>" & oLanguageTokens.GetTokenValue("[ME_TXT-MeetingStartTimeMustBeBeforeFinishTime]") & ".</B><BR><BR>"
            End If
        End Sub


        ''' <summary>
        ''' Removes the appointment from the signed-in user's mailbox at once, then leaves the page
        ''' the same way Update does.
        ''' </summary>
        Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
            Dim oAppointment As CylaTia.WMAppointment

            ' Delete the appointment
            oAppointment = New CylaTia.WMAppointment
            oAppointment.TimezoneOffset = CType(Session("offset"), String)

            oAppointment.MessageID = gMessageID
            oAppointment.Postoffice = gPostOffice
            oAppointment.Mailbox = gUsername

            oAppointment.RemoveAppointment()
            oAppointment = Nothing

            Dim dtAppointmentDate As DateTime
            Dim strScript As String

            ' The lists are empty when first load found no appointment, and this check avoids
            ' converting empty selections.
            If ddlYear.Items.Count > 0 Then
                dtAppointmentDate = New DateTime(CType(ddlYear.SelectedValue, Integer), CType(ddlMonth.SelectedValue, Integer), CType(ddlDay.SelectedValue, Integer))
            End If

            If bAllowNewWindows = True Then
                strScript = "<script language='JavaScript'>"
                strScript = strScript + "window.opener.location='Appointments.aspx?Mode=" & Session("CalendarMode") & "';"
                strScript = strScript + "self.close();"
                strScript = strScript + "</script>"
                RegisterClientScriptBlock("CloseScript", strScript)
            Else
                Server.Transfer("Appointments.aspx?Mode=" & Session("CalendarMode"))
            End If
        End Sub


        ''' <summary>
        ''' Saves nothing. In popup mode the script written before the page output closes the window
        ''' without reloading the opener.
        ''' </summary>
        Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
            Dim dtAppointmentDate As DateTime
            If ddlYear.Items.Count > 0 Then
                dtAppointmentDate = New DateTime(CType(ddlYear.SelectedValue, Integer), CType(ddlMonth.SelectedValue, Integer), CType(ddlDay.SelectedValue, Integer))
            End If

            If bAllowNewWindows = True Then
                Response.Write("<script language='javascript'>")
                Response.Write("{ self.close(); }")
                Response.Write("</script>")
            Else
                Server.Transfer("Appointments.aspx?Mode=" & Session("CalendarMode"))
            End If

        End Sub


    End Class

End Namespace
