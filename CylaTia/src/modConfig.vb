' Reads the program's settings from the HKEY_LOCAL_MACHINE registry through Win32 declarations and
' wraps a few other system calls. GetRegistryString and GetRegistryLong do the reading, and the
' directory, limit and option getters call them, building key paths from GetAppCompanyName and
' GetClientLibraryName. In a 64-bit process, key paths that contain the product key are moved
' under Wow6432Node, so both process widths read and write the same values. Missing values come
' back empty or zero, and most getters then replace them with a fixed default or a minimum.
Option Strict Off
Option Explicit On 

Module modConfig

    Private Declare Function GetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Long) As Integer
    ''' <summary>
    ''' Passes lpData as a plain 0, so the call fills in only the value's type and byte size;
    ''' GetRegistryString and GetRegistryLong use this to size the real read.
    ''' </summary>
    Private Declare Function RegQueryValueExNULL Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegQueryValueExString Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegQueryValueExLong Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Sub GetSystemInfo Lib "kernel32" (ByRef lpSystemInfo As SYSTEM_INFO)
    Private Declare Function RegCreateKeyEx Lib "Advapi32" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByRef phkResult As Long, ByRef lpdwDisposition As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "Advapi32" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
    Private Declare Function RegSetValueExLong Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpValue As Integer, ByVal cbData As Integer) As Integer
    Public Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    Public Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" (ByVal hKey As Integer, ByVal lpValueName As String) As Integer
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    Private Const KEY_READ = &H20019
    Private Const KEY_ALL_ACCESS As Short = 63
    Private Const S_OK As Short = 0
    Private Const REG_DWORD As Short = 4
    Public Const REG_SZ As Short = 1
    Public Const REG_EXPAND_SZ As Short = 2
    Private Const REG_OPTION_NON_VOLATILE As Short = 0
    Private Const SW_SHOWNORMAL As Short = 1
    Private Const READ_CONTROL As Integer = &H20000
    Private Const KEY_QUERY_VALUE As Short = &H1
    Private Const KEY_SET_VALUE As Short = &H2
    Private Const KEY_CREATE_SUB_KEY As Short = &H4
    Private Const KEY_ENUMERATE_SUB_KEYS As Short = &H8
    Private Const KEY_NOTIFY As Short = &H10
    Private Const KEY_CREATE_LINK As Short = &H20
    Private Const KEY_EXECUTE As Integer = &H20019
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const HKEY_USERS As Integer = &H80000003
    Private Const HKEY_PERFORMANCE_DATA As Integer = &H80000004
    Private Const ERROR_NONE As Short = 0
    Private Const ERROR_BADKEY As Short = 2
    Private Const ERROR_ACCESS_DENIED As Short = 8
    Private Const ERROR_SUCCESS As Short = 0
    Private Const KEY_WRITE As Decimal = 131078

    Private Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Boolean
    End Structure

    ''' <summary>
    ''' The IntPtr members take the process pointer width, so the fields after them, including the
    ''' processor count, sit at different offsets in 32-bit and 64-bit processes.
    ''' </summary>
    Private Structure SYSTEM_INFO
        Dim dwOemID As Integer
        Dim dwPageSize As Integer
        Dim lpMinimumApplicationAddress As IntPtr
        Dim lpMaximumApplicationAddress As IntPtr
        Dim dwActiveProcessorMask As IntPtr
        Dim dwNumberOrfProcessors As Integer
        Dim dwProcessorType As Integer
        Dim dwAllocationGranularity As Integer
        Dim dwReserved As Integer
    End Structure

    Public Function GetRegistryString(ByVal sKeyName As String, ByVal szValueName As String) As String

        Dim lRetVal As Integer, hKey As Integer, DataLength As Integer
        Dim dwType As Integer, strBuf As String

        On Error Resume Next

        ' A pointer size above 4 bytes means a 64-bit process. The first "CylaTia\CylaTia" is
        ' rewritten, matching case-insensitively, so the same keys are read that a 32-bit process
        ' sees. A path that already contains Wow6432Node is left alone.
        If System.IntPtr.Size > 4 Then
            If InStr(1, sKeyName, "Wow6432Node") <= 0 Then
                sKeyName = Replace(sKeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
            End If
        End If

        ' Open the key with read access
        lRetVal = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, hKey)

        ' Get the data length first
        lRetVal = RegQueryValueExNULL(hKey, szValueName, 0, dwType, 0, DataLength)
        ' DataLength holds the byte size from the first query, which for a string value includes
        ' its terminating null.
        strBuf = New String(Chr(0), DataLength)

        ' With dwType being needed.
        lRetVal = RegQueryValueExString(hKey, szValueName, 0, dwType, strBuf, DataLength)
        ' Drops the terminating null. For a stored "C:\Mail", DataLength is 8, the buffer holds 8
        ' characters and the result is the 7 characters before the null. If the value is missing,
        ' DataLength stays 0, Left is given -1 and raises an error, and On Error Resume Next skips
        ' the assignment, so the function returns no text.
        GetRegistryString = Left(strBuf, DataLength - 1)

        lRetVal = RegCloseKey(hKey) ' Close the open registry key

    End Function

    Public Function DeleteRegistryValue(ByVal sKeyName As String, ByVal szValueName As String) As Integer

        Dim hKey As Integer

        On Error Resume Next

        If System.IntPtr.Size > 4 Then
            sKeyName = Replace(sKeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
        End If

        ' Uses the same HKEY_LOCAL_MACHINE root as the readers. The result is overwritten by the
        ' delete call, so the caller sees only the RegDeleteValue status, where 0 means success.
        DeleteRegistryValue = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_ALL_ACCESS, hKey)
        DeleteRegistryValue = RegDeleteValue(hKey, szValueName)
        RegCloseKey(hKey)

    End Function

    Public Function GetRegistryLong(ByVal sKeyName As String, ByVal szValueName As String) As Integer

        Dim lRetVal As Integer, hKey As Integer, DataLength As Integer
        Dim dwType As Integer, lValue As Integer, strBuf As String

        On Error Resume Next

        ' Same 64-bit path rewrite as in GetRegistryString.
        If System.IntPtr.Size > 4 Then
            If InStr(1, sKeyName, "Wow6432Node") <= 0 Then
                sKeyName = Replace(sKeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
            End If
        End If

        ' With read access.
        lRetVal = RegOpenKeyEx(HKEY_LOCAL_MACHINE, sKeyName, 0, KEY_READ, hKey)

        ' Get the data length first, as it can vary.
        lRetVal = RegQueryValueExNULL(hKey, szValueName, 0, dwType, 0, DataLength)
        strBuf = New String(Chr(0), DataLength)

        ' dwType stays 0 when the value is missing, so a missing value and a value of any
        ' non-DWORD type both return 0. The limit getters below rely on that 0 to choose their
        ' defaults.
        Select Case dwType
            Case REG_DWORD
                lRetVal = RegQueryValueExLong(hKey, szValueName, 0, dwType, lValue, DataLength)
                GetRegistryLong = lValue
            Case Else
                GetRegistryLong = 0
        End Select

        lRetVal = RegCloseKey(hKey)

    End Function

    Public Function UpdateKey(ByRef KeyRoot As Integer, ByRef KeyName As String, ByRef SubKeyName As String, ByRef SubKeyValue As String, ByVal lType As Integer) As Boolean

        Dim rc As Integer, hKey As Integer, retval As Integer
        Dim SA As SECURITY_ATTRIBUTES

        SA.nLength = 50
        SA.lpSecurityDescriptor = 0
        SA.bInheritHandle = True

        ' KeyName is ByRef, so in a 64-bit process this rewrite also changes the caller's
        ' variable.
        If System.IntPtr.Size > 4 Then
            If InStr(1, KeyName, "Wow6432Node") <= 0 Then
                KeyName = Replace(KeyName, "CylaTia\CylaTia", "Wow6432Node\CylaTia\CylaTia", 1, 1, CompareMethod.Text)
            End If
        End If

        ' RegCreateKeyEx opens the key if it exists and creates it if it does not, so UpdateKey
        ' can write into a key that was not there before.
        rc = RegCreateKeyEx(KeyRoot, KeyName, 0, REG_SZ, 0, KEY_ALL_ACCESS, SA, hKey, retval)

        If rc = ERROR_SUCCESS Then

            ' An empty string is stored as a single space, so a string value written through this
            ' method is never empty.
            If SubKeyValue = "" Then SubKeyValue = " "

            Select Case lType
                Case REG_DWORD
                    ' DWORD values arrive as text and are converted with CInt. Text that is not
                    ' numeric raises an error here, because this method has no error handler.
                    rc = RegSetValueExLong(hKey, SubKeyName, 0, lType, CInt(SubKeyValue), 4)
                Case Else
                    ' The byte count includes one extra byte for the terminating null: "abc" is
                    ' written with cbData 4.
                    rc = RegSetValueEx(hKey, SubKeyName, 0, lType, SubKeyValue, Len(StrConv(SubKeyValue, VbStrConv.None)) + 1) ' Set Key's value
            End Select

            ' Returns True only when both the create or open and the set succeed. Every other path
            ' falls through to return False.
            If rc = ERROR_SUCCESS Then
                rc = RegCloseKey(hKey) ' Close the key
                UpdateKey = True ' Return success
                Exit Function
            End If

        End If

        ' Return failure
        UpdateKey = False

        rc = RegCloseKey(hKey) ' Close the key

    End Function

    Public Function SetRegistryString(ByVal sKeyName As String, ByVal szValueName As String, ByVal szValue As String) As Integer

        Exit Function

    End Function

    Public Function GetClientLibraryName() As String
        GetClientLibraryName = "CylaTia"
    End Function

    Public Function GetMailRoot() As String

        Dim sMailRoot As String

        On Error Resume Next

        ' Read the value, if we don't get an error, we will assume that we have obtained a registry value.
        ' This solution used versions prior
        sMailRoot = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Mail Root")
        ' A non-empty "Mail Root" takes precedence. Otherwise the postoffice root is taken to be
        ' the data directory with \POSTOFFICES appended.
        If Len(sMailRoot) > 0 Then
            GetMailRoot = sMailRoot
            Exit Function
        End If

        ' If we have an error, assume we are upgrading from a previous version
        On Error GoTo UpgradeTest

        ' With "Data Directory" set to D:\Data this gives D:\Data\POSTOFFICES. If that value is
        ' also missing, the result is just "\POSTOFFICES".
        GetMailRoot = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Data Directory") & "\POSTOFFICES"

        Exit Function

UpgradeTest:
        Err.Clear()

        On Error Resume Next
        ' Fixed default, used only when an error reaches the handler.
        GetMailRoot = "C:\Program Files\CylaTia\Postoffices"

    End Function

    Public Function GetDataDirectory() As String

        On Error GoTo UpgradeTest

        GetDataDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Data Directory")

        Exit Function

UpgradeTest:

        Err.Clear()

        On Error Resume Next
        GetDataDirectory = "C:\Program Files\CylaTia"

    End Function

    Public Function GetMailConfigDirectory() As String

        On Error GoTo UpgradeTest

        GetMailConfigDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName(), "Configuration Directory")

        Exit Function

