''' <summary>
''' Stores one calendar entry for a mailbox. Callers set the public fields, then call
''' AddAppointment, RemoveAppointment or MoveAppointment, each of which builds an AppointmentType
''' and passes it to modCalendar. Before storing, dates are shifted by the negated TimezoneOffset.
''' Remove and Move find the entry by MessageID, which AddAppointment sets.
''' </summary>
Public Class WMAppointment


    Public Mailbox As String
    Public Postoffice As String
    Public StartDate
    Public FinishDate
    Public MessageID As String
    Public TimezoneOffset As String

    Public Function AddAppointment() As Integer

        Dim Appointment As AppointmentType
        ' The new identifier is a GUID followed by ".MAI".
        Appointment.MessageID = getGUID() & ".MAI"


        Appointment.StartDate = StartDate
        Appointment.Postoffice = Postoffice
        Appointment.Mailbox = Mailbox
        Appointment.FinishDate = FinishDate

        ' Applies the offset with its sign flipped, so an offset of "2" becomes -2.
        Appointment.StartDate = ApplyTimeZoneOffsetToDate(Appointment.StartDate, "", CInt(TimezoneOffset) * -1)
        Appointment.FinishDate = ApplyTimeZoneOffsetToDate(Appointment.FinishDate, "", CInt(TimezoneOffset) * -1)

        AddAppointment = modCalendar.AddAppointment(Appointment)

        ' Written back only after the add call, so later Remove or Move calls reach this entry.
        MessageID = Appointment.MessageID
    End Function

    Public Function RemoveAppointment() As Integer
        Dim Appointment As AppointmentType
        Appointment.MessageID = MessageID
        Appointment.Postoffice = Postoffice
        Appointment.Mailbox = Mailbox

        RemoveAppointment = modCalendar.RemoveAppointment(Appointment)
    End Function

    Public Function MoveAppointment(ByVal NewStartDate, ByVal NewFinishDate) As Integer
        Dim Appointment As AppointmentType
        Dim rc As Integer
        Dim Item As New CylaTia.Appointments.AppointmentItem


        Appointment.MessageID = MessageID
        Appointment.Postoffice = Postoffice
        Appointment.Mailbox = Mailbox

        ' A move is a removal followed by a fresh add under the same MessageID. Only the add's
        ' result is returned.
        modCalendar.RemoveAppointment(Appointment)

        ' As in AddAppointment, StartDate and FinishDate keep the unadjusted values.
        StartDate = NewStartDate
        FinishDate = NewFinishDate

        ' Timezone adjust the data.
        Appointment.StartDate = ApplyTimeZoneOffsetToDate(StartDate, "", CInt(TimezoneOffset) * -1)
        Appointment.FinishDate = ApplyTimeZoneOffsetToDate(FinishDate, "", CInt(TimezoneOffset) * -1)
        rc = modCalendar.AddAppointment(Appointment)


        MoveAppointment = rc
    End Function
End Class
