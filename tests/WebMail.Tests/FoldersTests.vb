Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Folders, shares and connections: managing personal and public folders, sharing the Inbox of
''' the sample mailbox with the second one (demo2), connecting to it and listing it.
''' </summary>
Public Class FoldersTests
    Implements IDisposable

    ''' <summary>
    ''' MailRoot is the parent of the sample mailbox folder, so the paths in Dispose such as
    ''' "demo/_Shares.xml" and "demo2/_Connections.XML" resolve against it.
    ''' </summary>
    Private Shared ReadOnly MailRoot As String = IO.Path.GetDirectoryName(Site.MailboxFolder)
    ''' <summary>
    ''' Public folders live in a PUBROOT folder that sits beside MailRoot, not inside it; the public
    ''' folder test checks for Team and Crew there.
    ''' </summary>
    Private Shared ReadOnly PublicRoot As String = IO.Path.Combine(IO.Path.GetDirectoryName(MailRoot), "PUBROOT")
    Private ReadOnly m_Browser As New Browser

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so calling Dispose here
    ''' removes anything an earlier test left behind before this test begins.
    ''' </summary>
    Public Sub New()
        Site.ClearMailbox()
        Dispose()
    End Sub

    ''' <summary>
    ''' Undoes everything the tests here create: the added personal and public folders, the share
    ''' and access records of the first mailbox, and the connections record of demo2.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sFolder As String In New String() {IO.Path.Combine(Site.MailboxFolder, "Projects"), IO.Path.Combine(PublicRoot, "Team"), IO.Path.Combine(PublicRoot, "Crew")}
            If IO.Directory.Exists(sFolder) Then IO.Directory.Delete(sFolder, True)
        Next
        ' File.Delete does not fail when the file is already gone, so a test that created only
        ' some of these records can still be cleaned up.
        For Each sFile As String In New String() {"demo/_Shares.xml", "demo/Inbox/_Access.XML", "demo/Calendar/_Access.XML", "demo2/_Connections.XML"}
            IO.File.Delete(IO.Path.Combine(MailRoot, sFile))
        Next
    End Sub

    ''' <summary>
    ''' Turns alternating name and value arguments into form fields, for example Fields("a", "1",
    ''' "b", "2") gives a=1 and b=2. A repeated name keeps its last value. An odd count ends on a
    ''' name with no value, and reading past the end throws.
    ''' </summary>
    Private Shared Function Fields(ByVal ParamArray NameValues() As String) As Dictionary(Of String, String)
        Dim oFields As New Dictionary(Of String, String)
        For i As Integer = 0 To NameValues.Length - 1 Step 2
            oFields(NameValues(i)) = NameValues(i + 1)
        Next
        Return oFields
    End Function

    ''' <summary>
    ''' Picks a folder on ManageFolders with a button, then posts ManageFolder, where it lands, with
    ''' the given fields and OK.
    ''' </summary>
    Private Sub ManageFolder(ByVal Forms As String, ByVal Query As String, ByVal Folder As String, ByVal Button As String, ByVal ParamArray NameValues() As String)
        m_Browser.Request(Forms & "ManageFolders.aspx" & Query)
        ' With no folder, only the button is posted, under its own name as the value. Otherwise
        ' lbFolders selects the folder first, which is how Add picks a parent and Edit or Delete
        ' picks its target.
        m_Browser.Submit(Forms & "ManageFolders.aspx" & Query, If(Folder = "", Fields(Button, Button), Fields("lbFolders", Folder, Button, Button)))
        ' Location holds where the submit was sent, which must be the ManageFolder page for the
        ' chosen action.
        Dim sFolderPage As String = m_Browser.Location
        Assert.Contains("/ManageFolder.aspx?", sFolderPage)
        m_Browser.Request(sFolderPage)
        Dim oFields As Dictionary(Of String, String) = Fields(NameValues)
        ' btnOK is set after the caller's fields, so it is always posted, even when the caller
        ' passes no fields at all, as the delete calls do.
        oFields("btnOK") = "OK"
        m_Browser.Submit(sFolderPage, oFields)
        ' A redirect back to ManageFolders with Action=Notify is the only sign of success checked
        ' here; the callers then look at the disk.
        Assert.Contains("/ManageFolders.aspx?Action=Notify", m_Browser.Location)
    End Sub

    <Fact>
    Public Sub PersonalFolderIsAddedRenamedAndDeleted()
        Dim sForms As String = Site.FormsUrl("default")
        m_Browser.LogIn("default")

        ' Adds Projects under the root "\"; the next call selects \Projects so that Plans is
        ' created inside it.
        ManageFolder(sForms, "", "", "btnAdd", "txtFolderName", "Projects", "ddlParentFolder", "\")
        ManageFolder(sForms, "", "\Projects", "btnAdd", "txtFolderName", "Plans", "ddlParentFolder", "\Projects")
        Assert.True(IO.Directory.Exists(IO.Path.Combine(Site.MailboxFolder, "Projects", "Plans")))
        m_Browser.Request(sForms & "folders.aspx")
        ' The folder pane escapes each backslash in the folder ID as %5c, so \Projects\Plans shows
        ' up as %5cProjects%5cPlans.
        Assert.Contains("list.aspx?ID=%5cProjects%5cPlans", m_Browser.Page)
        m_Browser.Request(sForms & "MAI/list.aspx")
        ' The move target list on list.aspx picks up the new folder as well.
        Assert.Contains("<option value=""\Projects\Plans"">", m_Browser.Page)

        ' Renaming posts only the new name, so Plans becomes Ideas under the same parent,
        ' Projects.
        ManageFolder(sForms, "", "\Projects\Plans", "btnEdit", "txtFolderName", "Ideas")
        Assert.True(IO.Directory.Exists(IO.Path.Combine(Site.MailboxFolder, "Projects", "Ideas")))
        Assert.False(IO.Directory.Exists(IO.Path.Combine(Site.MailboxFolder, "Projects", "Plans")))

        ManageFolder(sForms, "", "\Projects\Ideas", "btnDelete")
        Assert.False(IO.Directory.Exists(IO.Path.Combine(Site.MailboxFolder, "Projects", "Ideas")))
        m_Browser.Request(sForms & "ManageFolders.aspx")
        ' Besides the directory being gone, the folder no longer shows on the management page.
        Assert.DoesNotContain("Ideas", m_Browser.Page)
    End Sub

    <Fact>
    Public Sub PublicFolderIsAddedRenamedAndDeleted()
        Dim sForms As String = Site.FormsUrl("enterprise")
        m_Browser.LogIn("enterprise")

        ' Root=Public makes ManageFolders work on the public tree, where the parent of a top-level
        ' folder is "Public" rather than "\".
        ManageFolder(sForms, "?Root=Public", "", "btnAdd", "txtFolderName", "Team", "ddlParentFolder", "Public")
        Assert.True(IO.Directory.Exists(IO.Path.Combine(PublicRoot, "Team")))
        ' Public folders are switched on in the registry and in the options records only for this
        ' one request to Folders2.aspx. The assertion after the Using blocks checks the page that
        ' was read while they were in force.
        Using New Site.ChangedData("registry.txt", """NotificationStatus""=dword:1", """NotificationStatus""=dword:1" & vbLf & """Public Folders Enabled""=dword:1")
            Using New Site.ChangedData("records/options.txt", "", "1" & vbTab & "example.com" & vbTab & "Public Folders" & vbTab & "1" & vbLf)
                m_Browser.Request(sForms & "Folders2.aspx")
            End Using
        End Using
        Assert.Contains(">Team</A>", m_Browser.Page)

        ManageFolder(sForms, "?Root=Public", "\Team", "btnEdit", "txtFolderName", "Crew")
        Assert.True(IO.Directory.Exists(IO.Path.Combine(PublicRoot, "Crew")))
        Assert.False(IO.Directory.Exists(IO.Path.Combine(PublicRoot, "Team")))

        ManageFolder(sForms, "?Root=Public", "\Crew", "btnDelete")
        Assert.False(IO.Directory.Exists(IO.Path.Combine(PublicRoot, "Crew")))
    End Sub

    ''' <summary>
    ''' Posts back the first Remove/Disconnect link of the dgConnections grid on the page last read.
    ''' </summary>
    Private Sub RemoveFirstRow(ByVal Browser As Browser, ByVal Url As String)
        ' The grid's links call __doPostBack with HTML-encoded quotes (&#39;). Group 1 captures
        ' the event target, dgConnections$..., up to the next ampersand, and the first such link
        ' in the page is the one that is taken.
        Dim oLink As Match = Regex.Match(Browser.Page, "__doPostBack\(&#39;(dgConnections\$[^&]+)&#39;")
        Assert.True(oLink.Success)
        ' Posts as a WebForms link postback: the event target names the grid control, and the
        ' event argument is empty.
        Browser.Submit(Url, Fields("__EVENTTARGET", oLink.Groups(1).Value, "__EVENTARGUMENT", ""))
    End Sub

    ''' <summary>
    ''' The first mailbox (logged in) shares a folder with demo2, read only; demo2 connects to it on
    ''' Connections.aspx with the folder type that names it, and is returned.
    ''' </summary>
    Private Function ShareAndConnect(ByVal Resource As String, ByVal FolderType As String) As Browser
        ' Both halves always use the enterprise forms; the caller must already have logged
        ' m_Browser in, because the share is made as that mailbox.
        Dim sForms As String = Site.FormsUrl("enterprise")
        Dim oSecond As New Browser
        m_Browser.Request(sForms & "ManageShares.aspx")
        ' Add on ManageShares redirects to the page that edits the new share, which is then loaded
        ' and posted to.
        m_Browser.Submit(sForms & "ManageShares.aspx", Fields("btnAdd", "Add"))
        Dim sSharePage As String = m_Browser.Location
        m_Browser.Request(sSharePage)
        m_Browser.Submit(sSharePage, Fields("Resource", Resource, "ME_MAILBOX_NAME", "demo2", "ME_ACCESS", "READ", "btnAdd", "Grant"))
        ' The grant table shows the mailbox in capitals, with its access level written out.
        Assert.Contains("<td>EXAMPLE.COM/DEMO2</td><td>Read-only access</td>", m_Browser.Page)

        ' A second Browser keeps its own session, so demo2 and the first mailbox stay logged in
        ' side by side.
        oSecond.LogIn("enterprise", "demo2@example.com", "demo2")
        oSecond.Request(sForms & "Connections.aspx")
        ' An empty ME_MBX_FOLDER leaves the folder type alone to pick the shared folder, for
        ' example INBOX or CAL.
        oSecond.Submit(sForms & "Connections.aspx", Fields("ME_MAILBOX_NAME", "demo", "ME_MBXFOLDERTYPE", FolderType, "ME_MBX_FOLDER", "", "btnAdd", "Connect"))
        ' The connection is listed as SF:example.com/demo plus the resource with its backslashes
        ' turned into slashes, so "\Inbox" gives SF:example.com/demo/Inbox.
        Assert.Contains("<td>SF:example.com/demo" & Resource.Replace("\", "/") & "</td>", oSecond.Page)
        Return oSecond
    End Function

    <Fact>
    Public Sub SharedInboxIsConnectedListedAndRemoved()
        Dim sForms As String = Site.FormsUrl("enterprise")
        Site.PutMessage("Inbox", "From: ann@example.com" & vbLf & "To: demo@example.com" & vbLf & "Subject: Team news" & vbLf & _
            "Date: Tue, 5 Mar 2024 10:00:00 +0000" & vbLf & "X-Read: 0" & vbLf & vbLf & "hello" & vbLf)

        ' The second mailbox connects to the first one's Inbox and lists its messages from the folder pane.
        m_Browser.LogIn("enterprise")
        Dim oSecond As Browser = ShareAndConnect("\Inbox", "INBOX")
        ' The connections page is kept so that later steps can post that form again after demo2
        ' has moved on to other pages.
        Dim sConnections As String = oSecond.Page
        oSecond.Request(sForms & "Folders2.aspx")
        ' The folder pane links to right.aspx for the connected folder. That page in turn links to
        ' MAI/list.aspx, and each link is followed in order.
        oSecond.Request(sForms & Regex.Match(oSecond.Page, "right\.aspx\?URI=[^""]+").Value)
        oSecond.Request(sForms & Regex.Match(oSecond.Page, "MAI/list\.aspx\?[^""]+").Value)
        Assert.Contains(">Team news</a>", oSecond.Page)

        ' A folder that is not shared is refused.
        oSecond.Page = sConnections
        ' Drafts was never shared, so connecting to it with the FLD type is refused.
        oSecond.Submit(sForms & "Connections.aspx", Fields("ME_MAILBOX_NAME", "demo", "ME_MBXFOLDERTYPE", "FLD", "ME_MBX_FOLDER", "Drafts", "btnAdd", "Connect"))
        ' The redirect target here is relative, which is why the next request puts the forms URL
        ' in front of it.
        Assert.Equal("AccessDenied.aspx?URI=SF:example.com/demo/Drafts", oSecond.Location)
        oSecond.Request(sForms & oSecond.Location)
        Assert.Contains("You do not have access", oSecond.Page)

        ' The connection and the share are removed.
        oSecond.Request(sForms & "Connections.aspx")
        RemoveFirstRow(oSecond, sForms & "Connections.aspx")
        Assert.DoesNotContain("SF:example.com/demo/Inbox", oSecond.Page)
        m_Browser.Request(sForms & "ManageShares.aspx")
        ' Shares are picked by name in the Shares list; Edit opens the share page, whose grant
        ' grid is also named dgConnections, so RemoveFirstRow works there too.
        m_Browser.Submit(sForms & "ManageShares.aspx", Fields("Shares", "Inbox", "btnEdit", "Edit"))
        Dim sSharePage As String = m_Browser.Location
        m_Browser.Request(sSharePage)
        RemoveFirstRow(m_Browser, sSharePage)
        Assert.DoesNotContain("EXAMPLE.COM/DEMO2", m_Browser.Page)
        m_Browser.Request(sForms & "ManageShares.aspx")
        ' Deleting the only share leaves the Shares list with no options at all.
        m_Browser.Submit(sForms & "ManageShares.aspx", Fields("Shares", "Inbox", "btnDelete", "Delete"))
        Assert.DoesNotContain("<option", m_Browser.Page)
        ' Once the share is gone, listing the Inbox by its connection URI sends demo2 to
        ' AccessDenied, even though no request for this went through Connections.
        oSecond.Request(sForms & "MAI/list.aspx?URI=" & Uri.EscapeDataString("SF:example.com/demo/Inbox"))
        Assert.Contains("/AccessDenied.aspx?URI=", oSecond.Location)
    End Sub

    ''' <summary>
    ''' Returns the link texts of the message rows, which target PreviewPane, in page order; that
    ''' order is the display order the tests compare.
    ''' </summary>
    Private Shared Function Subjects(ByVal Page As String) As String()
        Return Regex.Matches(Page, "target=""PreviewPane"">([^<]*)</a>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub ConnectedInboxSortsPagesAndOpensItsMessages()
        Dim sForms As String = Site.FormsUrl("enterprise")
        ' The list is addressed only by the connection URI; ID is left empty.
        Dim sList As String = sForms & "MAI/list.aspx?ID=&URI=" & Uri.EscapeDataString("SF:example.com/demo/Inbox")
        Dim oSecond As Browser
        ' All three messages carry the same date, so only a sort by subject can put them in a
        ' known order.
        For Each sSubject As String In New String() {"Bravo", "Alpha", "Charlie"}
            Site.PutMessage("Inbox", "From: ann@example.com" & vbLf & "Subject: " & sSubject & vbLf & "Date: Tue, 5 Mar 2024 10:00:00 +0000" & vbLf & "X-Read: 0" & vbLf & vbLf & "Text of " & sSubject & vbLf)
        Next
        m_Browser.LogIn("enterprise")
        ' For demo2, the option record sets two messages per page while the share is made and the
        ' list is first read.
        Using New Site.ChangedData("records/options.txt", "", "2" & vbTab & "example.com/demo2" & vbTab & "WebMail-MessagesPerPage" & vbTab & "2" & vbLf)
            oSecond = ShareAndConnect("\Inbox", "INBOX")
            oSecond.Request(sList)
        End Using

        ' Sorted by subject both ways and paged, two to a page, within the connected Inbox.
        Dim sSortSubject As String = Regex.Match(oSecond.Page, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">Subject<").Groups(1).Value
        ' With three messages and two per page, the first sort click gives ascending order, so
        ' Alpha and Bravo fill page 1.
        oSecond.Submit(sList, Fields("__EVENTTARGET", sSortSubject, "__EVENTARGUMENT", ""))
        Assert.Equal(New String() {"Alpha", "Bravo"}, Subjects(oSecond.Page))
        ' A second click on the same header reverses the order to Charlie, Bravo, Alpha, of which
        ' page 1 holds the first two.
        oSecond.Submit(sList, Fields("__EVENTTARGET", sSortSubject, "__EVENTARGUMENT", ""))
        Assert.Equal(New String() {"Charlie", "Bravo"}, Subjects(oSecond.Page))
        ' Choosing page 2 of that descending order leaves only Alpha.
        oSecond.Submit(sList, Fields("__EVENTTARGET", "ddlPages", "__EVENTARGUMENT", "", "ddlPages", "2"))
        Assert.Equal(New String() {"Alpha"}, Subjects(oSecond.Page))

        ' Its row opens in the preview and the read window, and stays unread in the first mailbox.
        Dim sRows As String = oSecond.Page
        For Each sWindow As String In New String() {"preview", "read"}
            ' The preview and read links are taken from the page-2 rows and HTML-decoded, so &amp;
            ' becomes & before the request is made.
            oSecond.Request(sForms & "MAI/" & Net.WebUtility.HtmlDecode(Regex.Match(sRows, "href=""(" & sWindow & "\.aspx\?[^""]+)""").Groups(1).Value))
            Assert.Contains("Text of Alpha", oSecond.Page)
        Next
        ' Reading through a connection must not mark the owner's messages as read, so every Inbox
        ' file still has X-Read: 0.
        Assert.All(IO.Directory.GetFiles(IO.Path.Combine(Site.MailboxFolder, "Inbox"), "*.MAI"), Sub(f) Assert.Contains("X-Read: 0", IO.File.ReadAllText(f)))

        ' A mailbox that shares nothing is refused.
        m_Browser.Request(sForms & "MAI/preview.aspx?ID=A.MAI&URI=" & Uri.EscapeDataString("SF:example.com/demo2/Inbox"))
        Assert.Contains("/AccessDenied.aspx?URI=", m_Browser.Location)
    End Sub

    <Fact>
    Public Sub ConnectedCalendarShowsAndOpensItsAppointment()
        Dim sCal As String = Site.FormsUrl("enterprise") & "CAL/"
        Dim sDay As String = sCal & "Appointments.aspx?Mode=Day&Date=2031-03-05-00-00"
        m_Browser.LogIn("enterprise")
        m_Browser.Request(sDay)
        ' A postback on EventCalendar with an H: argument comes before the post to compose.aspx
        ' that saves the appointment.
        m_Browser.Submit(sDay, Fields("__EVENTTARGET", "EventCalendar", "__EVENTARGUMENT", "H:203103050900"))
        m_Browser.Submit(sCal & "compose.aspx", Fields("txtDescription", "Budget meeting", "txtNotes", "Bring the figures", "ddlFrom", "demo@example.com",
            "ddlDay", "5", "ddlMonth", "3", "ddlYear", "2031", "ddlStartTime", "09:00", "ddlFinishTime", "10:00", "btnSave", "Save"))
        ' Request returns the page, and the appointment's ID is read from its Read.aspx link in
        ' the day view.
        Dim sID As String = Regex.Match(m_Browser.Request(sDay), "href=""Read\.aspx\?ID=([^""]+)""").Groups(1).Value

        ' demo2 sees it in the week view of the connected calendar and opens it.
        Dim oSecond As Browser = ShareAndConnect("\Calendar", "CAL")
        oSecond.Request(sCal & "Appointments.aspx?Mode=Week&Date=2031-03-05-00-00&URI=" & Uri.EscapeDataString("SF:example.com/demo/Calendar"))
        ' The week view's link text joins the saved start and finish times with the description,
        ' and that text picks the right link.
        oSecond.Request(sCal & Net.WebUtility.HtmlDecode(Regex.Match(oSecond.Page, "href=""(Read\.aspx\?URI=[^""]+)""[^>]*>09:00-10:00 Budget meeting<").Groups(1).Value))
        Assert.Contains("Bring the figures", oSecond.Page)

        ' A mailbox that shares nothing is refused; demo deletes its appointment.
        m_Browser.Request(sCal & "Read.aspx?ID=" & sID & "&URI=" & Uri.EscapeDataString("SF:example.com/demo2/Calendar"))
        Assert.Contains("/AccessDenied.aspx?URI=", m_Browser.Location)
        m_Browser.Request(sCal & "Read.aspx?ID=" & sID)
        m_Browser.Submit(sCal & "Read.aspx?ID=" & sID, Fields("btnDelete", "Delete"))
        ' Once deleted, the appointment no longer shows in the day view.
        Assert.DoesNotContain("Budget meeting", m_Browser.Request(sDay))
    End Sub

End Class
