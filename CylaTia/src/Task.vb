' Reads, searches, adds, edits and removes task records in the native MEAIMF library through this
' object's public fields. Each call copies those fields into an ITASKENTRYTYPE and passes it by
' reference to the matching DLL function. Get, find and add then copy TaskID, Values, Status,
' TaskType and Description back, so the object describes the record the library returned.
' ActionID, Postoffice and Mailbox are only sent, never read back, and so stay as the caller set
' them across calls. The DLL's integer result is returned unchanged.
Option Explicit On
Imports System.Runtime.InteropServices

Public Class Task
    Private Declare Function TaskGet Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
    Private Declare Function TaskFindFirst Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
    Private Declare Function TaskFindNext Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
    Private Declare Function TaskAdd Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
    Private Declare Function TaskEdit Lib "MEAIMF.DLL" (ByRef TargetTask As ITASKENTRYTYPE, ByRef NewTask As ITASKENTRYTYPE) As Integer
    Private Declare Function TaskRemove Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer

    ''' <summary>
    ''' Field order and the fixed sizes must match the native record layout, because the structure
    ''' is marshalled inline with each string as a fixed character buffer; reordering or resizing a
    ''' field shifts every later offset.
    ''' </summary>
    Structure ITASKENTRYTYPE
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim ActionID As String
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim TaskID As String
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim Values As String
        Dim Status As Integer
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim TaskType As String
        ''' <summary>
        ''' Description gets 1024 characters, every other string 128.
        ''' </summary>
        <VBFixedString(1024), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)> Dim Description As String
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim Postoffice As String
        <VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Dim Mailbox As String
    End Structure
    Public ActionID As String
    Public TaskID As String
    Public Values As String
    Public TaskType As String
    Public Description As String
    Public Status As Integer
    Public Host As String
    Public Postoffice As String
    Public Mailbox As String
    Function GetTask() As Integer
        Dim uTask As ITASKENTRYTYPE, iReturn As Integer

        ' Every string goes through CString before crossing into the DLL, and results come back
        ' through NonCString.
        uTask.ActionID = CString(ActionID)
        uTask.TaskID = CString(TaskID)
        uTask.Values = CString(Values)
        uTask.Status = Status
        uTask.TaskType = CString(TaskType)
        uTask.Description = CString(Description)
        ' Postoffice and Mailbox are trimmed before being sent; the other fields are passed as
        ' held.
        uTask.Postoffice = CString(Trim(Postoffice))
        uTask.Mailbox = CString(Trim(Mailbox))
        iReturn = TaskGet(uTask)

        ' The result is read from the same structure the DLL filled in, since it was passed by
        ' reference.
        TaskID = NonCString(uTask.TaskID)
        Values = NonCString(uTask.Values)
        Status = uTask.Status
        TaskType = NonCString(uTask.TaskType)
        Description = NonCString(uTask.Description)
        GetTask = iReturn
    End Function

    Function FindFirstTask() As Integer
        Dim uTask As ITASKENTRYTYPE, iReturn As Integer

        uTask.ActionID = CString(ActionID)
        uTask.TaskID = CString(TaskID)
        uTask.Values = CString(Values)
        uTask.Status = Status
        uTask.TaskType = CString(TaskType)
        uTask.Description = CString(Description)
        uTask.Postoffice = CString(Trim(Postoffice))
        uTask.Mailbox = CString(Trim(Mailbox))
        iReturn = TaskFindFirst(uTask)

        TaskID = NonCString(uTask.TaskID)
        Values = NonCString(uTask.Values)
        Status = uTask.Status
        TaskType = NonCString(uTask.TaskType)
        Description = NonCString(uTask.Description)
        FindFirstTask = iReturn
    End Function

    ''' <summary>
    ''' The fields as left by the previous call are sent again, so calling this straight after
    ''' FindFirstTask or an earlier FindNextTask passes that result back in; changing the fields in
    ''' between changes what is sent.
    ''' </summary>
    Function FindNextTask() As Integer
        Dim uTask As ITASKENTRYTYPE, iReturn As Integer

        uTask.ActionID = CString(ActionID)
        uTask.TaskID = CString(TaskID)
        uTask.Values = CString(Values)
        uTask.Status = Status
        uTask.TaskType = CString(TaskType)
        uTask.Description = CString(Description)
        uTask.Postoffice = CString(Trim(Postoffice))
        uTask.Mailbox = CString(Trim(Mailbox))
        iReturn = TaskFindNext(uTask)

        TaskID = NonCString(uTask.TaskID)
        Values = NonCString(uTask.Values)
        Status = uTask.Status
        TaskType = NonCString(uTask.TaskType)
        Description = NonCString(uTask.Description)
        FindNextTask = iReturn
    End Function

    Function AddTask() As Integer
        Dim iReturn As Integer
        Dim uTask As ITASKENTRYTYPE
        uTask.ActionID = CString(ActionID)
        uTask.TaskID = CString(TaskID)
        uTask.Values = CString(Values)
        uTask.Status = Status
        uTask.TaskType = CString(TaskType)
        uTask.Description = CString(Description)
        uTask.Postoffice = CString(Trim(Postoffice))
        uTask.Mailbox = CString(Trim(Mailbox))
        iReturn = TaskAdd(uTask)
        TaskID = NonCString(uTask.TaskID)
        Values = NonCString(uTask.Values)
        Status = uTask.Status
        TaskType = NonCString(uTask.TaskType)
        Description = NonCString(uTask.Description)
        AddTask = iReturn
    End Function

    ''' <summary>
    ''' Nothing is copied back after removal, so the fields still hold the removed record's values.
    ''' </summary>
    Function RemoveTask() As Integer

        Dim iReturn As Integer, TargetTask As ITASKENTRYTYPE

        TargetTask.Postoffice = CString(Trim(Postoffice))
        TargetTask.Mailbox = CString(Trim(Mailbox))
        TargetTask.ActionID = CString(ActionID)
        TargetTask.TaskID = CString(TaskID)
        TargetTask.Values = CString(Values)
        TargetTask.Status = Status
        TargetTask.TaskType = CString(TaskType)
        TargetTask.Description = CString(Description)
        iReturn = TaskRemove(TargetTask)

        RemoveTask = iReturn
    End Function

    ''' <summary>
    ''' The current fields identify the record to change and the arguments supply its replacement
    ''' values. The public fields are not updated here, so afterwards they still describe the old
    ''' record until the caller sets them or calls GetTask.
    ''' </summary>
    Function EditTask(ByVal NewTaskID As String, ByVal NewStatus As Integer, ByVal NewTaskLocatorID As String, ByVal NewTaskType As String, ByVal NewDescription As String, ByVal NewValues As String) As Integer

        Dim iReturn As Integer, TargetTask As ITASKENTRYTYPE, NewTask As ITASKENTRYTYPE
        TargetTask.ActionID = CString(ActionID)
        TargetTask.TaskID = CString(TaskID)
        TargetTask.Values = CString(Values)
        TargetTask.Status = Status
        TargetTask.TaskType = CString(TaskType)
        TargetTask.Description = CString(Description)
        TargetTask.Postoffice = CString(Trim(Postoffice))
        TargetTask.Mailbox = CString(Trim(Mailbox))
        ' NewTask carries the current ActionID rather than a value from the arguments.
        NewTask.ActionID = CString(ActionID)
        NewTask.TaskID = CString(NewTaskID)
        NewTask.Values = CString(NewValues)
        NewTask.Status = NewStatus
        NewTask.TaskType = CString(NewTaskType)
        NewTask.Description = CString(NewDescription)
        iReturn = TaskEdit(TargetTask, NewTask)
        EditTask = iReturn

    End Function

End Class
