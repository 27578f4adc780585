Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

Module modDirectory

    ' Property Data Types as returned by DirectoryEntry_GetProperty.
    Public Const ME_PROPTYPE_NOTFOUND As Integer = &H0
    Public Const ME_PROPTYPE_STRING As Integer = &H1            ' Ascii (Null terminated string).
    Public Const ME_PROPTYPE_UNIXDATE As Integer = &H2          ' 32Bit UTC number.
    Public Const ME_PROPTYPE_FILETIME As Integer = &H3          ' FILETIME struct (see win32 api).
    Public Const ME_PROPTYPE_ISO8601DATE As Integer = &H4       ' Ascii (Null terminated string), (YYYYMMDDTHHNNSS)
    Public Const ME_PROPTYPE_VBDATESTRING As Integer = &H5     ' Ascii (Null terminated string), containing a VB strftime compatible date string.
    Public Const ME_PROPTYPE_UNIXDATE_STRING As Integer = &H6   ' Ascii (Null terminated string), containing the string representation of an UTC number.
    ''' <summary>
    ''' This is the only type code compared in VB_DirectoryEntry_GetProperty. It is checked against
    ''' the value from DirectoryEntry_GetPropertyType.
    ''' </summary>
    Public Const ME_PROPTYPE_DWORD As Integer = &H7             ' 32bit number
    Public Const ME_PROPTYPE_SZSTRING As Integer = &H8         ' Ascii (Null terminated string).

    ' These are keys for the Address book OAB
    Public Const gc_PRS_DISPLAY_NAME = "PRS_DISPLAYNAME"
    Public Const gc_PRS_EMAIL_ADDRESS = "PRS_EMAIL_ADDRESS"
    Public Const gc_PRS_DLID = "PRS_DLID"

    '
    ' Tag values for me_AddressEntry. These are used as PropName parameters
    ' for DirectoryEntry_SetProperty and DirectoryEntry_GetProperty
    '
    Public Const gc_MEPROP_POSTOFFICE_TAG = "POSTOFFICE"
    Public Const gc_MEPROP_DIRECTORYID_TAG = "DIRECTORYID"
    Public Const gc_MEPROP_DLID_TAG = "DLID"
    Public Const gc_MEPROP_MAILBOX_TAG = "MAILBOX"
    Public Const gc_MEPROP_FOLDER_TAG = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL_TAG = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL_TAG = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME_TAG = "DISPLAYNAME"

    '
    ' Email BNP
    '
    Public Const gc_MEPROP_EMAIL_BNP = "PR_EMAIL_ADDRESS"


    ' item Id
    Public Const gc_PROP_ITEMID = "ME_ITEM_ID"

    '
    ' Properties used through the API
    '
    Public Const gc_PROP_COMPANY_NAME = "PR_COMPANY_NAME"
    ''' <summary>
    ''' This has the same value as gc_MEPROP_EMAIL_BNP, so either constant names the same property.
    ''' </summary>
    Public Const gc_PROP_EMAIL_ADDRESS = "PR_EMAIL_ADDRESS"
    Public Const gc_PROP_BNP_Email1Address = "PR_BNP_Email1Address"
    Public Const gc_PROP_DEPARTMENT_NAME = "PR_DEPARTMENT_NAME"
    Public Const gc_PROP_DISPLAY_NAME = "PR_DISPLAY_NAME"
    Public Const gc_PROP_GIVEN_NAME = "PR_GIVEN_NAME"
    Public Const gc_PROP_MIDDLE_NAME = "PR_MIDDLE_NAME"
    Public Const gc_PROP_NORMALIZED_SUBJECT = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PROP_SUBJECT = "PR_SUBJECT"
    Public Const gc_PROP_SURNAME = "PR_SURNAME"
    Public Const gc_PROP_TITLE = "PR_TITLE"
    Public Const gc_PROP_DISPLAY_NAME_PREFIX = "PR_DISPLAY_NAME_PREFIX"
    Public Const gc_PROP_CELLULAR_TELEPHONE_NUMBER = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PROP_HOME_TELEPHONE_NUMBER = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PROP_OFFICE_TELEPHONE_NUMBER = "PR_OFFICE_TELEPHONE_NUMBER"
    Public Const gc_PROP_STATE_OR_PROVINCE = "PR_STATE_OR_PROVINCE"
    Public Const gc_PROP_COUNTRY = "PR_COUNTRY"
    Public Const gc_PROP_STREET_ADDRESS = "PR_STREET_ADDRESS"
    Public Const gc_PROP_LOCALITY = "PR_LOCALITY"
    Public Const gc_PROP_POSTAL_CODE = "PR_POSTAL_CODE"

    ''' <summary>
    ''' Sums the file lengths in this folder and, recursively, in all its subfolders. For example,
    ''' files of 100 and 200 bytes plus a subfolder holding 50 bytes give 350. Long keeps totals
    ''' above 2 GB from overflowing.
    ''' </summary>
    Public Function DirSize(ByVal d As DirectoryInfo) As Long
        Dim fi As FileInfo
        Dim ParentDir As DirectoryInfo
        Dim Sum As Long
        Dim DirAry() As DirectoryInfo
        Dim FArry() As FileInfo
        On Error GoTo Here

        Sum = 0
        FArry = d.GetFiles
        For Each fi In FArry
            Sum = Sum + fi.Length

        Next
        DirAry = d.GetDirectories
        For Each ParentDir In DirAry

            Sum = Sum + DirSize(ParentDir)
        Next
        DirSize = Sum
        Exit Function
