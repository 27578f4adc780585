''' <summary>
''' Class-level Dim fields are private, so they are reachable only inside this class.
''' </summary>
Public Class Attachments

    Dim PostOffice As String
    Dim Username As String

    Dim MessageID As String

End Class
