''' <summary>
''' A post office (account). GetPostoffice copies the fields into an IPOSTOFFICETYPE, calls
''' MEAIPO.DLL to find the post office by Name, and copies the record back. Status 1 is enabled.
''' </summary>
Public Class Postoffice

    Private Structure IPOSTOFFICETYPE
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Account As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Name As String
        Dim Status As Integer
    End Structure

    Private Declare Function PostofficeGet Lib "MEAIPO.DLL" (ByRef lpPostoffice As IPOSTOFFICETYPE) As Integer

    Public Account As String
    Public Name As String
    Public Status As Integer

    ''' <summary>
    ''' 1 when the post office is found.
    ''' </summary>
    Public Function GetPostoffice() As Integer
        Dim InPostoffice As IPOSTOFFICETYPE

        InPostoffice.Account = Account
        InPostoffice.Name = Name
        InPostoffice.Status = Status

        GetPostoffice = PostofficeGet(InPostoffice)

        Account = InPostoffice.Account
        Name = InPostoffice.Name
        Status = InPostoffice.Status
    End Function

End Class
