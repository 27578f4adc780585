''' <summary>
''' Wraps a native library's SMTP access records, each made of a mode, an address mask, a status, an
''' account and a right. Callers first set the public fields and then call one operation. Each
''' operation copies those fields into a fixed-layout record and passes it by reference to the
''' matching native function. It then returns that function's integer result unchanged and copies
''' the record back into the fields. So after FindFirstAccess, the fields hold whatever the library
''' wrote, and those same fields are what the next FindNextAccess sends. SetHost forwards Host to
''' this library's SetCurrentHost; no other method passes Host.
''' </summary>
Public Class SMTPAccess

    ''' <summary>
    ''' Record layout shared with the native library. With ByValTStr, each string is marshalled as
    ''' an inline character array of the stated size (512, 128 and 64), so longer values are cut to
    ''' fit. Mode and Status are 32-bit integers.
    ''' </summary>
    Private Structure ISMTPACCESSTYPE
        Dim Mode As Integer
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Dim AddressMask As String
        Dim Status As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim Account As String
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Dim Right As String
    End Structure


    Private Declare Function SMTPAccessAdd Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer
    Private Declare Function SMTPAccessGet Lib "MEAISM.DLL" (ByRef SMTPAccessCriteria As ISMTPACCESSTYPE) As Integer
    Private Declare Function SMTPAccessEdit Lib "MEAISM.DLL" (ByRef SMTPAccessCriteria As ISMTPACCESSTYPE, ByRef SMTPAccessData As ISMTPACCESSTYPE) As Integer
    Private Declare Function SMTPAccessRemove Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer
    Private Declare Function SMTPAccessFindFirst Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer
    Private Declare Function SMTPAccessFindNext Lib "MEAISM.DLL" (ByRef SMTPAccess As ISMTPACCESSTYPE) As Integer
    ''' <summary>
    ''' Each class declares SetCurrentHost from its own library, so this SetHost reaches only the
    ''' library behind this class's calls.
    ''' </summary>
    Private Declare Function SetCurrentHost Lib "MEAISM.DLL" (ByVal CurrentHost As String) As Integer


    ''' <summary>
    ''' Mode and Status are Long here but Integer in the record, so every call narrows them when
    ''' copying. Their values must fit the 32-bit range.
    ''' </summary>
    Public Mode As Long
    Public AddressMask As String
    Public Status As Long
    Public Account As String
    Public Right As String
    Public Host As String

    Public Function SetHost() As Integer
        SetHost = SetCurrentHost(Host)
    End Function

    Public Function AddAccess() As Integer
        Dim InSMTPAccess As ISMTPACCESSTYPE
        InSMTPAccess.Account = Account
        InSMTPAccess.AddressMask = AddressMask
        InSMTPAccess.Right = Right
        InSMTPAccess.Mode = Mode
        InSMTPAccess.Status = Status

        ' The record goes ByRef, so whatever the library writes into it is copied back into the
        ' public fields below, replacing what the caller set.
        AddAccess = SMTPAccessAdd(InSMTPAccess)

        Account = InSMTPAccess.Account
        AddressMask = InSMTPAccess.AddressMask
        Right = InSMTPAccess.Right
        Mode = InSMTPAccess.Mode
        Status = InSMTPAccess.Status
    End Function

    Public Function GetAccess() As Integer
        Dim InSMTPAccess As ISMTPACCESSTYPE
        InSMTPAccess.Account = Account
        InSMTPAccess.AddressMask = AddressMask
        InSMTPAccess.Right = Right
        InSMTPAccess.Mode = Mode
        InSMTPAccess.Status = Status

        ' The current field values go in as the criteria argument, and the record the library
        ' leaves in it overwrites those fields.
        GetAccess = SMTPAccessGet(InSMTPAccess)

        Account = InSMTPAccess.Account
        AddressMask = InSMTPAccess.AddressMask
        Right = InSMTPAccess.Right
        Mode = InSMTPAccess.Mode
        Status = InSMTPAccess.Status
    End Function

    ''' <summary>
    ''' The current fields form the first record and the New arguments the second. Afterwards the
    ''' public fields are refreshed from the first record only, so they keep the old values unless
    ''' the library rewrote that record.
    ''' </summary>
    Public Function EditAccess(ByVal NewMode As Long, ByVal NewAddressMask As String, ByVal NewStatus As Long, ByVal NewAccount As String, ByVal NewRight As String) As Integer
        Dim InSMTPAccess As ISMTPACCESSTYPE
        InSMTPAccess.Account = Account
        InSMTPAccess.AddressMask = AddressMask
        InSMTPAccess.Right = Right
        InSMTPAccess.Mode = Mode
        InSMTPAccess.Status = Status

        Dim OutSMTPAccess As ISMTPACCESSTYPE
        OutSMTPAccess.Account = NewAccount
        OutSMTPAccess.AddressMask = NewAddressMask
        OutSMTPAccess.Right = NewRight
        OutSMTPAccess.Mode = NewMode
        OutSMTPAccess.Status = NewStatus

        EditAccess = SMTPAccessEdit(InSMTPAccess, OutSMTPAccess)

        Account = InSMTPAccess.Account
        AddressMask = InSMTPAccess.AddressMask
        Right = InSMTPAccess.Right
        Mode = InSMTPAccess.Mode
        Status = InSMTPAccess.Status

    End Function

    Public Function RemoveAccess() As Integer
        Dim InSMTPAccess As ISMTPACCESSTYPE
        InSMTPAccess.Account = Account
        InSMTPAccess.AddressMask = AddressMask
        InSMTPAccess.Right = Right
        InSMTPAccess.Mode = Mode
        InSMTPAccess.Status = Status

        RemoveAccess = SMTPAccessRemove(InSMTPAccess)

        Account = InSMTPAccess.Account
        AddressMask = InSMTPAccess.AddressMask
        Right = InSMTPAccess.Right
        Mode = InSMTPAccess.Mode
        Status = InSMTPAccess.Status
    End Function

    Public Function FindFirstAccess() As Integer
        Dim InSMTPAccess As ISMTPACCESSTYPE
        InSMTPAccess.Account = Account
        InSMTPAccess.AddressMask = AddressMask
        InSMTPAccess.Right = Right
        InSMTPAccess.Mode = Mode
        InSMTPAccess.Status = Status

        ' Whatever the fields hold at this point is sent, so their contents before the first call
        ' shape what the library receives.
        FindFirstAccess = SMTPAccessFindFirst(InSMTPAccess)

        Account = InSMTPAccess.Account
        AddressMask = InSMTPAccess.AddressMask
        Right = InSMTPAccess.Right
        Mode = InSMTPAccess.Mode
        Status = InSMTPAccess.Status
    End Function

    Public Function FindNextAccess() As Integer
        Dim InSMTPAccess As ISMTPACCESSTYPE
        InSMTPAccess.Account = Account
        InSMTPAccess.AddressMask = AddressMask
        InSMTPAccess.Right = Right
        InSMTPAccess.Mode = Mode
        InSMTPAccess.Status = Status

        ' The fields are sent as the previous find call left them, so changing them between calls
        ' changes what the library gets next.
        FindNextAccess = SMTPAccessFindNext(InSMTPAccess)

        Account = InSMTPAccess.Account
        AddressMask = InSMTPAccess.AddressMask
        Right = InSMTPAccess.Right
        Mode = InSMTPAccess.Mode
        Status = InSMTPAccess.Status
    End Function
End Class
