''' <summary>
''' Wraps folder records, each a parent path, a name and a size, and offers two indexing calls.
''' Record operations copy the public fields into an IFOLDERTYPE, passing both strings through
''' CString. They then call the matching Folder function by reference and return its integer result.
''' The record is copied back with its strings passed through NonCString, so results land in the
''' same fields. FindFirstFolder and FindNextFolder chain through those fields, and SetHost forwards
''' Host to modStore.SetCurrentHost.
''' </summary>
Public Class WMFolders
    Public ParentFolderPath As String
    Public FolderName As String
    Public FolderSize As Integer

    Public Host As String

    Public Function SetHost() As Integer
        SetHost = modStore.SetCurrentHost(Host)
    End Function

    Public Function FindFirstFolder() As Integer
        Dim InFolder As IFOLDERTYPE
        InFolder.ParentFolderPath = CString(ParentFolderPath)
        InFolder.FolderName = CString(FolderName)
        InFolder.FolderSize = FolderSize

        FindFirstFolder = FolderFindFirst(InFolder)

        ParentFolderPath = NonCString(InFolder.ParentFolderPath)
        FolderName = NonCString(InFolder.FolderName)
        FolderSize = InFolder.FolderSize

    End Function

    Public Function FindNextFolder() As Integer
        Dim InFolder As IFOLDERTYPE
        InFolder.ParentFolderPath = CString(ParentFolderPath)
        InFolder.FolderName = CString(FolderName)
        InFolder.FolderSize = FolderSize

        ' FolderFindNext receives the fields exactly as the previous find call left them, after
        ' their round trip through NonCString and back through CString.
        FindNextFolder = FolderFindNext(InFolder)

        ParentFolderPath = NonCString(InFolder.ParentFolderPath)
        FolderName = NonCString(InFolder.FolderName)
        FolderSize = InFolder.FolderSize
    End Function

    Public Function AddFolder() As Integer
        Dim InFolder As IFOLDERTYPE
        InFolder.ParentFolderPath = CString(ParentFolderPath)
        InFolder.FolderName = CString(FolderName)
        InFolder.FolderSize = FolderSize

        AddFolder = FolderAdd(InFolder)
        ParentFolderPath = NonCString(InFolder.ParentFolderPath)
        FolderName = NonCString(InFolder.FolderName)
        FolderSize = InFolder.FolderSize

    End Function

    Public Function GetFolder() As Integer
        Dim InFolder As IFOLDERTYPE
        InFolder.ParentFolderPath = CString(ParentFolderPath)
        InFolder.FolderName = CString(FolderName)
        InFolder.FolderSize = FolderSize

        GetFolder = FolderGet(InFolder)

        ParentFolderPath = NonCString(InFolder.ParentFolderPath)
        FolderName = NonCString(InFolder.FolderName)
        FolderSize = InFolder.FolderSize

    End Function

    Public Function RemoveFolder() As Integer
        Dim InFolder As IFOLDERTYPE
        InFolder.ParentFolderPath = CString(ParentFolderPath)
        InFolder.FolderName = CString(FolderName)
        InFolder.FolderSize = FolderSize

        RemoveFolder = FolderRemove(InFolder)

        ParentFolderPath = NonCString(InFolder.ParentFolderPath)
        FolderName = NonCString(InFolder.FolderName)
        FolderSize = InFolder.FolderSize

    End Function

    ''' <summary>
    ''' The current fields form the target record and the New arguments the replacement. The fields
    ''' are refreshed from the target afterwards, so they keep the old values unless FolderEdit
    ''' rewrote that record.
    ''' </summary>
    Public Function EditFolder(ByVal NewParentFolderPath As String, ByVal NewFolderName As String, ByVal NewFolderSize As Integer) As Integer
        Dim TargetFolder As IFOLDERTYPE
        TargetFolder.ParentFolderPath = CString(ParentFolderPath)
        TargetFolder.FolderName = CString(FolderName)
        TargetFolder.FolderSize = FolderSize

        Dim NewFolder As IFOLDERTYPE
        NewFolder.ParentFolderPath = CString(NewParentFolderPath)
        NewFolder.FolderName = CString(NewFolderName)
        NewFolder.FolderSize = NewFolderSize

        EditFolder = FolderEdit(TargetFolder, NewFolder)

        ParentFolderPath = NonCString(TargetFolder.ParentFolderPath)
        FolderName = NonCString(TargetFolder.FolderName)
        FolderSize = TargetFolder.FolderSize

    End Function

    ''' <summary>
    ''' Only ParentFolderPath is used here, converted by CString; FolderName and FolderSize are
    ''' ignored. The third ScanFolders argument is always False, and ReScan, taken ByRef, is passed
    ''' straight on.
    ''' </summary>
    Public Function IndexFolder(ByRef ReScan As Boolean) As Integer
        Dim TempString As String

        TempString = CString(ParentFolderPath)

        IndexFolder = ScanFolders(TempString, ReScan, False)
    End Function

    ''' <summary>
    ''' Works the same way as IndexFolder but calls ScanContacts, which takes no third argument.
    ''' </summary>
    Public Function IndexContactsFolder(ByRef ReScan As Boolean) As Integer
        Dim Tempstring As String

        Tempstring = CString(ParentFolderPath)

        IndexContactsFolder = ScanContacts(Tempstring, ReScan)
    End Function

End Class
