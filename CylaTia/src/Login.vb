''' <summary>
''' A mailbox login. Every method copies the fields into an ILOGINTYPE, calls MEAILG.DLL, and copies
''' the record back into the fields. GetLogin finds the login by UserName ("user@account"), and
''' when Password is not empty only if it matches.
''' </summary>
Public Class Login

    ''' <summary>
    ''' Field order and each SizeConst fix the record layout that MEAILG.DLL reads, so they must
    ''' stay as they are. Without Auto, the Declare marshals these strings as ANSI. A value longer
    ''' than its SizeConst does not fit the fixed buffer.
    ''' </summary>
    Private Structure ILOGINTYPE
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim UserName As String
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Dim Password As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Description As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Account As String
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Dim Rights As String
        Dim Status As Integer
        Dim LastAttempt As Integer
        Dim LastSuccessfulLogin As Integer
        Dim LoginAttempts As Integer
    End Structure

    ''' <summary>
    ''' LoginEdit finds the stored login from TargetLogin and writes NewLogin over it.
    ''' </summary>
    Private Declare Function LoginGet Lib "MEAILG.DLL" (ByRef lpLogin As ILOGINTYPE) As Integer
    Private Declare Function LoginEdit Lib "MEAILG.DLL" (ByRef TargetLogin As ILOGINTYPE, ByRef NewLogin As ILOGINTYPE) As Integer

    Public UserName As String
    Public Password As String
    Public Description As String
    Public Account As String
    Public Rights As String
    Public Status As Integer
    Public LastAttempt As Integer
    Public LastSuccessfulLogin As Integer
    Public LoginAttempts As Integer

    ''' <summary>
    ''' 1 when the login is found, 0 when it is not, -1 when the repository cannot be read.
    ''' </summary>
    Public Function GetLogin() As Integer
        ' The record goes in ByRef, so whatever the library leaves in it replaces every field,
        ' Password included.
        Dim InLogin As ILOGINTYPE = ToRecord()
        GetLogin = LoginGet(InLogin)
        FromRecord(InLogin)
    End Function

    ''' <summary>
    ''' Replaces the login found by the current fields with the values given; 1 on success.
    ''' </summary>
    Public Function EditLogin(ByVal NewUserName As String, ByVal NewStatus As Integer, ByVal NewPassword As String, _
                              ByVal NewAccount As String, ByVal NewDescription As String, ByVal NewLoginAttempts As Integer, _
                              ByVal NewLastAttempt As Integer, ByVal NewLastSuccessfulLogin As Integer, ByVal NewRights As String) As Integer
        ' InLogin holds the current fields and picks the login to change. OutLogin holds only the
        ' new values, and all nine are set below.
        Dim InLogin As ILOGINTYPE = ToRecord()
        Dim OutLogin As ILOGINTYPE

        OutLogin.UserName = NewUserName
        OutLogin.Status = NewStatus
        OutLogin.Password = NewPassword
        OutLogin.Account = NewAccount
        OutLogin.Description = NewDescription
        OutLogin.LoginAttempts = NewLoginAttempts
        OutLogin.LastAttempt = NewLastAttempt
        OutLogin.LastSuccessfulLogin = NewLastSuccessfulLogin
        OutLogin.Rights = NewRights

        EditLogin = LoginEdit(InLogin, OutLogin)
        ' OutLogin is copied back whatever LoginEdit returns. After a failed edit the fields hold
        ' the requested values, not the stored ones, so check the result first.
        FromRecord(OutLogin)
    End Function

    ''' <summary>
    ''' The function name works as a local record, and each of the nine fields is copied in.
    ''' </summary>
    Private Function ToRecord() As ILOGINTYPE
        ToRecord.UserName = UserName
        ToRecord.Password = Password
        ToRecord.Description = Description
        ToRecord.Account = Account
        ToRecord.Rights = Rights
        ToRecord.Status = Status
        ToRecord.LastAttempt = LastAttempt
        ToRecord.LastSuccessfulLogin = LastSuccessfulLogin
        ToRecord.LoginAttempts = LoginAttempts
    End Function

    ''' <summary>
    ''' This is the inverse of ToRecord. Both must list the same fields, or a field would be lost on
    ''' each call.
    ''' </summary>
    Private Sub FromRecord(ByRef Record As ILOGINTYPE)
        UserName = Record.UserName
        Password = Record.Password
        Description = Record.Description
        Account = Record.Account
        Rights = Record.Rights
        Status = Record.Status
        LastAttempt = Record.LastAttempt
        LastSuccessfulLogin = Record.LastSuccessfulLogin
        LoginAttempts = Record.LoginAttempts
    End Sub

End Class
