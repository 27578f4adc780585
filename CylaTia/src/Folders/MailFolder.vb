' Creates, deletes, renames and moves folders in a mailbox store through the native MEAISP
' library. Each public method fills an ISTOREFOLDERTYPE with the postoffice, mailbox and folder
' path, then calls StoreFolderAdd, StoreFolderRemove or StoreFolderEdit. A return of exactly 1
' counts as success. On success it calls MakeMailboxFoldersDirty with the same postoffice, user
' name and password, and the password is used for nothing else here. Any exception is caught and
' reported as False.
Namespace Folders
Public Class MailFolder
    ''' <summary>
    ''' Cache for GetPostofficeRootPath; a non-empty value set here is returned without a lookup.
    ''' </summary>
    Public PostofficeRootPath As String

    ''' <summary>
    ''' The sequential layout must match the native record. Auto in the declarations below selects
    ''' the character set, which also decides how these fixed ByValTStr buffers are marshalled.
    ''' </summary>
    Private Structure ISTOREFOLDERTYPE
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Dim Mailbox As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Dim Postoffice As String
        <VBFixedString(1024), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Dim RelativeFolderPath As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Dim FolderName As String
        Dim FolderSize As Integer
        Dim TotalUnReadMessages As Integer
        Dim TotalNewMessages As Integer
        Dim TotalMessages As Integer
    End Structure
    Private Declare Auto Function StoreFolderAdd Lib "MEAISP.DLL" (ByRef lpStoreFolder As ISTOREFOLDERTYPE) As Integer
    Private Declare Auto Function StoreFolderRemove Lib "MEAISP.DLL" (ByRef lpStoreFolder As ISTOREFOLDERTYPE) As Integer
    Private Declare Auto Function StoreFolderEdit Lib "MEAISP.DLL" (ByRef lpSourceFolder As ISTOREFOLDERTYPE, ByRef lpTargetFolder As ISTOREFOLDERTYPE) As Integer
    ''' <summary>
    ''' Removes the folder at RelativeFolderPath. The root, \inbox, \drafts and \sent items are
    ''' refused case-insensitively without calling the library, which leaves Ret at 0, so the result
    ''' is False.
    ''' </summary>
    Public Function DeleteFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String) As Boolean
        Dim Folder As ISTOREFOLDERTYPE

        Folder.FolderName = ""
        Folder.Mailbox = UserName
        Folder.Postoffice = Postoffice
        Folder.RelativeFolderPath = RelativeFolderPath

        Dim Ret As Integer
        Ret = 0
        Try
            If ((LCase(RelativeFolderPath) <> "\") And (LCase(RelativeFolderPath) <> "\inbox") And (LCase(RelativeFolderPath) <> "\drafts") And (LCase(RelativeFolderPath) <> "\sent items")) Then
                Ret = StoreFolderRemove(Folder)
            End If
            If Ret = 1 Then
                Call MakeMailboxFoldersDirty(Postoffice, UserName, Password)
                DeleteFolder = True
            Else
                DeleteFolder = False
            End If
        Catch E As Exception

            DeleteFolder = False
        End Try
    End Function

    ''' <summary>
    ''' Renames by editing the folder's path: the target keeps everything up to and including the
    ''' last backslash and appends NewFolderName. For \Projects\Old, InStrRev returns 10 and Left
    ''' gives \Projects\, so the target becomes \Projects\New. A path with no backslash gives 0, and
    ''' the target is NewFolderName alone.
    ''' </summary>
    Public Function RenameFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String, ByVal NewFolderName As String) As Boolean
        Dim LeftFolderPath As String
        Dim Ret As Integer
        Ret = 0

        LeftFolderPath = Left(RelativeFolderPath, InStrRev(RelativeFolderPath, "\"))

        Dim SourceFolder As ISTOREFOLDERTYPE
        SourceFolder.FolderName = ""
        SourceFolder.Mailbox = UserName
        SourceFolder.Postoffice = Postoffice
        SourceFolder.RelativeFolderPath = RelativeFolderPath

        Dim TargetFolder As ISTOREFOLDERTYPE
        TargetFolder.FolderName = ""
        TargetFolder.Mailbox = UserName
        TargetFolder.Postoffice = Postoffice
        TargetFolder.RelativeFolderPath = LeftFolderPath & NewFolderName
        Try
            ' The guard covers only the root, \inbox and \drafts. When it refuses, the return
            ' value is never assigned and comes back as the default False.
            If ((LCase(RelativeFolderPath) <> "\") And (LCase(RelativeFolderPath) <> "\inbox") And (LCase(RelativeFolderPath) <> "\drafts")) Then


                Ret = StoreFolderEdit(SourceFolder, TargetFolder)
                If Ret = 1 Then
                    Call MakeMailboxFoldersDirty(Postoffice, UserName, Password)
                    RenameFolder = True
                Else
                    RenameFolder = False
                End If

            End If
        Catch E As Exception

            RenameFolder = False
        End Try
    End Function

    ''' <summary>
    ''' Adds FolderName under ParentRelativeFolderPath; unlike the other operations, no paths are
    ''' refused here.
    ''' </summary>
    Public Function CreateFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal ParentRelativeFolderPath As String, ByVal FolderName As String) As Boolean
        Dim Folder As ISTOREFOLDERTYPE

        Folder.FolderName = FolderName
        Folder.Mailbox = UserName
        Folder.Postoffice = Postoffice
        Folder.RelativeFolderPath = ParentRelativeFolderPath

        Dim Ret As Integer
        Ret = 0
        Try


            Ret = StoreFolderAdd(Folder)
            If Ret = 1 Then
                CreateFolder = True
                ' The result is already True when this refresh runs. An exception from it lands in
                ' Catch and turns the result into False, so a False result does not by itself mean
                ' the store was left unchanged.
                Call MakeMailboxFoldersDirty(Postoffice, UserName, Password)
            Else
                CreateFolder = False
            End If
        Catch E As Exception
            CreateFolder = False
        End Try
    End Function

    ''' <summary>
    ''' Moves a folder with the same StoreFolderEdit call that RenameFolder uses. Here the target
    ''' holds the destination parent path rather than a full renamed path, and FolderName is empty
    ''' in both records. Protected paths and the unassigned-return default behave as in
    ''' RenameFolder.
    ''' </summary>
    Public Function MoveFolder(ByVal Postoffice As String, ByVal UserName As String, ByVal Password As String, ByVal RelativeFolderPath As String, ByVal ParentRelativeFolderPath As String) As Boolean
        Dim Ret As Integer
        Ret = 0

        Dim Folder As ISTOREFOLDERTYPE
        Folder.FolderName = ""
        Folder.Mailbox = UserName
        Folder.Postoffice = Postoffice
        Folder.RelativeFolderPath = RelativeFolderPath

        Dim TargetFolder As ISTOREFOLDERTYPE
        TargetFolder.FolderName = ""
        TargetFolder.Mailbox = UserName
        TargetFolder.Postoffice = Postoffice
        TargetFolder.RelativeFolderPath = ParentRelativeFolderPath
        Try

            If ((LCase(RelativeFolderPath) <> "\") And (LCase(RelativeFolderPath) <> "\inbox") And (LCase(RelativeFolderPath) <> "\drafts")) Then
                Ret = StoreFolderEdit(Folder, TargetFolder)
                If Ret = 1 Then
                    MoveFolder = True
                    Call MakeMailboxFoldersDirty(Postoffice, UserName, Password)
                Else
                    MoveFolder = False
                End If
            End If
        Catch
            MoveFolder = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the cached PostofficeRootPath when it is non-empty; Len treats Nothing as 0.
    ''' Otherwise it looks the root up via GetPostofficeRoot and stores it. Once filled, the cache
    ''' ignores the Postoffice argument. An empty lookup result leaves the cache empty, so the next
    ''' call looks up again.
    ''' </summary>
    Private Function GetPostofficeRootPath(ByVal Postoffice As String) As String
        If Len(PostofficeRootPath) > 0 Then
            GetPostofficeRootPath = PostofficeRootPath
            Exit Function
        End If

        PostofficeRootPath = GetPostofficeRoot(Postoffice)
        GetPostofficeRootPath = PostofficeRootPath

    End Function


End Class
End Namespace
