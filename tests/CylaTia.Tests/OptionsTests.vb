Imports Xunit
Imports CylaTia

Public Class OptionsTests

    <Fact>
    Public Sub AutoResponderKeepsItsSubjectAndATextWithBlankLines()
        Dim sRoot As String = IO.Path.Combine(IO.Path.GetTempPath(), "postoffice-" & Guid.NewGuid().ToString("N"))
        Dim oMailbox As New Mailbox
        ' The mailbox folder has to exist before the auto-responder can be stored in it.
        IO.Directory.CreateDirectory(sRoot & "/MAILROOT/jo")
        oMailbox.Postoffice = "example.com"
        oMailbox.Mailbox = "jo"
        oMailbox.PostofficeRootPath = sRoot
        Try
            ' The subject is found in an upper-case "SUBJECT:" header among the other headers, and
            ' the text keeps its blank line.
            oMailbox.SetAutoResponderContents("From: jo@example.com" & vbCrLf & "SUBJECT: Away" & vbCrLf & "Reply-To: <jo@example.com>", "Back on Monday." & vbCrLf & vbCrLf & "Jo")

            Assert.Equal("Away", oMailbox.GetAutoResponderSubject())
            Assert.Equal("Back on Monday." & vbCrLf & vbCrLf & "Jo", oMailbox.GetAutoResponderContents())
        Finally
            IO.Directory.Delete(sRoot, True)
        End Try
    End Sub

End Class
