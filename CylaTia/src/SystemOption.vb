''' <summary>
''' Reads and writes named option values through a native library, keyed by the Scope, Query and
''' ValueName held in public fields.
''' </summary>
Public Class SystemOption

    Private Declare Function SystemGetOption Lib "MEAISO.DLL" Alias "GetOption" (ByVal Scope As Integer, ByVal Query As String, ByVal ValueName As String, ByVal ReturnValue As String) As Integer
    Private Declare Function SystemSetOption Lib "MEAISO.DLL" Alias "SetOption" (ByVal Scope As Integer, ByVal Query As String, ByVal ValueName As String, ByVal ReturnValue As String) As Integer
    Private Declare Function SetCurrentHost Lib "MEAISO.DLL" (ByVal CurrentHost As String) As Integer

    Public Scope As Integer
    Public Query As String
    Public ValueName As String
    Public Value As String
    Public Host As String

    Public Function SetHost() As Integer
        SetHost = SetCurrentHost(Host)
    End Function

    Public Function GetOption() As Integer
        ' Any Value set beforehand is discarded. The call receives a 2048-character string of
        ' spaces, and the result is passed through NonCString before being stored.
        Value = Space(2048)
        GetOption = SystemGetOption(Scope, Query, ValueName, Value)
        Value = NonCString(Value)
    End Function

    Public Function SetOption() As Integer
        SetOption = SystemSetOption(Scope, Query, ValueName, Value)
    End Function

End Class
