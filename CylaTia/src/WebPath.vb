''' <summary>
''' Handles directory structures.
''' </summary>
Public Class WebPath

    Private Const FORMS_WORD_LEN As Integer = 5
    Private Const FORMS_WORD As String = "Forms"

    ''' <summary>
    ''' Cached per instance, so later calls return the first result and ignore the request and
    ''' BaseName passed in.
    ''' </summary>
    Private vDirNameName As String = ""

    ''' <summary>
    ''' Gets the Forms web path.
    ''' </summary>
    ''' <param name="oRequest">The server request.</param>
    ''' <returns>The path.</returns>
    Public Function GetFormsWebPath(ByVal oRequest As System.Web.HttpRequest) As String
        Dim lPos As Integer
        Dim sPath As String

        ' Return the path of this application.
        sPath = oRequest.Path
        ' Matches the first "forms" anywhere in the path, ignoring case. For "/app/Forms/x.aspx"
        ' lPos is 6 and Left keeps 11 characters, "/app/Forms/". With no match the result is
        ' Nothing.
        lPos = InStr(LCase(sPath), LCase(FORMS_WORD), CompareMethod.Text)
        If lPos > 0 Then
            GetFormsWebPath = Left(sPath, lPos + FORMS_WORD_LEN)
        End If
    End Function

    ''' <summary>
    ''' Obtains the virtual directory name of this application.
    ''' </summary>
    ''' <param name="oRequest">The server request.</param>
    ''' <param name="BaseName">The name at the root of the path to start looking for the first forward slash.</param>
    ''' <param name="DefaultValue">The default return value if parsing failed in even the simplest of ways. Note that
    ''' the default value can be overriden if the request URL begins with the base name. </param>
    ''' <returns>Returns the root directory name. If no Virtual Directory is set up, or the Virtual Directory name is the
    ''' default web path ("/"), then "" (blank string) is returned.</returns>
    ''' <remarks>Access to the root is restricted to a valid, real top level virtual directory name - hostheaders are not
    ''' considered. </remarks>
    Public Function GetVirtualDirectoryName(ByVal oRequest As System.Web.HttpRequest, ByVal BaseName As String, Optional ByVal DefaultValue As String = "/dranovan") As String
        ' Any error inside is skipped silently and parsing carries on.
        On Error Resume Next
        Dim lPos As Integer
        Dim ilen As Integer
        Dim sPath As String

        ' Only get the V Dir once.
        If Len(vDirNameName) Then
            GetVirtualDirectoryName = vDirNameName
            Exit Function
        End If

        sPath = Replace(oRequest.Url.ToString(), "\", "/")

        If InStr(sPath, "https://") = 1 Then
            ilen = 8
        ElseIf InStr(sPath, "http://") = 1 Then
            ilen = 7
        Else
            ilen = 0
        End If

        ' Find the vDir name after the first backslash.
        lPos = InStr(1, sPath, "/" & BaseName)
        ' A URL that begins with "/" & BaseName gives lPos 1 and falls through to DefaultValue.
        If lPos > 1 Then

            For iPos As Integer = lPos - 1 To 1 Step -1
                ' There is no root v Dir.
                If iPos <= ilen Then
                    ' BaseName sits right after the host. This "" is not cached, so the next call
                    ' parses again.
                    GetVirtualDirectoryName = ""
                    Exit Function
                End If

                If (Mid(sPath, iPos, 1) = "/") Then
                    vDirNameName = Mid(sPath, iPos, lPos - iPos)
                    GetVirtualDirectoryName = vDirNameName
                    Exit Function
                End If
            Next
            vDirNameName = DefaultValue
            GetVirtualDirectoryName = DefaultValue

        Else
            vDirNameName = DefaultValue
            GetVirtualDirectoryName = DefaultValue
        End If
    End Function


End Class
