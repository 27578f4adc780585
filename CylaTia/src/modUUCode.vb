''' <summary>
''' Byte strings and uuencoded lines.
''' </summary>
Module modUUCode

    ''' <summary>
    ''' One character per byte, in array order.
    ''' </summary>
    Public Sub ByteArrayToString(ByVal InArray() As Byte, ByRef OutString As String)
        Dim oText As New System.Text.StringBuilder(InArray.Length)
        Dim bValue As Byte
        For Each bValue In InArray
            oText.Append(ChrW(bValue))
        Next
        OutString = oText.ToString()
    End Sub

    ''' <summary>
    ''' Decodes the data of one uuencoded line (the line without its length character) into
    ''' ByteCount characters, one per byte. Each four characters carry three bytes, six bits each,
    ''' counted from a space (a backquote stands for 0).
    ''' </summary>
    Public Function DecodeString(ByVal Data As String, ByVal ByteCount As Integer) As String
        Dim oText As New System.Text.StringBuilder(ByteCount)
        Dim i As Integer
        Dim j As Integer
        Dim lGroup As Integer

        For i = 1 To Len(Data) Step 4
            lGroup = 0
            For j = 0 To 3
                lGroup = lGroup * 64 + ((Asc(Mid(Data & "````", i + j, 1)) - 32) And 63)
            Next
            For j = 2 To 0 Step -1
                If oText.Length < ByteCount Then oText.Append(ChrW((lGroup >> (8 * j)) And 255))
            Next
        Next
        DecodeString = oText.ToString()
    End Function

End Module
