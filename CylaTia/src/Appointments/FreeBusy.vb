' Fetches free/busy data for a mailbox from the native library MEAICP.DLL. Callers set Mailbox,
' Postoffice, Period, Interval and Sequence first. GetFreeBusyData then copies them into a
' fixed-layout structure and passes it by reference. It returns the native result and copies the
' filled ItemData back into the object.
Imports System.Runtime.InteropServices

Namespace Appointments

    Public Class FreeBusy

        Public Mailbox As String
        Public Postoffice As String
        Public Period As String
        Public Interval As Integer
        Public ItemData As String
        Public ItemDataSize As Integer
        Public Sequence As Integer

        ''' <summary>
        ''' Each string field is marshalled inline at a fixed width of 256, 256, 64 and 8192
        ''' characters, so the structure matches the native layout.
        ''' </summary>
        Structure IFREEBUSYTYPE
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256), VBFixedString(256)> Dim Mailbox As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256), VBFixedString(256)> Dim Postoffice As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64), VBFixedString(64)> Dim Period As String
            Dim Interval As Integer
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8192), VBFixedString(8192)> Dim ItemData As String
            Dim ItemDataSize As Integer
            Dim Sequence As Integer
        End Structure

        Private Declare Function GetFreeBusyData Lib "MEAICP.DLL" Alias "GetFreeBusyData" _
                (ByRef lpFreeBusy As IFREEBUSYTYPE) As Integer

        Public Function GetFreeBusyData() As Integer
            Dim iFB As IFREEBUSYTYPE
            iFB.Postoffice = CString(Postoffice)
            iFB.Mailbox = CString(Mailbox)
            iFB.Period = CString(Period)
            iFB.Interval = Interval
            iFB.Sequence = Sequence

            ' This call passes an argument, so it binds to the one-parameter Declare and not to
            ' this parameterless method.
            GetFreeBusyData = GetFreeBusyData(iFB)

            ' Only ItemData is read back from the structure, so ItemDataSize keeps whatever the
            ' caller set.
            ItemData = NonCString(iFB.ItemData)
        End Function
    End Class
End Namespace