UpgradeTest:

        Err.Clear()
        GetMailConfigDirectory = "C:\Program Files\CylaTia\Config"

    End Function

    Public Function GetConnectorRootDirectory() As String

        On Error GoTo UpgradeTest

        GetConnectorRootDirectory = GetRegistryString("SOFTWARE\" & GetAppCompanyName() & "\" & GetClientLibraryName() & "\Connectors", "Connector Root Directory")

        Exit Function

UpgradeTest:

        Err.Clear()
        ' An empty string here tells callers that no connector root is configured.
        GetConnectorRootDirectory = ""

    End Function

    Public Function GetLocalDomainName(Optional ByRef sServer As String = "") As String
        On Error Resume Next
        ' The key path is lowercase, but the 64-bit rewrite in GetRegistryString ignores case, so
        ' it is still redirected.
        GetLocalDomainName = GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Local Domain Name")
    End Function

    Public Function GetNodeName() As String

        Dim sComputerName As String
        Dim lLen As Integer

        ' Allocates a 41-character buffer. GetComputerName writes the name into it and sets lLen
        ' to the name's length without the null, so Left keeps only the name.
        sComputerName = Space(41)
        lLen = Len(sComputerName)

        If GetComputerName(sComputerName, lLen) <> 0 Then
            GetNodeName = Left(sComputerName, lLen)
        Else
            GetNodeName = ""
        End If

    End Function

    Public Function GetAppCompanyName() As String
        GetAppCompanyName = "CylaTia"
    End Function

    Public Function GetWrapCharacterCount() As Integer
        ' Returns 0 when the value is missing or is not a DWORD.
        GetWrapCharacterCount = GetRegistryLong("SOFTWARE\" & "cylatia\cylatia\Services\webmail\Options", "Wrap at character")
    End Function

    Public Function GetMaxMessageListLength() As Integer

        Dim iListLength As Integer

        iListLength = GetRegistryLong("SOFTWARE\" & "cylatia\cylatia\Services\webmail\Options", "Max Message List Length")
        ' Stored values of 10 or less, including the 0 returned for a missing value, give the
        ' default of 1000: a stored 5 gives 1000, and a stored 11 gives 11. The same rule applies
        ' to the contact limits below.
        If iListLength <= 10 Then
            GetMaxMessageListLength = 1000
        Else
            GetMaxMessageListLength = iListLength
        End If

    End Function

    Public Function GetMaxContacts() As Integer

        Dim iListLength As Integer

        iListLength = GetRegistryLong("SOFTWARE\" & "cylatia\cylatia\Services\webmail\Options", "Max Contacts")
        If iListLength <= 10 Then
            GetMaxContacts = 1000
        Else
            GetMaxContacts = iListLength
        End If

    End Function

    Public Function GetMaxImportContacts() As Integer

        Dim iListLength As Integer

        iListLength = GetRegistryLong("SOFTWARE\" & "cylatia\cylatia\Services\webmail\Options", "Max Import Contacts")
        If iListLength <= 10 Then
            GetMaxImportContacts = 1000
        Else
            GetMaxImportContacts = iListLength
        End If

    End Function

    Public Function GetMaxMessageCalcTime() As Integer

        Dim iListLength As Integer

        iListLength = GetRegistryLong("SOFTWARE\" & "cylatia\cylatia\Services\webmail\Options", "Max Message Calc Time")
        ' The threshold here is 1 and the default is 500, so a stored 0 or 1 gives 500 and a
        ' stored 2 gives 2.
        If iListLength <= 1 Then
            GetMaxMessageCalcTime = 500
        Else
            GetMaxMessageCalcTime = iListLength
        End If

    End Function

    Public Function GetLongFilename(ByVal sShortName As String) As String

        Dim iPos As Short
        Dim sLongName As String
        Dim sShortPath As String

        ' The trailing backslash makes the loop also treat the last path part as a segment.
        sShortName = sShortName & "\"

        ' The search starts at position 4, past a drive root such as "C:\", so the first prefix
        ' checked is the first folder.
        iPos = InStr(4, sShortName, "\")

        While iPos <> 0
            ' Dir returns the long name of the last part of each prefix. For C:\PROGRA~1\X, the
            ' checks are C:\PROGRA~1 and then C:\PROGRA~1\X, and the result is C:\Program Files\X.
            sShortPath = Dir(Left(sShortName, iPos - 1), FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Directory)
            ' If any part of the path cannot be found, the whole result is empty.
            If sShortPath = "" Then
                GetLongFilename = ""
                Exit Function
            End If
            sLongName = sLongName & "\" & sShortPath
            iPos = InStr(iPos + 1, sShortName, "\")
        End While

        ' Restores the two-character drive prefix, so the input is expected to begin with a drive
        ' letter and colon.
        GetLongFilename = Left(sShortName, 2) & sLongName

    End Function

    Public Function GetNumCPUs() As Integer

        Dim hwCaps As SYSTEM_INFO

        GetSystemInfo(hwCaps)

        GetNumCPUs = hwCaps.dwNumberOrfProcessors

    End Function

    Public Function LaunchDocument(ByRef DocumentName As String) As Integer
        ' ShellExecute returns a value greater than 32 on success, and an error code of 32 or less
        ' on failure.
        LaunchDocument = ShellExecute(0, "open", DocumentName, vbNullString, vbNullString, SW_SHOWNORMAL)
    End Function

    Public Function WebOptionEnabled(ByVal FeatureName As String, ByVal Account As String, ByVal User As String) As Boolean
        ' An option counts as enabled only if its DWORD is exactly 1. A missing value gives 0,
        ' which counts as disabled.
        WebOptionEnabled = (GetRegistryLong("SOFTWARE\" & "cylatia\cylatia\Services\webmail\Options", FeatureName) = 1)
    End Function

    Public Function GetDLLDirectory() As String

        On Error Resume Next

        GetDLLDirectory = GetRegistryString("SOFTWARE\cylatia\cylatia", "Application Directory")

    End Function

    Public Function GetPostofficeRoot(ByVal Postoffice As String) As String
        ' Cater for the custom postoffice path scenario.

        On Error Resume Next

        Dim oSysApp As New CylaTia.RegistryAccess
        Dim sOption As String

        sOption = "SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options"

        ' Custom paths apply only when this option's DWORD is exactly 1. In every other case the
        ' postoffice folder goes under the mail root.
        If oSysApp.GetRegistryLong(sOption, "Allow Custom Postoffice Paths") = 1 Then

            Dim oSystem As New CylaTia.SystemOption

            With oSystem
                ' Scope 1 with the postoffice name as Query asks for that postoffice's own
                ' PostOfficeRoot option.
                .Scope = 1
                .Query = Postoffice
                .ValueName = "PostOfficeRoot"
                .GetOption()
                If Len(.Value) > 0 Then
                    GetPostofficeRoot = .Value
                Else
                    ' Falls back to the default layout, for example D:\Data\POSTOFFICES\Sales for
                    ' a postoffice named Sales.
                    GetPostofficeRoot = GetMailRoot() & "\" & Postoffice
                End If
            End With

            oSystem = Nothing

        Else

            GetPostofficeRoot = GetMailRoot() & "\" & Postoffice

        End If

    End Function

End Module
