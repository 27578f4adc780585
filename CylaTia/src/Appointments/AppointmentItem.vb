' Reads, writes and deletes the data of one appointment item through the external MEAICP library.
' Mailbox, Postoffice and MessageID identify the item and are copied into IAPPOINTMENTITEMTYPE on
' every call. The read wrappers return data in ItemData, and the write wrappers send ItemData.
' Every wrapper except delete copies the library's ItemDataSize back into the field of the same
' name. The first-chunk and next-chunk wrappers differ only in the library function they call; no
' offset is stored here, so any position between calls is kept outside this class.
Option Explicit On 

Namespace Appointments
	Public Class AppointmentItem
		Public Mailbox As String
		Public Postoffice As String
		Public MessageID As String
		Public ItemData As String
        Public Host As String
        Public ItemDataSize As Integer

        Public Structure IAPPOINTMENTITEMTYPE

            <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public Mailbox As String
            <VBFixedString(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)> Public Postoffice As String
            <VBFixedString(64), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=64)> Public MessageID As String
            ''' <summary>
            ''' ItemData is an inline 8192-character buffer, which bounds how much text a single
            ''' call can carry in either direction.
            ''' </summary>
            <VBFixedString(8192), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=8192)> Public ItemData As String
            Public ItemDataSize As Integer

        End Structure

        Private Declare Function SetCurrentHost Lib "MEAICP.DLL" (ByVal CurrentHost As String) As Integer
        ''' <summary>
        ''' These declarations share their names with the public wrappers below. The two are told
        ''' apart only by parameters: the declarations take the structure, and the wrappers take
        ''' nothing.
        ''' </summary>
        Private Declare Function AppointmentItemGetNextChunk Lib "MEAICP.DLL" (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer
        Private Declare Function AppointmentItemGetFirstChunk Lib "MEAICP.DLL" (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer
        Private Declare Function AppointmentItemGetSize Lib "MEAICP.DLL" (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer
        Private Declare Function AppointmentItemGetCurrentOffset Lib "MEAICP.DLL" (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer
        Private Declare Function AppointmentItemWriteFirstChunk Lib "MEAICP.DLL" (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer
        Private Declare Function AppointmentItemWriteNextChunk Lib "MEAICP.DLL" (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer
        Private Declare Function AppointmentItemDelete Lib "MEAICP.DLL" (ByRef lpAppointmentItem As IAPPOINTMENTITEMTYPE) As Integer

        Public Function SetHost() As Integer
            SetHost = SetCurrentHost(Host)
        End Function
        Public Function AppointmentItemGetNextChunk() As Integer
            Dim AppointmentItem As IAPPOINTMENTITEMTYPE

            AppointmentItem.Mailbox = CString(Mailbox)
            AppointmentItem.Postoffice = CString(Postoffice)
            AppointmentItem.MessageID = CString(MessageID)
            ' Resolves to the library declaration because of the structure argument; it is not a
            ' recursive call to this wrapper.
            AppointmentItemGetNextChunk = AppointmentItemGetNextChunk(AppointmentItem)
            ItemDataSize = AppointmentItem.ItemDataSize

            ' ItemData and ItemDataSize are overwritten on each call, so a caller putting the
            ' whole item together must keep each piece before making the next call.
            ItemData = NonCString(AppointmentItem.ItemData)

        End Function
        Public Function AppointmentItemGetFirstChunk() As Integer
            Dim AppointmentItem As IAPPOINTMENTITEMTYPE

            AppointmentItem.Mailbox = CString(Mailbox)
            AppointmentItem.Postoffice = CString(Postoffice)
            AppointmentItem.MessageID = CString(MessageID)
            AppointmentItemGetFirstChunk = AppointmentItemGetFirstChunk(AppointmentItem)
            ItemDataSize = AppointmentItem.ItemDataSize

            ItemData = NonCString(AppointmentItem.ItemData)

        End Function
        ''' <summary>
        ''' Only ItemDataSize is copied back; ItemData keeps its previous value.
        ''' </summary>
        Public Function AppointmentItemGetSize() As Integer
            Dim AppointmentItem As IAPPOINTMENTITEMTYPE

            AppointmentItem.Mailbox = CString(Mailbox)
            AppointmentItem.Postoffice = CString(Postoffice)
            AppointmentItem.MessageID = CString(MessageID)
            AppointmentItemGetSize = AppointmentItemGetSize(AppointmentItem)
            ItemDataSize = AppointmentItem.ItemDataSize

        End Function
        ''' <summary>
        ''' Same pattern as AppointmentItemGetSize: only ItemDataSize comes back, and the library's
        ''' result is the return value.
        ''' </summary>
        Public Function AppointmentItemGetCurrentOffset() As Integer
            Dim AppointmentItem As IAPPOINTMENTITEMTYPE

            AppointmentItem.Mailbox = CString(Mailbox)
            AppointmentItem.Postoffice = CString(Postoffice)
            AppointmentItem.MessageID = CString(MessageID)
            AppointmentItemGetCurrentOffset = AppointmentItemGetCurrentOffset(AppointmentItem)
            ItemDataSize = AppointmentItem.ItemDataSize

        End Function
        Public Function AppointmentItemWriteFirstChunk() As Integer
            Dim AppointmentItem As IAPPOINTMENTITEMTYPE

            AppointmentItem.Mailbox = CString(Mailbox)
            AppointmentItem.Postoffice = CString(Postoffice)
            AppointmentItem.MessageID = CString(MessageID)
            ' ItemData is sent as the data to write. ItemDataSize is not filled in on the way in,
            ' so the structure carries 0 for it.
            AppointmentItem.ItemData = CString(ItemData)
            AppointmentItemWriteFirstChunk = AppointmentItemWriteFirstChunk(AppointmentItem)
            ItemDataSize = AppointmentItem.ItemDataSize

        End Function
        Public Function AppointmentItemWriteNextChunk() As Integer
            Dim AppointmentItem As IAPPOINTMENTITEMTYPE

            AppointmentItem.Mailbox = CString(Mailbox)
            AppointmentItem.Postoffice = CString(Postoffice)
            AppointmentItem.MessageID = CString(MessageID)
            ' As in AppointmentItemWriteFirstChunk, only the identifying fields and ItemData are
            ' sent; ItemDataSize is read back afterwards.
            AppointmentItem.ItemData = CString(ItemData)
            AppointmentItemWriteNextChunk = AppointmentItemWriteNextChunk(AppointmentItem)
            ItemDataSize = AppointmentItem.ItemDataSize

        End Function
        Public Function AppointmentItemDelete() As Integer
            Dim AppointmentItem As IAPPOINTMENTITEMTYPE
            Dim lRet As Integer

            AppointmentItem.Mailbox = CString(Mailbox)
            AppointmentItem.Postoffice = CString(Postoffice)
            AppointmentItem.MessageID = CString(MessageID)
            ' Nothing is copied back after the delete, so the fields still name the item that was
            ' sent.
            lRet = AppointmentItemDelete(AppointmentItem)
            AppointmentItemDelete = lRet

        End Function

    End Class
End Namespace
