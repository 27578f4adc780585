''' <summary>
''' Holds the licensing constants and a thin wrapper over the native license check in MEAISO.DLL. It
''' also defines enums built from those constants and LanguageTokens, which looks up display text in
''' a tab-separated file. GrantedLicense passes a service number, such as gcMME_SERVICE_POP (10400),
''' straight through. It returns the native integer unchanged. LanguageTokens keeps only the file
''' path and reopens the file on every lookup.
''' </summary>
Public Class Licensing
    'Product Types
    Public Const gcME_LICENSE_EVALUATION = 0
    Public Const gcME_LICENSE_PERPETUAL = 1
    Public Const gcME_LICENSE_SUBSCRIPTION = 2
    Public Const gcME_LICENSE_WEBMAIL = 3
    Public Const gcME_LICENSE_EXPIRED_RECENT = 4        'Post expiry

    'Error return from LicenseGranted
    Public Const gcME_LICENSE_BADPRODUCT = -1
    Public Const gcME_LICENSE_BADVERSION = -2
    Public Const gcME_LICENSE_BADNODE = -3
    Public Const gcME_LICENSE_BADCPU = -4
    Public Const gcME_LICENSE_EXPIRED = -5

    'Service Constants
    Public Const gcMME_SERVICE_WEBMAIL = 10100
    Public Const gcMME_SERVICE_WEBMAIL_ATTACHMENTS = 10101
    Public Const gcMME_SERVICE_WEBADMIN = 10200
    Public Const gcMME_SERVICE_SMTP = 10300
    Public Const gcMME_SERVICE_POP = 10400
    Public Const gcMME_SERVICE_IMAP = 10500
    Public Const gcMME_SERVICE_LS = 10600
    Public Const gcMME_SERVICE_MTA = 10700
    Public Const gcMME_SERVICE_MTA_FILTERS = 10701
    Public Const gcMME_SERVICE_HTTP = 10800
    Public Const gcMME_SERVICE_MAPI = 10900
    Public Const gcMME_SERVICE_PO = 11100

    Private Declare Function LicenseGranted Lib "MEAISO.DLL" (ByVal dwService As Integer) As Integer

    Public Function GrantedLicense(ByVal iService As Integer) As Integer
        GrantedLicense = LicenseGranted(iService)
    End Function
End Class

Public Enum LICENSE_FEATURE
    ''' <summary>
    ''' Equals 10101, the webmail attachments service number.
    ''' </summary>
    WebmailAttachments = Licensing.gcMME_SERVICE_WEBMAIL_ATTACHMENTS
End Enum

Public Enum LICENSE_LIMIT
    ''' <summary>
    ''' Equals 1, the perpetual product type.
    ''' </summary>
    Unlimited = Licensing.gcME_LICENSE_PERPETUAL
End Enum

Public Class LanguageTokens
    Private sTokenFile As String

    Public Sub New(ByVal sFilename As String)
        sTokenFile = sFilename
    End Sub

    ''' <summary>
    ''' Reads the file one line at a time and splits each line on tab. It compares the first field
    ''' to sToken ignoring case and returns the second field of the first match. For example, the
    ''' line "hello&lt;tab&gt;bonjour" with token "HELLO" returns "bonjour". A missing file or no
    ''' match returns sToken unchanged.
    ''' </summary>
    Public Function GetTokenValue(ByVal sToken As String) As String
        On Error GoTo ErrorHandle
        Dim oStream As IO.StreamReader
        Dim sLine As String
        Dim a_sLine() As String

        If IO.File.Exists(sTokenFile) Then
            oStream = IO.File.OpenText(sTokenFile)

            If Not oStream Is Nothing Then
                Do While oStream.Peek <> -1
                    sLine = oStream.ReadLine
                    a_sLine = Split(sLine, vbTab)

                    ' A matching line with no tab splits into one element, so reading a_sLine(1)
                    ' raises an error and control jumps to ErrorHandle.
                    If (LCase(sToken) = LCase(a_sLine(0))) Then
                        oStream.Close()
                        Return (a_sLine(1))
                    End If
                Loop
                oStream.Close()
            End If
        End If

        ' Returning here keeps the normal path from falling through into the handler below.
        Return (sToken)

ErrorHandle:
        ' Logs the token and the error number and description, then clears the error and falls
        ' back to returning the token itself.
        LogAction(CStr(11), "LANGUAGE_TOKENS-GET_TOKEN_VALUE_ERROR", "SYSTEM", "NONE", "Token: " & sToken & " Error(" & Err.Number & "): " & Err.Description, 0, 0)
        Err.Number = 0
        On Error Resume Next
        Return (sToken)
    End Function
End Class
