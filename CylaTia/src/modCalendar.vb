Option Strict Off
Option Explicit On 

''' <summary>
''' Calendar helpers that add and remove appointment entries in the server's index and convert
''' between dates and Integer seconds since 1/1/1970.
''' </summary>
Friend Module modCalendar

    Structure AppointmentType
        Dim Mailbox As String
        Dim Postoffice As String
        Dim StartDate As Object
        Dim FinishDate As Object
        Dim MessageID As String
    End Structure

    Public Function AddAppointment(ByRef NewAppointment As AppointmentType) As Integer

        Dim oAppointmentItems As New CylaTia.AppointmentItems

        ' First set the initial host so we can get the server name
        oAppointmentItems.Host = ""
        oAppointmentItems.SetHost()

        With oAppointmentItems
            .Postoffice = NewAppointment.Postoffice
            .Mailbox = NewAppointment.Mailbox

            ' GetPeriod takes Date ByRef, and StartDate and FinishDate are Object, so this call
            ' relies on Option Strict Off converting them.
            .Period = GetPeriod(NewAppointment.StartDate, NewAppointment.FinishDate)
            ' The dates go in with no local-to-UTC shift, so they have to be in GMT already.
            ' RemoveAppointment rebuilds these values from the message headers, so both places
            ' must produce the same values.
            .StartTime = GetUnixDateInGMT(NewAppointment.StartDate)
            .FinishTime = GetUnixDateInGMT(NewAppointment.FinishDate)

            .MessageID = NewAppointment.MessageID

            AddAppointment = .AddAppointment()
        End With

        oAppointmentItems = Nothing

    End Function

    ''' <summary>
    ''' Removes the index entry, then the message item. The index key is rebuilt from the
    ''' X-StartTime and X-FinishTime headers, not from the fields passed in.
    ''' </summary>
    Public Function RemoveAppointment(ByRef ExistingAppointment As AppointmentType) As Integer

        Dim FinishDate As Object
        Dim StartDate As Object

        ' Next step is to remove the flag
        Dim wmAppointmentItem As New CylaTia.WMAppointmentItem
        Dim sDate As String

        ' We need to get the appointment date so we can create the associated
        ' index entry that we should remove.

        wmAppointmentItem.MessageID = ExistingAppointment.MessageID
        wmAppointmentItem.Postoffice = ExistingAppointment.Postoffice
        wmAppointmentItem.Mailbox = ExistingAppointment.Mailbox

        sDate = wmAppointmentItem.GetHeader("X-StartTime")

        If Len(sDate) > 0 Then StartDate = CDate(sDate) Else Exit Function

        sDate = wmAppointmentItem.GetHeader("X-FinishTime")
        If Len(sDate) > 0 Then FinishDate = CDate(sDate) Else Exit Function

        Dim oAppointmentItems As New CylaTia.AppointmentItems

        With oAppointmentItems
            .Postoffice = ExistingAppointment.Postoffice
            .Mailbox = ExistingAppointment.Mailbox

            ' These are the same GetPeriod and GetUnixDateInGMT calls as in AddAppointment, so the
            ' rebuilt key matches the stored one.
            .Period = GetPeriod(StartDate, FinishDate)
            .StartTime = GetUnixDateInGMT(StartDate)
            .FinishTime = GetUnixDateInGMT(FinishDate)

            .MessageID = ExistingAppointment.MessageID

            ' First set the initial host so we can get the server name
            .Host = ""
            .SetHost()

            ' The message item is removed only when the index removal returns 1. Any other result
            ' leaves the message item in place.
            RemoveAppointment = .RemoveAppointment()
            If RemoveAppointment = 1 Then
                wmAppointmentItem.RemoveAppointmentItem()
            End If

        End With

        oAppointmentItems = Nothing
        wmAppointmentItem = Nothing

    End Function

    ' This function is used to calculate the period for which we will limit the number
    ' of indexing calculations.  We essentially determine whether we are recording
    ' by
    '   YEAR
    '   YEAR & MONTH
    '   YEAR & MONTH & DAY
    '
    ' For example, if two appointments occur in the same day, then depending upon
    ' the logic applied, they will be recorded upon a one or the other.
    ' In order to optimise performance, the period will contain values of:
    '
    '   Y09         year 2009
    '   Y09M03      Year, Month = year 2009, month 3
    '   Y09M03D26   Year, Month, Day = year 2009, month 3, day 26
    '
    Public Function GetPeriod(ByRef StartTime As Date, ByRef FinishTime As Date) As String

        Select Case True
            ' Day, month and year differences are tested separately, not as a date span. Start 26
            ' Mar 2009 and finish 28 Mar 2009 give "Y09M03". Start 31 Mar and finish 1 Apr 2009
            ' give "Y09". Any span that crosses a year gives just "Y".
            Case FinishTime.Day - StartTime.Day <= 0 And FinishTime.Month - StartTime.Month <= 0 And FinishTime.Year - StartTime.Year <= 0
                GetPeriod = "Y" & StartTime.ToString("yy") & "M" & StartTime.ToString("MM") & "D" & StartTime.ToString("dd")
            Case FinishTime.Month - StartTime.Month <= 0 And FinishTime.Year - StartTime.Year <= 0
                GetPeriod = "Y" & StartTime.ToString("yy") & "M" & StartTime.ToString("MM")
            Case FinishTime.Year - StartTime.Year <= 0
                GetPeriod = "Y" & StartTime.ToString("yy")
            Case Else
                GetPeriod = "Y"
        End Select

    End Function

    ' These functions are used to convert from an integer representation back and forth to a 
    ' date that is used when indexing this information in the database.
    Public Function GetUnixDate(ByVal CurrentDate As Date) As Integer
        ' Treats CurrentDate as local time and shifts it to UTC first. CInt throws
        ' OverflowException once the count passes Integer.MaxValue seconds. Example: one minute
        ' past midnight UTC on 1/1/1970 gives 60.
        GetUnixDate = CInt(DateDiff(DateInterval.Second, #1/1/1970#, CDate(modTime.LocalToUTC(CurrentDate))))
    End Function

    ' These functions are used to convert from an integer representation back and forth to a 
    ' date that is used when indexing this information in the database.
    Public Function GetUnixDateInGMT(ByVal CurrentDate As Date) As Integer
        ' Same count with no time-zone shift. The caller must pass a value that is already in GMT.
        GetUnixDateInGMT = CInt(DateDiff(DateInterval.Second, #1/1/1970#, CurrentDate))
    End Function

    ' Get date will convert from the integer based representation of date to
    ' a windows equivalent date.
    Public Function ConvertFromUnixDate(ByVal NumericDate As Integer) As Date
        ' This is the inverse of GetUnixDateInGMT. No zone shift is applied, so 60 gives 00:01:00
        ' on 1/1/1970.
        ConvertFromUnixDate = DateAdd(DateInterval.Second, NumericDate, #1/1/1970#)
    End Function

    ' Get date will convert from the integer based representation of date to
    ' a windows equivalent date.
    Public Function GetWindowsDate(ByVal NumericDate As Integer) As Date
        ' This is the inverse of GetUnixDate. The UTC result is shifted back to local time.
        GetWindowsDate = CDate(modTime.UTCToLocal(DateAdd(DateInterval.Second, NumericDate, #1/1/1970#)))
    End Function

End Module
