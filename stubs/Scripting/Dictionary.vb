' Stands in for the Windows Script Runtime's COM class "Scripting.Dictionary" (scrrun.dll), which
' CylaTia's FileUpload creates with CreateObject("Scripting.Dictionary") and uses late-bound:
' CompareMode, Add, Exists and the default Item property (get and set).
' Mono's Interaction.CreateObject finds a ProgId by scanning the calling assembly, then every *.dll and
' *.exe in the application base folder and in the calling assembly's folder, for a concrete class whose
' ProgIdAttribute (or full name) equals the ProgId, ignoring case. So Scripting.dll needs no reference:
' it must sit in bin/ with <hostingEnvironment shadowCopyBinAssemblies="false"/> in web.config (with
' shadow copying, CylaTia.dll runs from a folder of its own), or in the application root folder.

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Namespace Scripting

    ''' <summary>How keys are compared: 0 binary (exact), 1 text (case-insensitive).</summary>
    Public Enum CompareMethod
        BinaryCompare = 0
        TextCompare = 1
    End Enum

    <ProgId("Scripting.Dictionary")>
    <ComVisible(True)>
    Public Class Dictionary

        Private mMode As CompareMethod = CompareMethod.BinaryCompare
        Private mItems As New Dictionary(Of Object, Object)(New KeyComparer(CompareMethod.BinaryCompare))

        ''' <summary>Key comparison; like the COM class it can only change while the dictionary is empty.</summary>
        Public Property CompareMode() As CompareMethod
            Get
                Return mMode
            End Get
            Set(ByVal value As CompareMethod)
                If mItems.Count > 0 Then
                    Throw New InvalidOperationException("CompareMode can only be set while the dictionary is empty.")
                End If
                mMode = value
                mItems = New Dictionary(Of Object, Object)(New KeyComparer(value))
            End Set
        End Property

        ''' <summary>Adds a new key; an existing key is an error, as with the COM class.</summary>
        Public Sub Add(ByVal Key As Object, ByVal Item As Object)
            If mItems.ContainsKey(Key) Then
                Throw New ArgumentException("This key is already associated with an element of this collection.")
            End If
            mItems.Add(Key, Item)
        End Sub

        Public Function Exists(ByVal Key As Object) As Boolean
            Return mItems.ContainsKey(Key)
        End Function

        ''' <summary>Reading a missing key adds it with an empty value, as the COM class does; setting adds or replaces.</summary>
        Default Public Property Item(ByVal Key As Object) As Object
            Get
                Dim value As Object = Nothing
                If Not mItems.TryGetValue(Key, value) Then
                    mItems.Add(Key, Nothing)
                End If
                Return value
            End Get
            Set(ByVal value As Object)
                mItems(Key) = value
            End Set
        End Property

        Private Class KeyComparer
            Implements IEqualityComparer(Of Object)

            Private ReadOnly mText As Boolean

            Public Sub New(ByVal mode As CompareMethod)
                mText = (mode = CompareMethod.TextCompare)
            End Sub

            Private Function Norm(ByVal key As Object) As Object
                If mText AndAlso TypeOf key Is String Then Return DirectCast(key, String).ToUpperInvariant()
                Return key
            End Function

            Public Overloads Function Equals(ByVal x As Object, ByVal y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
                Return Object.Equals(Norm(x), Norm(y))
            End Function

            Public Overloads Function GetHashCode(ByVal obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
                Dim n As Object = Norm(obj)
                If n Is Nothing Then Return 0
                Return n.GetHashCode()
            End Function
        End Class

    End Class

End Namespace
