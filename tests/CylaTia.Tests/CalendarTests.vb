Imports Xunit
Imports CylaTia.Appointments

''' <summary>
''' Free/busy data of appointments stored as the calendar pages store them, through the calendar
''' library (MEAICP) in a data folder of its own. Needs the built native libraries on
''' LD_LIBRARY_PATH, as ./test sets it.
''' </summary>
Public Class CalendarTests
    Inherits OwnDataFolder

    ''' <summary>
    ''' Adds the index entry and the item, as composeAppointment does, and returns its ID.
    ''' </summary>
    Private Shared Function Add(ByVal Start As Date, ByVal Finish As Date) As String
        Dim oAppointment As New WMAppointment With {.Postoffice = "example.com", .Mailbox = "jo", .TimezoneOffset = "-60", .StartDate = Start, .FinishDate = Finish}
        oAppointment.AddAppointment()
        Dim oItem As New WMAppointmentItem With {.Postoffice = "example.com", .Mailbox = "jo", .TimezoneOffset = "-60", .MessageID = oAppointment.MessageID, .StartTime = Start, .FinishTime = Finish, .Subject = "Meeting"}
        oItem.AddAppointmentItem()
        Return oAppointment.MessageID
    End Function

    Private Shared Function Busy(ByVal Period As String, ByVal Interval As Integer, Optional ByVal Mailbox As String = "jo") As String
        Dim oFreeBusy As New FreeBusy With {.Postoffice = "example.com", .Mailbox = Mailbox, .Period = Period, .Interval = Interval}
        Assert.Equal(1, oFreeBusy.GetFreeBusyData())
        Return oFreeBusy.ItemData
    End Function

    <Fact>
    Public Sub FreeBusyMarksTheIntervalsOfStoredAppointments()
        ' The times are the user's (UTC+1); the intervals are in the stored UTC times.
        Add(#3/5/2026 9:00:00 AM#, #3/5/2026 10:30:00 AM#)
        Dim sLunch As String = Add(#3/5/2026 1:00:00 PM#, #3/5/2026 1:15:00 PM#)
        Add(#3/6/2026 9:00:00 AM#, #3/6/2026 5:00:00 PM#)

        Assert.Equal(New String("0"c, 16) & "111" & New String("0"c, 5) & "1" & New String("0"c, 23), Busy("Y26M03D05", 30))
        Assert.Equal("0000110" & New String("0"c, 24), Busy("Y26M03", 1440))
        Assert.Equal(New String("0"c, 48), Busy("Y26M03D05", 30, "ann"))

        Dim oAppointment As New WMAppointment With {.Postoffice = "example.com", .Mailbox = "jo", .MessageID = sLunch}
        oAppointment.RemoveAppointment()
        Assert.Equal(New String("0"c, 16) & "111" & New String("0"c, 29), Busy("Y26M03D05", 30))
    End Sub

End Class
