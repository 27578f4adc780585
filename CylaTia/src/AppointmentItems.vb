' Wraps appointment calls in the external MEAICP library. The public fields describe one
' appointment, and each method copies them into the fixed-layout IAPPOINTMENTTYPE structure, calls
' the matching library function and returns its integer result unchanged. The get, find-first,
' find-next and add wrappers then copy the structure back into the fields, so the object holds
' whatever the library wrote; remove and edit copy nothing back. The two find methods share state
' only through these fields, so what one call leaves becomes the input of the next. Host is used
' only by SetHost, which passes it to the library.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

'structure for appointment items
Public Class AppointmentItems
    Public Mailbox As String
    Public Postoffice As String
    Public MessageID As String
    Public FinishTime As Integer
    Public StartTime As Integer
    Public Period As String
    Public Host As String

    Public Structure IAPPOINTMENTTYPE

        ''' <summary>
        ''' Each string member is marshalled as an inline fixed-size character buffer (ByValTStr):
        ''' 256 characters for mailbox and post office, and 64 for MessageID and Period. Longer
        ''' values do not fit whole.
        ''' </summary>
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public Mailbox As String
        <VBFixedString(256), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Public Postoffice As String
        ''' <summary>
        ''' Integers pass unchanged in both directions. Member order fixes the layout the library
        ''' reads, so it must not be rearranged.
        ''' </summary>
        Public StartTime As Integer
        Public FinishTime As Integer
        <VBFixedString(64), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public MessageID As String
        <VBFixedString(64), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Public Period As String

    End Structure

    ''' <summary>
    ''' Every appointment function takes the structure ByRef, so the library can write into it. Each
    ''' integer result is returned to the caller as is.
    ''' </summary>
    Private Declare Function SetCurrentHost Lib "MEAICP.DLL" (ByVal CurrentHost As String) As Integer
    Private Declare Function AppointmentGet Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentFindFirst Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentFindNext Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentAdd Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentEdit Lib "MEAICP.DLL" (ByRef TargetAppointment As IAPPOINTMENTTYPE, ByRef NewAppointment As IAPPOINTMENTTYPE) As Integer
    Private Declare Function AppointmentRemove Lib "MEAICP.DLL" (ByRef lpAppointment As IAPPOINTMENTTYPE) As Integer

    'function to set the host address
    Public Function SetHost() As Integer
        SetHost = SetCurrentHost(Host)

    End Function
    ''' <summary>
    ''' Sends all fields as input, then overwrites every one of them, including StartTime and
    ''' FinishTime, with the structure contents. This happens whatever value the call returns.
    ''' </summary>
    Public Function GetAppointment() As Integer
        Dim Appointment As IAPPOINTMENTTYPE

        'set the function variables
        Appointment.Mailbox = CString(Mailbox)
        Appointment.Postoffice = CString(Postoffice)
        Appointment.MessageID = CString(MessageID)
        Appointment.StartTime = StartTime
        Appointment.FinishTime = FinishTime
        Appointment.Period = CString(Period)

        'execute the DLL
        GetAppointment = AppointmentGet(Appointment)

        'set the return variables
        Mailbox = NonCString(Appointment.Mailbox)
        Postoffice = NonCString(Appointment.Postoffice)
        MessageID = NonCString(Appointment.MessageID)
        StartTime = Appointment.StartTime
        FinishTime = Appointment.FinishTime
        Period = NonCString(Appointment.Period)

    End Function
    ''' <summary>
    ''' Uses the current fields as input and replaces them with what the library wrote into the
    ''' structure, regardless of the returned value. FindNextAppointment then sends those values
    ''' back in.
    ''' </summary>
    Public Function FindFirstAppointment() As Integer
        Dim Appointment As IAPPOINTMENTTYPE

        'set the function variables
        Appointment.Postoffice = CString(Postoffice)
        Appointment.Mailbox = CString(Mailbox)
        Appointment.StartTime = StartTime
        Appointment.FinishTime = FinishTime
        Appointment.MessageID = CString(MessageID)
        Appointment.Period = CString(Period)

        'execute the DLL
        FindFirstAppointment = AppointmentFindFirst(Appointment)

        'set the return variables
        Mailbox = NonCString(Appointment.Mailbox)
        Period = NonCString(Appointment.Period)
        FinishTime = Appointment.FinishTime
        Postoffice = NonCString(Appointment.Postoffice)
        MessageID = NonCString(Appointment.MessageID)
        StartTime = Appointment.StartTime

    End Function
    ''' <summary>
    ''' Takes its input from the fields as the previous find call left them, then overwrites them
    ''' again with the new structure contents.
    ''' </summary>
    Public Function FindNextAppointment() As Integer
        Dim Appointment As IAPPOINTMENTTYPE

        'set the function variables
        Appointment.Mailbox = CString(Mailbox)
        Appointment.Period = CString(Period)
        Appointment.FinishTime = FinishTime
        Appointment.Postoffice = CString(Postoffice)
        Appointment.MessageID = CString(MessageID)
        Appointment.StartTime = StartTime

        'execute the DLL
        FindNextAppointment = AppointmentFindNext(Appointment)

        'set the return variables
        Mailbox = NonCString(Appointment.Mailbox)
        Period = NonCString(Appointment.Period)
        FinishTime = Appointment.FinishTime
        Postoffice = NonCString(Appointment.Postoffice)
        MessageID = NonCString(Appointment.MessageID)
        StartTime = Appointment.StartTime

    End Function
    ''' <summary>
    ''' Copies the structure back after the call, so any value the library writes into it replaces
    ''' the matching field.
    ''' </summary>
    Public Function AddAppointment() As Integer
        Dim Appointment As IAPPOINTMENTTYPE

        'set the function variables
        Appointment.Mailbox = CString(Mailbox)
        Appointment.Period = CString(Period)
        Appointment.FinishTime = FinishTime
        Appointment.Postoffice = CString(Postoffice)
        Appointment.MessageID = CString(MessageID)
        Appointment.StartTime = StartTime

        'execute the DLL
        AddAppointment = AppointmentAdd(Appointment)

        'set the return variables
        Mailbox = NonCString(Appointment.Mailbox)
        Period = NonCString(Appointment.Period)
        FinishTime = Appointment.FinishTime
        Postoffice = NonCString(Appointment.Postoffice)
        MessageID = NonCString(Appointment.MessageID)
        StartTime = Appointment.StartTime

    End Function

    ''' <summary>
    ''' Unlike the methods above, this copies nothing back, so the fields keep the values that were
    ''' sent.
    ''' </summary>
    Public Function RemoveAppointment() As Integer
        Dim Appointment As IAPPOINTMENTTYPE

        'set the function variables
        Appointment.Mailbox = CString(Mailbox)
        Appointment.Period = CString(Period)
        Appointment.FinishTime = FinishTime
        Appointment.Postoffice = CString(Postoffice)
        Appointment.MessageID = CString(MessageID)
        Appointment.StartTime = StartTime

        'execute the DLL
        RemoveAppointment = AppointmentRemove(Appointment)

    End Function

    ''' <summary>
    ''' The current fields describe the appointment to change, and the parameters describe its
    ''' replacement. The fields are not updated afterwards, so they still hold the old values until
    ''' the caller sets them.
    ''' </summary>
    Public Function EditAppointment(ByVal NewPostoffice As String, ByVal NewMailbox As String, ByVal NewMessageID As String, ByVal NewStartTime As Integer, ByVal NewFinishTime As Integer, ByVal NewPeriod As String) As Integer
        Dim Appointment As IAPPOINTMENTTYPE
        Dim NewAppointment As IAPPOINTMENTTYPE

        'set the function variables
        Appointment.Mailbox = CString(Mailbox)
        Appointment.Period = CString(Period)
        Appointment.FinishTime = FinishTime
        Appointment.Postoffice = CString(Postoffice)
        Appointment.MessageID = CString(MessageID)
        Appointment.StartTime = StartTime
        NewAppointment.Mailbox = CString(NewMailbox)
        NewAppointment.Period = CString(NewPeriod)
        NewAppointment.FinishTime = NewFinishTime
        NewAppointment.Postoffice = CString(NewPostoffice)
        NewAppointment.MessageID = CString(NewMessageID)
        NewAppointment.StartTime = NewStartTime

        'execute the DLL
        EditAppointment = AppointmentEdit(Appointment, NewAppointment)

    End Function

End Class
