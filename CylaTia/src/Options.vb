' Reads and writes webmail option settings for a postoffice account and its mailboxes by combining
' registry values with database records reached through SystemOption. GetSystemOption and
' SetSystemOption wrap a new SystemOption object on each call. The permission checks, the
' reply-address lookup and the per-user lookup all query scope 2 with a "postoffice/user" key, and
' they fall back to defaults when nothing is stored. GetOptionValue reads the registry first and
' turns to the database only when the registry holds 2. Most methods use On Error Resume Next, so
' runtime errors are skipped rather than raised to the caller.
Option Strict Off
Option Explicit On

Public Class Options
        ''' <summary>
        ''' A registry value other than 2 is returned as it is. A value of 2 passes the decision to
        ''' the database, and the name is prefixed and hyphenated, so "Show Folders" is looked up as
        ''' "WebMail-Show-Folders".
        ''' </summary>
        Function GetOptionValue(ByVal OptionName As String, ByVal Account As String, ByVal User As String) As Integer
                'This function will get the specified option from the registry.
                Dim lValue As Integer
                Dim sVal As String
                On Error Resume Next
                'First, check the registry for an overriding.
                lValue = GetRegistryLong("SOFTWARE\cylatia\cylatia\Services\webmail\Options", OptionName)
                If lValue = 2 Then
                        ' Scope 1 is keyed by the account alone. An account value of "1" enables
                        ' the option outright.
                        sVal = GetSystemOption(1, Account, "WebMail-" & Replace(OptionName, " ", "-"))
                        If sVal = "1" Then
                                GetOptionValue = 1
                                Exit Function
                        ElseIf sVal = "2" Then
                                ' An account value of "2" defers to the mailbox's own scope 2
                                ' record, keyed "account/user". Only "1" there enables the option.
                                sVal = GetSystemOption(2, Account & "/" & User, "WebMail-" & Replace(OptionName, " ", "-"))
                                If sVal = "1" Then
                                        GetOptionValue = 1
                                        Exit Function
                                End If
                        End If
                        ' This is reached when the account value is empty or is neither "1" nor
                        ' "2", or when the mailbox value is not "1".
                        GetOptionValue = 0
                Else
                        GetOptionValue = lValue
                End If


        End Function
        ''' <summary>
        ''' Account and User are not used. The string comes only from the registry.
        ''' </summary>
        Function GetOptionString(ByVal OptionName As String, ByVal Account As String, ByVal User As String) As String
                On Error Resume Next
                GetOptionString = GetRegistryString("SOFTWARE\cylatia\cylatia\Services\webmail\Options", OptionName)
                Exit Function

        End Function
        Function GetSMTPBadMailAddress() As String
                On Error Resume Next
                GetSMTPBadMailAddress = GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Bad Mail Notification Sender Address")
        End Function

        ''' <summary>
        ''' The parameters are String, so the Integer scope constants that callers pass are
        ''' converted implicitly under Option Strict Off. Scope, Query and ValueName must be set
        ''' before GetOption, whose result is read back from Value.
        ''' </summary>
        Public Function GetSystemOption(ByRef lScope As String, ByRef sQuery As String, ByRef sValueName As String) As String
                'This method simply accesses the SystemOptions class to get the required option string from the
                'database.
                Dim oOption As New SystemOption()
                On Error Resume Next
                oOption.Scope = lScope
                oOption.Query = sQuery
                oOption.ValueName = sValueName
                oOption.GetOption()
                GetSystemOption = oOption.Value
                oOption = Nothing
        End Function
        ''' <summary>
        ''' The function returns True, converted to a String, only when sValue is not Nothing.
        ''' Otherwise no record is written and the return value stays Nothing.
        ''' </summary>
        Public Function SetSystemOption(ByRef lScope As String, ByRef sQuery As String, ByRef sValueName As String, ByRef sValue As String) As String
                'This method simply accesses the SystemOptions class to set the required option string in the
                'database.
                On Error Resume Next
                If Not IsNothing(sValue) Then
                        Dim oOption As New SystemOption()
                        oOption.Scope = lScope
                        oOption.Query = sQuery
                        oOption.ValueName = sValueName
                        oOption.Value = sValue
                        oOption.SetOption()
                        SetSystemOption = True
                        oOption = Nothing
                End If
        End Function


        ''' <summary>
        ''' An empty stored value means the mailbox was not targeted, so sending is allowed. "0"
        ''' denies and "1" allows. Any other non-empty value, such as "yes", leaves the default
        ''' result of False.
        ''' </summary>
        Public Function CanSend(ByVal sPostoffice As String, ByVal sUsername As String) As Boolean
                Const lScope As Integer = 2
                Dim sValue As String
                Dim sQuery As String
                Dim sName As String

                'First, look into the database to see if a mailbox has been specifically targeted.
                sQuery = sPostoffice + "/" + sUsername
                sName = "Webmail-Priv-CanSend"
                sValue = GetSystemOption(lScope, sQuery, sName)
                If Len(sValue) > 0 Then
                        If sValue = "0" Then
                                CanSend = False
                        ElseIf sValue = "1" Then
                                CanSend = True
                        End If
                Else
                        CanSend = True
                End If
        End Function
        ''' <summary>
        ''' Follows the same rules as CanSend, using the value name
        ''' "Webmail-Priv-CanChangePassword".
        ''' </summary>
        Public Function CanChangePassword(ByVal sPostoffice As String, ByVal sUsername As String) As Boolean
                Const lScope As Integer = 2
                Dim sValue As String
                Dim sQuery As String
                Dim sName As String

                'First, look into the database to see if a mailbox has been specifically targeted.
                sQuery = sPostoffice + "/" + sUsername
                sName = "Webmail-Priv-CanChangePassword"
                sValue = GetSystemOption(lScope, sQuery, sName)
                If Len(sValue) > 0 Then
                        'The value is specifically set for the mailbox.
                        If sValue = "0" Then
                                CanChangePassword = False
                        ElseIf sValue = "1" Then
                                CanChangePassword = True
                        End If
                Else
                        CanChangePassword = True
                End If
        End Function
        ''' <summary>
        ''' Follows the same rules as CanSend, using the value name
        ''' "Webmail-Priv-CanConfigureAutoResponder".
        ''' </summary>
        Public Function CanConfigureAutoResponder(ByVal sPostoffice As String, ByVal sUsername As String) As Boolean
                Const lScope As Integer = 2
                Dim sValue As String
                Dim sQuery As String
                Dim sName As String

                'First, look into the database to see if a mailbox has been specifically targeted.
                sQuery = sPostoffice + "/" + sUsername
                sName = "Webmail-Priv-CanConfigureAutoResponder"
                sValue = GetSystemOption(lScope, sQuery, sName)
                If Len(sValue) > 0 Then
                        'The value is specifically set for the mailbox.
                        If sValue = "0" Then
                                CanConfigureAutoResponder = False
                        ElseIf sValue = "1" Then
                                CanConfigureAutoResponder = True
                        End If
                Else
                        CanConfigureAutoResponder = True
                End If
        End Function

        ''' <summary>
        ''' Works through three sources in order: a stored "ReplyAddress" option, then an address
        ''' map that points to this mailbox, then the SMTP bad-mail sender address from the
        ''' registry.
        ''' </summary>
        Public Function GetReplyAddress(ByVal Postoffice As String, ByVal User As String) As String
                Const lScope As String = "2"
                Dim sValue As String
                Dim sQuery As String
                Dim doPO As AddressMap
                Dim sValueName As String

                On Error Resume Next

                sQuery = Postoffice + "/" + User
                sValueName = "ReplyAddress"
                sValue = GetSystemOption(lScope, sQuery, sValueName)
                If Len(sValue) = 0 Then


                        doPO = New AddressMap()
                        With doPO
                                .Account = Postoffice
                                ' The destination has the form "[SF:postoffice/user]". For
                                ' example, postoffice "sales" and user "ann" give
                                ' "[SF:sales/ann]".
                                .DestinationAddress = "[SF:" + Postoffice + "/" + User + "]"
                                .SourceAddress = ""
                                .Scope = ""
                                ' A map counts as found only when FindFirstAddressMap returns 1.
                                ' Its source address is then passed through StripAddress before
                                ' use.
                                If .FindFirstAddressMap() = 1 Then
                                        sValue = StripAddress(.SourceAddress)
                                End If
                        End With


                        doPO = Nothing
                        ' The registry fallback runs only when the map lookup produced nothing
                        ' usable.
                        If Len(sValue) = 0 Then
                                sValue = GetRegistryString("SOFTWARE\cylatia\cylatia\connectors\smtp", "Bad Mail Notification Sender Address")
                        End If
                End If
                GetReplyAddress = sValue
        End Function

        ''' <summary>
        ''' No return type is declared, so the function returns Object. A stored value wins. If
        ''' there is none, a non-empty sAppDefaultVal is used, and otherwise sDefaultVal. For
        ''' example, with nothing stored, an app default of "" and a default of "10", the result is
        ''' "10".
        ''' </summary>
        Public Function GetSingleUserOptionValue(ByVal sAccount As String, ByVal sUser As String, ByVal sOptionName As String, ByVal sDefaultVal As String, Optional ByVal sAppDefaultVal As String = "")

                Const lScope As Integer = 2
                Dim sValue As String
                Dim sQuery As String
                sQuery = sAccount + "/" + sUser
                sValue = GetSystemOption(lScope, sQuery, sOptionName)
                If Len(sValue) > 0 Then
                        GetSingleUserOptionValue = sValue
                Else
                        If Len(sAppDefaultVal) > 0 Then
                                GetSingleUserOptionValue = sAppDefaultVal
                        Else
                                GetSingleUserOptionValue = sDefaultVal
                        End If
                End If
        End Function
End Class
