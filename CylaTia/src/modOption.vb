''' <summary>
''' The scopes and results of the system options, and the session keys that let a second window
''' act for a logged-in mailbox.
''' </summary>
Public Module modOption

    Private ReadOnly m_SessionSecret As Byte() = System.Guid.NewGuid().ToByteArray()

    ''' <summary>
    ''' A key for this post office and mailbox, valid while this application runs.
    ''' </summary>
    Public Function GenerateSessionKey(ByVal Postoffice As String, ByVal Mailbox As String) As String
        Using oHash As New System.Security.Cryptography.HMACSHA256(m_SessionSecret)
            GenerateSessionKey = System.Convert.ToBase64String(oHash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(LCase(Postoffice & "/" & Mailbox))))
        End Using
    End Function

    Public Function ValidateSession(ByVal SessionKey As String, ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
        ValidateSession = Len(SessionKey) > 0 And SessionKey = GenerateSessionKey(Postoffice, Mailbox)
    End Function

End Module

Public Enum OptionScopeEnum
    OptionScope_Account = 1
    OptionScope_Mailbox = 2
End Enum

Public Enum GetSystemOptionType
    Account = 1
    Mailbox = 2
End Enum

Public Enum Option_Category
    OPTION_MAIL_SERVERS = 2
End Enum

Public Enum ResultActionStatus
    Status_Successful = 1
End Enum
