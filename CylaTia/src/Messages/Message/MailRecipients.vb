' Cleans up and renders recipient strings: one method drops repeated addresses from a delimited
' list, and the other turns a semicolon list of quoted names and angle-bracketed addresses into
' HTML mailto links. Both walk the list item by item with GetFieldCount and GetListItem and
' rebuild the result by appending one item at a time.
Namespace Messages.Message
Public Class MailRecipients
    Public UnResolvedRecipients As String
    Public ResolvedRecipients As String

    ''' <summary>
    ''' AddressList is passed ByRef, so the lowercasing below also changes the caller's variable;
    ''' the result keeps lowercase items in the order they were first seen.
    ''' </summary>
    Public Function GetUniqueAddressList(ByRef AddressList As String) As String
        ' GetUniqueAddressList removes duplicate addresses from a recipeient List

        Dim Recipient As String
        Dim Recipients As String
        Dim Recipient_Delimiter As String
        Dim RecipientCount As Integer

        AddressList = LCase(AddressList)

        ' A single semicolon anywhere makes the whole list semicolon-separated; otherwise commas
        ' are assumed, even for a one-address list.
        If InStr(1, AddressList, ";") > 0 Then
            Recipient_Delimiter = ";"
        Else
            Recipient_Delimiter = ","
        End If

        RecipientCount = GetFieldCount(AddressList, Recipient_Delimiter)
        ' Recipients starts as Nothing, so Len gives 0 and the first unique item is stored without
        ' a leading delimiter; a count of zero returns Nothing.
        For intLoop = 1 To RecipientCount
            Recipient = GetListItem(AddressList, Recipient_Delimiter, intLoop)

            ' An item counts as a duplicate when it already appears as an item followed by a delimiter,
            ' equals the whole list, or ends it. Example: with "a;b" kept, "b" gives InStrRev = 2
            ' = 3 - 1, so it is skipped.
            If InStr(1, Recipients, Recipient_Delimiter & Recipient & Recipient_Delimiter, CompareMethod.Text) >= 1 _
                Or InStr(1, Recipients, Recipient & Recipient_Delimiter, CompareMethod.Text) = 1 _
                Or LCase(Recipients) = LCase(Recipient) _
                Or (InStrRev(Recipients, Recipient_Delimiter & Recipient, -1, CompareMethod.Text) = Len(Recipients) - Len(Recipient) And Len(Recipients) > Len(Recipient)) Then

            Else
                If Len(Recipients) <= 0 Then
                    Recipients = Recipient
                Else
                    Recipients = Recipients & Recipient_Delimiter & Recipient
                End If
            End If
        Next

        GetUniqueAddressList = Recipients

    End Function

    ''' <summary>
    ''' Each item is read as a quoted name followed by an address in angle brackets; the name
    ''' becomes the link text, and the address is used instead when no name is found. Both parts are
    ''' HTML-encoded before being wrapped, and the links are joined with semicolons.
    ''' </summary>
    Public Function HTMLFormatRecipients(ByVal RecipientList As String) As String

        Dim Recipient As String
        Dim DisplayName As String
        Dim Address As String
        Dim FinalRecipients As String
        Dim RecipientCount As Integer
        Dim RecipientDelimiter As String


        RecipientDelimiter = ";"
        RecipientCount = GetFieldCount(RecipientList, RecipientDelimiter)
        For intLoop = 1 To RecipientCount

            ' Reset on every pass because the same variable is reused for the quote character
            ' below; without this reset, the second item would be split on quotes.
            RecipientDelimiter = ";"
            Recipient = GetListItem(RecipientList, RecipientDelimiter, intLoop)

            RecipientDelimiter = Chr(34)
            DisplayName = GetSubString(Recipient, RecipientDelimiter, Chr(34))

            Address = GetSubString(Recipient, "<", ">")

            If Len(DisplayName) <= 0 Then
                DisplayName = Address
            End If

            Address = System.Web.HttpUtility.HtmlEncode(Address)
            DisplayName = System.Web.HttpUtility.HtmlEncode(DisplayName)

            If Len(FinalRecipients) <= 0 Then
                FinalRecipients = "<a href=" & Chr(34) & "mailto:" & Address & Chr(34) & ">" & DisplayName & "</A>"
            Else
                FinalRecipients = FinalRecipients & ";" & "<a href=" & Chr(34) & "mailto:" & Address & Chr(34) & ">" & DisplayName & "</A>"
            End If

        Next intLoop

        HTMLFormatRecipients = FinalRecipients

    End Function

End Class
End Namespace
