''' <summary>
''' A web mail session of a mailbox. The settings pages declare it but use no member of it.
''' </summary>
Public Class Session
End Class
