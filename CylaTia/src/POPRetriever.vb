''' <summary>
''' Wraps one POP retriever record held by MEAIPC.DLL, which is a different library from the one
''' behind POPAccess and has its own SetCurrentHost, fed from Host by SetHost. Each method copies
''' the public fields into a fresh IPOPRETREIVERTYPE, passes it by reference to the matching DLL
''' call, returns that call's result widened to Long and copies the structure back into the fields.
''' DownloadedMessagesFile is sent only by Add and Edit and is read back only by Get, Add and the
''' two find calls.
''' </summary>
Public Class POPRetriever

    ''' <summary>
    ''' Member order and the fixed sizes (128, 64, 512, 128, 64 and 64 characters) set the layout
    ''' the DLL reads. APOP comes before LeaveOnServer here but after it in the public fields; this
    ''' is harmless because every copy is made by name.
    ''' </summary>
    Private Structure IPOPRETREIVERTYPE
        Dim Status As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=128)> Public LocalPostoffice As String
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=64)> Public LocalMailbox As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=512)> Public MailServer As String
        Dim Port As Integer
        Dim APOP As Integer
        Dim LeaveOnServer As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=128)> Public UserName As String
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=64)> Public Password As String
        Dim DownloadNewOnly As Integer
        Dim CheckEvery As Integer
        Dim LastUsed As Integer
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, sizeconst:=64)> Public DownloadedMessagesFile As String
    End Structure

    ''' <summary>
    ''' Every declaration takes the structure ByRef, which passes its address, so the DLL can write
    ''' into it; that is why each method reads the same local back after the call.
    ''' </summary>
    Private Declare Function POPRetreiverGet Lib "MEAIPC.DLL" (ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
    Private Declare Function POPRetreiverFindFirst Lib "MEAIPC.DLL" (ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
    Private Declare Function POPRetreiverFindNext Lib "MEAIPC.DLL" (ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
    Private Declare Function POPRetreiverAdd Lib "MEAIPC.DLL" (ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer
    Private Declare Function POPRetreiverEdit Lib "MEAIPC.DLL" (ByRef TargetPOPRetreiver As IPOPRETREIVERTYPE, ByRef NewPOPRetreiver As IPOPRETREIVERTYPE) As Integer
    Private Declare Function POPRetreiverRemove Lib "MEAIPC.DLL" (ByRef lpPOPRetreiver As IPOPRETREIVERTYPE) As Integer

    Private Declare Function SetCurrentHost Lib "MEAIPC.DLL" (ByVal CurrentHost As String) As Integer

    ''' <summary>
    ''' The numeric settings are Long, but the structure stores Integer, so copying in a value
    ''' outside the 32-bit range raises an OverflowException before any DLL call is made.
    ''' </summary>
    Public LocalPostoffice As String
    Public LocalMailbox As String
    Public MailServer As String
    Public Port As Long
    Public Status As Long
    Public LeaveOnServer As Long
    Public APOP As Long
    Public UserName As String
    Public Password As String
    Public DownloadNewOnly As Long
    Public CheckEvery As Long
    Public LastUsed As Long

    ''' <summary>
    ''' Only AddPOPRetreiver and EditPOPRetreiver send this value to the DLL; Remove and Edit leave
    ''' the field as it was.
    ''' </summary>
    Public DownloadedMessagesFile As String

    Public Host As String

    Public Function SetHost() As Long
        SetHost = SetCurrentHost(Host)
    End Function

    ''' <summary>
    ''' Uses the current fields as the starting criteria and replaces them with the record returned.
    ''' The fields are overwritten even when the call reports failure, so check the result first.
    ''' </summary>
    Public Function FindFirstPOPRetreiver() As Long
        Dim lpPOPRetreiver As IPOPRETREIVERTYPE

        lpPOPRetreiver.LocalMailbox = LocalMailbox
        lpPOPRetreiver.LocalPostoffice = LocalPostoffice
        lpPOPRetreiver.MailServer = MailServer
        lpPOPRetreiver.Port = Port
        lpPOPRetreiver.Status = Status
        lpPOPRetreiver.LeaveOnServer = LeaveOnServer
        lpPOPRetreiver.APOP = APOP
        lpPOPRetreiver.UserName = UserName
        lpPOPRetreiver.Password = Password
        lpPOPRetreiver.DownloadNewOnly = DownloadNewOnly
        lpPOPRetreiver.CheckEvery = CheckEvery
        lpPOPRetreiver.LastUsed = LastUsed

        FindFirstPOPRetreiver = POPRetreiverFindFirst(lpPOPRetreiver)

        LocalMailbox = lpPOPRetreiver.LocalMailbox
        DownloadedMessagesFile = lpPOPRetreiver.DownloadedMessagesFile
        LocalPostoffice = lpPOPRetreiver.LocalPostoffice
        MailServer = lpPOPRetreiver.MailServer
        Port = lpPOPRetreiver.Port
        Status = lpPOPRetreiver.Status
        LeaveOnServer = lpPOPRetreiver.LeaveOnServer
        APOP = lpPOPRetreiver.APOP
        UserName = lpPOPRetreiver.UserName
        Password = lpPOPRetreiver.Password
        DownloadNewOnly = lpPOPRetreiver.DownloadNewOnly
        CheckEvery = lpPOPRetreiver.CheckEvery
        LastUsed = lpPOPRetreiver.LastUsed

    End Function

    ''' <summary>
    ''' Starts from whatever the fields hold, normally the record left by the previous find call;
    ''' changing the fields between calls changes what is sent.
    ''' </summary>
    Public Function FindNextPOPRetreiver() As Long
        Dim lpPOPRetreiver As IPOPRETREIVERTYPE

        lpPOPRetreiver.LocalMailbox = LocalMailbox
        lpPOPRetreiver.LocalPostoffice = LocalPostoffice
        lpPOPRetreiver.MailServer = MailServer
        lpPOPRetreiver.Port = Port
        lpPOPRetreiver.Status = Status
        lpPOPRetreiver.LeaveOnServer = LeaveOnServer
        lpPOPRetreiver.APOP = APOP
        lpPOPRetreiver.UserName = UserName
        lpPOPRetreiver.Password = Password
        lpPOPRetreiver.DownloadNewOnly = DownloadNewOnly
        lpPOPRetreiver.CheckEvery = CheckEvery
        lpPOPRetreiver.LastUsed = LastUsed

        FindNextPOPRetreiver = POPRetreiverFindNext(lpPOPRetreiver)

        LocalMailbox = lpPOPRetreiver.LocalMailbox
        DownloadedMessagesFile = lpPOPRetreiver.DownloadedMessagesFile
        LocalPostoffice = lpPOPRetreiver.LocalPostoffice
        MailServer = lpPOPRetreiver.MailServer
        Port = lpPOPRetreiver.Port
        Status = lpPOPRetreiver.Status
        LeaveOnServer = lpPOPRetreiver.LeaveOnServer
        APOP = lpPOPRetreiver.APOP
        UserName = lpPOPRetreiver.UserName
        Password = lpPOPRetreiver.Password
        DownloadNewOnly = lpPOPRetreiver.DownloadNewOnly
        CheckEvery = lpPOPRetreiver.CheckEvery
        LastUsed = lpPOPRetreiver.LastUsed


    End Function

    ''' <summary>
    ''' Unlike the lookups, this sends DownloadedMessagesFile too, and it copies the structure back
    ''' afterwards so any values the DLL writes reach the fields.
    ''' </summary>
    Public Function AddPOPRetreiver() As Long
        Dim lpPOPRetreiver As IPOPRETREIVERTYPE

        lpPOPRetreiver.LocalMailbox = LocalMailbox
        lpPOPRetreiver.LocalPostoffice = LocalPostoffice
        lpPOPRetreiver.MailServer = MailServer
        lpPOPRetreiver.Port = Port
        lpPOPRetreiver.Status = Status
        lpPOPRetreiver.LeaveOnServer = LeaveOnServer
        lpPOPRetreiver.APOP = APOP
        lpPOPRetreiver.UserName = UserName
        lpPOPRetreiver.Password = Password
        lpPOPRetreiver.DownloadNewOnly = DownloadNewOnly
        lpPOPRetreiver.CheckEvery = CheckEvery
        lpPOPRetreiver.LastUsed = LastUsed
        lpPOPRetreiver.DownloadedMessagesFile = DownloadedMessagesFile

        AddPOPRetreiver = POPRetreiverAdd(lpPOPRetreiver)

        LocalMailbox = lpPOPRetreiver.LocalMailbox
        DownloadedMessagesFile = lpPOPRetreiver.DownloadedMessagesFile
        LocalPostoffice = lpPOPRetreiver.LocalPostoffice
        MailServer = lpPOPRetreiver.MailServer
        Port = lpPOPRetreiver.Port
        Status = lpPOPRetreiver.Status
        LeaveOnServer = lpPOPRetreiver.LeaveOnServer
        APOP = lpPOPRetreiver.APOP
        UserName = lpPOPRetreiver.UserName
        Password = lpPOPRetreiver.Password
        DownloadNewOnly = lpPOPRetreiver.DownloadNewOnly
        CheckEvery = lpPOPRetreiver.CheckEvery
        LastUsed = lpPOPRetreiver.LastUsed

    End Function

    ''' <summary>
    ''' Same exchange as the find calls: the fields act as the key going in and hold the returned
    ''' record coming out, DownloadedMessagesFile included.
    ''' </summary>
    Public Function GetPOPRetreiver() As Long
        Dim lpPOPRetreiver As IPOPRETREIVERTYPE

        lpPOPRetreiver.LocalMailbox = LocalMailbox
        lpPOPRetreiver.LocalPostoffice = LocalPostoffice
        lpPOPRetreiver.MailServer = MailServer
        lpPOPRetreiver.Port = Port
        lpPOPRetreiver.Status = Status
        lpPOPRetreiver.LeaveOnServer = LeaveOnServer
        lpPOPRetreiver.APOP = APOP
        lpPOPRetreiver.UserName = UserName
        lpPOPRetreiver.Password = Password
        lpPOPRetreiver.DownloadNewOnly = DownloadNewOnly
        lpPOPRetreiver.CheckEvery = CheckEvery
        lpPOPRetreiver.LastUsed = LastUsed

        GetPOPRetreiver = POPRetreiverGet(lpPOPRetreiver)

        LocalMailbox = lpPOPRetreiver.LocalMailbox
        DownloadedMessagesFile = lpPOPRetreiver.DownloadedMessagesFile
        LocalPostoffice = lpPOPRetreiver.LocalPostoffice
        MailServer = lpPOPRetreiver.MailServer
        Port = lpPOPRetreiver.Port
        Status = lpPOPRetreiver.Status
        LeaveOnServer = lpPOPRetreiver.LeaveOnServer
        APOP = lpPOPRetreiver.APOP
        UserName = lpPOPRetreiver.UserName
        Password = lpPOPRetreiver.Password
        DownloadNewOnly = lpPOPRetreiver.DownloadNewOnly
        CheckEvery = lpPOPRetreiver.CheckEvery
        LastUsed = lpPOPRetreiver.LastUsed

    End Function

    ''' <summary>
    ''' After the removal, the fields are refreshed from the structure except
    ''' DownloadedMessagesFile, which keeps its previous value.
    ''' </summary>
    Public Function RemovePOPRetreiver() As Long
        Dim lpPOPRetreiver As IPOPRETREIVERTYPE

        lpPOPRetreiver.LocalMailbox = LocalMailbox
        lpPOPRetreiver.LocalPostoffice = LocalPostoffice
        lpPOPRetreiver.MailServer = MailServer
        lpPOPRetreiver.Port = Port
        lpPOPRetreiver.Status = Status
        lpPOPRetreiver.LeaveOnServer = LeaveOnServer
        lpPOPRetreiver.APOP = APOP
        lpPOPRetreiver.UserName = UserName
        lpPOPRetreiver.Password = Password
        lpPOPRetreiver.DownloadNewOnly = DownloadNewOnly
        lpPOPRetreiver.CheckEvery = CheckEvery
        lpPOPRetreiver.LastUsed = LastUsed

        RemovePOPRetreiver = POPRetreiverRemove(lpPOPRetreiver)

        LocalMailbox = lpPOPRetreiver.LocalMailbox
        LocalPostoffice = lpPOPRetreiver.LocalPostoffice
        MailServer = lpPOPRetreiver.MailServer
        Port = lpPOPRetreiver.Port
        Status = lpPOPRetreiver.Status
        LeaveOnServer = lpPOPRetreiver.LeaveOnServer
        APOP = lpPOPRetreiver.APOP
        UserName = lpPOPRetreiver.UserName
        Password = lpPOPRetreiver.Password
        DownloadNewOnly = lpPOPRetreiver.DownloadNewOnly
        CheckEvery = lpPOPRetreiver.CheckEvery
        LastUsed = lpPOPRetreiver.LastUsed

    End Function

    ''' <summary>
    ''' Takes every setting except DownloadedMessagesFile as a parameter; that value is carried over
    ''' from the current field, so this method never changes it.
    ''' </summary>
    Public Function EditPOPRetreiver( _
        ByVal NewLocalPostoffice As String, _
        ByVal NewLocalMailbox As String, _
        ByVal NewMailServer As String, _
        ByVal NewPort As Long, _
        ByVal NewStatus As Long, _
        ByVal NewLeaveOnServer As Long, _
        ByVal NewAPOP As Long, _
        ByVal NewUserName As String, _
        ByVal NewPassword As String, _
        ByVal NewDownloadNewOnly As Long, _
        ByVal NewCheckEvery As Long, _
        ByVal NewLastUsed As Long _
        ) As Long
        ' Two structures are needed because the DLL receives both the record to match and its
        ' replacement in one call.
        Dim TargetPOPRetreiver As IPOPRETREIVERTYPE
        Dim NewPOPRetreiver As IPOPRETREIVERTYPE

        ' The target is described by the current fields, so they must still hold the record's
        ' existing values when this is called.
        TargetPOPRetreiver.LocalMailbox = LocalMailbox
        TargetPOPRetreiver.LocalPostoffice = LocalPostoffice
        TargetPOPRetreiver.MailServer = MailServer
        TargetPOPRetreiver.Port = Port
        TargetPOPRetreiver.Status = Status
        TargetPOPRetreiver.LeaveOnServer = LeaveOnServer
        TargetPOPRetreiver.APOP = APOP
        TargetPOPRetreiver.UserName = UserName
        TargetPOPRetreiver.Password = Password
        TargetPOPRetreiver.DownloadNewOnly = DownloadNewOnly
        TargetPOPRetreiver.CheckEvery = CheckEvery
        TargetPOPRetreiver.LastUsed = LastUsed

        NewPOPRetreiver.LocalMailbox = NewLocalMailbox
        NewPOPRetreiver.LocalPostoffice = NewLocalPostoffice
        NewPOPRetreiver.MailServer = NewMailServer
        NewPOPRetreiver.Port = NewPort
        NewPOPRetreiver.Status = NewStatus
        NewPOPRetreiver.LeaveOnServer = NewLeaveOnServer
        NewPOPRetreiver.APOP = NewAPOP
        NewPOPRetreiver.UserName = NewUserName
        NewPOPRetreiver.Password = NewPassword
        NewPOPRetreiver.DownloadNewOnly = NewDownloadNewOnly
        NewPOPRetreiver.CheckEvery = NewCheckEvery
        NewPOPRetreiver.LastUsed = NewLastUsed
        NewPOPRetreiver.DownloadedMessagesFile = DownloadedMessagesFile

        EditPOPRetreiver = POPRetreiverEdit(TargetPOPRetreiver, NewPOPRetreiver)

        ' The fields are taken from the new structure rather than from the parameters, so anything
        ' the DLL writes into it during the edit is kept, whatever result it returns.
        LocalMailbox = NewPOPRetreiver.LocalMailbox
        LocalPostoffice = NewPOPRetreiver.LocalPostoffice
        MailServer = NewPOPRetreiver.MailServer
        Port = NewPOPRetreiver.Port
        Status = NewPOPRetreiver.Status
        LeaveOnServer = NewPOPRetreiver.LeaveOnServer
        APOP = NewPOPRetreiver.APOP
        UserName = NewPOPRetreiver.UserName
        Password = NewPOPRetreiver.Password
        DownloadNewOnly = NewPOPRetreiver.DownloadNewOnly
        CheckEvery = NewPOPRetreiver.CheckEvery
        LastUsed = NewPOPRetreiver.LastUsed

    End Function

End Class
