' Loads a stylesheet file into one string and finds an attribute value inside a named class by
' plain text search. Load must run first; before it, every lookup returns Nothing.
Option Strict Off
Option Explicit On 

Imports System

Namespace CSS
Public Class CSS

    Private CSSBuffer As String

    Public Sub Load(ByVal CSSFileName As String)
        Dim Streamer As System.IO.StreamReader
        ' If the file can't be opened or read, the error is ignored and the buffer keeps its
        ' previous text.
        On Error Resume Next
        Streamer = System.IO.File.OpenText(CSSFileName)
        CSSBuffer = Streamer.ReadToEnd
        Streamer.Close()
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Returns Nothing when the class or the attribute is missing. The value runs from after the
    ''' colon to the end of the line, trimmed, with semicolons removed. For example, "color:
    ''' red;" gives "red".
    ''' </summary>
    Public Function GetAttribute(ByVal ClassName As String, ByVal AttributeName As String) As String
        On Error Resume Next

        Dim Temp As String

        Dim LoopVar As Integer
        Dim EndLoopVar As Integer

        ' Takes the first occurrence anywhere in the text, even one inside a longer name.
        LoopVar = InStr(1, CSSBuffer, ClassName)

        If LoopVar > 0 Then

            LoopVar = InStr(LoopVar, CSSBuffer, ClassName)
            EndLoopVar = InStr(LoopVar, CSSBuffer, "}")

            If LoopVar > 0 Then

                LoopVar = InStr(LoopVar, CSSBuffer, AttributeName & ":")
                ' Skips hits not preceded by a space, brace, semicolon, tab or line break, so
                ' "background-color:" doesn't count as a match for "color".
                Do While LoopVar > 1 AndAlso InStr(" {;" & vbTab & vbCr & vbLf, Mid(CSSBuffer, LoopVar - 1, 1)) = 0
                    LoopVar = InStr(LoopVar + 1, CSSBuffer, AttributeName & ":")
                Loop
                ' A hit past the first closing brace after the class name counts as missing.
                If EndLoopVar > 0 AndAlso LoopVar > EndLoopVar Then LoopVar = 0
                If LoopVar > 0 Then

                    LoopVar = LoopVar + Len(AttributeName)

                    EndLoopVar = InStr(LoopVar, CSSBuffer, vbCr)
                    ' The value ends at whichever of CR or LF comes first, or at the end of the
                    ' text.
                    If InStr(LoopVar, CSSBuffer, vbLf) > 0 AndAlso (EndLoopVar = 0 OrElse InStr(LoopVar, CSSBuffer, vbLf) < EndLoopVar) Then EndLoopVar = InStr(LoopVar, CSSBuffer, vbLf)
                    If EndLoopVar = 0 Then EndLoopVar = Len(CSSBuffer) + 1
                    If LoopVar > 0 Then

                        Temp = Replace(Trim(Mid(CSSBuffer, (LoopVar + 1), (EndLoopVar - LoopVar - 1))), ";", "")

                    End If

                End If

            End If

        End If

        Return Temp

    End Function

End Class
End Namespace
