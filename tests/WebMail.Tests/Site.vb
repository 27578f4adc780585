Imports System.Collections.Generic
Imports System.Net
Imports System.Text.RegularExpressions

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The site that ./start runs, its data folder, and a browser with a session cookie that posts
''' forms with their hidden fields, as a browser does.
''' </summary>
Public Class Site

    Public Shared ReadOnly Url As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/MEWebMail/"
    Public Shared ReadOnly RootFolder As String = FindRoot()
    Public Shared ReadOnly DataFolder As String = IO.Path.Combine(RootFolder, "var", "data")
    Public Shared ReadOnly MailboxFolder As String = IO.Path.Combine(RootFolder, "var", "mail", "example.com", "MAILROOT", "demo")
    Public Shared ReadOnly QueueFolder As String = IO.Path.Combine(RootFolder, "var", "queue", "SF", "Inbound")

    Private Shared Function FindRoot() As String
        Dim sFolder As String = IO.Path.GetDirectoryName(GetType(Site).Assembly.Location)
        While Not IO.File.Exists(IO.Path.Combine(sFolder, "start"))
            sFolder = IO.Path.GetDirectoryName(sFolder.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Return sFolder
    End Function

    Public Shared Function FormsUrl(ByVal Family As String) As String
        Return Family & "/lang/EN/Forms/"
    End Function

    ''' <summary>
    ''' Writes a message file into a folder of the sample mailbox and returns its ID.
    ''' </summary>
    Public Shared Function PutMessage(ByVal Folder As String, ByVal Text As String) As String
        Dim sID As String = Guid.NewGuid().ToString("N").ToUpper() & ".MAI"
        IO.File.WriteAllText(IO.Path.Combine(MailboxFolder, Folder, sID), Text.Replace(vbLf, vbCrLf))
        Return sID
    End Function

    ''' <summary>
    ''' Empties the folders of the sample mailbox.
    ''' </summary>
    Public Shared Sub ClearMailbox()
        Dim sFolder As String
        For Each sFolder In New String() {"Inbox", "Drafts", "Sent Items", "Deleted Items"}
            IO.Directory.CreateDirectory(IO.Path.Combine(MailboxFolder, sFolder))
            For Each sFile As String In IO.Directory.GetFiles(IO.Path.Combine(MailboxFolder, sFolder))
                IO.File.Delete(sFile)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Empties the queue: its control files and its messages.
    ''' </summary>
    Public Shared Sub ClearQueue()
        For Each sFile As String In IO.Directory.GetFiles(QueueFolder, "*", IO.SearchOption.AllDirectories)
            IO.File.Delete(sFile)
        Next
    End Sub

    ''' <summary>
    ''' Replaces a line of a data file (the registry or a record file) for the length of a test.
    ''' </summary>
    Public Class ChangedData
        Implements IDisposable
        Private ReadOnly m_File As String
        Private ReadOnly m_Original As String

        Public Sub New(ByVal File As String, ByVal OldText As String, ByVal NewText As String)
            m_File = IO.Path.Combine(DataFolder, File)
            m_Original = IO.File.ReadAllText(m_File)
            IO.File.WriteAllText(m_File, If(OldText = "", m_Original & NewText, m_Original.Replace(OldText, NewText)))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            IO.File.WriteAllText(m_File, m_Original)
        End Sub
    End Class

End Class

Public Class Browser

    Public ReadOnly Cookies As New CookieContainer
    Public Status As Integer
    Public Location As String
    Public Address As Uri
    Public Page As String
    Public ResponseCookies As CookieCollection

    ''' <summary>
    ''' GET (or POST when Fields is given) a URL relative to the site, without following redirects.
    ''' </summary>
    Public Function Request(ByVal Url As String, Optional ByVal Fields As Dictionary(Of String, String) = Nothing) As String
        Dim oRequest As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(Site.Url), Url)), HttpWebRequest)
        Dim oResponse As HttpWebResponse

        Address = oRequest.RequestUri
        oRequest.AllowAutoRedirect = False
        oRequest.CookieContainer = Cookies
        If Fields IsNot Nothing Then
            Dim bBody() As Byte = Text.Encoding.UTF8.GetBytes(String.Join("&", Fields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value))))
            oRequest.Method = "POST"
            oRequest.ContentType = "application/x-www-form-urlencoded"
            Using oStream As IO.Stream = oRequest.GetRequestStream()
                oStream.Write(bBody, 0, bBody.Length)
            End Using
        End If
        Try
            oResponse = CType(oRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            oResponse = CType(ex.Response, HttpWebResponse)
        End Try
        Using oResponse
            Status = oResponse.StatusCode
            Location = oResponse.Headers("Location")
            ResponseCookies = oResponse.Cookies
            Using oReader As New IO.StreamReader(oResponse.GetResponseStream())
                Page = oReader.ReadToEnd()
            End Using
        End Using
        ' Mono 6.8 can raise an earlier redirect's thread abort again in a later request on the same
        ' worker thread ("Unable to reset abort ..."); as a browser's reload does, a GET asks again.
        If Status = 500 AndAlso Fields Is Nothing AndAlso Page.Contains("Unable to reset abort") Then Return Request(Url)
        Return Page
    End Function

    ''' <summary>
    ''' Posts the form of the page last read back to Url with its hidden fields and the given fields.
    ''' </summary>
    Public Function Submit(ByVal Url As String, ByVal Fields As Dictionary(Of String, String)) As String
        Dim oForm As New Dictionary(Of String, String)
        For Each oMatch As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            oForm(oMatch.Groups(1).Value) = Net.WebUtility.HtmlDecode(oMatch.Groups(2).Value)
        Next
        For Each oField In Fields
            oForm(oField.Key) = oField.Value
        Next
        Return Request(Url, oForm)
    End Function

    ''' <summary>
    ''' Posts the page's server form back to its own action, resolved against the page's address as
    ''' a browser resolves it (a page reached by Server.Transfer stands at the address asked for).
    ''' </summary>
    Public Function PostBack(ByVal Fields As Dictionary(Of String, String)) As String
        Dim sAction As String = Regex.Match(Page, "<form [^>]*method=""post""[^>]*action=""([^""]*)""").Groups(1).Value
        Return Submit(New Uri(Address, Net.WebUtility.HtmlDecode(sAction)).ToString(), Fields)
    End Function

    ''' <summary>
    ''' Logs in through a family's login form; the response is the login's redirect.
    ''' </summary>
    Public Sub LogIn(ByVal Family As String, Optional ByVal User As String = "demo@example.com", Optional ByVal Password As String = "demo", Optional ByVal Remember As Boolean = False)
        Dim oFields As New Dictionary(Of String, String) From {{"btnLogin", "Log in"}, {"ddlLanguages", "en"}, {"offset", "-60"}}
        Request(Site.FormsUrl(Family) & "login.aspx")
        If Family = "default" Then
            oFields("userID") = User
            oFields("userPassword") = Password
            oFields("ddlSkins") = "default"
        Else
            oFields("txtUsername") = User
            oFields("txtPassword") = Password
            oFields("ddlSkins") = "enterprise"
        End If
        If Remember Then oFields("chkRemember") = "on"
        Submit(Site.FormsUrl(Family) & "login.aspx", oFields)
    End Sub

End Class
