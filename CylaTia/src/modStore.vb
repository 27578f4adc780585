''' <summary>
''' Methods and functions for accessing the mail store
''' </summary>
''' <remarks>
''' </remarks>
Module modStore
    ''' <summary>
    ''' Marker file in the mailbox root. Its last write time is the folder-list stamp read by
    ''' MailboxFoldersAreDirty and GetFoldersTimeStamp, and MakeMailboxFoldersDirty rewrites it.
    ''' </summary>
    Private Const MailboxFoldersUpDateTimeStampFile = "_CHANGE.NFY"

    ''' <summary>
    ''' Field order and every SizeConst fix the byte layout the DLL reads and writes, so changing
    ''' either shifts all later fields. Strings are copied as fixed inline buffers, and longer
    ''' values are cut to fit.
    ''' </summary>
    Public Structure IMESSAGEFILETYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Public FolderPath As String
        Public MessageSize As Integer
        Public MessageDateTime As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public MessageID As String
    End Structure

    Public Structure IBLOBTYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Public FileName As String
        <VBFixedString(8192), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8192)> Public Data As String
        Public Size As Integer
    End Structure

    Public Structure IFOLDERTYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Public ParentFolderPath As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Public FolderName As String
        Public FolderSize As Integer
    End Structure

    Public Structure IMESSAGECONTROLTYPE
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Public FolderPath As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public ComputerName As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public DomainName As String
        <VBFixedString(24000), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=24000)> Public Recipients As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Public MsgSender As String
        Public TimeAcquired As Integer
        Public NextSendTime As Integer
        <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Public MessageID As String
        Public NumRetries As Integer
        Public CurrentState As Integer
        <VBFixedString(32), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=32)> Public Priority As String
        <VBFixedString(16), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=16)> Public Status As String

    End Structure

    ' ****************************************************************************************
    ' Actual interface for the mail store provided by the dll.  Generally, C like interfaces
    ' are the easiest to use.
    ' ****************************************************************************************

    Public Declare Function FolderAdd Lib "MEAISP.DLL" (ByRef lpFolder As IFOLDERTYPE) As Integer
    ''' <summary>
    ''' Declare without a charset modifier marshals strings as ANSI. Structures go ByRef, so the DLL
    ''' gets their address and can write results back into them.
    ''' </summary>
    Public Declare Function FolderGet Lib "MEAISP.DLL" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderRemove Lib "MEAISP.DLL" (ByRef lpFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderEdit Lib "MEAISP.DLL" (ByRef lpSourceFolder As IFOLDERTYPE, ByRef lpTargetFolder As IFOLDERTYPE) As Integer
    Public Declare Function FolderFindFirst Lib "MEAISP.DLL" (ByRef lpList As IFOLDERTYPE) As Integer
    Public Declare Function FolderFindNext Lib "MEAISP.DLL" (ByRef lpList As IFOLDERTYPE) As Integer


    Public Declare Function CommandMessageGet Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageSet Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageFindNext Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function CommandMessageFindFirst Lib "MEAISP.DLL" (ByRef MessageCommand As IMESSAGECONTROLTYPE) As Integer
    Public Declare Function MessagesFindNext Lib "MEAISP.DLL" (ByRef MessageFile As IMESSAGEFILETYPE) As Integer
    Public Declare Function MessagesFindFirst Lib "MEAISP.DLL" (ByRef MessageFile As IMESSAGEFILETYPE) As Integer

    ' Helper functions for loading a blob in chunks
    Public Declare Function BLOBGetFirstChunk Lib "MEAISP.DLL" (ByRef BLOB As IBLOBTYPE) As Integer
    Public Declare Function BLOBGetNextChunk Lib "MEAISP.DLL" (ByRef BLOB As IBLOBTYPE) As Integer
    Public Declare Function BLOBGetSize Lib "MEAISP.DLL" (ByRef BLOB As IBLOBTYPE) As Integer


    ' These are admin routines
    Public Declare Function SetCurrentHost Lib "MEAISP.DLL" (ByVal CurrentHost As String) As Integer

    ' This call forces the ISP module to walk the directory structure looking for new users.
    ' External entities like user apps cannot signal the ISP layer to force a scan, so thei
    ' sitiuations where this should be called are (1) after a user is added, otherwise the user
    ' file needs to get created (2) after some MIME parsing is completed on incoming messages
    ' Note that this can be computationally (and I/O bound) expensive - be careful when using it
    Public Declare Function ScanFolders Lib "MEAISP.DLL" (ByVal FolderPath As String, ByVal ReScan As Boolean, ByVal ClearRecent As Boolean) As Integer
    ' Forces the ISP to re-read the address book file.
    Public Declare Function ScanContacts Lib "MEAISP.DLL" (ByVal FolderPath As String, ByVal ReScan As Boolean) As Integer

    ''' <summary>
    ''' Returns true if the indexing of mail folders is turned on
    ''' Done through a regkey value
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function IndexFilesEnabled() As Integer
        Dim lRegkeyValue As Integer
        ' The value is returned unchanged. Callers use CBool, so any nonzero value counts as
        ' enabled.
        lRegkeyValue = GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Index Files Enabled")
        IndexFilesEnabled = lRegkeyValue
    End Function

    ''' <summary>
    ''' Returns true if the index has not been built for a particular folder or if changes have been 
    ''' made to the folder file since the index has been built
    ''' </summary>
    ''' <param name="Postoffice">
    ''' Postoffce on which to operate
    ''' </param>
    ''' <param name="UserName">
    ''' Mailbox on which to operate
    ''' </param>
    ''' <param name="Password">
    ''' Password of mailbox
    ''' </param>
    ''' <param name="RelativeFolderPath">
    ''' Folder path, relative to the root of the postoffice (dont qualify with mail root
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Public Function FolderIsDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer
        Dim FileName As String

        On Error Resume Next

        ' With indexing off the folder always reports dirty, so no cached index is relied on.
        If Not CBool(IndexFilesEnabled()) Then
            FolderIsDirty = 1
            Exit Function
        End If

        ' If the index cache doesnt exists
        FileName = GetMailboxFilePath(Postoffice, UserName, RelativeFolderPath & "\_INDEX.XML")
        ' An empty path means GetMailboxFilePath rejected the folder, and OrElse stops Dir from
        ' being called with it. A missing index means dirty whatever the change marker says, so
        ' this check comes first.
        If Len(FileName) = 0 OrElse Len(Dir(FileName)) <= 0 Then
            ' The index file doesnt exist
            FolderIsDirty = 1
            Exit Function
        End If

        ' Else the file was deleted based on the scanning by the store server
        FileName = GetMailboxFilePath(Postoffice, UserName, RelativeFolderPath & "\_CHANGE.DTY")

        ' The index exists, so the change marker alone decides: present gives 1, absent gives 0.
        If Len(FileName) > 0 AndAlso Len(Dir(FileName)) > 0 Then
            FolderIsDirty = 1
        Else
            FolderIsDirty = 0
        End If

    End Function

    ''' <summary>
    ''' Updates a cache of information about a mailbox folder.  Primary reason for this routine is to keep "seen" 
    ''' indication outside of the index file for efficiency purposes
    ''' </summary>
    ''' <param name="Postoffice">
    ''' Postoffce on which to operate
    ''' </param>
    ''' <param name="UserName">
    ''' Mailbox on which to operate 
    ''' </param>
    ''' <param name="Password">
    ''' Password of mailbox
    ''' </param>
    ''' <param name="RelativeFolderPath">
    ''' Folder path, relative to the root of the postoffice (dont qualify with mail root)
    ''' </param>
    ''' <param name="Action">
    ''' The type of the information being updated (seen, etc)
    ''' </param>
    ''' <param name="MessageList">
    ''' The list of messages within the folder represented by RelativeFolderPath for which the information
    ''' is being updated
    ''' </param>
    ''' <param name="Data">
    ''' Updated information (intentionally vague)
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Public Function UpdateIndexCache(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String, ByVal Action As String, ByVal MessageList As String, ByVal Data As String) As Long


    End Function

    ''' <summary>
    ''' Returns the time stamp (seconds since 1/1/1970) of the passed in folder.  The value
    ''' returned essentially how fresh the index cache was built for the given folder.
    ''' </summary>
    ''' <param name="Postoffice">
    ''' Postoffce on which to operate
    ''' </param>
    ''' <param name="UserName">
    ''' Mailbox on which to operate
    ''' </param>
    ''' <param name="Password">
    ''' Password of mailbox
    ''' </param>
    ''' <param name="RelativeFolderPath">
    ''' Folder path, relative to the root of the postoffice (dont qualify with mail root)
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Public Function GetIndexTimeStamp(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer
        '
        ' This function returns the timestamp that the indexing file was built.
        '
        ' Returns:
        '   The timestamp in seconds since 1/1/1970 (a C++ time_t)
        '

        Dim FileName As String
        Dim TimeStamp As Object

        On Error Resume Next

        FileName = GetMailboxFilePath(Postoffice, UserName, RelativeFolderPath & "\_INDEX.XML")

        On Error Resume Next
        ' A missing file does not raise here; GetLastWriteTimeUtc returns a 1601 UTC date instead.
        ' An empty or invalid path raises, and the result is 0.
        TimeStamp = System.IO.File.GetLastWriteTimeUtc(FileName)

        If Err.Number = 0 Then
            ' DateDiff ignores DateTimeKind, so the 1970 literal is read on the same UTC clock as
            ' the write time. Example: a write one day after the epoch gives 86400. Using local
            ' write time instead would shift every stamp by the UTC offset.
            GetIndexTimeStamp = DateDiff(DateInterval.Second, #1/1/1970#, CType(TimeStamp, Date))
            Exit Function
        End If

        GetIndexTimeStamp = 0

    End Function

    ''' <summary>
    ''' Marks a particular folder as clean by removing the file that denotes it is out of date
    ''' </summary>
    ''' <param name="Postoffice">
    ''' Postoffce on which to operate
    ''' </param>
    ''' <param name="UserName">
    ''' Mailbox on which to operate
    ''' </param>
    ''' <param name="Password">
    ''' Password of mailbox
    ''' </param>
    ''' <param name="RelativeFolderPath">
    ''' Folder path, relative to the root of the postoffice (dont qualify with mail root)
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Public Function MarkFolderAsClean(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer

        Dim FileName As String

        On Error Resume Next

        ' With indexing off nothing is removed; FolderIsDirty reports dirty in that case anyway.
        If Not CBool(IndexFilesEnabled()) Then
            Exit Function
        End If

        FileName = GetMailboxFilePath(Postoffice, UserName, RelativeFolderPath & "\_CHANGE.DTY")

        If Len(FileName) > 0 AndAlso Len(Dir(FileName)) > 0 Then
            ' Removing the marker is what lets FolderIsDirty return 0 while the index exists.
            ' Under Resume Next a failing Kill is skipped, and the result stays 0.
            Kill(FileName)
        End If

    End Function

    ''' <summary>
    ''' Marks a particular folder as dirty so that the system knows to rebuild the index cache. Path
    ''' passed it is the full path of the folder, but should be relative to "mailroot" (See FolderIsDirty
    ''' above for an example).  Dont qualify with MailRoot
    ''' </summary>
    ''' <param name="Postoffice">
    ''' Postoffce on which to operate
    ''' </param>
    ''' <param name="UserName">
    ''' Mailbox on which to operate
    ''' </param>
    ''' <param name="Password">
    ''' Password of mailbox
    ''' </param>
    ''' <param name="RelativeFolderPath">
    ''' Folder path, relative to the root of the postoffice (dont qualify with mail root)
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Public Function MakeFolderDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Integer

        Dim hFile As Short = 0
        Dim WorkingFileName As String

        On Error Resume Next

        ' This replaces the Resume Next above, so any failure jumps to the handler and its error
        ' number is returned. Success returns 0.
        On Error GoTo FileOpenError
        WorkingFileName = GetMailboxFilePath(Postoffice, UserName, RelativeFolderPath & "\_CHANGE.DTY")
        hFile = FreeFile()
        ' Output mode creates the file or empties an existing one. Only its existence and write
        ' time matter, not the text. Indexing being off does not stop this write.
        FileOpen(CInt(hFile), WorkingFileName, OpenMode.Output)
        PrintLine(hFile, "This file denotes that this folder is out of date")
        FileClose(CInt(hFile))
        Exit Function

FileOpenError:

        MakeFolderDirty = Err.Number
        ' Resume Next keeps a failing close from raising out of the handler.
        On Error Resume Next

        ' hFile stays 0 until FreeFile succeeds, so nothing is closed when the failure came first.
        If hFile > 0 Then
            FileClose(CInt(hFile))
        End If

    End Function

    ''' <summary>
    ''' A variant of above, howver passes the whole path, assumed to be qualified with mailroot
    ''' </summary>
    ''' <param name="FullFolderPath">
    ''' </param>
    ''' <remarks>
    ''' </remarks>
    Public Function MakeFolderPathDirty(ByVal FullFolderPath As String) As Long

        Dim hFile As Integer
        Dim WorkingFileName As String

        hFile = 0

        On Error GoTo FileOpenError

        ' The path is used as given and must already include the mail root. Either form gives one
        ' separator: "D:\x\" and "D:\x" both yield "D:\x\_CHANGE.DTY".
        If Right(FullFolderPath, 1) = "\" Then
            WorkingFileName = FullFolderPath & "_CHANGE.DTY"
        Else
            WorkingFileName = FullFolderPath & "\_CHANGE.DTY"
        End If

        hFile = FreeFile()
        FileOpen(hFile, WorkingFileName, OpenMode.Output)
        PrintLine(hFile, "This file denotes that this folder is out of date")
        FileClose(hFile)

        MakeFolderPathDirty = 0

        Exit Function

FileOpenError:

        MakeFolderPathDirty = Err.Number

        On Error Resume Next

        If hFile > 0 Then
            FileClose(hFile)
        End If

    End Function

    Private Function GetPostofficeRootPath(ByVal Postoffice As String) As String
        GetPostofficeRootPath = GetPostofficeRoot(Postoffice)
    End Function

    ''' <summary>
    ''' Builds a path inside one mailbox. It returns an empty string when the result would leave
    ''' that mailbox or a path call throws, and every caller treats an empty result as failure.
    ''' </summary>
    Private Function GetMailboxFilePath(ByVal Postoffice As String, ByVal UserName As String, ByVal RelativePath As String) As String
        Try
            ' GetFullPath resolves "." and ".." segments, so the prefix checks below compare real
            ' locations rather than raw text.
            Dim MailRoot As String = System.IO.Path.GetFullPath(GetPostofficeRootPath(Postoffice) & "\MAILROOT\")
            ' The single trailing backslash makes the prefix check stop at a folder boundary, so
            ' user "bob" cannot reach files under "bobby".
            Dim MailboxRoot As String = System.IO.Path.GetFullPath(MailRoot & UserName).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            ' RelativePath is joined straight after UserName, so it must start with a backslash,
            ' or be empty. A folder "Inbox" would give "bobInbox" and be rejected. Example: user
            ' "bob" and "\Inbox\_INDEX.XML" give MailRoot & "bob\Inbox\_INDEX.XML".
            Dim FullPath As String = System.IO.Path.GetFullPath(MailRoot & UserName & RelativePath)
            ' Case is ignored to match Windows file names. A UserName or folder path whose ".."
            ' climbs out of the mailbox ends here with an empty string.
            If Not MailboxRoot.StartsWith(MailRoot, StringComparison.OrdinalIgnoreCase) OrElse MailboxRoot.Length <= MailRoot.Length OrElse Not FullPath.StartsWith(MailboxRoot, StringComparison.OrdinalIgnoreCase) Then
                Return ""
            End If
            Return FullPath
        Catch
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Returns the marker's write time in seconds since 1970, not a flag. Each rewrite of the
    ''' marker gives a larger value.
    ''' </summary>
    Public Function MailboxFoldersAreDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Long
        '
        ' This file puts a file in the users root directory which is used to denote
        ' a "something has changed since the folder list was queried"
        ' There are two possibilities, the folder list has not been queried (and therefore
        ' dont know what has changed), or something has changed.
        '
        Dim FileName As String
        Dim TimeStamp As Object

        On Error Resume Next

        FileName = GetMailboxFilePath(Postoffice, UserName, "\" & MailboxFoldersUpDateTimeStampFile)

        On Error Resume Next
        TimeStamp = System.IO.File.GetLastWriteTimeUtc(FileName)

        If Err.Number = 0 AndAlso System.IO.File.Exists(FileName) Then
            MailboxFoldersAreDirty = DateDiff(DateInterval.Second, #1/1/1970#, CType(TimeStamp, Date))
            Exit Function
        Else
            On Error Resume Next
            ' When the read raises or the marker is missing, it is written and read again so that a stamp can still
            ' be returned.
            MakeMailboxFoldersDirty(Postoffice, UserName, Password)
            TimeStamp = System.IO.File.GetLastWriteTimeUtc(FileName)
            MailboxFoldersAreDirty = (DateDiff(DateInterval.Second, #1/1/1970#, CType(TimeStamp, Date)))

            Exit Function

        End If

        MailboxFoldersAreDirty = 0

    End Function

    Public Function MakeMailboxFoldersDirty(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Integer

        Dim hFile As Short = 0
        Dim WorkingFileName As String

        On Error Resume Next

        On Error GoTo FileOpenError
        WorkingFileName = GetMailboxFilePath(Postoffice, UserName, "\" & MailboxFoldersUpDateTimeStampFile)
        hFile = FreeFile()
        ' Rewriting the marker moves its write time forward, and that is how a folder-list change
        ' shows up in the stamps read elsewhere in this module.
        FileOpen(CInt(hFile), WorkingFileName, OpenMode.Output)
        PrintLine(hFile, "This file denotes that mailbox folders have been modified or are out of date")
        FileClose(CInt(hFile))
        Exit Function

FileOpenError:

        MakeMailboxFoldersDirty = Err.Number
        On Error Resume Next

        If hFile > 0 Then
            FileClose(CInt(hFile))
        End If

    End Function

    ''' <summary>
    ''' Returns the same stamp as MailboxFoldersAreDirty, typed as Integer. Both write the marker
    ''' when the first read raises.
    ''' </summary>
    Public Function GetFoldersTimeStamp(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String) As Integer
        ' This function returns the time stamp the folder data file was updated.  If
        ' this update is not present or it has been updated, the folder data file is
        ' either recreated, or an indication is given that the system needs to rebuild
        ' the folder information.

        Dim FileName As String
        Dim TimeStamp As Object

        On Error Resume Next

        FileName = GetMailboxFilePath(Postoffice, UserName, "\" & MailboxFoldersUpDateTimeStampFile)

        On Error Resume Next
        TimeStamp = System.IO.File.GetLastWriteTimeUtc(FileName)

        If Err.Number = 0 Then
            GetFoldersTimeStamp = DateDiff(DateInterval.Second, #1/1/1970#, CType(TimeStamp, Date))
            Exit Function
        Else
            On Error Resume Next
            MakeMailboxFoldersDirty(Postoffice, UserName, Password)
            TimeStamp = System.IO.File.GetLastWriteTimeUtc(FileName)
            GetFoldersTimeStamp = DateDiff(DateInterval.Second, #1/1/1970#, CType(TimeStamp, Date))
            Exit Function
        End If

        On Error Resume Next
        GetFoldersTimeStamp = 0

    End Function

End Module
