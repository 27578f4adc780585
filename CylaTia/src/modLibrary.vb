''' <summary>
''' String conversions for the native records, and the action log.
''' </summary>
Public Module modLibrary

    ''' <summary>
    ''' The C form of a string for a native record field or argument: the text with its
    ''' terminating Chr(0).
    ''' </summary>
    Public Function CString(ByVal InString As String) As String
        CString = InString & Chr(0)
    End Function

    ''' <summary>
    ''' The text of a string that came back from a native call: cut at the first Chr(0), or with
    ''' its padding spaces dropped when no terminator is there.
    ''' </summary>
    Public Function NonCString(ByVal InString As String) As String
        Dim lPos As Integer = InStr(InString, Chr(0))
        If lPos > 0 Then
            NonCString = Left(InString, lPos - 1)
        Else
            NonCString = RTrim(InString)
        End If
    End Function

    ''' <summary>
    ''' Appends one line per action to the day's log in the data directory's LOGS folder. It never
    ''' raises, since it is called from error handlers.
    ''' </summary>
    Public Sub LogAction(ByVal Category As Integer, ByVal Action As String, ByVal Postoffice As String, _
                         ByVal Mailbox As String, ByVal Detail As String, _
                         Optional ByVal Value1 As Integer = 0, Optional ByVal Value2 As Integer = 0)
        Try
            Dim sFolder As String = GetDataDirectory() & "\LOGS"
            System.IO.Directory.CreateDirectory(sFolder)
            System.IO.File.AppendAllText(sFolder & "\WEBMAIL-" & Format(Now, "yyyyMMdd") & ".LOG", _
                Join(New String() {Format(Now, "yyyy-MM-dd HH:mm:ss"), CStr(Category), Action, Postoffice, Mailbox, Detail, CStr(Value1), CStr(Value2)}, vbTab) & vbCrLf)
        Catch
        End Try
    End Sub

End Module

Public Enum LogEventEnum
    EventType_Error = 11
    EventType_Debug = 12
End Enum

Public Enum ACTION_TYPE
    ACTION_MAIL = 4
    ACTION_MAIL_MOVE = 6
    ACTION_MAIL_COMPLETED = 12
End Enum
