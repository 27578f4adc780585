' Exposes directory entry operations to COM clients as a class whose public fields hold one entry.
' Most methods copy those fields into an IDIRECTORYENTRYTYPE structure through modLibrary.CString,
' hand it to a modDirectory routine and return that routine's integer result. The get, find and
' add methods then copy the structure back through modLibrary.NonCString, so the fields end up
' holding the entry the call left there. ListDirectory instead sets a post-office filter from
' Account, walks the matching entries and returns them as DataView rows. Host reaches the module
' only through SetHost.
Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.ProgIDAttribute("Directory_NET.Directory")> Public Class Directory

#Region "Constants"
    Public Const gc_PRS_DISPLAY_NAME As String = "PRS_DISPLAYNAME"
    Public Const gc_PRS_EMAIL_ADDRESS As String = "PRS_EMAIL_ADDRESS"
    Public Const gc_PRS_DLID As String = "PRS_DLID"
    'Constants used for CylaTia Directory filters.

    Public Const gc_MEPROP_POSTOFFICE_TAG As String = "POSTOFFICE"
    ''' <summary>
    ''' Along with POSTOFFICE above, these tags name filter and entry properties. ListDirectory
    ''' filters on POSTOFFICE and reads DIRECTORYID, DISPLAYNAME and PR_NICKNAME for each row.
    ''' </summary>
    Public Const gc_MEPROP_DIRECTORYID_TAG As String = "DIRECTORYID"
    Public Const gc_MEPROP_DLID_TAG As String = "DLID"
    Public Const gc_MEPROP_MAILBOX_TAG As String = "MAILBOX"
    Public Const gc_MEPROP_FOLDER_TAG As String = "FOLDER"
    Public Const gc_MEPROP_PROTOCOL_TAG As String = "PROTOCOL"
    Public Const gc_MEPROP_EMAIL_TAG As String = "EMAIL"
    Public Const gc_MEPROP_DISPLAYNAME_TAG As String = "DISPLAYNAME"
    Public Const gc_MEPROP_NICKNAME_TAG As String = "PR_NICKNAME"

    Public Const gc_MEPROP_EMAIL_BNP As String = "PR_EMAIL_ADDRESS"

    'When a distribution list is returned from an LDAP script, the following parameters hold the item id 
    '	of the distribution list and the members.
    Public Const gc_PROP_ITEMID As String = "ME_ITEM_ID"

    ''' <summary>
    ''' Several of these entry property names are read for each row by ListDirectory under different
    ''' column names. For example, PR_SURNAME fills LastName and PR_OFFICE_TELEPHONE_NUMBER fills
    ''' PhoneW.
    ''' </summary>
    Public Const gc_PROP_COMPANY_NAME As String = "PR_COMPANY_NAME"
    Public Const gc_PROP_EMAIL_ADDRESS As String = "PR_EMAIL_ADDRESS"
    Public Const gc_PROP_BNP_Email1Address As String = "PR_BNP_Email1Address"
    Public Const gc_PROP_DEPARTMENT_NAME As String = "PR_DEPARTMENT_NAME"
    Public Const gc_PROP_DISPLAY_NAME As String = "PR_DISPLAY_NAME"
    Public Const gc_PROP_GIVEN_NAME As String = "PR_GIVEN_NAME"
    Public Const gc_PROP_MIDDLE_NAME As String = "PR_MIDDLE_NAME"
    Public Const gc_PROP_NORMALIZED_SUBJECT As String = "PR_NORMALIZED_SUBJECT"
    Public Const gc_PROP_SUBJECT As String = "PR_SUBJECT"
    Public Const gc_PROP_SURNAME As String = "PR_SURNAME"
    Public Const gc_PROP_TITLE As String = "PR_TITLE"
    Public Const gc_PROP_DISPLAY_NAME_PREFIX As String = "PR_DISPLAY_NAME_PREFIX"
    Public Const gc_PROP_CELLULAR_TELEPHONE_NUMBER As String = "PR_CELLULAR_TELEPHONE_NUMBER"
    Public Const gc_PROP_HOME_TELEPHONE_NUMBER As String = "PR_HOME_TELEPHONE_NUMBER"
    Public Const gc_PROP_OFFICE_TELEPHONE_NUMBER As String = "PR_OFFICE_TELEPHONE_NUMBER"
    Public Const gc_PROP_STATE_OR_PROVINCE As String = "PR_STATE_OR_PROVINCE"
    Public Const gc_PROP_COUNTRY As String = "PR_COUNTRY"
    Public Const gc_PROP_STREET_ADDRESS As String = "PR_STREET_ADDRESS"
    Public Const gc_PROP_LOCALITY As String = "PR_LOCALITY"
    Public Const gc_PROP_POSTAL_CODE As String = "PR_POSTAL_CODE"

#End Region

#Region "Property Declarations"
    'Internal property definitions.
    Public DirectoryEntryID As String
    ''' <summary>
    ''' With DirectoryEntryID above, these fields make up the entry that is sent to the module and
    ''' read back from it. Account also serves as the post-office filter value in ListDirectory.
    ''' </summary>
    Public DisplayName As String
    Public Account As String
    Public MailAddress As String
    Public DirectoryLocatorID As String
    Public EntryType As Integer

    Public Host As String
    Public SortOrder As String
    ''' <summary>
    ''' ListDirectory clamps TopRecord and RecordsPerPage. It also resets NumRecords and then counts
    ''' the rows it adds.
    ''' </summary>
    Public TopRecord As Integer
    Public RecordsPerPage As Integer
    Public NumRecords As Integer
#End Region

#Region "Set Host Method"

    ''' <summary>
    ''' Passes Host to modDirectory.SetCurrentHost and returns its result; assigning the Host field
    ''' alone has no effect on the module.
    ''' </summary>
    Public Function SetHost() As Integer
        SetHost = modDirectory.SetCurrentHost(Host)
    End Function

#End Region

#Region "Directory Methods"

    ''' <summary>
    ''' The fields are overwritten with whatever the module leaves in the structure, whatever value
    ''' the call returns.
    ''' </summary>
    Public Function GetDirectory() As Integer

        Dim Contact As IDIRECTORYENTRYTYPE

        Contact.DirectoryEntryID = modLibrary.CString(DirectoryEntryID)
        Contact.DisplayName = modLibrary.CString(DisplayName)
        Contact.EntryType = EntryType
        Contact.Account = modLibrary.CString(Account)
        Contact.MailAddress = modLibrary.CString(MailAddress)
        Contact.DirectoryLocatorID = modLibrary.CString(DirectoryLocatorID)

        GetDirectory = DirectoryGet(Contact)

        DirectoryEntryID = modLibrary.NonCString(Contact.DirectoryEntryID)
        DisplayName = modLibrary.NonCString(Contact.DisplayName)
        EntryType = Contact.EntryType
        Account = modLibrary.NonCString(Contact.Account)
        MailAddress = modLibrary.NonCString(Contact.MailAddress)
        DirectoryLocatorID = modLibrary.NonCString(Contact.DirectoryLocatorID)

    End Function

    ''' <summary>
    ''' The fields serve as input and are replaced by the result, so a following FindNextDirectory
    ''' call passes in the entry this call returned.
    ''' </summary>
    Public Function FindFirstDirectory() As Integer

        Dim contact As IDIRECTORYENTRYTYPE

        contact.DirectoryEntryID = modLibrary.CString(DirectoryEntryID)
        contact.DisplayName = modLibrary.CString(DisplayName)
        contact.EntryType = EntryType
        contact.Account = modLibrary.CString(Account)
        contact.MailAddress = modLibrary.CString(MailAddress)
        contact.DirectoryLocatorID = modLibrary.CString(DirectoryLocatorID)

        FindFirstDirectory = DirectoryFindFirst(contact)

        DirectoryEntryID = modLibrary.NonCString(contact.DirectoryEntryID)
        DisplayName = modLibrary.NonCString(contact.DisplayName)
        EntryType = contact.EntryType
        Account = modLibrary.NonCString(contact.Account)
        MailAddress = modLibrary.NonCString(contact.MailAddress)
        DirectoryLocatorID = modLibrary.NonCString(contact.DirectoryLocatorID)

    End Function

    ''' <summary>
    ''' Uses the same copy-in, copy-out pattern as FindFirstDirectory, so changing the fields
    ''' between calls changes what is passed.
    ''' </summary>
    Public Function FindNextDirectory() As Integer

        Dim contact As IDIRECTORYENTRYTYPE

        contact.DirectoryEntryID = modLibrary.CString(DirectoryEntryID)
        contact.DisplayName = modLibrary.CString(DisplayName)
        contact.EntryType = EntryType
        contact.Account = modLibrary.CString(Account)
        contact.MailAddress = modLibrary.CString(MailAddress)
        contact.DirectoryLocatorID = modLibrary.CString(DirectoryLocatorID)

        FindNextDirectory = DirectoryFindNext(contact)

        DirectoryEntryID = modLibrary.NonCString(contact.DirectoryEntryID)
        DisplayName = modLibrary.NonCString(contact.DisplayName)
        EntryType = contact.EntryType
        Account = modLibrary.NonCString(contact.Account)
        MailAddress = modLibrary.NonCString(contact.MailAddress)
        DirectoryLocatorID = modLibrary.NonCString(contact.DirectoryLocatorID)


    End Function

    ''' <summary>
    ''' The copy back lets any values the module writes into the structure reach the fields.
    ''' </summary>
    Public Function AddDirectory() As Integer

        Dim contact As IDIRECTORYENTRYTYPE

        contact.DirectoryEntryID = modLibrary.CString(DirectoryEntryID)
        contact.DisplayName = modLibrary.CString(DisplayName)
        contact.EntryType = EntryType
        contact.Account = modLibrary.CString(Account)
        contact.MailAddress = modLibrary.CString(MailAddress)
        contact.DirectoryLocatorID = modLibrary.CString(DirectoryLocatorID)

        AddDirectory = DirectoryAdd(contact)

        DirectoryEntryID = modLibrary.NonCString(contact.DirectoryEntryID)
        DisplayName = modLibrary.NonCString(contact.DisplayName)
        EntryType = contact.EntryType
        Account = modLibrary.NonCString(contact.Account)
        MailAddress = modLibrary.NonCString(contact.MailAddress)
        DirectoryLocatorID = modLibrary.NonCString(contact.DirectoryLocatorID)


    End Function

    ''' <summary>
    ''' Nothing is copied back, so the fields keep their values after the call.
    ''' </summary>
    Public Function RemoveDirectory() As Integer

        Dim Contact As IDIRECTORYENTRYTYPE

        Contact.DirectoryEntryID = modLibrary.CString(DirectoryEntryID)
        Contact.DisplayName = modLibrary.CString(DisplayName)
        Contact.EntryType = EntryType
        Contact.Account = modLibrary.CString(Account)
        Contact.MailAddress = modLibrary.CString(MailAddress)
        Contact.DirectoryLocatorID = modLibrary.CString(DirectoryLocatorID)

        RemoveDirectory = DirectoryRemove(Contact)

    End Function

    ''' <summary>
    ''' The old entry comes from the current fields and the new one from the parameters. The fields
    ''' aren't updated, so after the call they still hold the old values until they are reassigned.
    ''' </summary>
    Public Function EditDirectory(ByVal NewDirectoryEntryID As String, _
   ByVal NewEntryType As Integer, _
   ByVal NewDirectoryLocatorID As String, _
   ByVal NewAccount As String, _
   ByVal NewMailAddress As String, _
   ByVal NewDisplayName As String) As Integer

        Dim OldContact As IDIRECTORYENTRYTYPE
        Dim NewContact As IDIRECTORYENTRYTYPE

        OldContact.DirectoryEntryID = modLibrary.CString(DirectoryEntryID)
        OldContact.DisplayName = modLibrary.CString(DisplayName)
        OldContact.EntryType = EntryType
        OldContact.Account = modLibrary.CString(Account)
        OldContact.MailAddress = modLibrary.CString(MailAddress)
        OldContact.DirectoryLocatorID = modLibrary.CString(DirectoryLocatorID)

        NewContact.DirectoryEntryID = modLibrary.CString(NewDirectoryEntryID)
        NewContact.DisplayName = modLibrary.CString(NewDisplayName)
        NewContact.EntryType = NewEntryType
        NewContact.Account = modLibrary.CString(NewAccount)
        NewContact.MailAddress = modLibrary.CString(NewMailAddress)
        NewContact.DirectoryLocatorID = modLibrary.CString(NewDirectoryLocatorID)


        EditDirectory = modDirectory.DirectoryEdit(OldContact, NewContact)

    End Function

    Public Function SetPosition(ByVal Position As Integer) As Integer
        SetPosition = modDirectory.SetPosition(Position)
    End Function

    ''' <summary>
    ''' Sends the fields as an entry and returns modDirectory.GetLength's result; the fields are not
    ''' read back.
    ''' </summary>
    Public Function GetLength() As Integer

        Dim contact As IDIRECTORYENTRYTYPE

        contact.DirectoryEntryID = modLibrary.CString(DirectoryEntryID)
        contact.DisplayName = modLibrary.CString(DisplayName)
        contact.EntryType = EntryType
        contact.Account = modLibrary.CString(Account)
        contact.MailAddress = modLibrary.CString(MailAddress)
        contact.DirectoryLocatorID = modLibrary.CString(DirectoryLocatorID)

        GetLength = modDirectory.GetLength(contact)

    End Function

#End Region

#Region "Additional Methods"

    ''' <summary>
    ''' Builds a table of the entries that match the post office in Account and returns it as a
    ''' DataView; no sort or row filter is set on the view here.
    ''' </summary>
    Public Function ListDirectory() As DataView

        Dim HostLoopVar As Integer
        Dim Row As DataRow
        Dim Body As System.Data.DataTable
        Dim View As DataView
        Dim MaximumNumberDisplayed As Integer

        ' The reset makes NumRecords end equal to the number of rows in the table.
        NumRecords = 0

        MaximumNumberDisplayed = GetMaxMessageListLength()

        Body = New System.Data.DataTable("Contacts")

        Body.Columns.Add("MessageID", System.Type.GetType("System.String"))
        Body.Columns.Add("Email", System.Type.GetType("System.String"))
        Body.Columns.Add("LastName", System.Type.GetType("System.String"))
        Body.Columns.Add("FirstName", System.Type.GetType("System.String"))
        Body.Columns.Add("Title", System.Type.GetType("System.String"))
        Body.Columns.Add("MiddleName", System.Type.GetType("System.String"))
        Body.Columns.Add("FullName", System.Type.GetType("System.String"))
        Body.Columns.Add("VCardID", System.Type.GetType("System.String"))
        Body.Columns.Add("Nickname", System.Type.GetType("System.String"))
        Body.Columns.Add("PhoneW", System.Type.GetType("System.String"))
        Body.Columns.Add("PhoneH", System.Type.GetType("System.String"))
        Body.Columns.Add("PhoneM", System.Type.GetType("System.String"))
        Body.Columns.Add("Business", System.Type.GetType("System.String"))
        Body.Columns.Add("Department", System.Type.GetType("System.String"))

        ' A negative TopRecord becomes 0, and a RecordsPerPage outside 1 to 300 becomes 10. For
        ' example, 0 or 301 gives 10, while 300 stays. The loop below still adds every entry
        ' found.
        If TopRecord < 0 Then TopRecord = 0
        If RecordsPerPage <= 0 Or RecordsPerPage > 300 Then RecordsPerPage = 10

        ' The filter is cleared first so that properties set earlier don't narrow this search.
        HostLoopVar = Directory_ClearFilter()

        HostLoopVar = Directory_SetFilterProperty(gc_MEPROP_POSTOFFICE_TAG, Account)


        ' A zero result from the find calls ends the loop; any other value adds a row.
        HostLoopVar = Directory_FindFirstEntry()
        While Not HostLoopVar = 0

            NumRecords = NumRecords + 1

            Row = Body.NewRow

            ' Each of the 14 properties is read with an empty item key, once for every entry.
            Row("MessageID") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_DIRECTORYID_TAG)
            Row("Email") = VB_DirectoryEntry_GetProperty("", gc_PROP_EMAIL_ADDRESS)
            Row("LastName") = VB_DirectoryEntry_GetProperty("", gc_PROP_SURNAME)
            Row("FirstName") = VB_DirectoryEntry_GetProperty("", gc_PROP_GIVEN_NAME)
            Row("MiddleName") = VB_DirectoryEntry_GetProperty("", gc_PROP_MIDDLE_NAME)
            Row("Title") = VB_DirectoryEntry_GetProperty("", gc_PROP_TITLE)
            Row("FullName") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_DISPLAYNAME_TAG)
            Row("VCardID") = VB_DirectoryEntry_GetProperty("", "VCARDID")
            Row("Nickname") = VB_DirectoryEntry_GetProperty("", gc_MEPROP_NICKNAME_TAG)
            Row("PhoneW") = VB_DirectoryEntry_GetProperty("", gc_PROP_OFFICE_TELEPHONE_NUMBER)
            Row("PhoneH") = VB_DirectoryEntry_GetProperty("", gc_PROP_HOME_TELEPHONE_NUMBER)
            Row("PhoneM") = VB_DirectoryEntry_GetProperty("", gc_PROP_CELLULAR_TELEPHONE_NUMBER)
            Row("Business") = VB_DirectoryEntry_GetProperty("", gc_PROP_COMPANY_NAME)
            Row("Department") = VB_DirectoryEntry_GetProperty("", gc_PROP_DEPARTMENT_NAME)


            ' The row is added before advancing, so the table holds entries in the order the find
            ' calls return them.
            Body.Rows.Add(Row)

            HostLoopVar = Directory_FindNextEntry()
        End While

        View = New DataView(Body)

        Return View

    End Function

    ''' <summary>
    ''' This wrapper and the next two pass their arguments straight to the same-named modDirectory
    ''' routine and return its result.
    ''' </summary>
    Public Function Directory_ClearFilter() As Integer
        Directory_ClearFilter = modDirectory.Directory_ClearFilter()
    End Function

    Public Function Directory_SetFilterProperty(ByVal PropName As String, ByVal PropValue As String) As Integer
        Directory_SetFilterProperty = modDirectory.Directory_SetFilterProperty(PropName, PropValue)
    End Function

    Public Function Directory_GetEntry() As Integer
        Directory_GetEntry = modDirectory.Directory_GetEntry()
    End Function

    ''' <summary>
    ''' Converts the property read with CStr so callers receive a String.
    ''' </summary>
    Public Function DirectoryEntry_GetProperty(ByVal ItemKey As String, ByVal PropName As String) As String
        DirectoryEntry_GetProperty = CStr(VB_DirectoryEntry_GetProperty(ItemKey, PropName))
    End Function


#End Region

End Class
