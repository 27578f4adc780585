Option Compare Text

Imports System.IO

Public Class FileUpload

#Region "Structures"
    Private poFormDetails As UploadFormDetails
#End Region

#Region "Private Variables"

    Private psPath As String            'Full Path to a Folder
    Private psSaveAs As String          'Full Path where to save file to
    Private sData As String
    Private poSavedRequest                'Dictionary Object
    Private psUserFileName As String    'Name of File given by user code
    Private plFileStart As Integer      'Start of the File information
    Private plFileEnd As Integer
    Private pbNoFileName As Boolean
    Private pbNoFileContents As Boolean
    Private pbytArrContents() As Byte   'Contents of the file
    Private pbytArrInput() As Byte
    Private psError As String
#End Region

#Region "Constants"
    Private Const TextCompare As Short = 1
    Private Const HTTP_DELIMITER As String = "-----------------------------"
    Private FORM_DATA As String = "Content-Disposition: form-data; name="""
#End Region

#Region "API Declarations"
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef hpvDest As Long, ByRef hpvSource As Long, ByVal cbCopy As Integer)
#End Region

#Region "Properties"
    'The full path to the folder to save the file to.
    Public Property Path() As String
        Get
            Dim sPath As String
            ' An empty path falls back to the executing assembly's folder through
            ' ResolveFileName.
            If psPath = "" Then
                ResolveFileName(sPath)
                Path = psPath
            Else
                Path = psPath
            End If
        End Get
        Set(ByVal Value As String)
            'put a "\" on passed value if it is not already there
            If Right(Value, 1) <> "\" Then
                ' The trailing backslash lets ResolveFileName join Path and the file name
                ' directly.
                Value = Value & "\"
            End If
            psPath = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Dim sFullPath As String
            If psSaveAs = "" Then
                ResolveFileName(sFullPath)
                FileName = psSaveAs
            Else
                FileName = psSaveAs
            End If
        End Get
        Set(ByVal Value As String)
            Dim sTmp As String
            sTmp = Value
            sTmp = Replace(Value, ChrW(10), "")
            If InStr(sTmp, "\") > 0 Then
                'Have saveas with path included - strip it out
                psSaveAs = NameFromFullPath(sTmp)
                Path = PathOnly(sTmp)
            Else
                psSaveAs = TrimStrings(sTmp)
            End If
        End Set
    End Property
    'The Contents of the file's text

    'NEW Implementation 0.2
    Property bytArrContents() As Byte()
        Get
            bytArrContents = pbytArrContents
        End Get
        Set(ByVal Value() As Byte)
            pbytArrContents = Value
        End Set
    End Property

    'The Last Error that occured
    Public ReadOnly Property UploadError() As String
        Get
            UploadError = psError
        End Get
    End Property

    ReadOnly Property FormDetails() As UploadFormDetails
        Get
            ' Created on first use so this property never returns Nothing.
            If poFormDetails Is Nothing Then
                poFormDetails = New UploadFormDetails
            End If
            FormDetails = poFormDetails
        End Get
    End Property

#End Region

#Region "Private Functions and Methods"
    Private Function AppPath() As String
        Dim sPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        If Right(sPath, 1) <> "\" Then
            sPath = sPath & "\"
        End If
        AppPath = sPath
    End Function
    'Function that puts the resolved file name into the FullPath Parm.
    'It also returns true if the path resolves OK or false if not
    Public Function ResolveFileName(ByRef FullPath As String) As Boolean
        If psPath = "" Then
            psPath = AppPath()
        End If
        'Function Resolves the name of the file to save to, passed path is checked
        Dim sTmpName As String, bResult As Boolean, sEmptyPath As String, sFilename As String
        sEmptyPath = psPath
        sFilename = psSaveAs
        ' With no save name set, the leaf of the client's file name is used and stored, so a
        ' folder sent by the browser is dropped and later calls keep the same name.
        If sFilename = "" Then sFilename = LeafName(psUserFileName) : psSaveAs = sFilename
        If Right(psPath, 1) = "\" Then
            'As DIR does not like a trailing back slash, get rid of it.
            sTmpName = Dir(Left(psPath, Len(psPath) - 1), vbDirectory)
        Else
            sTmpName = Dir(psPath, vbDirectory)
        End If
        ' Dir returns an empty string when the folder does not exist. In that case FullPath is
        ' left untouched and only the error text is set.
        If Len(sTmpName) = 0 Then
            bResult = False
        Else
            bResult = True
        End If
        If Not bResult Then
            psError = sEmptyPath & " is an invalid path"
        Else
            FullPath = psPath & sFilename
        End If
        ResolveFileName = bResult
    End Function

    'Gets a File Name from a passed full path name
    Private Function NameFromFullPath(ByRef FullPath As String) As String
        Dim sTmpName As String, sResult As String, iUbound As Short
        If Len(FullPath) = 0 Then Exit Function
        Dim mpPath() As String
        mpPath = Split(FullPath, "\")         'Expand individual parts of the path
        iUbound = UBound(mpPath)
        sTmpName = IIf(iUbound = 0, "", mpPath(iUbound))
        sResult = sTmpName
        NameFromFullPath = sResult
    End Function

    'Gets the last part of a name that may carry a folder path
    Private Function LeafName(ByVal Name As String) As String
        ' Whichever separator comes last wins, for example "C:\x/y.doc" gives "y.doc". With no
        ' separator i stays 0 and the whole name is returned.
        Dim i As Integer = InStrRev(Name, "\")
        If InStrRev(Name, "/") > i Then i = InStrRev(Name, "/")
        LeafName = Mid(Name, i + 1)
    End Function

    'Gets only the path from a full path name
    Private Function PathOnly(ByRef FullPath As String) As String
        Dim sPath As String, sResult As String
        Dim iLBound As Short, iUBound As Short, iCount As Short, mpPath() As String
        mpPath = Split(FullPath, "\")         'Expand individual parts of the path
        iLBound = LBound(mpPath)
        iUBound = UBound(mpPath) - 1      'Last part is the filename
        'build path back up.
        If iUBound >= LBound(mpPath) Then
            For iCount = iLBound To iUBound
                sPath = sPath & mpPath(iCount) & "\"
            Next
        End If

        sResult = sPath
        PathOnly = sResult
    End Function
#End Region

#Region "Public Functions and Methods"
    Public Function Form(ByRef sKey As String) As String
        ' Lookup is case-insensitive; a missing key returns Nothing.
        If poSavedRequest.Exists(sKey) Then
            Form = poSavedRequest(sKey)
        End If
    End Function

    Private Function ByteArrayToString(ByRef bytArray() As Byte) As String
        Dim sTestText As String, i As String
        i = InStr(sTestText, ChrW(0))
        If i > 0 Then
            'Null Terminator found in string
            sTestText = Left(sTestText, i - 1)
        End If
        ByteArrayToString = sTestText
    End Function

    'This function is called automatically as items are posted from the GET
    'it stores all the information into the dictionary object and runtime
    'array
    Private Function AddToForm(ByRef Key As String, ByRef Data As String)
        Dim oFormDetails As UploadFormDetails, lItemIndex As Integer
        Dim s As String, vFormData
        If poFormDetails Is Nothing Then
            poFormDetails = New UploadFormDetails
        End If
        If poSavedRequest.Exists(Key) Then
            poSavedRequest.Item(Key) = poSavedRequest.Item(Key) & ", " & Data
            'Also need to update the details array
            oFormDetails = poFormDetails
            'Get the position of the Key in the RunTime Array
            lItemIndex = oFormDetails.GetItemArrayIndex(Key)
            'Set the value first, as it depends upon the key
            With oFormDetails
                s = poSavedRequest.Item(Key)
                .UpdateItemArray(lItemIndex, s)
                poSavedRequest(Key) = s
            End With
            Exit Function
        Else
            'No Entry present - so add both Dictionary Object, and RunTime
            'Array here.
            poSavedRequest.Add(Key, Data)
            With poFormDetails
                'Increment the count
                .IncrementCount()
                'Add the Key and value to the Runtime array
                .AddKeyValuePair(Key, Data)
            End With
        End If
    End Function

    ''' <summary>
    ''' Strips every character with code 32 or lower, meaning spaces and control characters such
    ''' as CR, LF and tab, from both ends. Input made only of such characters gives "".
    ''' </summary>
    Private Function TrimStrings(ByVal InputString As String) As String
        Dim i As Integer, iLen As Integer, sChar As String, sOutput As String
        sOutput = InputString
        iLen = Len(InputString)         'On Stack
        If iLen > 0 Then
            For i = 1 To iLen
                sChar = Mid(sOutput, i, 1)
                If Asc(sChar) > 32 Then
                    Exit For
                End If
            Next i
            sOutput = Mid(sOutput, i)
            iLen = Len(sOutput)
            If iLen > 0 Then
                For i = iLen To 1 Step -1
                    sChar = Mid(sOutput, i, 1)
                    If Asc(Mid(sOutput, i, 1)) > 32 Then
                        Exit For
                    End If
                Next i
            End If
            sOutput = Left(sOutput, i)
        End If
        TrimStrings = sOutput
    End Function

    ''' <summary>
    ''' Returns False with UploadError set when there is no file name, the contents are empty,
    ''' the folder does not exist, or an I/O error occurs.
    ''' </summary>
    Public Function Save() As Boolean
        'returns true if file save is successfull or false if not
        Dim iFileHandle As Short, sFullPath As String
        On Error GoTo TryAnother
        iFileHandle = FreeFile()
        If pbNoFileName Then
            'There was no filename entered
            psError = "No File was Uploaded"
            Exit Function
        End If
        If pbNoFileContents Then
            'The Contents of the file were empty
            psError = "The Uploaded File is Empty"
            Exit Function
        End If
        If Not ResolveFileName(sFullPath) Then Exit Function
        ' An existing file is deleted first because opening in Binary mode does not truncate,
        ' so a shorter upload would otherwise keep the old file's trailing bytes.
        If Dir(sFullPath) <> "" Then
            On Error Resume Next
            Kill(sFullPath)
            On Error GoTo TryAnother
        End If
        FileOpen(iFileHandle, sFullPath, OpenMode.Binary, OpenAccess.Write)
        'Can't just open the file here - sometimes LOCK Violation under
        'Windows 95 if Kill does not work (or there is no file)
        FilePut(iFileHandle, pbytArrContents)
        'Write contents direct from buffer
        FileClose(iFileHandle)
        Save = True
        Exit Function
TryAnother:
        psError = Err.Description
        On Error Resume Next
        FileClose(iFileHandle)
        'Fatal Error
    End Function

#End Region

#Region "Constructor"
    ''' <summary>
    ''' CompareMode can only be set while the dictionary is empty, so it is set right after
    ''' creation; text mode makes form keys case-insensitive.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        poSavedRequest = CreateObject("Scripting.Dictionary")
        poSavedRequest.CompareMode = TextCompare
    End Sub

#End Region
    Public Function GetFilename(ByRef sPath As String) As String
        On Error Resume Next
        Return System.IO.Path.GetFileName(sPath)
    End Function
End Class
