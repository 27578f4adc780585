''' <summary>
''' Gathers a mailbox's appointments for the StartDate to FinishDate range, shifts their stored
''' times by TimezoneOffset and reads each Subject through WMAppointmentItem.GetHeader.
''' ListAppointments returns them as a DataSet; the other path lays them out on a grid of time
''' slots. For the grid, GetAppointmentArray fills the Appointments array, GetAppointmentColumns
''' gives overlapping appointments separate columns, and GetCalendarArray spreads them over slots of
''' TimeUnitSize TimeUnit intervals from StartDate as tab-separated per-slot lists. AppointmentCount
''' and ConcurrentAppointmentCount are only ever increased, so they carry over between calls on one
''' instance. Postoffice, Mailbox, StartDate and FinishDate must be set first, plus TimeUnit and
''' TimeUnitSize for the grid.
''' </summary>
Public Class WMCalendar
    ''' <summary>
    ''' DateDiff/DateAdd interval code such as "n" for minutes; with "n" and TimeUnitSize 30, 08:00
    ''' to 18:00 gives 600 / 30 = 20 slots.
    ''' </summary>
    Public TimeUnit As String
    Public StartDate As Date
    Public FinishDate As Date
    Public TimeUnitSize As Integer
    Public NumAppointmentBlocks As Integer
    Public Postoffice As String
    Public Mailbox As String
    ''' <summary>
    ''' Number of filled entries in Appointments; AppointmentCount - 1 is each new entry's index,
    ''' and the column and concurrency loops stop at it.
    ''' </summary>
    Public AppointmentCount As Integer
    ''' <summary>
    ''' Largest number of appointments on any one slot, raised by GetCalendarArray.
    ''' </summary>
    Public ConcurrentAppointmentCount As Integer
    ''' <summary>
    ''' Minutes, as text, passed to ApplyTimeZoneOffsetToDate when reading; CInt is applied, so it
    ''' must be a whole number.
    ''' </summary>
    Public TimezoneOffset As String = "600"
    Private Appointments() As AppointmentEntry
    Private Calendar() As TimeEntry
    Private LastAppointments As String
    Private LastAppointmentIndexes As String

    Private Const adBSTR As Short = 8
    Private Const adInteger As Short = 3

    ''' <summary>
    ''' StartTime and FinishTime hold Dates in Object fields and are compared by late binding;
    ''' Column is the 1-based display column from GetAppointmentColumns, 0 until assigned.
    ''' </summary>
    Private Structure AppointmentEntry
        Dim StartTime As Object
        Dim FinishTime As Object
        Dim AppointmentID As String
        Dim Description As String
        Dim Column As Integer
    End Structure

    ''' <summary>
    ''' Every list field is tab-separated with one element per appointment covering the slot, added
    ''' in the same pass, so the nth elements of all lists belong to the same appointment.
    ''' </summary>
    Private Structure TimeEntry
        Dim StartTime As Object                    'Starting time for this period
        Dim Appointments As String              'Delimited list of appointment ID's for this period
        ''' <summary>
        ''' GetCalendarArray stores each appointment's Column here, not its array position.
        ''' </summary>
        Dim AppointmentIndexes As String        'Delimited list of appointment indexes for this period
        Dim Descriptions As String              'Delimited list of appointment descriptions for this period
        ''' <summary>
        ''' Holds "True" for the appointment's first slot and "False" for the others.
        ''' </summary>
        Dim FirstListItem As String             'Determine to show the start time or not
        Dim AppointmentCount As Integer         'Count of concurrent appointments
        ''' <summary>
        ''' Each element is GetConcurrencyCount for the slot's start and end.
        ''' </summary>
        Dim ConcurrencyIndexes As String        'Concurrency index for each column in this period
        ''' <summary>
        ''' Each element counts the slots from this one to the appointment's last slot, inclusive.
        ''' </summary>
        Dim IntervalRowSizeList As String
    End Structure

    Public Sub OnEndPage()
    End Sub

    '-----------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function GetAppointmentArray( _
            ByVal StartTime As Date, _
            ByVal FinishTime As Date, _
            ByRef Appointments() As AppointmentEntry _
            ) As Integer
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        'Will read all the appointments within the given range
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        Dim AppointmentStartTime As Date
        Dim AppointmentFinishTime As Date
        Dim AppointmentID As String
        Dim AppointmentItem As New WMAppointmentItem
        Dim AppointmentItems As New AppointmentItems

        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox

        AppointmentItems.Host = ""
        AppointmentItems.SetHost()
        AppointmentItems.Mailbox = Mailbox
        AppointmentItems.Postoffice = Postoffice
        AppointmentItems.SetHost()

        AppointmentItems.Period = GetPeriod(StartTime, FinishTime)
        AppointmentItems.MessageID = ""

        If AppointmentItems.FindFirstAppointment() = 1 Then
            Do
                ' Stored times go through GetWindowsDate and ApplyTimeZoneOffsetToDate with
                ' +TimezoneOffset, where WMAppointmentItem.AddAppointmentItem passes its negation.
                AppointmentStartTime = CDate(ApplyTimeZoneOffsetToDate(GetWindowsDate(AppointmentItems.StartTime), "", CInt(TimezoneOffset)))
                AppointmentFinishTime = CDate(ApplyTimeZoneOffsetToDate(GetWindowsDate(AppointmentItems.FinishTime), "", CInt(TimezoneOffset)))
                AppointmentID = AppointmentItems.MessageID

                ' Only appointments lying wholly inside the range are kept; one starting before it
                ' or ending after it is dropped, and ToOADate compares date and time together.
                If AppointmentStartTime.ToOADate >= StartTime.ToOADate And AppointmentFinishTime.ToOADate <= FinishTime.ToOADate Then
                    AppointmentCount = AppointmentCount + 1
                    ' The array grows by one per hit with ReDim Preserve, keeping earlier entries.
                    ReDim Preserve Appointments(AppointmentCount - 1)
                    Appointments(AppointmentCount - 1).AppointmentID = AppointmentID
                    Appointments(AppointmentCount - 1).StartTime = AppointmentStartTime
                    Appointments(AppointmentCount - 1).FinishTime = AppointmentFinishTime
                    AppointmentItem.MessageID = AppointmentID
                    ' Each kept appointment costs one more item read, through GetHeader, to fetch
                    ' its Subject.
                    Appointments(AppointmentCount - 1).Description = AppointmentItem.GetHeader("Subject")
                End If

                AppointmentItems.MessageID = ""
            Loop While AppointmentItems.FindNextAppointment() = 1
        End If

        AppointmentItems = Nothing

        Return 1
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Will read all the appointments within the given range
    ''' </summary>
    ''' <remarks>
    ''' Loops over the months within the given range.
    ''' Fixes the following scenario:
    ''' 1. an appointment from 2/1/2006 to 5/1/2006
    ''' It wont be displayed when displaying the months of 3 and 4
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function GetDailyAppointmentsArray( _
            ByVal StartDate As Date, _
            ByVal FinishDate As Date, _
            ByRef Appointments() As AppointmentEntry _
            ) As Integer
        Dim AppointmentStartTime As Date
        Dim AppointmentFinishTime As Date
        Dim AppointmentID As String
        Dim AppointmentItem As New WMAppointmentItem
        Dim AppointmentItems As New AppointmentItems
        Dim iDay As Integer
        Dim iMonth As Integer

        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox

        AppointmentItems.Host = ""
        AppointmentItems.SetHost()
        AppointmentItems.Mailbox = Mailbox
        AppointmentItems.Postoffice = Postoffice
        AppointmentItems.SetHost()

        AppointmentItems.MessageID = ""

        ' Months are counted as year * 12 + month, so a range may cross a year end. The day parts
        ' of StartDate and FinishDate are ignored, so whole months are read.
        If (FinishDate.Year * 12 + FinishDate.Month) >= (StartDate.Year * 12 + StartDate.Month) Then
            ' iMonth is a zero-based month number: iMonth \ 12 is the year and iMonth Mod 12 + 1
            ' the month; December of year Y is Y*12 + 11 (year Y, month 12), and the next value
            ' Y*12 + 12 gives year Y + 1, month 1.
            For iMonth = StartDate.Year * 12 + StartDate.Month - 1 To FinishDate.Year * 12 + FinishDate.Month - 1

                For iDay = 1 To DateTime.DaysInMonth(iMonth \ 12, iMonth Mod 12 + 1)

                    Dim DayDate As New Date(iMonth \ 12, iMonth Mod 12 + 1, iDay)

                    ' Day key: for the 7th of March it is "Y", the two-digit year, then "M03D07".
                    AppointmentItems.Period = "Y" & Format(DayDate, "yy") & "M" & Format(DayDate, "MM") & "D" & Format(iDay, "00")

                    If AppointmentItems.FindFirstAppointment() = 1 Then
                        Do
                            ' Times here come through ConvertFromUnixDate and no range test is
                            ' made, so everything stored under the key is taken.
                            AppointmentStartTime = ConvertFromUnixDate(AppointmentItems.StartTime)
                            AppointmentFinishTime = ConvertFromUnixDate(AppointmentItems.FinishTime)
                            AppointmentID = AppointmentItems.MessageID

                            AppointmentCount = AppointmentCount + 1
                            ReDim Preserve Appointments(AppointmentCount - 1)
                            Appointments(AppointmentCount - 1).AppointmentID = AppointmentID
                            ' The shifted time is stored as the Object ApplyTimeZoneOffsetToDate
                            ' returns, without CDate.
                            Appointments(AppointmentCount - 1).StartTime = ApplyTimeZoneOffsetToDate(AppointmentStartTime, "", CInt(TimezoneOffset))
                            Appointments(AppointmentCount - 1).FinishTime = ApplyTimeZoneOffsetToDate(AppointmentFinishTime, "", CInt(TimezoneOffset))
                            AppointmentItem.MessageID = AppointmentID
                            Appointments(AppointmentCount - 1).Description = AppointmentItem.GetHeader("Subject")

                            AppointmentItems.MessageID = ""
                        Loop While AppointmentItems.FindNextAppointment() = 1
                    End If
                Next iDay

                ' After the days, the month key without a day part is searched, which is where the
                ' remarks place appointments spanning several months.
                Dim MonthDate As New Date(iMonth \ 12, iMonth Mod 12 + 1, 1)
                AppointmentItems.Period = "Y" & Format(MonthDate, "yy") & "M" & Format(MonthDate, "MM")

                If AppointmentItems.FindFirstAppointment() = 1 Then
                    Do
                        AppointmentStartTime = ConvertFromUnixDate(AppointmentItems.StartTime)
                        AppointmentFinishTime = ConvertFromUnixDate(AppointmentItems.FinishTime)
                        AppointmentID = AppointmentItems.MessageID

                        AppointmentCount = AppointmentCount + 1
                        ReDim Preserve Appointments(AppointmentCount - 1)
                        Appointments(AppointmentCount - 1).AppointmentID = AppointmentID
                        Appointments(AppointmentCount - 1).StartTime = ApplyTimeZoneOffsetToDate(AppointmentStartTime, "", CInt(TimezoneOffset))
                        Appointments(AppointmentCount - 1).FinishTime = ApplyTimeZoneOffsetToDate(AppointmentFinishTime, "", CInt(TimezoneOffset))
                        AppointmentItem.MessageID = AppointmentID
                        Appointments(AppointmentCount - 1).Description = AppointmentItem.GetHeader("Subject")

                        AppointmentItems.MessageID = ""
                    Loop While AppointmentItems.FindNextAppointment() = 1
                End If
            Next iMonth
        End If

        AppointmentItem = Nothing
        AppointmentItems = Nothing

        ' Returns 1 in every case.
        Return 1
    End Function

    '-----------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function GetStartIndex( _
            ByVal StartTime As Date, _
            ByVal AppointmentStartTime As Date _
            ) As Integer
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        'Returns the start index of the given appointment based on the start of the calendar.
        'Will change the base index if negative.
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        Dim StartIndex As Integer

        ' Counted from Me.StartDate; the StartTime argument is not read. CInt rounds the quotient:
        ' with "n", 30 and 08:00, a 09:30 start gives 90 / 30 = 3, and 09:45 gives 3.5, rounded to
        ' even as 4.
        StartIndex = CInt(DateDiff(TimeUnit, Me.StartDate, AppointmentStartTime) / TimeUnitSize)

        ' Appointments starting before the calendar clamp to slot 0.
        If StartIndex <= 0 Then StartIndex = 0

        Return StartIndex

    End Function

    '-----------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function GetFinishIndex( _
            ByVal StartTime As Object, _
            ByVal FinishTime As Object, _
            ByVal AppointmentFinishTime As Object _
            ) As Object
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        'Starting at the start of the calendar, will determine both the end of the calendar and the end of the appointment.
        'If the appointment ends after the calendar then it will return the end of the calendar as the finish index.
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        Dim TempAppointmentFinishIndex As Integer
        Dim TempFinishIndex As Integer

        ' Both finish values become the index of the last slot they cover: with "n", 30 and 08:00,
        ' a 10:00 finish gives 120 / 30 - 1 = 3, the 09:30 slot.
        TempFinishIndex = CInt((DateDiff(TimeUnit, Me.StartDate, CDate(FinishTime)) / TimeUnitSize) - 1)
        TempAppointmentFinishIndex = CInt((DateDiff(TimeUnit, Me.StartDate, CDate(AppointmentFinishTime)) / TimeUnitSize) - 1)

        ' An appointment running past FinishTime is cut to the calendar's last slot; the Integer
        ' comes back boxed in Object.
        If TempAppointmentFinishIndex > TempFinishIndex Then TempAppointmentFinishIndex = TempFinishIndex

        Return TempAppointmentFinishIndex

    End Function

    Private Function InitialiseCalendar( _
            ByVal StartTime As Object, _
            ByVal FinishTime As Object, _
            ByRef Calendar() As TimeEntry _
            ) As Object
        Dim ColumnIndex As Integer
        Dim ArrayCount As Integer = CInt(DateDiff(TimeUnit, Me.StartDate, Me.FinishDate) / TimeUnitSize)

        For ColumnIndex = 0 To ArrayCount - 1
        Next ColumnIndex
    End Function

    Private Function AppendValue( _
            ByVal SourceString As String, _
            ByVal Delimiter As String, _
            ByVal Data As String _
            ) As String
        ' The first value gets no leading delimiter; an empty value added to an empty string
        ' leaves it empty, so the next value takes the first position.
        If Len(SourceString) = 0 Then
            Return Data
        Else
            Return SourceString & Delimiter & Data
        End If
    End Function

    Private Function GetConcurrencyColumnCheck( _
            ByVal CurrentAppointmentIndex As Integer, _
            ByRef Appointments() As AppointmentEntry, _
            ByVal TargetColumn As Integer _
            ) As Boolean
        Dim AppointmentIndex As Integer
        Dim Result As Boolean = True

        For AppointmentIndex = 0 To AppointmentCount - 1
            If CurrentAppointmentIndex <> AppointmentIndex Then
                ' Another appointment counts as clear only if it starts and ends before the
                ' current start, or starts and ends after the current finish; strict comparisons
                ' make touching ends overlap, e.g. 09:00–10:00 and 10:00–11:00. Unassigned entries
                ' have Column 0, so they never block column 1 or above.
                If Not ((Appointments(AppointmentIndex).StartTime < Appointments(CurrentAppointmentIndex).StartTime And (Appointments(AppointmentIndex).FinishTime < Appointments(CurrentAppointmentIndex).StartTime)) Or ((Appointments(AppointmentIndex).StartTime > Appointments(CurrentAppointmentIndex).FinishTime) And (Appointments(AppointmentIndex).FinishTime > Appointments(CurrentAppointmentIndex).FinishTime))) Then
                    If Appointments(AppointmentIndex).Column = TargetColumn Then
                        Result = False
                        Exit For
                    End If
                End If
            End If
        Next AppointmentIndex

        Return Result

    End Function

    Private Function GetAppointmentColumns( _
            ByRef Appointments() As AppointmentEntry _
            ) As Integer
        Dim AppointmentIndex As Integer
        Dim ColumnIndex As Integer
        Dim ErrorCount As Integer = 1

        If AppointmentCount > 0 Then
            ' First fit in array order: the first appointment takes column 1, each later one the
            ' lowest column no overlapping appointment holds; A 09:00–10:00, B 09:30–11:00, C
            ' 10:30–12:00 give A 1, B 2 and C 1, since C is clear of A.
            Appointments(0).Column = 1

            For AppointmentIndex = 1 To AppointmentCount - 1
                ' If all 1000 columns are taken, Column stays 0.
                For ColumnIndex = 1 To 1000
                    If GetConcurrencyColumnCheck(AppointmentIndex, Appointments, ColumnIndex) Then
                        Appointments(AppointmentIndex).Column = ColumnIndex
                        Exit For
                    End If
                Next ColumnIndex
            Next AppointmentIndex
        End If
    End Function

    '-----------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function GetConcurrencyCount( _
            ByVal StartTime As Object, _
            ByVal FinishTime As Object, _
            ByRef Appointments() As AppointmentEntry _
            ) As Integer
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        'Will return the number of concurrent Appointments for the given time specified
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        Dim AppointmentIndex As Integer
        Dim AppointmentConcurrencyCount As Integer

        For AppointmentIndex = 0 To AppointmentCount - 1
            ' An appointment is left out when it starts and ends before StartTime, or when it
            ' starts after StartTime and ends after FinishTime; every other entry up to
            ' AppointmentCount is counted.
            If Not ((Appointments(AppointmentIndex).StartTime < StartTime And (Appointments(AppointmentIndex).FinishTime < StartTime)) Or ((Appointments(AppointmentIndex).StartTime > StartTime) And (Appointments(AppointmentIndex).FinishTime > FinishTime))) Then
                AppointmentConcurrencyCount = AppointmentConcurrencyCount + 1
            End If
        Next AppointmentIndex

        Return AppointmentConcurrencyCount

    End Function

    '-----------------------------------------------------------------------------------------------------------------------------------------------------
    Private Function GetCalendarArray( _
            ByVal StartTime As Date, _
            ByVal FinishTime As Date, _
            ByRef Appointments() As AppointmentEntry, _
            ByRef Calendar() As TimeEntry _
            ) As Integer
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        'Will take the array of Appointments and put it into the array of time intervals
        'The time intervals will contain zero or more HTML columns, depending on the current Appointment count.
        '-----------------------------------------------------------------------------------------------------------------------------------------------------
        Dim AppointmentIndex As Integer
        Dim IntervalIndex As Integer
        Dim AppointmentStartIndex As Integer
        Dim AppointmentFinishIndex As Integer
        Dim TempTime As Date
        Dim TempStartTime As Date
        Dim CalendarCount As Integer

        ' Slots run from Me.StartDate to the FinishTime argument; ReDim without Preserve gives
        ' empty slots on each call.
        CalendarCount = CInt(DateDiff(TimeUnit, Me.StartDate, FinishTime) / TimeUnitSize)
        ReDim Calendar(CalendarCount - 1)

        'Loop over each Appointment
        For AppointmentIndex = 0 To AppointmentCount - 1
            AppointmentStartIndex = GetStartIndex(StartTime, CDate(Appointments(AppointmentIndex).StartTime))
            AppointmentFinishIndex = CInt(GetFinishIndex(StartTime, FinishTime, Appointments(AppointmentIndex).FinishTime))

            ' An appointment wholly after the calendar gets a start index above its clamped finish
            ' index, one wholly before it a negative finish index, so this loop does not run for
            ' either.
            For IntervalIndex = AppointmentStartIndex To AppointmentFinishIndex
                ' TempTime is the slot's start and TempStartTime the next slot's start, which is
                ' this slot's end; together they bound the concurrency count.
                TempTime = DateAdd(TimeUnit, (IntervalIndex * TimeUnitSize), Me.StartDate)
                TempStartTime = DateAdd(TimeUnit, ((IntervalIndex + 1) * TimeUnitSize), Me.StartDate)

                ' "HH" is the 24-hour clock, so 13:30 and 01:30 show differently.
                Calendar(IntervalIndex).StartTime = TempTime.ToString("HH:mm")
                Calendar(IntervalIndex).FirstListItem = AppendValue(Calendar(IntervalIndex).FirstListItem, vbTab, CStr(IntervalIndex = AppointmentStartIndex))
                ' Counts the appointments covering this slot, one per pass.
                Calendar(IntervalIndex).AppointmentCount = Calendar(IntervalIndex).AppointmentCount + 1
                Calendar(IntervalIndex).ConcurrencyIndexes = AppendValue(Calendar(IntervalIndex).ConcurrencyIndexes, vbTab, CStr(GetConcurrencyCount(TempTime, TempStartTime, Appointments)))
                Calendar(IntervalIndex).AppointmentIndexes = AppendValue(Calendar(IntervalIndex).AppointmentIndexes, vbTab, CStr(Appointments(AppointmentIndex).Column))
                Calendar(IntervalIndex).Appointments = AppendValue(Calendar(IntervalIndex).Appointments, vbTab, Appointments(AppointmentIndex).AppointmentID)
                Calendar(IntervalIndex).Descriptions = AppendValue(Calendar(IntervalIndex).Descriptions, vbTab, Appointments(AppointmentIndex).Description)
                ' An appointment on slots 2 to 5 adds 4 at slot 2 and 1 at slot 5.
                Calendar(IntervalIndex).IntervalRowSizeList = AppendValue(Calendar(IntervalIndex).IntervalRowSizeList, vbTab, CStr(AppointmentFinishIndex - IntervalIndex + 1))

                ' Never lowered, so it keeps the largest per-slot count across calls.
                If Calendar(IntervalIndex).AppointmentCount > ConcurrentAppointmentCount Then ConcurrentAppointmentCount = Calendar(IntervalIndex).AppointmentCount
            Next IntervalIndex
        Next AppointmentIndex

        ' Returns 0, where the gathering methods return 1.
        Return 0

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a dataset containing all the appointments for the given period
    ''' </summary>
    ''' <remarks>
    ''' The dset contains a table with the following fields:
    ''' Name, StartDate, EndDate, Description, Link, ForeColor, BackColor
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function ListAppointments( _
            ByVal bOpenNewWindow As Boolean, _
            Optional ByVal sLinkPage As String = "" _
    ) As DataSet

        Dim result As Integer
        Dim dr As DataRow
        Dim ds As DataSet


        ' Reads whole months from StartDate to FinishDate into Me.Appointments, after any entries
        ' an earlier call left.
        result = GetDailyAppointmentsArray(Me.StartDate, Me.FinishDate, Me.Appointments)
        ' If the array is still Nothing, no table is built and ds, never assigned, is returned as
        ' Nothing.
        If result = 1 And Not IsNothing(Me.Appointments) Then

            Dim dt As New DataTable("AppointmentsTable")
            dt.Columns.Add(New DataColumn("Name", System.Type.GetType("System.String")))
            dt.Columns.Add(New DataColumn("StartDate", System.Type.GetType("System.DateTime")))
            dt.Columns.Add(New DataColumn("EndDate", System.Type.GetType("System.DateTime")))
            dt.Columns.Add(New DataColumn("Description", System.Type.GetType("System.String")))
            dt.Columns.Add(New DataColumn("Link", System.Type.GetType("System.String")))
            dt.Columns.Add(New DataColumn("ForeColor", System.Type.GetType("System.String")))
            dt.Columns.Add(New DataColumn("BackColor", System.Type.GetType("System.String")))

            Dim i As Integer
            Dim randomColor As New RandomColor

            If Me.Appointments.Length > 0 Then
                For i = 0 To Me.Appointments.Length - 1
                    dr = dt.NewRow()
                    ' Name takes the Subject; the Description column gets the body read below.
                    dr.Item(0) = Me.Appointments(i).Description
                    dr.Item(1) = Me.Appointments(i).StartTime
                    dr.Item(2) = Me.Appointments(i).FinishTime
                    Dim item As New WMAppointmentItem
                    item.MessageID = Me.Appointments(i).AppointmentID
                    item.Postoffice = Me.Postoffice
                    item.Mailbox = Me.Mailbox
                    ' Each row reads the whole item again, by ID, to get its body.
                    item.GetAppointmentItem(Me.Appointments(i).AppointmentID)
                    dr.Item(3) = item.MessageBody

                    If Len(sLinkPage) > 0 Then
                        If bOpenNewWindow Then
                            ' The ID goes in as a query parameter after "&" if the page already
                            ' has "?", else after "?": "view.aspx" becomes "view.aspx?ID=" plus
                            ' the ID, "view.aspx?m=1" becomes "view.aspx?m=1&ID=" plus the ID;
                            ' this branch wraps it in a javascript: call to OpenNewWindow with 570
                            ' and 450.
                            dr.Item(4) = "javascript: OpenNewWindow('" & sLinkPage & IIf(InStr(sLinkPage, "?") > 0, "&", "?") & "ID=" & Me.Appointments(i).AppointmentID & "',570,450)"
                        Else
                            dr.Item(4) = sLinkPage & IIf(InStr(sLinkPage, "?") > 0, "&", "?") & "ID=" & Me.Appointments(i).AppointmentID
                        End If
                    Else
                        ' With no link page the Link column holds the bare ID.
                        dr.Item(4) = Me.Appointments(i).AppointmentID
                    End If
                    ' Each row draws its own colours from one RandomColor, dark for ForeColor and
                    ' light for BackColor.
                    dr.Item(5) = randomColor.GetRandomDarkColor
                    dr.Item(6) = randomColor.GetRandomLightColor

                    dt.Rows.Add(dr)
                Next

                ds = New DataSet("AppointmentsDS")
                ds.Tables.Add(dt)
            End If
        End If

        Return ds


    End Function

End Class
