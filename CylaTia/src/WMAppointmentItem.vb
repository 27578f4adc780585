''' <summary>
''' Reads, writes, edits and deletes one stored appointment item of a mailbox. Each call sets up a
''' fresh Appointments.AppointmentItem with Postoffice, Mailbox and an item ID, then moves the item
''' text through its chunk methods. The text is a block of "Name: value" header lines, a blank line
''' (CRLF CRLF), then the body. AddAppointmentItem builds that text; GetAppointmentItem and
''' SetHeader split it back into the Headers and MessageBody fields, and UpdateAppointmentItem
''' writes those two fields back. Postoffice and Mailbox must be set first, and MessageID for every
''' call except GetAppointmentItem, which takes the ID as an argument.
''' </summary>
Public Class WMAppointmentItem

    Public Mailbox As String
    Public Postoffice As String
    Public Subject As String
    Public StartTime As Date
    Public FinishTime As Date
    Public MessageBody As String
    Public Headers As String
    Public MessageID As String
    ''' <summary>
    ''' Offset in minutes, kept as text and passed through CInt as the lMinutes argument, so it must
    ''' hold a whole number.
    ''' </summary>
    Public TimezoneOffset As String = "0"


    Public Function ApplyTimeZoneOffsetToDate(ByVal FixedDate As Date, ByVal TimeOffset As String, ByVal lMinutes As Integer) As Object
        Return modTime.ApplyTimeZoneOffsetToDate(FixedDate, TimeOffset, lMinutes)
    End Function

    Public Function AddAppointmentItem() As Object
        Dim ToRet As Object
        Dim Data As String
        Dim FinishTime As Date
        Dim StartTime As Date
        Dim AppointmentItem As New Appointments.AppointmentItem

        AppointmentItem.Host = ""
        AppointmentItem.SetHost()
        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox
        AppointmentItem.MessageID = MessageID


        ' Times are shifted by the negated TimezoneOffset, the opposite sign to the one WMCalendar
        ' passes when it reads times back; the locals shadow the fields, so Me. picks the
        ' unshifted inputs.
        StartTime = CDate(ApplyTimeZoneOffsetToDate(Me.StartTime, "", CInt(TimezoneOffset) * -1))
        FinishTime = CDate(ApplyTimeZoneOffsetToDate(Me.FinishTime, "", CInt(TimezoneOffset) * -1))

        ' Builds the header, blank line and body layout that GetHeader and GetAppointmentNotes
        ' parse; a 14:05 start on the 3rd of March is written "14:05 03 Mar, " plus the four-digit
        ' year, with the month name from the current culture.
        Data = "Subject: " & Me.Subject & vbCrLf
        Data = Data & "X-StartTime: " & StartTime.ToString("HH:mm dd MMM, yyyy") & vbCrLf
        Data = Data & "X-FinishTime: " & FinishTime.ToString("HH:mm dd MMM, yyyy") & vbCrLf
        Data = Data & vbCrLf
        Data = Data & Me.MessageBody

        AppointmentItem.ItemData = Data

        ' The whole text goes out through the first-chunk write alone, and its result is folded
        ' into 1 or 0.
        If AppointmentItem.AppointmentItemWriteFirstChunk() = 1 Then
            ToRet = 1
        Else
            ToRet = 0
        End If

        AppointmentItem = Nothing

        Return ToRet

    End Function

    Public Function GetAppointmentItem(ByRef MessageFile As String) As Integer
        Dim Data As String
        Dim RetVal As Integer
        Dim AppointmentItem As New Appointments.AppointmentItem

        AppointmentItem.Host = ""
        AppointmentItem.SetHost()
        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox
        ' The item read is the one named by MessageFile; the MessageID field is left as it is.
        AppointmentItem.MessageID = MessageFile

        Data = ""

        If AppointmentItem.AppointmentItemGetFirstChunk() = 1 Then
            Do
                Data = Data & AppointmentItem.ItemData
            Loop While AppointmentItem.AppointmentItemGetNextChunk() = 1

            RetVal = 1

            'Store the headers
            Me.Headers = GetListItem(Data, vbCrLf & vbCrLf, 1)

            'Store the MessageBody
            MessageBody = GetAppointmentNotes(Data)
        Else
            ' On a failed read only MessageBody is cleared; Headers keeps whatever it held before.
            Me.MessageBody = ""
            RetVal = 0
        End If

        AppointmentItem = Nothing

        Return RetVal

    End Function

    Public Function GetHeader(ByVal HeaderName As String) As String
        Dim Data As String
        Dim ToRet As String
        Dim AppointmentItem As New Appointments.AppointmentItem

        AppointmentItem.Host = ""
        AppointmentItem.SetHost()
        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox
        AppointmentItem.MessageID = MessageID

        Data = ""

        ' Only the header block is needed, so reading stops once the text holds a blank line;
        ' GetNextChunk is the left operand of And, so it runs on every pass, and a chunk fetched
        ' after the blank line appears is not appended.
        If AppointmentItem.AppointmentItemGetFirstChunk() = 1 Then
            Do
                Data = Data & AppointmentItem.ItemData
            Loop While AppointmentItem.AppointmentItemGetNextChunk() = 1 And InStr(1, Data, vbCrLf & vbCrLf) <= 0

            ' The value is the text after "Name: " up to the next CR; an unreadable item gives an
            ' empty string.
            ToRet = GetSubString(Data, HeaderName & ": ", vbCr)
        Else
            ToRet = ""
        End If

        AppointmentItem = Nothing

        Return ToRet

    End Function

    Public Function SetHeader(ByVal HeaderName As String, ByVal HeaderValue As String) As Integer
        Dim Data As String
        Dim CurrentHeaderValue As String
        Dim RetVal As Integer
        Dim AppointmentItem As New Appointments.AppointmentItem

        AppointmentItem.Host = ""
        AppointmentItem.SetHost()
        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox
        AppointmentItem.MessageID = MessageID

        Data = ""

        If AppointmentItem.AppointmentItemGetFirstChunk() = 1 Then
            Do
                Data = Data + AppointmentItem.ItemData
            Loop While AppointmentItem.AppointmentItemGetNextChunk() = 1

            RetVal = 1

            'Store the headers
            Headers = GetListItem(Data, vbCrLf & vbCrLf, 1)

            'Store the MessageBody
            MessageBody = GetAppointmentNotes(Data)
        Else
            'There are no Headers
            Headers = ""
            MessageBody = ""
        End If

        'Search for the header name.  If not found, append it to the headers
        'If found, obtain the current header
        If InStr(1, Headers, HeaderName & ": ") <> 0 Then
            ' A CRLF is added so the last header also ends in CR LF and matches as a whole line,
            ' and Left strips it again; e.g. Headers "Subject: A" set to "B" becomes "Subject:
            ' A"+CRLF, is replaced by "Subject: B"+CRLF, then trimmed to "Subject: B".
            CurrentHeaderValue = GetSubString(Headers & vbCrLf, HeaderName & ": ", vbCr)
            Headers = Replace(Headers & vbCrLf, HeaderName & ": " & CurrentHeaderValue & vbCr & vbLf, HeaderName & ": " & HeaderValue & vbCr & vbLf)
            Headers = Left(Headers, Len(Headers) - 2)
        Else
            ' A trailing CRLF on the value is dropped, and the header is put on a new line by a
            ' leading CRLF.
            If Right(HeaderValue, 2) = vbCrLf Then
                Headers = Headers & vbCrLf & HeaderName & ": " & Left(HeaderValue, Len(HeaderValue) - 2)
            Else
                Headers = Headers & vbCrLf & HeaderName & ": " & HeaderValue
            End If
        End If

        AppointmentItem.ItemData = Headers & vbCrLf & vbCrLf & MessageBody

        'Write the Chunk
        If AppointmentItem.AppointmentItemWriteFirstChunk() = 1 Then
            RetVal = 1
        Else
            RetVal = 0
        End If

        AppointmentItem = Nothing

        Return RetVal

    End Function

    ''' <summary>
    ''' Headers and MessageBody are written as they stand, so they must be loaded first (e.g. by
    ''' GetAppointmentItem) or the item is overwritten with whatever they hold.
    ''' </summary>
    Public Function UpdateAppointmentItem() As Integer
        Dim AppointmentItem As New Appointments.AppointmentItem

        AppointmentItem.Host = ""
        AppointmentItem.SetHost()
        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox
        AppointmentItem.MessageID = MessageID

        AppointmentItem.ItemData = Headers & vbCrLf & vbCrLf & MessageBody
        Dim RetVal As Integer
        'Write the Chunk
        If AppointmentItem.AppointmentItemWriteFirstChunk() = 1 Then
            RetVal = 1
        Else
            RetVal = 0
        End If
        AppointmentItem = Nothing

        Return RetVal

    End Function

    Public Function RemoveAppointmentItem() As Integer
        Dim AppointmentItem As New Appointments.AppointmentItem
        Dim RetVal As Integer

        AppointmentItem.Host = ""
        AppointmentItem.SetHost()
        AppointmentItem.Postoffice = Postoffice
        AppointmentItem.Mailbox = Mailbox
        AppointmentItem.MessageID = MessageID

        ' The delete method's result is returned unchanged, not folded to 1 or 0.
        RetVal = AppointmentItem.AppointmentItemDelete()

        AppointmentItem = Nothing

        Return RetVal
    End Function

    Private Function GetAppointmentNotes(ByVal sAppointmentItemData As String) As String
        ' Returns everything after the first blank line, rejoining later parts with the blank
        ' lines Split removed; "H"+CRLF+CRLF+"A"+CRLF+CRLF+"B" gives three parts and returns
        ' "A"+CRLF+CRLF+"B".
        Dim sParts() As String = Split(sAppointmentItemData, vbCrLf & vbCrLf)
        Dim i As Integer
        Dim sMessage As String

        If sParts.Length > 0 Then
            If sParts.Length > 2 Then
                i = 1
                sMessage = ""
                Do
                    If i <> sParts.Length - 1 Then
                        sMessage &= sParts(i) & vbCrLf & vbCrLf
                    Else
                        sMessage &= sParts(i)
                    End If
                    i = i + 1
                Loop While i < sParts.Length
                Return sMessage
            Else
                ' With exactly two parts the second is the body; with one part (no blank line)
                ' sParts(1) raises an error that On Error Resume Next passes over, and sMessage is
                ' returned unassigned.
                On Error Resume Next
                sMessage = sParts(1)
                Return sMessage
            End If
        Else
            Return ""
        End If
    End Function

End Class
