Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The enterprise calendar: the toolbar's calendar button, the day, week, month and year views,
''' adding, reading, changing and deleting an appointment, inviting attendees and the date picker.
''' Each test starts from an empty calendar.
''' </summary>
Public Class CalendarTests

    ''' <summary>
    ''' Paths here are relative to the site root, and the calendar pages sit under the enterprise
    ''' skin.
    ''' </summary>
    Private Const CAL As String = "enterprise/lang/EN/Forms/CAL/"
    Private ReadOnly m_Browser As New Browser
    Private ReadOnly m_Queue As String = Site.QueueFolder

    ''' <summary>
    ''' Each test deletes the appointments record file and the calendar folder so it starts with no
    ''' appointments. File.Delete raises no error for an absent file, so only the folder needs an
    ''' Exists check.
    ''' </summary>
    Public Sub New()
        IO.File.Delete(IO.Path.Combine(Site.DataFolder, "records", "appointments.txt"))
        If IO.Directory.Exists(IO.Path.Combine(Site.DataFolder, "calendar")) Then IO.Directory.Delete(IO.Path.Combine(Site.DataFolder, "calendar"), True)
        Site.ClearMailbox()
        m_Browser.LogIn("enterprise")
    End Sub

    ''' <summary>
    ''' Every view is shown for the same fixed date, passed as year-month-day-hour-minute.
    ''' </summary>
    Private Function View(ByVal Mode As String) As String
        Return m_Browser.Request(CAL & "Appointments.aspx?Mode=" & Mode & "&Date=2031-03-05-00-00")
    End Function

    ''' <summary>
    ''' Clicks the day view's 09:00 link of 5 March 2031, which opens compose for that hour, and
    ''' saves the appointment with the given fields.
    ''' </summary>
    Private Function AddAppointment(ByVal Fields As Dictionary(Of String, String)) As String
        ' Loads the day view first, so the following postback starts from that page.
        View("Day")
        ' The argument is "H:" followed by yyyyMMddHHmm, which selects the 09:00 hour of the shown
        ' day.
        m_Browser.Submit(CAL & "Appointments.aspx?Mode=Day&Date=2031-03-05-00-00", New Dictionary(Of String, String) From {{"__EVENTTARGET", "EventCalendar"}, {"__EVENTARGUMENT", "H:203103050900"}})
        ' Compose opens with that hour as the start and one hour later as the finish.
        Assert.Contains("<option selected=""selected"" value=""09:00"">", m_Browser.Page)
        Assert.Contains("<option selected=""selected"" value=""10:00"">", m_Browser.Page)
        Fields("btnSave") = "Save"
        Fields("ddlFrom") = "demo@example.com"
        ' Any date or time dropdown the caller did not set keeps the value compose preselected.
        ' The tempered pattern stops at </select> so a value is never taken from the next
        ' dropdown, and Singleline lets "." cross line breaks.
        For Each sName As String In New String() {"ddlDay", "ddlMonth", "ddlYear", "ddlStartTime", "ddlFinishTime"}
            If Not Fields.ContainsKey(sName) Then Fields(sName) = Regex.Match(m_Browser.Page, "name=""" & sName & """(?:(?!</select>).)*?selected=""selected"" value=""([^""]*)""", RegexOptions.Singleline).Groups(1).Value
        Next
        Return m_Browser.PostBack(Fields)
    End Function

    ''' <summary>
    ''' Returns the visible text of each link to Read.aspx, in the form "start-finish description".
    ''' </summary>
    Private Function AppointmentLinks(ByVal Page As String) As String()
        Return Regex.Matches(Page, "href=""Read\.aspx\?ID=([^""]+)""[^>]*>([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(2).Value).ToArray()
    End Function

    <Fact>
    Public Sub AddedAppointmentShowsInEveryView()
        ' The toolbar's calendar button switches frame 1 to the calendar list, whose frames load
        ' the small calendar and the appointments, and the small calendar's link opens the month
        ' view.
        m_Browser.Request(Site.FormsUrl("enterprise") & "top.aspx?View=MAI")
        Assert.Contains("window.parent.frames[1].location=&#39;CAL/List.aspx&#39;", m_Browser.Page)
        m_Browser.Request(CAL & "List.aspx")
        Assert.Contains("src=""TopCalendar.aspx?URI=""", m_Browser.Page)
        Assert.Contains("src=""Appointments.aspx?URI=""", m_Browser.Page)
        m_Browser.Request(CAL & "TopCalendar.aspx")
        Assert.Contains("window.parent.frames[1].location=&#39;Appointments.aspx?Mode=Month&amp;URI=&#39;", m_Browser.Page)

        AddAppointment(New Dictionary(Of String, String) From {{"txtDescription", "Budget meeting"}, {"txtLocation", "Room 1"}, {"txtNotes", "Bring the figures"}})

        Assert.Equal(200, m_Browser.Status)
        ' The calendar that Save transfers to posts back to itself: a day of the small month opens.
        Dim sDay As String = Regex.Match(m_Browser.Page, "NavCalendar&#39;,&#39;D:(\d{8})").Groups(1).Value
        m_Browser.PostBack(New Dictionary(Of String, String) From {{"__EVENTTARGET", "NavCalendar"}, {"__EVENTARGUMENT", "D:" & sDay & "0000"}})
        ' The opened day is checked by its long date written in the invariant culture.
        Assert.Contains(Date.ParseExact(sDay, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture).ToString("dd MMMM yyyy", Globalization.CultureInfo.InvariantCulture), m_Browser.Page)
        ' In the day view the appointment follows the 09:00 row's link, with its notes as the link
        ' title.
        Assert.Matches("H:203103050900[^>]*>09:00</a></td><td><div><a [^>]*title=""Bring the figures"">09:00-10:00 Budget meeting</a>", View("Day"))
        Assert.Equal(New String() {"09:00-10:00 Budget meeting"}, AppointmentLinks(View("Week")))
        Assert.Equal(New String() {"09:00-10:00 Budget meeting"}, AppointmentLinks(View("Month")))
        ' The year view marks the day in bold with the description as title, and the tempered
        ' pattern keeps the match inside the March table.
        Assert.Matches("<strong class=""SpecialMonth"">March</strong>(?:(?!</table>).)*<b title=""Budget meeting"">5</b>", View("Year"))
        ' The following day must show nothing.
        Assert.Empty(AppointmentLinks(m_Browser.Request(CAL & "Appointments.aspx?Mode=Day&Date=2031-03-06-00-00")))
    End Sub

    <Fact>
    Public Sub DayOfNextYearChosenInTheSmallMonthShowsItsAppointments()
        ' The day is built as "D:" plus next year's yyyyMMdd for the second of January, plus
        ' "0000".
        Dim sDay As String = "D:" & (Date.Today.Year + 1) & "01020000"
        ' Overriding the day, month and year dropdowns puts the appointment in next year.
        AddAppointment(New Dictionary(Of String, String) From {{"txtDescription", "New year lunch"}, {"ddlDay", "2"}, {"ddlMonth", "1"}, {"ddlYear", CStr(Date.Today.Year + 1)}})
        m_Browser.Request(CAL & "Appointments.aspx?Mode=Day")
        ' Keeps clicking the small month's ">" link, taking its "M:" argument, until that day's
        ' link is on the page. A status other than 200 ends the loop instead of letting it run
        ' forever.
        Do Until m_Browser.Page.Contains(sDay) OrElse m_Browser.Status <> 200
            m_Browser.Submit(CAL & "Appointments.aspx?Mode=Day", New Dictionary(Of String, String) From {{"__EVENTTARGET", "NavCalendar"}, {"__EVENTARGUMENT", Regex.Match(m_Browser.Page, "(M:\d+)&#39;\)"">&gt;").Groups(1).Value}})
        Loop
        m_Browser.Submit(CAL & "Appointments.aspx?Mode=Day", New Dictionary(Of String, String) From {{"__EVENTTARGET", "NavCalendar"}, {"__EVENTARGUMENT", sDay}})

        Assert.Equal(New String() {"09:00-10:00 New year lunch"}, AppointmentLinks(m_Browser.Page))
    End Sub

    <Fact>
    Public Sub AppointmentIsChangedAndDeleted()
        AddAppointment(New Dictionary(Of String, String) From {{"txtDescription", "Budget meeting"}, {"txtLocation", "Room 1"}, {"txtNotes", "Bring the figures"}})
        Dim sID As String = Regex.Match(View("Day"), "href=""Read\.aspx\?ID=([^""]+)""").Groups(1).Value

        m_Browser.Request(CAL & "Read.aspx?ID=" & sID)
        Assert.Contains("value=""Room 1""", m_Browser.Page)
        Assert.Contains("<option selected=""selected"" value=""09:00"">", m_Browser.Page)
        ' An update posts every field with btnUpdate; location and both times change here.
        m_Browser.Submit(CAL & "Read.aspx?ID=" & sID, New Dictionary(Of String, String) From {{"txtDescription", "Budget meeting"}, {"txtLocation", "Room 2"},
            {"ddlDay", "5"}, {"ddlMonth", "3"}, {"ddlYear", "2031"}, {"ddlStartTime", "14:00"}, {"ddlFinishTime", "15:30"}, {"txtNotes", "Bring the figures"}, {"btnUpdate", "Save"}})

        Assert.Equal(New String() {"14:00-15:30 Budget meeting"}, AppointmentLinks(View("Day")))
        m_Browser.Request(CAL & "Read.aspx?ID=" & sID)
        Assert.Contains("value=""Room 2""", m_Browser.Page)
        Assert.Contains("<option selected=""selected"" value=""15:30"">", m_Browser.Page)

        ' Posting only btnDelete removes the appointment, and the month view then lists nothing.
        m_Browser.Submit(CAL & "Read.aspx?ID=" & sID, New Dictionary(Of String, String) From {{"btnDelete", "Delete"}})
        Assert.Empty(AppointmentLinks(View("Month")))
    End Sub

    <Fact>
    Public Sub EmailAttendeesQueuesTheInvitation()
        ' A snapshot of the queue folder, so that only the files this test adds are looked at.
        Dim sBefore() As String = IO.Directory.GetFiles(m_Queue)

        AddAppointment(New Dictionary(Of String, String) From {{"txtDescription", "Planning"}, {"txtLocation", "Room 3"}, {"txtAttendees", "ann@example.org, bob@example.net"}, {"chkEmailAttendees", "on"}})

        ' Single fails unless exactly one new control file appeared.
        Dim sControl As String = IO.Directory.GetFiles(m_Queue).Except(sBefore).Single()
        ' The control file lists each attendee as [SMTP:...] joined by ";", and the message file
        ' of the same name sits under Messages.
        Assert.Contains("Recipients=[SMTP:ann@example.org];[SMTP:bob@example.net]", IO.File.ReadAllText(sControl))
        Dim sMessage As String = IO.File.ReadAllText(IO.Path.Combine(m_Queue, "Messages", IO.Path.GetFileName(sControl)))
        Assert.Contains("Subject: [Appointment]: Planning", sMessage)
        ' The invitation carries the stored appointment's ID in a header.
        Assert.Contains("X-ME-AppointmentID: " & Regex.Match(View("Day"), "href=""Read\.aspx\?ID=([^""]+)""").Groups(1).Value, sMessage)

        ' An attendee that is not an address stops both the invitation and the appointment.
        AddAppointment(New Dictionary(Of String, String) From {{"txtDescription", "Review"}, {"txtAttendees", "nobody"}, {"chkEmailAttendees", "on"}})
        ' An attendee that does not resolve shows this error, and the day still holds only the
        ' first appointment.
        Assert.Contains("Could not resolve the recipients or attendees.", m_Browser.Page)
        Assert.Equal(New String() {"09:00-10:00 Planning"}, AppointmentLinks(View("Day")))
        ' The queue holds only the first invitation, so it still has one more file than before the
        ' test.
        Assert.Equal(sBefore.Length + 1, IO.Directory.GetFiles(m_Queue).Length)
    End Sub

    <Fact>
    Public Sub DatePickerHandsBackTheChosenDate()
        ' The picker takes its date without zero padding.
        m_Browser.Request(CAL & "AliasListingCalendar.aspx?SourcePage=compose.aspx&Date=2031-3-5")
        ' Takes the postback argument of the day 13 link, since the page does not show the day
        ' number itself as the argument.
        Dim sDay As String = Regex.Match(m_Browser.Page, "__doPostBack\('Calendar','(\d+)'\)""[^>]*>13</a>").Groups(1).Value
        Assert.NotEqual("", sDay)
        m_Browser.Submit(CAL & "AliasListingCalendar.aspx?SourcePage=compose.aspx&Date=2031-3-5", New Dictionary(Of String, String) From {{"__EVENTTARGET", "Calendar"}, {"__EVENTARGUMENT", sDay}})
        m_Browser.Submit(CAL & "AliasListingCalendar.aspx?SourcePage=compose.aspx&Date=2031-3-5", New Dictionary(Of String, String) From {{"btnUpdate", "OK"}})

        ' OK writes the chosen year, month and day into the opener's compose form dropdowns, then
        ' closes the picker.
        Assert.Contains("forms[0].ddlYear.value=2031; window.opener.document.forms[0].ddlMonth.value=3; window.opener.document.forms[0].ddlDay.value=13;self.close();", m_Browser.Page)
    End Sub

End Class
