' Stores form key/value pairs in two parallel arrays that are read with 1-based indexes. Friend
' members let code in the same assembly add pairs, find a key's position and replace a value.
' Count changes only through IncrementCount, not when a pair is added. Option Compare Text makes
' the key comparisons ignore case.
Option Compare Text
Option Explicit On

<System.Runtime.InteropServices.ProgIdAttribute("UploadFormDetails_NET.UploadFormDetails")> Public Class UploadFormDetails

    Private plCount As Integer
    Private psKeys() As String
    Private psItems() As String
    Private pbInitialized As Boolean

    ReadOnly Property Count() As Integer
        Get
            Count = plCount
        End Get
    End Property

    ''' <summary>
    ''' An index below 1 raises error 9. An index past the last slot returns an empty string.
    ''' </summary>
    Public Function Key(ByVal Index As Integer) As String
        If (Index < 1) Then
            Err.Raise(9)
        Else
            If (Index > UBound(psKeys)) Then
                Key = ""
            Else
                Key = psKeys(Index)
            End If
        End If
    End Function

    Public Function Item(ByVal Index As Integer) As String
        If (Index < 1) Then
            Err.Raise(9)
        Else
            If (Index > UBound(psItems)) Then
                Item = ""
            Else
                Item = psItems(Index)
            End If
        End If
    End Function

    Friend Sub IncrementCount()
        plCount = plCount + 1
    End Sub

    ''' <summary>
    ''' The first pair fills slot 1, which the constructor reserves. Each later pair grows both
    ''' arrays by one, so the second pair lands at index 2.
    ''' </summary>
    Friend Sub AddKeyValuePair(ByVal Key As String, ByVal Item As String)
        Dim iIndex As Integer

        If (pbInitialized = False) Then
            psKeys(1) = Key
            psItems(1) = Item
            pbInitialized = True
        Else
            iIndex = UBound(psKeys) + 1
            ReDim Preserve psKeys(iIndex)
            ReDim Preserve psItems(iIndex)
            psKeys(iIndex) = Key
            psItems(iIndex) = Item
        End If
    End Sub

    ''' <summary>
    ''' Returns the first matching index, or 0 when no key matches.
    ''' </summary>
    Friend Function GetItemArrayIndex(ByRef sKey As String) As Integer
        Dim iPosition As Integer

        For iPosition = 1 To UBound(psItems)
            If (psKeys(iPosition) = sKey) Then
                GetItemArrayIndex = iPosition
                Exit Function
            End If
        Next
    End Function

    ''' <summary>
    ''' Has no bounds check, so Index should come from GetItemArrayIndex.
    ''' </summary>
    Friend Sub UpdateItemArray(ByRef Index As Integer, ByRef NewValue As String)
        psItems(Index) = NewValue
    End Sub

    Public Sub New()
        ' Sizes the arrays to slots 0 and 1. Slot 0 is never used.
        ReDim psKeys(1)
        ReDim psItems(1)
    End Sub

End Class
