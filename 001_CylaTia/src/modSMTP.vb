Imports System.Web.Mail
Imports System.web.UI.WebControls


''' <summary>
''' General utility functions
''' </summary>
''' <remarks>
''' </remarks>
Module modSMTP

    ''' <summary>
    ''' Assigns values to SMTPAddress, RecipientName if the input address is valid.
    ''' </summary>
    ''' <param name="RequestData">
    ''' A formatted SMTP address.
    ''' </param>
    ''' <param name="SMTPAddress">
    ''' Pointer to a Strinq to hold the retrieved SMTP address
    ''' </param>
    ''' <param name="RecipientName">
    ''' Pointer to a String to hold the retrieved recipient name
    ''' </param>
    ''' <returns>
    ''' Returns the result of ValidSMTPAddress (-1 if valid, 0 if invalid);
    ''' Returns 0 if SMTP syntax is invalid
    ''' </returns>
    ''' <remarks>
    ''' Sample Input:        RequestData = "Display Name" followed by the address in angle brackets
    ''' </remarks>
    Public Function GetEMailAddress(ByVal RequestData As String, ByRef SMTPAddress As String, ByRef RecipientName As String) As Integer

        Dim OpenSymbol As Integer
        Dim CloseSymbol As Integer
        Dim AddressResult As Integer

        'Assign values to SMTPAddress and/or recipientname is address is valid
        'Returns -1 if valid address (useful only if only testing 
        'for validity must use the SMTPAddress and Recepientname values if asigning
        'to a listitem or gridcombobox, etc. 

        OpenSymbol = InStr(1, RequestData, "<")
        CloseSymbol = InStr(1, RequestData, ">")
        AddressResult = -1

        If OpenSymbol > 0 And CloseSymbol > 0 Then
            'Get data surrounded by brackets
            SMTPAddress = Mid(RequestData, OpenSymbol + 1, CloseSymbol - OpenSymbol - 1)
            AddressResult = ValidSMTPAddress(SMTPAddress)

            'Gets recepient data (delineated by quotes) if it is there 
            OpenSymbol = InStr(1, RequestData, Chr(34))
            ' RecipientName is assigned only when both quotes exist; otherwise it keeps the
            ' caller's value.
            CloseSymbol = InStr(OpenSymbol + 1, RequestData, Chr(34))

            If OpenSymbol > 0 Then
                If CloseSymbol > 0 Then
                    RecipientName = Mid(RequestData, OpenSymbol + 1, CloseSymbol - OpenSymbol - 1)
                Else
                    ' An opening quote without a closing one rejects the whole input, even when
                    ' the address passed.
                    AddressResult = 0
                End If
            End If

        ElseIf OpenSymbol = 0 And CloseSymbol = 0 Then
            'Check for string without angle brackets if test not
            'specifically for valid syntax
            AddressResult = ValidSMTPAddress(SMTPAddress)
        Else
            'Display SMTP format error message
            AddressResult = 0
        End If

        GetEMailAddress = AddressResult

    End Function

    ''' <summary>
    ''' Determine whether an SMTP address contains an @ symbol followed by
    ''' a period
    ''' </summary>
    ''' <param name="SMTPAddress">
    ''' String containing raw SMTP address (no recipient name)
    ''' </param>
    ''' <returns>
    ''' Returns -1 if valid address 
    ''' Returns 0 if isn't valid
    ''' </returns>
    ''' <remarks>
    ''' Sample Input:        SMTPAddress = mailbox@domain
    ''' </remarks>
    Public Function ValidSMTPAddress(ByVal SMTPAddress As String) As Integer
        ' Like's "*" also matches nothing, so "@." passes. The dot must come after the "@", so
        ' "a.b@c" fails. CInt turns True into -1 and False into 0.
        ValidSMTPAddress = CInt(SMTPAddress Like "*@*.*")
    End Function

End Module
