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

        If OpenSymbol > 0 And CloseSymbol > OpenSymbol Then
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
            SMTPAddress = RequestData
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

    ''' <summary>
    ''' The entries of a header address list, separated by tabs. Commas and semicolons inside quotes
    ''' or angle brackets do not separate entries.
    ''' </summary>
    Public Function SplitAddresses(ByVal AddressList As String) As String
        Dim oEntries As New System.Collections.Generic.List(Of String)
        Dim oEntry As New System.Text.StringBuilder
        Dim bQuoted As Boolean
        Dim bBracket As Boolean
        Dim sChar As Char

        For Each sChar In AddressList & ","
            If sChar = Chr(34) Then
                bQuoted = Not bQuoted
            ElseIf sChar = "<" Or sChar = ">" Then
                bBracket = (sChar = "<")
            ElseIf (sChar = "," Or sChar = ";") And Not bQuoted And Not bBracket Then
                If Len(Trim(oEntry.ToString())) > 0 Then oEntries.Add(Trim(oEntry.ToString()))
                oEntry.Length = 0
                Continue For
            End If
            oEntry.Append(sChar)
        Next
        SplitAddresses = Join(oEntries.ToArray(), vbTab)
    End Function

    ''' <summary>
    ''' The bare address of an entry such as "Name" &lt;jo@example.com&gt;.
    ''' </summary>
    Public Function GetAddressPart(ByVal Address As String) As String
        Dim lOpen As Integer = InStrRev(Address, "<")
        Dim lClose As Integer

        If lOpen = 0 Then Return Trim(Replace(Address, Chr(34), ""))
        lClose = InStr(lOpen, Address, ">")
        If lClose = 0 Then lClose = Len(Address) + 1
        GetAddressPart = Trim(Mid(Address, lOpen + 1, lClose - lOpen - 1))
    End Function

    ''' <summary>
    ''' The display name of an address entry, without quotes; the address itself when it has none.
    ''' </summary>
    Public Function GetAddressAliasPart(ByVal Address As String) As String
        Dim lOpen As Integer = InStr(Address, "<")

        If lOpen > 1 Then GetAddressAliasPart = Trim(Replace(Left(Address, lOpen - 1), Chr(34), ""))
        If Len(GetAddressAliasPart) = 0 Then GetAddressAliasPart = GetAddressPart(Address)
    End Function

    ''' <summary>
    ''' The address of a typed address such as [SMTP:jo@example.com].
    ''' </summary>
    Public Function StripAddress(ByVal Address As String) As String
        StripAddress = Address
        If Left(Address, 1) = "[" And Right(Address, 1) = "]" And InStr(Address, ":") > 0 Then
            StripAddress = Mid(Address, InStr(Address, ":") + 1, Len(Address) - InStr(Address, ":") - 1)
        End If
    End Function

    ''' <summary>
    ''' The addresses mapped to a mailbox, each as "[SMTP:address]," in one string.
    ''' </summary>
    Public Function GetMailboxAddressMaps(ByVal Postoffice As String, ByVal User As String) As String
        Dim oMap As New AddressMap
        Dim lResult As Integer

        GetMailboxAddressMaps = ""
        oMap.Account = Postoffice
        oMap.DestinationAddress = "[SF:" & Postoffice & "/" & User & "]"
        lResult = oMap.FindFirstAddressMap()
        While lResult = 1
            GetMailboxAddressMaps &= oMap.SourceAddress & ","
            oMap.Account = Postoffice
            oMap.DestinationAddress = "[SF:" & Postoffice & "/" & User & "]"
            oMap.SourceAddress = ""
            oMap.Scope = ""
            lResult = oMap.FindNextAddressMap()
        End While
    End Function

End Module
