''' <summary>
''' Reads and writes product registry values through modConfig, moving CylaTia key paths under
''' Wow6432Node when the 32-bit view must be reached from a 64-bit process. ProcessorArchitecture is
''' set by the caller, and each of the three methods branches on it the same way. With 2 the path is
''' always rewritten. With 0 it is rewritten only when IntPtr.Size shows a 64-bit process (8 bytes).
''' Any other value passes the path through unchanged. Replace is case-sensitive here, so
''' differently cased key names are never redirected.
''' </summary>
Public Class RegistryAccess
    ''' <summary>
    ''' Values other than 0 and 2, not just 1, fall through to the unredirected branch in every
    ''' method.
    ''' </summary>
    Public ProcessorArchitecture As Integer = 0
    'In order to read the correct registry contents in x64 versions of Windows
    'we must reposition subsequent calls to the correct location in
    'the registry for product requests
    '
    '0 = (default) automatically detect
    '1 = 32 bit (x86)
    '2 = 64 bit (itanium)

    Public Function GetRegistryString(ByVal sKeyName As String, ByVal szValueName As String) As String

        ' Default 0 on a 64-bit process turns "SOFTWARE\CylaTia\Settings" into
        ' "SOFTWARE\Wow6432Node\CylaTia\Settings"; on a 32-bit process the key is used as given.
        If ProcessorArchitecture = 0 OrElse ProcessorArchitecture = 2 Then
            If IntPtr.Size > 4 OrElse ProcessorArchitecture = 2 Then
                GetRegistryString = modConfig.GetRegistryString(Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia"), szValueName)
            Else
                GetRegistryString = modConfig.GetRegistryString(sKeyName, szValueName)
            End If
        Else
            GetRegistryString = modConfig.GetRegistryString(sKeyName, szValueName)
        End If

    End Function

    ''' <summary>
    ''' Same redirection rule as GetRegistryString, applied to numeric values.
    ''' </summary>
    Public Function GetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String) As Integer
        If ProcessorArchitecture = 0 OrElse ProcessorArchitecture = 2 Then
            If IntPtr.Size > 4 OrElse ProcessorArchitecture = 2 Then
                GetRegistryLong = modConfig.GetRegistryLong(Replace(sKeyName, "SOFTWARE\CylaTia", "SOFTWARE\Wow6432Node\CylaTia"), szValueName)
            Else
                GetRegistryLong = modConfig.GetRegistryLong(sKeyName, szValueName)
            End If
        Else
            GetRegistryLong = modConfig.GetRegistryLong(sKeyName, szValueName)
        End If

    End Function

    ''' <summary>
    ''' Unlike the readers, this matches "CylaTia\CylaTia" and inserts Wow6432Node directly before
    ''' it, so KeyName is expected to be relative to KeyRoot. The rewritten string is a new value,
    ''' so the caller's KeyName variable keeps the original path.
    ''' </summary>
    Public Function UpdateKey(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyName As String, ByRef SubKeyValue As String, ByVal lType As Integer) As Boolean
        If ProcessorArchitecture = 0 OrElse ProcessorArchitecture = 2 Then
            If IntPtr.Size > 4 OrElse ProcessorArchitecture = 2 Then
                UpdateKey = modConfig.UpdateKey(KeyRoot, Replace(KeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia"), SubKeyName, SubKeyValue, lType)
            Else
                UpdateKey = modConfig.UpdateKey(KeyRoot, KeyName, SubKeyName, SubKeyValue, lType)
            End If
        Else
            UpdateKey = modConfig.UpdateKey(KeyRoot, KeyName, SubKeyName, SubKeyValue, lType)
        End If
    End Function
End Class
