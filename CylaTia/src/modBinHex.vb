Option Explicit On

Module modBinHex

    Const BINHEX_table = "!" & Chr(34) & _
                         "#$%&'()*+,-012345689@ABCDEFGHIJKLMNPQRSTUVXYZ[`abcdefhijklmpqr"

    Public Function DecodeBinHexString(ByVal InString As String _
                                       , ByVal Bytes As Integer) As String

        ' From BinHex RFC1741

        Dim InArray() As Byte           ' HYBRID RADIX-64 bytes
        Dim InCounter As Integer        ' INDEX INTO INARRAY
        Dim Result As Integer           ' POSITION OF THE CHARACTER IN THE TABLE
        Dim OUTARRAY() As Byte          ' BYTE ARRAY TO HOLD TRANSLATION

        On Error GoTo ErrHandler

        Dim BitCount As Short = 0       ' HOW MANY BITS HAVE BEEN PUT INTO OUT

        ' FILL THE INARRAY
        ReDim InArray(Len(InString))
        ' Code is sized to the input character count and grows as runs are expanded. The
        ' I <= UBound(Code) checks below keep writes inside it.
        Dim Code(Len(InString)) As Byte
        ' Each character becomes its position in BINHEX_table minus one, a 6-bit value from 0 to
        ' 63. A character not in the table, line breaks included, gives -1. That overflows Byte
        ' and reaches ErrHandler.
        For InCounter = 1 To Len(InString)
            ' FIND BinHex_table index of InString chr InCounter
            Result = InStr(1, BINHEX_table, Mid(InString, InCounter, 1))
            InArray(InCounter - 1) = Result - 1
        Next

        Dim I As Integer                ' INDEX INTO OUTARRAY
        Const FourBits As Short = 3
        Dim NoCheck As Boolean
        Dim Length2 As Integer          ' NUMBER OF BYTES TO TRANSLATE

        ' THE FIRST CHARACTERS GIVE THE LENGTH OF THE HEADER
        InCounter = 0
        ' Four 6-bit values give three bytes. The first is v0*4 + v1\16, the second is (v1 And
        ' 15)*16 + v2\4, and the third is (v2 And 3)*64 + v3. Example: 1,2,3,4 give 4, 32, 196.
        ' This first byte is the header length.
        Length2 = InArray(InCounter) * 4 + InArray(InCounter + 1) \ 16
        ReDim OUTARRAY(Length2 - 1)
        ' Starting at -1 with NoCheck set skips the length byte itself, so OUTARRAY(0) holds the
        ' byte after it.
        I = -1
        InCounter = 0
        NoCheck = True

        While I < Length2
            If Not NoCheck Then
                OUTARRAY(I) = (InArray(InCounter) * 4 + InArray(InCounter + 1) \ 16)
                BitCount = 2
            End If
            If I + 1 < Length2 Then
                ' Or then minus &H30 clears bits 4 and 5, the same as And 15 for a 6-bit value. Or
                ' then minus &H3C below is the same as And 3.
                OUTARRAY(I + 1) = ((InArray(InCounter + 1) Or &H30S) - &H30S) * 16 + (InArray(InCounter + 2) \ 4)
                ' BitCount records which of the three byte positions in the current four-character
                ' group comes next (1, 2 or 3). The later loops resume mid-group from it.
                BitCount = 3
            Else
                BitCount = BitCount + 1
                If BitCount <= FourBits Then Exit While
                BitCount = 1
                Exit While
            End If
            If I + 2 < Length2 Then
                OUTARRAY(I + 2) = ((InArray(InCounter + 2) Or &H3CS) - &H3CS) * 64 + InArray(InCounter + 3)
                BitCount = 1
            Else
                InCounter = InCounter + 4
                BitCount = BitCount + 1
                If BitCount <= FourBits Then Exit While
                BitCount = 1
                Exit While
            End If
            InCounter = InCounter + 4
            If NoCheck Then
                I = I + 3
                NoCheck = False
            Else
                I = I + 3
            End If
            If I = Length2 Then
                BitCount = BitCount + 1
                If BitCount > 3 Then BitCount = 1
            End If
        End While

        Dim ClearText As String         ' OUT TEXT
        Dim HeaderText As String        ' HEADER TEXT
        Dim DataFork As Integer         ' NUMBER OF BYTES IN FORK
        Dim FileMark As Integer         ' INDEX INTO DATA FORK
        Dim DataMax As Integer          ' MAXIMUM INDEX INTO DATA FORK
        Dim NoCode As Boolean
        Dim NoFill As Boolean           ' SET AFTER A RUN LENGTH MARKER

        Call modUUCode.ByteArrayToString(OUTARRAY, HeaderText)

        ' NOW DO THE DATA FORK
        Length2 = 20
        ReDim OUTARRAY(Length2)
        I = 0
        While I < Length2
            If BitCount = 1 And I < Length2 Then
                OUTARRAY(I) = (InArray(InCounter) * 4 + (InArray(InCounter + 1) \ 16))
                I = I + 1
                BitCount = 2
            End If
            If BitCount = 2 Then
                If I >= Length2 Then Exit While
                OUTARRAY(I) = ((InArray(InCounter + 1) Or &H30S) - &H30S) * 16 + (InArray(InCounter + 2) \ 4)
                I = I + 1
                BitCount = 3
            End If
            If BitCount = 3 Then
                If I >= Length2 Then Exit While
                OUTARRAY(I) = ((InArray(InCounter + 2) Or &H3CS) - &H3CS) * 64 + InArray(InCounter + 3)
                I = I + 1
                BitCount = 1
            End If
            InCounter = InCounter + 4
            If NoCheck Then NoCheck = False
        End While

        ' NOW WE HAVE THE BYTES AT THE END OF THE HEADER
        ' CONVERT THEM TO A NUMBER
        Call modUUCode.ByteArrayToString(OUTARRAY, HeaderText)
        ' Bytes 10 to 13 are a big-endian length. Example: 0,0,1,44 give 256 + 44 = 300.
        DataFork = 16777216 * OUTARRAY(10) + 65536 * OUTARRAY(11) + 256 * OUTARRAY(12) + OUTARRAY(13)

        ' PART TWO OF THIS ROUTINE
        ' CONVERT THE RLE STREAM IN INARRAY TO THE OUTPUT STREAM
        NoCode = True
        FileMark = 0
        I = 0
        DataMax = UBound(InArray)
        NoFill = False

        While I < DataFork

            If I <= UBound(Code) Then
                If BitCount = 1 Then
                    Code(I) = (InArray(InCounter) * 4 + ((InArray(InCounter + 1)) \ 16))
                    If NoFill Then
                        NoFill = False
                        ExpandRun(Code, I)
                    Else
                        If Code(I) = &H90 Then NoFill = True
                        I = I + 1
                    End If
                    BitCount = 2
                End If
            End If
            If I <= UBound(Code) Then
                If BitCount = 2 Then
                    Code(I) = (((InArray(InCounter + 1) Or &H30S) - &H30S) * 16 + ((InArray(InCounter + 2) \ 4)))
                    If NoFill Then
                        NoFill = False
                        ExpandRun(Code, I)
                    Else
                        If Code(I) = &H90 Then NoFill = True
                        I = I + 1
                    End If
                    BitCount = 3
                End If
            End If
            If I <= UBound(Code) Then
                If BitCount = 3 Then
                    Code(I) = ((InArray(InCounter + 2) Or &H3CS) - &H3CS) * 64 + InArray(InCounter + 3)
                    If NoFill Then
                        NoFill = False
                        ExpandRun(Code, I)
                    Else
                        If Code(I) = &H90 Then NoFill = True
                        I = I + 1
                    End If
                    BitCount = 1
                End If
            End If
            InCounter = InCounter + 4

            ' Decoding stops when the input runs out, even short of DataFork bytes.
            If InCounter >= DataMax Then Exit While
            If I >= DataFork Then Exit While
        End While ' I < DataFork

        ' FORMATS AND RETURNS THE CLEAR TEXT IN THE FORM OF A
        ' FUNCTION
        Call modUUCode.ByteArrayToString(Code, ClearText)
        ' The result is cut to DataFork characters.
        DecodeBinHexString = Left(ClearText, DataFork)
        Exit Function

' Any error returns Nothing.
ErrHandler:
        Exit Function

    End Function

    ' Code(I) holds the count read after the &H90 marker at Code(I - 1). A count of 0
    ' leaves a literal &H90. Otherwise the byte before the marker appears Count times
    ' in all, and I moves past the copies.
    Private Sub ExpandRun(ByRef Code() As Byte, ByRef I As Integer)
        Dim Count As Integer = Code(I)
        If Count = 0 Then Exit Sub
        ReDim Preserve Code(UBound(Code) + Count)
        Dim K As Integer
        For K = I - 1 To I + Count - 3
            Code(K) = Code(I - 2)
        Next
        I = I + Count - 2
    End Sub

End Module
