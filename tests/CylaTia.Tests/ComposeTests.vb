Imports Xunit
Imports CylaTia

Public Class ComposeTests

    <Fact>
    Public Sub RecipientsResolveOnlyAsFullAddressesFromEveryList()
        Dim oMessage As New Messages.MailMessage
        ' "bob" has no domain, so it is expected among the unresolved entries, while the full
        ' address before it resolves.
        oMessage.ToRecipients = "ann@example.com, bob"
        oMessage.CCRecipients = "carl@example.com"
        ' Semicolons separate entries as well as commas, and "eve@example" has no dot after the @,
        ' so it stays unresolved.
        oMessage.BCCRecipients = "dan@example.com;eve@example"

        Assert.False(oMessage.ResolveRecipients())
        ' Resolved entries come from To, then CC, then BCC, each wrapped as [SMTP:...] and joined
        ' by ";".
        Assert.Equal("[SMTP:ann@example.com];[SMTP:carl@example.com];[SMTP:dan@example.com]", oMessage.ResolvedRecipients)
        Assert.Equal("[SMTP:bob];[SMTP:eve@example]", oMessage.UnResolvedRecipients)
        Assert.Equal("ann@example.com, bob", oMessage.ToRecipients)

        oMessage.ToRecipients = "ann@example.com"
        oMessage.BCCRecipients = ""
        ' A second call rebuilds both lists instead of adding to them, so the unresolved list
        ' comes back empty.
        Assert.True(oMessage.ResolveRecipients())
        Assert.Equal("[SMTP:ann@example.com];[SMTP:carl@example.com]", oMessage.ResolvedRecipients)
        Assert.Equal("", oMessage.UnResolvedRecipients)
    End Sub

End Class
