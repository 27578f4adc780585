''' <summary>
''' An address map of a post office: mail for SourceAddress ("[SMTP:jo@example.com]") is
''' delivered to DestinationAddress ("[SF:po/jo]"). FindFirstAddressMap and FindNextAddressMap
''' walk, through MEAIAM.DLL, the maps that match the fields filled in; 1 means one was found and
''' its values are in the fields.
''' </summary>
Public Class AddressMap

    Private Structure IADDRESSMAPTYPE
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Account As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Dim SourceAddress As String
        <VBFixedString(512), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=512)> Dim DestinationAddress As String
        <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Dim Scope As String
    End Structure

    Private Declare Function AddressMapFindFirst Lib "MEAIAM.DLL" (ByRef lpAddressMap As IADDRESSMAPTYPE) As Integer
    Private Declare Function AddressMapFindNext Lib "MEAIAM.DLL" (ByRef lpAddressMap As IADDRESSMAPTYPE) As Integer

    Public Account As String
    Public SourceAddress As String
    Public DestinationAddress As String
    Public Scope As String

    Public Function FindFirstAddressMap() As Integer
        Dim InMap As IADDRESSMAPTYPE = ToRecord()
        FindFirstAddressMap = AddressMapFindFirst(InMap)
        FromRecord(InMap)
    End Function

    ''' <summary>
    ''' Continues the search of the last FindFirstAddressMap with the same key fields.
    ''' </summary>
    Public Function FindNextAddressMap() As Integer
        Dim InMap As IADDRESSMAPTYPE = ToRecord()
        FindNextAddressMap = AddressMapFindNext(InMap)
        FromRecord(InMap)
    End Function

    Private Function ToRecord() As IADDRESSMAPTYPE
        ToRecord.Account = Account
        ToRecord.SourceAddress = SourceAddress
        ToRecord.DestinationAddress = DestinationAddress
        ToRecord.Scope = Scope
    End Function

    Private Sub FromRecord(ByRef Record As IADDRESSMAPTYPE)
        Account = Record.Account
        SourceAddress = Record.SourceAddress
        DestinationAddress = Record.DestinationAddress
        Scope = Record.Scope
    End Sub

End Class
