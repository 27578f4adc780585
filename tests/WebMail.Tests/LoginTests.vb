Imports System.Collections.Generic
Imports Xunit

''' <summary>
''' Opening the site, logging in and out, through both families of pages.
''' </summary>
Public Class LoginTests

    <Fact>
    Public Sub SiteRootOpensTheLoginOfTheConfiguredFamily()
        Dim oBrowser As New Browser

        ' The site root answers with a 302 to the login page of the family named by DefaultBase in
        ' the registry.
        oBrowser.Request("")
        Assert.Equal(302, oBrowser.Status)
        Assert.EndsWith("/MEWebMail/default/lang/EN/Forms/login.aspx", oBrowser.Location)
        ' DefaultBase is switched to enterprise only for this request, so the assertion checks
        ' where that request was sent.
        Using New Site.ChangedData("registry.txt", """DefaultBase""=""default""", """DefaultBase""=""enterprise""")
            oBrowser.Request("")
        End Using
        Assert.EndsWith("/MEWebMail/enterprise/lang/EN/Forms/login.aspx", oBrowser.Location)
    End Sub

    <Theory>
    <InlineData("default")>
    <InlineData("enterprise")>
    Public Sub LogInLandsOnTheMailWindow(ByVal Family As String)
        Dim oBrowser As New Browser

        oBrowser.LogIn(Family)
        Assert.Equal(302, oBrowser.Status)
        ' After login the address carries lang/en in lower case, while the root redirect uses EN.
        Assert.EndsWith("/MEWebMail/" & Family & "/lang/en/Forms/default.aspx", oBrowser.Location)
        ' A 200 from top.aspx shows that the session made at login is in force.
        oBrowser.Request(Site.FormsUrl(Family) & "top.aspx")
        Assert.Equal(200, oBrowser.Status)
    End Sub

    <Theory>
    <InlineData("default", "demo@example.com", "wrong")>
    <InlineData("enterprise", "", "demo")>
    Public Sub BadLoginsFail(ByVal Family As String, ByVal User As String, ByVal Password As String)
        Dim oBrowser As New Browser

        oBrowser.LogIn(Family, User, Password)
        Assert.EndsWith("/Forms/Failure.aspx", oBrowser.Location)
    End Sub

    <Fact>
    Public Sub RememberMeKeepsTheUserInACookie()
        Dim oBrowser As New Browser

        oBrowser.LogIn("enterprise", Remember:=True)
        ' With Remember set, the cookie keeps the user name, language and skin, and never the
        ' password.
        Assert.Equal("Username=demo@example.com&Language=en&Skin=enterprise", oBrowser.ResponseCookies("MEWebMail-Enterprise").Value)
    End Sub

    <Fact>
    Public Sub AutoLoginFormLogsIn()
        Dim oBrowser As New Browser

        ' The logon is taken from a posted form, not from the address.
        oBrowser.Request(Site.FormsUrl("default") & "login.aspx?Method=Auto&UserID=demo%40example.com&Password=demo&LanguageID=en")
        Assert.EndsWith("/Forms/Failure.aspx", oBrowser.Location)
        ' The same logon posted as form fields succeeds.
        oBrowser.Request(Site.FormsUrl("default") & "login.aspx?Method=Auto&LanguageID=en", New Dictionary(Of String, String) From {{"UserID", "demo@example.com"}, {"Password", "demo"}})
        Assert.EndsWith("/MEWebMail/default/lang/en/Forms/default.aspx", oBrowser.Location)
        oBrowser.Request(Site.FormsUrl("default") & "top.aspx")
        ' The top frame draws its images from the default skin of the default family.
        Assert.Contains("src=""/MEWebMail/default/skins/default/compose", oBrowser.Page)
    End Sub

    <Fact>
    Public Sub LogoffEndsTheSessionAndEmptiesDeletedItems()
        Dim oBrowser As New Browser

        ' The mailbox is emptied first, so after logoff the Deleted Items folder must be empty.
        Site.ClearMailbox()
        Site.PutMessage("Deleted Items", "Subject: old" & vbLf & vbLf & "gone" & vbLf)
        oBrowser.LogIn("enterprise")
        ' The option to clear Deleted Items on logoff is set for demo only while the logoff
        ' request runs.
        Using New Site.ChangedData("records/options.txt", "", "2" & vbTab & "example.com/demo" & vbTab & "WebMail-ClearDeletedOnLogOff" & vbTab & "1" & vbLf)
            oBrowser.Request(Site.FormsUrl("enterprise") & "logoff.aspx")
        End Using
        Assert.Equal(200, oBrowser.Status)
        ' Logoff ends on the login form, which has the password box.
        Assert.Contains("txtPassword", oBrowser.Page)
        Assert.Empty(IO.Directory.GetFiles(IO.Path.Combine(Site.MailboxFolder, "Deleted Items")))
        oBrowser.Request(Site.FormsUrl("enterprise") & "top.aspx")
        ' After logoff the session is gone, so top.aspx redirects to Timeout.aspx.
        Assert.EndsWith("/Forms/Timeout.aspx", oBrowser.Location)
    End Sub

    <Fact>
    Public Sub ReconnectKeepsTheSession()
        Dim oBrowser As New Browser

        oBrowser.LogIn("default")
        ' Reconnect.aspx answers with 200, and the session still serves top.aspx afterwards.
        oBrowser.Request(Site.FormsUrl("default") & "Reconnect.aspx")
        Assert.Equal(200, oBrowser.Status)
        oBrowser.Request(Site.FormsUrl("default") & "top.aspx")
        Assert.Equal(200, oBrowser.Status)
    End Sub

End Class
