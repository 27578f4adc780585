Imports Xunit
Imports CylaTia

Public Class LibraryTests

    <Fact>
    Public Sub CStringsGainAndLoseTheirTerminator()
        ' CString appends a NUL terminator, and the test expects CInt to still read "5" with that
        ' NUL after it.
        Assert.Equal("abc" & Chr(0), CString("abc"))
        Assert.Equal(5, CInt(CString("5")))
        ' NonCString keeps only the text before the first NUL.
        Assert.Equal("abc", NonCString("abc" & Chr(0) & "junk"))
        ' A buffer with no NUL and nothing but spaces comes back empty.
        Assert.Equal("", NonCString(Space(2048)))
    End Sub

    <Fact>
    Public Sub AddressListsSplitIntoParts()
        ' SplitAddresses joins its entries with tabs, splits on both "," and ";", and does not
        ' split at the comma inside a quoted alias.
        Dim sEntries() As String = Split(modSMTP.SplitAddresses("""Doe, Jo"" <jo@example.com>, ann@example.com;<b@example.com>"), vbTab)

        Assert.Equal(New String() {"""Doe, Jo"" <jo@example.com>", "ann@example.com", "<b@example.com>"}, sEntries)
        Assert.Equal("jo@example.com", modSMTP.GetAddressPart(sEntries(0)))
        Assert.Equal("Doe, Jo", modSMTP.GetAddressAliasPart(sEntries(0)))
        ' An entry with no alias gives back its address as the alias.
        Assert.Equal("ann@example.com", modSMTP.GetAddressAliasPart(sEntries(1)))
        ' GetAddressPart drops the angle brackets, and StripAddress drops the [SMTP:...] wrapper.
        Assert.Equal("b@example.com", modSMTP.GetAddressPart(sEntries(2)))
        Assert.Equal("jo@example.com", modSMTP.StripAddress("[SMTP:jo@example.com]"))
    End Sub

    <Fact>
    Public Sub TreeWritesChildrenInsideTheirParent()
        Dim oWriter As New IO.StringWriter
        Dim oTree As New ASPTreeView
        Dim oNode As ASPNode

        ' The response writes into a StringWriter, so everything Show renders can be compared as
        ' one string.
        oTree.RunWithinCOM(Nothing, New System.Web.HttpResponse(oWriter))
        oTree.CSS_Class = "TreeView"
        oTree.ImagePath = "/skin/"
        oTree.Nodes.Add(Nothing, 0, "Root").Text = "Mailbox"
        oTree.Nodes.Add("Root", 4, "Root/Inbox").Text = "<a href=""right.aspx"">Inbox</a>"
        oNode = oTree.Nodes.Add("Root", 4, "Root/Sent")
        oNode.Text = "Sent"
        oNode.Image = "folder.gif"
        oTree.Show()

        ' Children are nested in a hidden ul inside their parent's li, and node Text is written
        ' without HTML encoding. Only a node with an Image gets an img, whose src is ImagePath
        ' plus Image and whose onclick toggles the li's trailing ul.
        Assert.Equal("<ul class=""TreeView""><li>Mailbox<ul style=""display:none""><li><a href=""right.aspx"">Inbox</a></li>" & _
            "<li><img src=""/skin/folder.gif"" onclick=""var u=this.parentNode.lastChild;if(u.tagName=='UL')u.style.display=u.style.display?'':'none'"">Sent</li></ul></li></ul>", oWriter.ToString())
    End Sub

End Class
