''' <summary>
''' Wraps one POP access record held by MEAIPS.DLL. The public fields mirror IPOPACCESSTYPE, and
''' every method copies them into a fresh structure, passes it by reference to the matching DLL call
''' and returns that call's integer result unchanged. Get, FindFirst and FindNext then copy the
''' structure back, so the fields act as criteria going in and hold the returned record afterwards.
''' Add and Remove leave the fields untouched. EditAccess matches on the current fields and sends
''' the replacement values as parameters. SetHost hands Host to the DLL's SetCurrentHost.
''' </summary>
Public Class POPAccess

    ''' <summary>
    ''' Member order and the fixed string sizes (512, 128 and 64 characters) define the memory
    ''' layout passed to the DLL, so reordering or resizing them breaks the exchange; longer strings
    ''' are cut to fit when marshalled.
    ''' </summary>
    Private Structure IPOPACCESSTYPE
        Dim Mode As Integer
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=512)> Public AddressMask As String
        Dim Status As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=128)> Public Account As String
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=64)> Public Right As String
    End Structure

    Private Declare Function POPAccessAdd Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessGet Lib "MEAIPS.DLL" (ByRef POPAccessCriteria As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessEdit Lib "MEAIPS.DLL" (ByRef POPAccessCriteria As IPOPACCESSTYPE, ByRef POPAccessData As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessRemove Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessFindFirst Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer
    Private Declare Function POPAccessFindNext Lib "MEAIPS.DLL" (ByRef POPAccess As IPOPACCESSTYPE) As Integer

    Private Declare Function SetCurrentHost Lib "MEAIPS.DLL" (ByVal CurrentHost As String) As Integer

    ''' <summary>
    ''' Mode and Status are Long here but Integer in the structure, so a value outside the 32-bit
    ''' range raises an OverflowException when it is copied in.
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

        Dim lpPOPAccess As IPOPACCESSTYPE
        lpPOPAccess.Account = Account
        lpPOPAccess.AddressMask = AddressMask
        lpPOPAccess.Right = Right
        lpPOPAccess.Mode = Mode
        lpPOPAccess.Status = Status

        AddAccess = POPAccessAdd(lpPOPAccess)


    End Function

    ''' <summary>
    ''' The fields are overwritten from the structure whatever status the DLL returns, so check the
    ''' result before relying on them.
    ''' </summary>
    Public Function GetAccess() As Integer

        Dim lpPOPAccess As IPOPACCESSTYPE
        lpPOPAccess.Account = Account
        lpPOPAccess.AddressMask = AddressMask
        lpPOPAccess.Right = Right
        lpPOPAccess.Mode = Mode
        lpPOPAccess.Status = Status

        GetAccess = POPAccessGet(lpPOPAccess)

        Account = lpPOPAccess.Account
        AddressMask = lpPOPAccess.AddressMask
        Right = lpPOPAccess.Right
        Mode = lpPOPAccess.Mode
        Status = lpPOPAccess.Status

    End Function

    Public Function EditAccess(ByVal NewMode As Long, ByVal NewAddressMask As String, ByVal NewStatus As Long, ByVal NewAccount As String, ByVal NewRight As String) As Integer

        ' The target is described by the current fields, which are not updated afterwards; after a
        ' successful edit they still hold the old values.
        Dim lpPOPAccessTarget As IPOPACCESSTYPE
        lpPOPAccessTarget.Account = Account
        lpPOPAccessTarget.AddressMask = AddressMask
        lpPOPAccessTarget.Right = Right
        lpPOPAccessTarget.Mode = Mode
        lpPOPAccessTarget.Status = Status

        Dim lpPOPAccessNew As IPOPACCESSTYPE
        lpPOPAccessNew.Account = NewAccount
        lpPOPAccessNew.AddressMask = NewAddressMask
        lpPOPAccessNew.Right = NewRight
        lpPOPAccessNew.Mode = NewMode
        lpPOPAccessNew.Status = NewStatus

        EditAccess = POPAccessEdit(lpPOPAccessTarget, lpPOPAccessNew)

    End Function

    Public Function RemoveAccess() As Integer

        Dim lpPOPAccess As IPOPACCESSTYPE
        lpPOPAccess.Account = Account
        lpPOPAccess.AddressMask = AddressMask
        lpPOPAccess.Right = Right
        lpPOPAccess.Mode = Mode
        lpPOPAccess.Status = Status

        RemoveAccess = POPAccessRemove(lpPOPAccess)

    End Function

    Public Function FindFirstAccess() As Integer

        Dim lpPOPAccess As IPOPACCESSTYPE
        lpPOPAccess.Account = Account
        lpPOPAccess.AddressMask = AddressMask
        lpPOPAccess.Right = Right
        lpPOPAccess.Mode = Mode
        lpPOPAccess.Status = Status

        FindFirstAccess = POPAccessFindFirst(lpPOPAccess)

        Account = lpPOPAccess.Account
        AddressMask = lpPOPAccess.AddressMask
        Right = lpPOPAccess.Right
        Mode = lpPOPAccess.Mode
        Status = lpPOPAccess.Status

    End Function

    ''' <summary>
    ''' The structure is seeded from the fields, which after FindFirstAccess or an earlier
    ''' FindNextAccess hold the last record returned; changing them between calls changes what is
    ''' sent.
    ''' </summary>
    Public Function FindNextAccess() As Integer

        Dim lpPOPAccess As IPOPACCESSTYPE
        lpPOPAccess.Account = Account
        lpPOPAccess.AddressMask = AddressMask
        lpPOPAccess.Right = Right
        lpPOPAccess.Mode = Mode
        lpPOPAccess.Status = Status

        FindNextAccess = POPAccessFindNext(lpPOPAccess)

        Account = lpPOPAccess.Account
        AddressMask = lpPOPAccess.AddressMask
        Right = lpPOPAccess.Right
        Mode = lpPOPAccess.Mode
        Status = lpPOPAccess.Status

    End Function

End Class
