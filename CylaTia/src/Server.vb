''' <summary>
''' Wraps a native library's server records, each an address, a port, a display name and a status.
''' Every record operation copies the public fields into a fixed-layout record and calls the native
''' function by reference. It returns that function's integer result and copies the record back, so
''' results arrive in the same fields the caller filled. FindFirstServer and FindNextServer chain
''' through those fields. GetStatus makes no native call, and SetHost forwards Host only to this
''' library's SetCurrentHost.
''' </summary>
Public Class Server

    ''' <summary>
    ''' Address and DisplayName are marshalled as inline 64-character arrays, so longer values are
    ''' cut to fit. Port and Status are 32-bit.
    ''' </summary>
    Private Structure ISERVERTYPE
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Dim Address As String
        Dim Port As Integer
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Dim DisplayName As String
        Dim Status As Integer
    End Structure

    Private Declare Function ServerGet Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerFindFirst Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerFindNext Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerAdd Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function ServerEdit Lib "MEAISV.DLL" (ByRef TargetServer As ISERVERTYPE, ByRef NewServer As ISERVERTYPE) As Integer
    Private Declare Function ServerRemove Lib "MEAISV.DLL" (ByRef lpServer As ISERVERTYPE) As Integer
    Private Declare Function SetCurrentHost Lib "MEAISV.DLL" (ByVal CurrentHost As String) As Integer

    Public Address As String
    ''' <summary>
    ''' Port and Status are Long but are narrowed into the record's Integer fields on every call, so
    ''' they must stay within the 32-bit range.
    ''' </summary>
    Public Port As Long
    Public Status As Long
    Public DisplayName As String
    Public Host As String


    Public Function SetHost() As Integer
        SetHost = SetCurrentHost(Host)
    End Function

    Public Function FindFirstServer() As Integer
        Dim InServer As ISERVERTYPE

        InServer.Address = Address
        InServer.Port = Port
        InServer.Status = Status
        InServer.DisplayName = DisplayName

        FindFirstServer = ServerFindFirst(InServer)

        Address = InServer.Address
        Port = InServer.Port
        Status = InServer.Status
        DisplayName = InServer.DisplayName
    End Function

    Public Function FindNextServer() As Integer
        Dim InServer As ISERVERTYPE
        InServer.Address = Address
        InServer.Port = Port
        InServer.Status = Status
        InServer.DisplayName = DisplayName

        FindNextServer = ServerFindNext(InServer)

        Address = InServer.Address
        Status = InServer.Status
        Port = InServer.Port
        DisplayName = InServer.DisplayName
    End Function

    Public Function AddServer() As Integer
        Dim InServer As ISERVERTYPE
        InServer.Address = Address
        InServer.Port = Port
        InServer.Status = Status
        InServer.DisplayName = DisplayName

        AddServer = ServerAdd(InServer)

        Address = InServer.Address
        Port = InServer.Port
        Status = InServer.Status
        DisplayName = InServer.DisplayName
    End Function

    Public Function GetServer() As Integer
        Dim InServer As ISERVERTYPE
        InServer.Address = Address
        InServer.Port = Port
        InServer.Status = Status
        InServer.DisplayName = DisplayName

        GetServer = ServerGet(InServer)

        Address = InServer.Address
        Status = InServer.Status
        Port = InServer.Port
        DisplayName = InServer.DisplayName
    End Function

    Public Function RemoveServer() As Integer
        Dim InServer As ISERVERTYPE
        InServer.Address = Address
        InServer.Port = Port
        InServer.Status = Status
        InServer.DisplayName = DisplayName


        RemoveServer = ServerRemove(InServer)

        Address = InServer.Address
        Port = InServer.Port
        Status = InServer.Status
        DisplayName = InServer.DisplayName
    End Function

    ''' <summary>
    ''' Unlike the other operations here, this one refreshes the fields from the replacement record.
    ''' After the call they hold NewAddress, NewPort, NewStatus and NewDisplayName as the library
    ''' left them, not the target's values.
    ''' </summary>
    Public Function EditServer(ByVal NewAddress As String, ByVal NewPort As Long, ByVal NewStatus As Long, ByVal NewDisplayName As String) As Integer
        Dim OutServer As ISERVERTYPE
        Dim InServer As ISERVERTYPE

        InServer.Address = Address
        InServer.Port = Port
        InServer.Status = Status
        InServer.DisplayName = DisplayName

        OutServer.Address = NewAddress
        OutServer.Port = NewPort
        OutServer.Status = NewStatus
        OutServer.DisplayName = NewDisplayName

        ' InServer carries the current fields as the target argument and OutServer the new values;
        ' both go by reference.
        EditServer = ServerEdit(InServer, OutServer)

        Address = OutServer.Address
        Port = OutServer.Port
        Status = OutServer.Status
        DisplayName = OutServer.DisplayName

    End Function

    ''' <summary>
    ''' Returns a fixed value: the constant SERVICESTATUS_RUNNING (1) comes back on every call with
    ''' no library query, so the result never reflects Status or any server's state.
    ''' </summary>
    Public Function GetStatus() As Integer

        Const SERVICESTATUS_RUNNING = 1

        GetStatus = SERVICESTATUS_RUNNING

    End Function

End Class
