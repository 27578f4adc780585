Imports Xunit

''' <summary>
''' The access rules of shared resources (Security over a folder's _Access.XML), on the post office
''' of the data folder that ./start writes (the test command runs with its registry and libraries).
''' </summary>
Public Class SecurityTests
    Implements IDisposable

    ''' <summary>
    ''' A random owner name keeps runs from sharing grants or folders.
    ''' </summary>
    Private ReadOnly m_Owner As String = "owner" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Field initializers run in order, so m_Security exists before m_Root asks it for the root
    ''' path.
    ''' </summary>
    Private ReadOnly m_Security As Security = Connect(m_Owner)
    Private ReadOnly m_Root As String = m_Security.GetPostofficeRootPath("example.com").Replace("\", "/")

    Public Sub New()
        IO.Directory.CreateDirectory(m_Root & "/MAILROOT/" & m_Owner & "/Inbox")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder beside MAILROOT is only created by the second test, hence the Exists check.
        IO.Directory.Delete(m_Root & "/MAILROOT/" & m_Owner, True)
        If IO.Directory.Exists(m_Root & "/" & m_Owner) Then IO.Directory.Delete(m_Root & "/" & m_Owner, True)
    End Sub

    Private Shared Function Connect(ByVal User As String) As Security
        Connect = New Security
        Connect.CurrentPostoffice = "example.com"
        Connect.CurrentUser = User
    End Function

    <Fact>
    Public Sub AccessIsWhatTheOwnerGrantedToThatMailbox()
        Dim sURI As String = m_Security.BuildURI("example.com", m_Owner, "Inbox")

        ' Grants name users as upper-case "POSTOFFICE/USER", while the connections use lower-case
        ' names, so matching must ignore case.
        m_Security.SetAccess(sURI, "EXAMPLE.COM/READER", "R")
        m_Security.SetAccess(sURI, "EXAMPLE.COM/EDITOR", "F")
        Assert.True(Connect("reader").HasAccess(sURI, "R"))
        Assert.False(Connect("reader").HasAccess(sURI, "F"))
        ' An "F" grant also satisfies a request for "R".
        Assert.True(Connect("editor").HasAccess(sURI, "R"))
        Assert.False(Connect("other").HasAccess(sURI, "R"))
        ' A grant covers only the folder it was set on, not the owner's other folders.
        Assert.False(Connect("reader").HasAccess(m_Security.BuildURI("example.com", m_Owner, "Drafts"), "R"))

        ' Removing one user's grant leaves the other grants in place.
        m_Security.RemoveAccess(sURI, "EXAMPLE.COM/READER")
        Assert.False(Connect("reader").HasAccess(sURI, "R"))
        Assert.True(Connect("editor").HasAccess(sURI, "R"))
    End Sub

    <Fact>
    Public Sub AccessFilesOutsideTheMailRootDoNotCount()
        ' A grant that sits in the post office folder, beside MAILROOT, is reached by "..".
        Dim sURI As String = m_Security.BuildURI("example.com", "..", m_Owner)
        IO.Directory.CreateDirectory(m_Root & "/" & m_Owner)
        ' An access file written by hand outside MAILROOT, granting "F".
        IO.File.WriteAllText(m_Root & "/" & m_Owner & "/_Access.XML", "<LIST><ITEM USER=""EXAMPLE.COM/READER""><ACL>F</ACL></ITEM></LIST>")

        Assert.False(Connect("reader").HasAccess(sURI, "R"))
        ' SetAccess reports failure for a URI that climbs two levels up, and no access file
        ' appears above the post office root.
        Assert.False(m_Security.SetAccess(m_Security.BuildURI("example.com", "..", ".."), "EXAMPLE.COM/READER", "R"))
        Assert.False(IO.File.Exists(IO.Path.GetDirectoryName(m_Root) & "/_Access.XML"))
    End Sub

End Class
