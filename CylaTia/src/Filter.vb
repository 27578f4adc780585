' Wraps the filter-entry functions of the native MEAIMF library around one filter record held in
' the public fields. Each call copies the fields into an IFILTERENTRYTYPE structure and passes it
' by reference, so the library can both read it and fill it. After a get, find or add, the
' identifying and descriptive fields are copied back, so the instance then holds the record the
' library returned. FindNextFilter sends whatever the previous call left in the fields, so any
' change to them between finds changes its input. Every method returns the library's integer
' result unchanged, without interpreting it.
Option Strict Off
Option Explicit On
Public Class Filter

    ''' <summary>
    ''' Declare without Auto marshals strings as ANSI, so each ByValTStr buffer below holds that
    ''' many single-byte characters.
    ''' </summary>
    Private Declare Function FilterGet Lib "MEAIMF.DLL" (ByRef lpFilter As IFILTERENTRYTYPE) As Integer
    Private Declare Function FilterFindFirst Lib "MEAIMF.DLL" (ByRef lpFilter As IFILTERENTRYTYPE) As Integer
    Private Declare Function FilterFindNext Lib "MEAIMF.DLL" (ByRef lpFilter As IFILTERENTRYTYPE) As Integer
    Private Declare Function FilterAdd Lib "MEAIMF.DLL" (ByRef lpFilter As IFILTERENTRYTYPE) As Integer
    Private Declare Function FilterEdit Lib "MEAIMF.DLL" (ByRef TargetFilter As IFILTERENTRYTYPE, ByRef NewFilter As IFILTERENTRYTYPE) As Integer
    Private Declare Function FilterRemove Lib "MEAIMF.DLL" (ByRef lpFilter As IFILTERENTRYTYPE) As Integer
    Private Declare Function SetCurrentHost Lib "MEAIMF.DLL" (ByRef CurrentHost As String) As Integer

    ''' <summary>
    ''' These public fields form the caller-visible filter record; the methods read them as input
    ''' and overwrite them with library output.
    ''' </summary>
    Public FilterEntryID As String
    Public CriteriaID As String
    Public ActionID As String
    Public Status As Integer
    Public Description As String
    Public Note As String
    Public Postoffice As String
    Public Mailbox As String
    Public Order As Integer
    Public Logic As String

    ''' <summary>
    ''' Order, Logic, ScoreMode and Score reach the library only through AddFilter and are never
    ''' read back, so the other calls leave these fields untouched.
    ''' </summary>
    Public ScoreMode As Integer
    Public Score As Integer

    ''' <summary>
    ''' The layout must match the native record field by field, since VB structures default to
    ''' sequential layout; reordering or resizing a member shifts every later offset. Strings longer
    ''' than a buffer's SizeConst are cut when marshalled, and one slot holds the terminator, so 128
    ''' allows 127 characters.
    ''' </summary>
    Private Structure IFILTERENTRYTYPE
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim FilterEntryID As String
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim CriteriaID As String

        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim ActionID As String
        Dim Status As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim Description As String

        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Dim Note As String

        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim Postoffice As String
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim Mailbox As String
        Dim Order As Integer

        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Dim Logic As String

        Dim ScoreMode As Integer
        Dim Score As Integer

    End Structure

    ''' <summary>
    ''' Looks up one filter: the current fields form the query, and on return six fields are
    ''' replaced from the library's copy. Order, Logic and the score fields are not set on the
    ''' structure, so they go out at their defaults.
    ''' </summary>
    Public Function GetFilter() As Integer

        Dim Ret As Integer
        Dim Filter As IFILTERENTRYTYPE

        Filter.FilterEntryID = CString(FilterEntryID)
        Filter.CriteriaID = CString(CriteriaID)
        Filter.Status = Status
        Filter.ActionID = CString(ActionID)
        Filter.Note = CString(Note)
        Filter.Description = CString(Description)

        ' Trimming affects only what is sent; the Postoffice and Mailbox fields themselves keep
        ' any surrounding spaces.
        Filter.Postoffice = CString(Trim(Postoffice))
        Filter.Mailbox = CString(Trim(Mailbox))
        Ret = FilterGet(Filter)
        ' The copy-back runs regardless of Ret, so even a failed call overwrites these fields with
        ' whatever the structure holds afterward.
        FilterEntryID = NonCString(Filter.FilterEntryID)
        CriteriaID = NonCString(Filter.CriteriaID)
        Status = Filter.Status
        ActionID = NonCString(Filter.ActionID)
        Note = NonCString(Filter.Note)
        Description = NonCString(Filter.Description)
        GetFilter = Ret
    End Function


    ''' <summary>
    ''' Starts a search that uses the current fields as criteria and loads the returned record into
    ''' them, marshalled the same way as GetFilter.
    ''' </summary>
    Public Function FindFirstFilter() As Integer

        Dim Ret As Integer
        Dim Filter As IFILTERENTRYTYPE

        Filter.FilterEntryID = CString(FilterEntryID)
        Filter.CriteriaID = CString(CriteriaID)
        Filter.Status = Status
        Filter.ActionID = CString(ActionID)
        Filter.Note = CString(Note)
        Filter.Description = CString(Description)

        Filter.Postoffice = CString(Trim(Postoffice))
        Filter.Mailbox = CString(Trim(Mailbox))
        Ret = FilterFindFirst(Filter)
        FilterEntryID = NonCString(Filter.FilterEntryID)
        CriteriaID = NonCString(Filter.CriteriaID)
        Status = (Filter.Status)
        ActionID = NonCString(Filter.ActionID)
        Note = NonCString(Filter.Note)
        Description = NonCString(Filter.Description)
        FindFirstFilter = Ret
    End Function


    ''' <summary>
    ''' Continues the search. Its input is the record the previous find left in the fields, so
    ''' changing those fields between calls changes what the library receives.
    ''' </summary>
    Public Function FindNextFilter() As Integer

        Dim Ret As Integer
        Dim Filter As IFILTERENTRYTYPE

        Filter.FilterEntryID = CString(FilterEntryID)
        Filter.CriteriaID = CString(CriteriaID)
        Filter.Status = Status
        Filter.ActionID = CString(ActionID)
        Filter.Note = CString(Note)
        Filter.Description = CString(Description)

        Filter.Postoffice = CString(Trim(Postoffice))
        Filter.Mailbox = CString(Trim(Mailbox))

        Ret = FilterFindNext(Filter)

        FilterEntryID = NonCString(Filter.FilterEntryID)
        CriteriaID = NonCString(Filter.CriteriaID)
        Status = (Filter.Status)
        ActionID = NonCString(Filter.ActionID)
        Note = NonCString(Filter.Note)
        Description = NonCString(Filter.Description)
        FindNextFilter = Ret
    End Function


    ''' <summary>
    ''' Sends Order, Logic, ScoreMode and Score as well as the usual fields. The fields are copied
    ''' back afterward, so any values the library writes into the structure replace the caller's.
    ''' </summary>
    Public Function AddFilter() As Integer

        Dim Ret As Integer
        Dim Filter As IFILTERENTRYTYPE

        Filter.FilterEntryID = CString(FilterEntryID)
        Filter.CriteriaID = CString(CriteriaID)
        Filter.Status = Status
        Filter.ActionID = CString(ActionID)
        Filter.Note = CString(Note)
        Filter.Description = CString(Description)
        Filter.Postoffice = CString(Trim(Postoffice))
        Filter.Mailbox = CString(Trim(Mailbox))

        Filter.Order = Order
        Filter.Logic = CString(Logic)
        Filter.ScoreMode = ScoreMode
        Filter.Score = Score
        Ret = FilterAdd(Filter)
        FilterEntryID = NonCString(Filter.FilterEntryID)
        CriteriaID = NonCString(Filter.CriteriaID)
        Status = (Filter.Status)
        ActionID = NonCString(Filter.ActionID)
        Note = NonCString(Filter.Note)
        Description = NonCString(Filter.Description)
        AddFilter = Ret
    End Function

    ''' <summary>
    ''' Identifies the filter to delete from the current fields and returns the library result.
    ''' Nothing is copied back, so the instance still holds the removed record's values.
    ''' </summary>
    Public Function RemoveFilter() As Integer

        Dim Ret As Integer
        Dim Filter As IFILTERENTRYTYPE

        Filter.FilterEntryID = CString(FilterEntryID)
        Filter.CriteriaID = CString(CriteriaID)
        Filter.Status = Status
        Filter.ActionID = CString(ActionID)
        Filter.Note = CString(Note)
        Filter.Description = CString(Description)

        Filter.Postoffice = CString(Trim(Postoffice))
        Filter.Mailbox = CString(Trim(Mailbox))

        Ret = FilterRemove(Filter)

        RemoveFilter = Ret
    End Function

    ''' <summary>
    ''' SourceFilter, built from the current fields, names the record to change; TargetFilter
    ''' carries the six new values from the parameters. Its Postoffice, Mailbox, Order, Logic and
    ''' score fields stay at their defaults. The instance fields are not updated, so after a
    ''' successful edit they still describe the old record.
    ''' </summary>
    Public Function EditFilter(ByVal NewFilterEntryID As String, ByVal NewStatus As Integer, ByVal NewDescription As String, ByVal NewActionID As String, ByVal NewNote As String, ByVal NewCriteriaID As String) As Integer
        Dim Ret As Integer
        Dim SourceFilter As IFILTERENTRYTYPE
        Dim TargetFilter As IFILTERENTRYTYPE

        SourceFilter.FilterEntryID = CString(FilterEntryID)
        SourceFilter.CriteriaID = CString(CriteriaID)
        SourceFilter.Status = Status
        SourceFilter.ActionID = CString(ActionID)
        SourceFilter.Note = CString(Note)
        SourceFilter.Description = CString(Description)
        SourceFilter.Postoffice = CString(Trim(Postoffice))
        SourceFilter.Mailbox = CString(Trim(Mailbox))

        TargetFilter.FilterEntryID = CString(NewFilterEntryID)
        TargetFilter.CriteriaID = CString(NewCriteriaID)
        TargetFilter.Status = NewStatus
        TargetFilter.ActionID = CString(NewActionID)
        TargetFilter.Note = CString(NewNote)
        TargetFilter.Description = CString(NewDescription)

        Ret = FilterEdit(SourceFilter, TargetFilter)
        EditFilter = Ret
    End Function

End Class