Here:
        On Error Resume Next
        ' Any error, such as access denied, discards the partial sum, so this folder counts as 0.
        ' A parent call still adds its other files and subfolders.
        DirSize = 0
    End Function

    ''' <summary>
    ''' Returns a property as text. The result is always a String and is never Nothing: it is empty
    ''' unless a string is copied below.
    ''' </summary>
    Public Function VB_DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String) As Object
        Dim lRet As Long
        Dim bData() As Byte
        Dim lpResult As IntPtr
        Dim lSize As Integer

        ' The call fills lpResult and lSize. No text is read unless lSize is above 0.
        lRet = DirectoryEntry_GetProperty(ItemKey, PropName, lpResult, lSize)
        If lRet = 0 Then
            VB_DirectoryEntry_GetProperty = ""
        End If
        VB_DirectoryEntry_GetProperty = ""
        If lSize > 0 Then
            Dim ptr As IntPtr
            Dim PropType As Integer = DirectoryEntry_GetPropertyType(PropName)
            ' DWORD properties are not turned into text and come back as an empty string.
            If PropType = ME_PROPTYPE_DWORD Then
            ElseIf lSize > 1 Then
                ReDim bData(lSize - 2)
                ptr = lpResult
                ' Reads ANSI characters up to the first null, so lSize does not limit how much is
                ' read.
                VB_DirectoryEntry_GetProperty = Marshal.PtrToStringAnsi(ptr)
            End If
            ' Must run after the copy above, because the managed string is built from this
            ' native buffer.
            lRet = DirectoryEntry_FreeProperty(lpResult)
        End If
    End Function


    ''' <summary>
    ''' The field order and fixed sizes set the native layout passed to the old functions, so
    ''' changing either breaks that layout. A ByValTStr field holds at most SizeConst - 1 characters
    ''' plus a terminating null. Longer text is cut off.
    ''' </summary>
    Public Structure IDIRECTORYENTRYTYPE
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256), VBFixedString(256)> Public DirectoryEntryID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256), VBFixedString(256)> Public DisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Public Account As String
        Public EntryType As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2048), VBFixedString(2048)> Public DirectoryLocatorID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024), VBFixedString(1024)> Public MailAddress As String
    End Structure

    '
    ' Clear the DirectoryEntry object. Any properties already set will be forgotten
    '
    Public Declare Function DirectoryEntry_Clear Lib "MEAIDP.DLL" () As Integer


    Public Declare Function Directory_CreateEntry Lib "MEAIDP.DLL" () As Integer

    '
    ' Initiate editing of an existing directory entry
    '
    Public Declare Function Directory_OpenEntry Lib "MEAIDP.DLL" (ByRef ItemKey As String, ByRef XMLParams As String) As Integer

    '
    ' Set a property value for the selected or created directory entry
    ' 
    Public Declare Function DirectoryEntry_SetProperty Lib "MEAIDP.DLL" (ByRef ItemKey As String, ByRef PropName As String, ByRef PropValue As String) As Integer

    '
    ' Get a property value for the current directory entry.
    ' 
    Public Declare Function DirectoryEntry_GetProperty Lib "MEAIDP.DLL" (ByVal ItemKey As String, ByVal PropName As String, ByRef Result As IntPtr, ByRef ResultSize As Integer) As Integer

    '
    ' Deallocate any memory returned by DirectoryEntry_GetProperty.
    '
    Public Declare Function DirectoryEntry_FreeProperty Lib "MEAIDP.DLL" (ByVal lpResult As IntPtr) As Integer

    '
    ' Get the type of a property.
    '
    Public Declare Function DirectoryEntry_GetPropertyType Lib "MEAIDP.DLL" Alias "GetPropertyType" (ByVal PropName As String) As Integer

    '
    ' Generate the directory locator ID from primary keys
    '
    Public Declare Function Generate_DirectoryLocatorID Lib "MEAIDP.DLL" (ByRef ItemKey As String, ByRef XMLParams As String) As Integer

    '
    ' Commit changes to the underlying directory file/s.
    '
    Public Declare Function DirectoryEntry_Commit Lib "MEAIDP.DLL" () As Integer

    '
    ' Selects the directory entry specified in the URI
    '
    Public Declare Function Directory_SelectEntry Lib "MEAIDP.DLL" (ByRef URI As String, ByRef XMLParams As String) As Integer

    '
    ' clear filter
    '
    Public Declare Function Directory_ClearFilter Lib "MEAIDP.DLL" () As Integer

    '
    ' Get directory entry
    '
    Public Declare Function Directory_GetEntry Lib "MEAIDP.DLL" () As Integer

    '
    ' Set filter properties as used for Directory find operations.
    '
    Public Declare Function Directory_SetFilterProperty Lib "MEAIDP.DLL" (ByVal PropName As String, ByVal PropValue As String) As Integer

    '
    ' Perform the FindFirstEntry operation
    '
    Public Declare Function Directory_FindFirstEntry Lib "MEAIDP.DLL" () As Integer

    '
    ' Perform a FindNextEntry operation.
    '
    Public Declare Function Directory_FindNextEntry Lib "MEAIDP.DLL" () As Integer

    Public Declare Function Directory_DeleteEntry Lib "MEAIDP.DLL" (ByRef ItemKey As String, ByRef XMLParams As String) As Integer

    Public Declare Function Directory_SinkFindFirstEntry Lib "MEAIDP.DLL" () As Integer
    Public Declare Function Directory_SinkFindNextEntry Lib "MEAIDP.DLL" () As Integer
    Public Declare Function Directory_SinkFindClose Lib "MEAIDP.DLL" () As Integer

    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As Integer, ByVal Source As Integer, ByVal Length As Integer)

#Region "Old Functions"
    Public Declare Function SetCurrentHost Lib "MEAIDP.DLL" (ByRef CurrentHost As String) As Integer
    Public Declare Function DirectoryGet Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryFindFirst Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryFindNext Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryAdd Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryEdit Lib "MEAIDP.DLL" (ByRef TargetDirectory As IDIRECTORYENTRYTYPE, ByRef NewDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function DirectoryRemove Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer
    Public Declare Function SetPosition Lib "MEAIDP.DLL" (ByVal CurrentHost As Integer) As Integer
    Public Declare Function GetLength Lib "MEAIDP.DLL" (ByRef lpDirectory As IDIRECTORYENTRYTYPE) As Integer

#End Region
End Module
