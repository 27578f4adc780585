Imports System.Runtime.InteropServices


Public Class MailFolders

    Private Declare Function FindFirstFileEx Lib "kernel32" Alias "FindFirstFileExA" _
        (ByVal lpFileName As String, _
         ByVal fInfoLevelId As FINDEX_INFO_LEVELS, _
         ByRef lpFindFileData As Long, _
         ByVal fSearchOp As FINDEX_SEARCH_OPS, _
         ByVal lpSearchFilter As Long, _
         ByVal dwAdditionalFlags As Integer) As Integer

    Private Declare Function FindFirstFile Lib "kernel32" Alias "FindFirstFileA" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Private Declare Function FindNextFile Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Private Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Integer
    Private Declare Function FindClose Lib "kernel32" (ByVal hFindFile As Integer) As Integer

    Private Declare Function FileTimeToLocalFileTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpLocalFileTime As FILETIME) As Integer
    Private Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Integer

    ' Defines
    Const FIND_FIRST_EX_CASE_SENSITIVE As Short = &H1S
    Const MAX_PATH As Short = 260
    Const MAXDWORD As Short = &HFFFFS
    ''' <summary>
    ''' As a Short, &amp;HFFFFS is -1. It widens to the Integer -1 that FindFirstFile returns on
    ''' failure.
    ''' </summary>
    Const INVALID_HANDLE_VALUE As Short = &HFFFFS
    Const FILE_ATTRIBUTE_ARCHIVE As Short = &H20S
    Const FILE_ATTRIBUTE_DIRECTORY As Short = &H10S
    Const FILE_ATTRIBUTE_HIDDEN As Short = &H2S
    Const FILE_ATTRIBUTE_NORMAL As Short = &H80S
    Const FILE_ATTRIBUTE_READONLY As Short = &H1S
    Const FILE_ATTRIBUTE_SYSTEM As Short = &H4S
    Const FILE_ATTRIBUTE_TEMPORARY As Short = &H100S

    ' Enums
    Public Enum FINDEX_INFO_LEVELS
        FindExInfoStandard = 0
        FindExInfoMaxInfoLevel = 1
    End Enum

    Public Enum FINDEX_SEARCH_OPS
        FindExSearchNameMatch = 0
        FindExSearchLimitToDirectories = 1
        FindExSearchLimitToDevices = 2
        FindExSearchMaxSearchOp = 3
    End Enum

    ' ****************************************************** 
    ' Basic Win32 API Type Redefinitions 
    ' ****************************************************** 

    Private Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    Private Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        ''' <summary>
        ''' These fixed sizes of 260 and 14 characters give the layout the ANSI find functions fill
        ''' in. Changing them shifts or truncates cFileName and cAlternate.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH), VBFixedString(260)> Dim cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14), VBFixedString(14)> Dim cAlternate As String
    End Structure

    Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    ' Derived Structures
    Private Structure IFOLDERSTATUSTYPE
        Dim SystemFlag As Integer
        Dim NumDeleted As Integer
        Dim NumDraft As Integer
        Dim NumAnswered As Integer
        Dim NumFlagged As Integer
        Dim FirstUnSeen As Integer
        Dim NumMessages As Integer
        Dim NumSeen As Integer
        Dim NumNew As Integer
        Dim NumRecentMessages As Integer
        Dim NumNewMessages As Integer
        Dim LastUID As Integer
    End Structure

    ' UTILITY API
    Private Declare Function GetCachedStatus Lib "MEAISP.DLL" ( _
    ByVal Postoffice As String, _
    ByVal Mailbox As String, _
    ByVal Folder As String, _
    ByRef lpFolderStatus As IFOLDERSTATUSTYPE) As Integer


    ' **************************************************
    ' End  Win32 API Definitions 
    ' **************************************************



    Public PostofficeRootPath As String
    Public Postoffice As String
    Public UserName As String
    Public Password As String
    Public RelativeFolderPath As String

    ' *******************************************************
    ' Private definitions and functions
    ' *******************************************************
    Private Function StripNulls(ByRef OriginalStr As String) As String
        ' This removes the extra Nulls so comparisons will work
        If (InStr(OriginalStr, vbNullChar) > 0) Then
            OriginalStr = Left(OriginalStr, InStr(OriginalStr, vbNullChar) - 1)
        End If
        StripNulls = OriginalStr
    End Function

    Public Function GetIndexMode() As Integer
        Dim ReturnVal As Integer = 0
        ReturnVal = GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail", "Folders Index Mode")

        GetIndexMode = ReturnVal

    End Function


    REM ***** Recursively Traverse Folder Tree ****** */
    Private Function GetSubFolders(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal PostOfficeRoot As String, ByVal RelativeFolderPath As String, ByRef RS As Object) As Integer

        Dim intFileAttr As Short
        Dim strSubFile As String
        Dim lngFilehandle As Integer
        Dim isubFolders As Integer
        Dim FolderPath As String

        ' First get ourselves out of the recursive subroutine
        ' Check for Post Office Root ie \ or /

        If InStr(1, UCase(RelativeFolderPath), "\PUBLIC") = 1 Then
            If UCase(RelativeFolderPath) = "\PUBLIC" Then
                FolderPath = GetPostofficeRootPath(Postoffice) + "\PUBROOT"
            Else
                FolderPath = GetPostofficeRootPath(Postoffice) + "\PUBROOT\" + Mid(RelativeFolderPath, 8)
            End If
        Else
            FolderPath = GetPostofficeRootPath(Postoffice) + "\MAILROOT\" + UserName + RelativeFolderPath
        End If

        If Right(FolderPath, 1) <> "\" Then
            FolderPath = FolderPath + "\"
        End If

        ' clear buffer
        ' scan for first file
        intFileAttr = INVALID_HANDLE_VALUE
        Dim Buffer As WIN32_FIND_DATA

        lngFilehandle = FindFirstFile(FolderPath + "*", Buffer)

        If lngFilehandle <> INVALID_HANDLE_VALUE Then
            Do While intFileAttr <> 0
                ' get file name string out of fixed length string
                strSubFile = StripNulls(Buffer.cFileName)
                If strSubFile <> "." And strSubFile <> ".." Then
                    If (GetFileAttributes(FolderPath + strSubFile) And FILE_ATTRIBUTE_DIRECTORY) Then
                        RS.AddNew()
                        RS.Fields("PhysicalPath").Value = FolderPath + strSubFile
                        If Right(RelativeFolderPath, 1) = "\" Then
                            RS.Fields("FolderParentRelativePath").Value = RelativeFolderPath
                        Else
                            RS.Fields("FolderParentRelativePath").Value = RelativeFolderPath + "\"
                        End If
                        ' FolderRelativePath is measured from the PostOfficeRoot argument, not
                        ' from the computed FolderPath.
                        RS.Fields("FolderRelativePath").Value = Mid(FolderPath + strSubFile, Len(PostOfficeRoot) + 1)
                        RS.Fields("FolderName").Value = strSubFile
                        RS.Update()

                        isubFolders = GetSubFolders(Postoffice, UserName, Password, PostOfficeRoot, IIf(Right(RelativeFolderPath, 1) = "\", RelativeFolderPath + strSubFile, RelativeFolderPath + "\" + strSubFile), RS)
                    End If
                End If
                ' look for more files
                intFileAttr = FindNextFile(lngFilehandle, Buffer)
            Loop
            ' The find handle is closed only when FindFirstFile succeeded, which is the only case
            ' with a handle to close.
            intFileAttr = FindClose(lngFilehandle)
        End If

    End Function

    Private Function GetSubFoldersEx(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal PostOfficeRoot As String, ByVal RelativeFolderPath As String, ByRef RS As Object) As Integer

        Dim intFileAttr As Short
        Dim strSubFile As String
        Dim lngFilehandle As Integer
        Dim isubFolders As Integer
        Dim FolderPath As String

        ' First get ourselves out of the recursive subroutine
        ' Check for Post Office Root ie \ or /

        If InStr(1, UCase(RelativeFolderPath), "\PUBLIC") = 1 Then
            If UCase(RelativeFolderPath) = "\PUBLIC" Then
                FolderPath = GetPostofficeRootPath(Postoffice) + "\PUBROOT"
            Else
                FolderPath = GetPostofficeRootPath(Postoffice) + "\PUBROOT\" + Mid(RelativeFolderPath, 8)
            End If
        Else
            FolderPath = GetPostofficeRootPath(Postoffice) + "\MAILROOT\" + UserName + RelativeFolderPath
        End If

        If Right(FolderPath, 1) <> "\" Then
            FolderPath = FolderPath + "\"
        End If

        ' clear buffer
        ' scan for first file
        intFileAttr = INVALID_HANDLE_VALUE
        Dim Buffer As WIN32_FIND_DATA

        lngFilehandle = FindFirstFile(FolderPath + "*", Buffer)

        If lngFilehandle <> INVALID_HANDLE_VALUE Then
            Do While intFileAttr <> 0
                ' get file name string out of fixed length string
                strSubFile = StripNulls(Buffer.cFileName)
                If strSubFile <> "." And strSubFile <> ".." Then
                    If (GetFileAttributes(FolderPath + strSubFile) And FILE_ATTRIBUTE_DIRECTORY) Then
                        RS.AddNew()
                        RS.Fields("PhysicalPath").Value = FolderPath + strSubFile
                        If Right(RelativeFolderPath, 1) = "\" Then
                            RS.Fields("FolderParentRelativePath").Value = RelativeFolderPath
                        Else
                            RS.Fields("FolderParentRelativePath").Value = RelativeFolderPath + "\"
                        End If
                        RS.Fields("FolderRelativePath").Value = Mid(FolderPath + strSubFile, Len(PostOfficeRoot) + 1)
                        RS.Fields("FolderName").Value = strSubFile
                        RS.Update()

                        isubFolders = GetSubFoldersEx(Postoffice, UserName, Password, PostOfficeRoot, IIf(Right(RelativeFolderPath, 1) = "\", RelativeFolderPath + strSubFile, RelativeFolderPath + "\" + strSubFile), RS)
                    End If
                End If
                ' look for more files
                intFileAttr = FindNextFile(lngFilehandle, Buffer)
            Loop
            intFileAttr = FindClose(lngFilehandle)
        End If

    End Function

    Private Function GetSubFoldersEx2(ByRef oFSO As Object, ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal PostOfficeRoot As String, ByVal RelativeFolderPath As String, ByRef RS As Object) As Integer


        Dim isubFolders As Integer
        Dim FolderPath As String
        Dim oFolder As Object
        Dim oSubFolder As Object
        ' Errors are skipped. A missing or unreadable folder adds no rows, and the recursion
        ' continues with the next item.
        On Error Resume Next

        FolderPath = PostOfficeRoot + RelativeFolderPath
        If Right(FolderPath, 1) <> "\" Then
            FolderPath = FolderPath + "\"
        End If
        oFolder = oFSO.GetFolder(FolderPath)
        For Each oSubFolder In oFolder.subfolders
            RS.AddNew()
            RS.Fields("PhysicalPath").Value = FolderPath + oSubFolder.Name
            If Right(RelativeFolderPath, 1) = "\" Then
                RS.Fields("FolderParentRelativePath").Value = RelativeFolderPath
            Else
                RS.Fields("FolderParentRelativePath").Value = RelativeFolderPath + "\"
            End If
            RS.Fields("FolderRelativePath").Value = Mid(FolderPath + oSubFolder.Name, Len(PostOfficeRoot) + 1)
            RS.Fields("FolderName").Value = oSubFolder.Name
            RS.Update()

            isubFolders = GetSubFoldersEx2(oFSO, Postoffice, UserName, Password, PostOfficeRoot, IIf(Right(RelativeFolderPath, 1) = "\", RelativeFolderPath + oSubFolder.Name, RelativeFolderPath + "\" + oSubFolder.Name), RS)
        Next

    End Function


    REM ***** Add data to ADO Recordset ****** 
    Public Function AddDataRow(ByRef dt As DataTable, ByVal PostOfficeRoot As String, _
        ByVal Path As String, ByVal RelativeFolderPath As String, ByVal FolderName As String) As Long

        Dim dr As DataRow
        Dim Status As IFOLDERSTATUSTYPE
        Dim result As Integer


        ' Connstruct the DataRow fields
        dr = dt.NewRow

        dr.Item("PhysicalPath") = Path + FolderName

        ' The parent path always ends in "\", so an empty RelativeFolderPath is stored as "\".
        If Right(RelativeFolderPath, 1) = "\" Then
            dr.Item("FolderParentRelativePath") = RelativeFolderPath
        Else
            dr.Item("FolderParentRelativePath") = RelativeFolderPath + "\"
        End If

        ' This is the path after PostOfficeRoot. For example, a root of "C:\PO\MAILROOT\bob" (18
        ' characters) and a path of "C:\PO\MAILROOT\bob\Inbox" give "\Inbox".
        dr.Item("FolderRelativePath") = Mid(Path + FolderName, Len(PostOfficeRoot) + 1)
        dr.Item("FolderName") = FolderName

        ' AddDataRow reads the class fields Postoffice and UserName, which GetFolders sets from its
        ' parameters.
        result = GetCachedStatus(Postoffice, UserName, Mid(Path + FolderName, Len(PostOfficeRoot) + 1), Status)

        If result = 1 Then
            ' only the unread messages
            dr.Item("NumUnReadMessages") = CStr(Status.NumMessages - Status.NumSeen)
            dr.Item("NumMessages") = CStr(Status.NumMessages)
        Else
            dr.Item("NumUnReadMessages") = "0"
            dr.Item("NumMessages") = "0"
        End If

        dt.Rows.Add(dr)

        AddDataRow = 1

    End Function

    Private Function ListEssentialFolders(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal PostOfficeRoot As String, ByVal RelativeFolderPath As String, ByRef dt As DataTable)

        Dim FolderPath As String
        Dim oDir As System.IO.Directory

        If Right(PostOfficeRoot, 1) <> "\" Then
            FolderPath = PostOfficeRoot + RelativeFolderPath
        Else
            ' When the root already ends in "\", the leading backslash of RelativeFolderPath is
            ' dropped so the separator appears once.
            FolderPath = PostOfficeRoot + Mid(RelativeFolderPath, 2, Len(RelativeFolderPath) - 1)
        End If

        If Right(FolderPath, 1) <> "\" Then
            FolderPath = FolderPath + "\"
        End If

        ' Add the essential folders
        AddDataRow(dt, PostOfficeRoot, FolderPath, "\", "Contacts")
        GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, "\Contacts", True, dt)
        AddDataRow(dt, PostOfficeRoot, FolderPath, "\", "Deleted Items")
        GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, "\Deleted Items", True, dt)
        AddDataRow(dt, PostOfficeRoot, FolderPath, "\", "Drafts")
        GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, "\Drafts", True, dt)
        AddDataRow(dt, PostOfficeRoot, FolderPath, "\", "Inbox")
        GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, "\Inbox", True, dt)
        AddDataRow(dt, PostOfficeRoot, FolderPath, "\", "Sent Items")
        GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, "\Sent Items", True, dt)

        If System.IO.Directory.Exists(PostOfficeRoot + "\Junk E-Mail") Then
            AddDataRow(dt, PostOfficeRoot, FolderPath, "\", "Junk E-Mail")
            GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, "\Junk E-Mail", True, dt)
        End If

    End Function

    Private Function IsSpecialFolder(ByVal RelativeFolderPath As String, ByVal FolderName As String) As Boolean
        ' Names are treated as special only at the top level ("", "\" or "/"), ignoring case. A
        ' nested folder named Inbox is listed as usual.
        If RelativeFolderPath = "" Or RelativeFolderPath = "\" Or RelativeFolderPath = "/" Then
            Select Case UCase(FolderName)
                Case "INBOX" : Return True
                Case "CONTACTS" : Return True
                Case "DELETED ITEMS" : Return True
                Case "SENT ITEMS" : Return True
                Case "DRAFTS" : Return True
                Case "JUNK E-MAIL" : Return True
            End Select
        End If
        Return False
    End Function

    Private Function GetSubFoldersEx3(ByRef oDir As System.IO.Directory, ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal PostOfficeRoot As String, ByVal RelativeFolderPath As String, ByVal ExcludeSpecialFolders As Boolean, ByRef dt As DataTable) As Integer

        Dim oDirInfo As System.IO.DirectoryInfo
        Dim isubFolders As Integer
        Dim FolderPath As String

        ' Generates the full physical path
        If Right(PostOfficeRoot, 1) <> "\" Then
            FolderPath = PostOfficeRoot + RelativeFolderPath
        Else
            FolderPath = PostOfficeRoot + Mid(RelativeFolderPath, 2, Len(RelativeFolderPath) - 1)
        End If

        If Right(FolderPath, 1) <> "\" Then
            FolderPath = FolderPath + "\"
        End If

        oDirInfo = New System.IO.DirectoryInfo(FolderPath)

        If IsNothing(oDirInfo) Then
            ' doesnt exist
            Exit Function
        Else
            ' Any error from here on, such as a missing folder or denied access, ends this level's
            ' listing silently. Rows added before the error stay in the table, and the function
            ' returns 0.
            On Error GoTo BailOutRecordSet
            Dim oFolderList() As System.IO.DirectoryInfo = oDirInfo.GetDirectories
            If IsNothing(oFolderList) Then
                ' no subfolers
                Exit Function
            End If
            If ExcludeSpecialFolders Then
                For Each oSubFolder As System.IO.DirectoryInfo In oFolderList
                    If Not IsSpecialFolder(RelativeFolderPath, oSubFolder.Name) Then
                        AddDataRow(dt, PostOfficeRoot, FolderPath, RelativeFolderPath, oSubFolder.Name)
                        ' The child path gets exactly one separator. "\" plus "Work" gives
                        ' "\Work", and "\Inbox" plus "Work" gives "\Inbox\Work". Each row is added
                        ' before its own subfolders, so parents come before children.
                        isubFolders = GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, IIf(Right(RelativeFolderPath, 1) = "\", RelativeFolderPath + oSubFolder.Name, RelativeFolderPath + "\" + oSubFolder.Name), ExcludeSpecialFolders, dt)
                    End If
                Next
            Else
                For Each oSubFolder As System.IO.DirectoryInfo In oFolderList
                    AddDataRow(dt, PostOfficeRoot, FolderPath, RelativeFolderPath, oSubFolder.Name)
                    isubFolders = GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, IIf(Right(RelativeFolderPath, 1) = "\", RelativeFolderPath + oSubFolder.Name, RelativeFolderPath + "\" + oSubFolder.Name), ExcludeSpecialFolders, dt)
                Next
            End If
        End If
        Exit Function
BailOutRecordSet:
    End Function

    Public Function GetFolders(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, _
                 Optional ByVal RelativeFolderPath As String = "\") As DataSet

        Call LogAction(3, "FOLDERS-LIST", Postoffice, UserName, RelativeFolderPath, 0, 0)
        Me.Postoffice = Postoffice
        Me.UserName = UserName

        Dim ds As DataSet
        Dim dt As DataTable
        Dim ori_dt As DataTable
        Dim i As Integer
        Dim oDir As System.IO.Directory

        Dim PostOfficeRoot As String
        Dim FolderBase As String
        Dim InFolderBase As Boolean = True

        If InStr(1, UCase(RelativeFolderPath), "\PUBLIC") = 1 Then
            FolderBase = GetPostofficeRootPath(Postoffice) + "\PUBROOT"
            If UCase(RelativeFolderPath) = "\PUBLIC" Then
                ' Request for the root of the public folder tree
                PostOfficeRoot = GetPostofficeRootPath(Postoffice) + "\PUBROOT"
                RelativeFolderPath = ""
            Else
                ' request for a sub folder in the public tree
                PostOfficeRoot = GetPostofficeRootPath(Postoffice) + "\PUBROOT"
                RelativeFolderPath = Mid(RelativeFolderPath, 8)
            End If
        Else
            ' handle a folder in the users mail directory
            FolderBase = GetPostofficeRootPath(Postoffice) + "\MAILROOT\" + UserName
            ' This rejects a user name that resolves outside MAILROOT, such as one containing
            ' "..\". For public folders InFolderBase starts as True and only the checks below
            ' apply.
            InFolderBase = IsPathWithin(GetPostofficeRootPath(Postoffice) + "\MAILROOT", FolderBase) AndAlso _
                Not IsPathWithin(FolderBase, GetPostofficeRootPath(Postoffice) + "\MAILROOT")
            PostOfficeRoot = GetPostofficeRootPath(Postoffice) + "\MAILROOT\" + UserName
        End If

        ' Both the derived root and the root joined again with RelativeFolderPath must stay under
        ' FolderBase. If either check fails, the returned table has its columns but no rows.
        If InFolderBase Then
            InFolderBase = IsPathWithin(FolderBase, PostOfficeRoot) AndAlso _
                IsPathWithin(FolderBase, PostOfficeRoot + "\" + RelativeFolderPath)
        End If

        ori_dt = New DataTable

        ds = New DataSet("CylaTia")

        dt = New DataTable("Folders")

        ds.Tables.Add(dt)

        ' Add datacolumns to the datatable structure
        dt.Columns.Add("FolderName", GetType(String))
        dt.Columns.Add("PhysicalPath", GetType(String))
        dt.Columns.Add("FolderRelativePath", GetType(String))
        dt.Columns.Add("FolderParentRelativePath", GetType(String))
        dt.Columns.Add("FolderType", GetType(String))
        dt.Columns.Add("HasChildren", GetType(String))
        dt.Columns.Add("NumMessages", GetType(String))
        dt.Columns.Add("NumUnReadMessages", GetType(String))

        ' Populate the dataset with data
        ori_dt = ds.Tables(0)

        ' always list the essential folders even tho permissions may make them non-visible
        ' this saves the WebMail from examining permissions on each folder under the folder root
        ' ie even has they are entitled, there is no need to check them
        ' But to be secure, only the presence of the folder implies that hte user has been granted authority
        ' the permissions in the webmail is to filter out the folders that are unwanted for that user
        ' Use of NTFS permission is discouraged in this implementation since it is not multiplatform. If the
        ' webmail were to expand to other OS then NTFS permissions would be useless
        If InFolderBase Then
            ' The essential folders are added first. The following scan passes True for
            ' ExcludeSpecialFolders, which skips the same names at the top level so they are not
            ' listed twice.
            Call ListEssentialFolders(Postoffice, UserName, Password, PostOfficeRoot, RelativeFolderPath, ori_dt)

            ' now get the rest of the folders
            i = GetSubFoldersEx3(oDir, Postoffice, UserName, Password, PostOfficeRoot, RelativeFolderPath, True, ori_dt)
        End If

        ' return the result
        GetFolders = ds

    End Function

    ''' <summary>
    ''' This returns -1 when all five folders are created. Any error jumps to BailOut and returns 0,
    ''' leaving whatever folders were already made. Junk E-Mail is not created here.
    ''' </summary>
    Public Function InitialiseFolders(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Integer

        Dim storeFolder As New Folders.MailFolder

        Dim PostOfficeRoot As String

        ' get the post office root

        On Error GoTo BailOut

        PostOfficeRoot = GetPostofficeRootPath(Postoffice)
        ' Now create the actual folder structure
        storeFolder.PostofficeRootPath = PostOfficeRoot
        ' Create the system folders
        storeFolder.CreateFolder(Postoffice, UserName, Password, "\", "Contacts")
        storeFolder.CreateFolder(Postoffice, UserName, Password, "\", "Deleted Items")
        storeFolder.CreateFolder(Postoffice, UserName, Password, "\", "Inbox")
        storeFolder.CreateFolder(Postoffice, UserName, Password, "\", "Sent Items")
        storeFolder.CreateFolder(Postoffice, UserName, Password, "\", "Drafts")

        storeFolder = Nothing

        ' no return value for this functions unless there is an error
        ' in which case that error should be thrown

        InitialiseFolders = -1
        Exit Function

BailOut:

    End Function

    ''' <summary>
    ''' Both paths go through GetFullPath first, so ".." segments are resolved before comparing. The
    ''' comparison ignores case and trailing backslashes. A target counts as inside only if it
    ''' equals the base or starts with the base plus "\". For example, "C:\PO\MAILROOT\bob" is not
    ''' inside "C:\PO\MAILROOT\bo".
    ''' </summary>
    Private Function IsPathWithin(ByVal BasePath As String, ByVal FullPath As String) As Boolean
        Dim BaseFull As String = System.IO.Path.GetFullPath(BasePath).TrimEnd(System.IO.Path.DirectorySeparatorChar)
        Dim TargetFull As String = System.IO.Path.GetFullPath(FullPath).TrimEnd(System.IO.Path.DirectorySeparatorChar)
        If String.Compare(TargetFull, BaseFull, True) = 0 Then
            Return True
        End If
        ' A target that is no more than one character longer than the base cannot be a proper
        ' child. Returning here also keeps the prefix compare below within the target's length.
        If TargetFull.Length <= BaseFull.Length + 1 Then
            Return False
        End If
        Return String.Compare(TargetFull, 0, BaseFull + System.IO.Path.DirectorySeparatorChar, 0, BaseFull.Length + 1, True) = 0
    End Function

    Private Function GetPostofficeRootPath(ByVal Postoffice As String) As String
        ' The first root found is cached in the public field and reused for every later call on
        ' this instance, even when a different Postoffice is passed. Setting PostofficeRootPath
        ' beforehand skips the lookup.
        If Len(Me.PostofficeRootPath) > 0 Then
            Return PostofficeRootPath
        Else
            PostofficeRootPath = GetPostofficeRoot(Postoffice)
            Return PostofficeRootPath
        End If
    End Function

    ''' <summary>
    ''' This uses the class fields Postoffice and UserName, which must be set before calling.
    ''' </summary>
    Public Function GetIndexTimeStamp() As Long
        Dim n As Long
        ' ignor the messages in the folder for now - just get the folders timestamp
        n = GetFoldersTimeStamp(Postoffice, UserName, "")
        Return n
    End Function

    ''' <summary>
    ''' Without a TimeStamp (the default -1), this always reports out of date. With one, it reports
    ''' current only when the folders are not dirty and the stored timestamp is nonzero and not
    ''' newer.
    ''' </summary>
    Public Function IndexNeedsUpdating(Optional ByRef TimeStamp As Integer = -1) As Boolean

        ' returns true if the index is out of date
        ' false if ts is the latest version

        Dim FileTime As Object

        IndexNeedsUpdating = True

        ' if they have asked for the timestamp, then check to see if the mailbox is reporting as 
        ' updated
        If CBool(MailboxFoldersAreDirty(Postoffice, UserName, "")) = True Then
            Exit Function
        End If

        ' get the timestamp for the folder list
        If TimeStamp >= 0 Then
            'Retrieve the List timestamp
            FileTime = GetFoldersTimeStamp(Postoffice, UserName, "")
            ' A zero timestamp is treated as out of date even when the dirty flag is clear.
            If FileTime = 0 Then
                ' folder is dirty - this is just in case the dirty indicator missed it
                Exit Function
            End If
            ' When the list is newer, the caller's TimeStamp is replaced by reference with the
            ' newer value, so it can be kept for the next check.
            If FileTime > TimeStamp Then
                ' set the latest time stamp
                TimeStamp = CInt(FileTime)
                Exit Function
            End If
            IndexNeedsUpdating = False
        End If

    End Function

End Class
