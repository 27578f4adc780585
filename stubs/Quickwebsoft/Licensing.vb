' Stands in for Quickwebsoft.Licensing, the calendar controls' licence registration that
' NetWebMail.Global.Application_Start fills in and calls. It keeps the values it is given and
' grants nothing: SetLicense never throws and never marks anything licensed.

Namespace Quickwebsoft

    Public NotInheritable Class Licensing

        Private Sub New()
        End Sub

        Public Shared Property ProductNumber As String
        Public Shared Property LicenseSerial As String
        Public Shared Property LicenseKey As String
        Public Shared Property LicenseTo As String

        ''' <summary>Accepts the values set above; no licence is checked or granted.</summary>
        Public Shared Sub SetLicense()
        End Sub

    End Class

End Namespace
