Imports Xunit
Imports CylaTia

' Some tests point the process's WEBMAIL_DATA at a data folder of their own while others read the
' site's (./test's): they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The admin records no page calls (servers, POP3 and SMTP access rules), through their classes and
''' the native libraries' record files in a data folder of its own.
''' </summary>
Public Class AdminRecordsTests
    Inherits OwnDataFolder

    <Fact>
    Public Sub ServersAreAddedFoundEditedAndRemoved()
        Dim sName As String = "relay"
        Dim oServer As New Server

        oServer.Address = "a-" & sName & ".example.com" : oServer.Port = 25 : oServer.DisplayName = sName : oServer.Status = 1
        Assert.Equal(1, oServer.AddServer())
        ' The same object is added again with only Address and Port changed, so both records carry
        ' the display name and status set above.
        oServer.Address = "b-" & sName & ".example.com" : oServer.Port = 110
        Assert.Equal(1, oServer.AddServer())

        ' A fresh Server leaves DisplayName as the only search key, and FindFirstServer fills
        ' Address and Port from the first match, which is the record added first.
        oServer = New Server
        oServer.DisplayName = sName
        Assert.Equal(1, oServer.FindFirstServer())
        Assert.Equal("a-" & sName & ".example.com", oServer.Address)
        Assert.Equal(25, oServer.Port)
        ' Address and Port are cleared first, so the asserts show that FindNextServer fills them
        ' itself rather than leaving the first match's values in place.
        oServer.Address = "" : oServer.Port = 0
        Assert.Equal(1, oServer.FindNextServer())
        Assert.Equal("b-" & sName & ".example.com", oServer.Address)
        Assert.Equal(0, oServer.FindNextServer())

        ' The record is named by the address passed; the asserts below show that the port and the
        ' display name take the second and fourth values.
        Assert.Equal(1, oServer.EditServer(oServer.Address, 995, 0, sName & "-ssl"))
        oServer = New Server
        ' The upper-case address still finds the edited record, so GetServer matches addresses
        ' without regard to case.
        oServer.Address = "B-" & sName & ".EXAMPLE.COM"
        Assert.Equal(1, oServer.GetServer())
        Assert.Equal(995, oServer.Port)
        Assert.Equal(sName & "-ssl", oServer.DisplayName)

        Assert.Equal(1, oServer.RemoveServer())
        Assert.Equal(0, oServer.GetServer())
        oServer = New Server
        oServer.Address = "a-" & sName & ".example.com"
        ' Removing the same address a second time returns 0.
        Assert.Equal(1, oServer.RemoveServer())
        Assert.Equal(0, oServer.RemoveServer())
    End Sub

    <Fact>
    Public Sub POPAccessRulesAreAddedFoundEditedAndRemoved()
        Dim sAccount As String = "example.com"
        Dim oRule As New POPAccess

        ' One object is added twice, first as an allow rule and then, with the mask and right
        ' changed, as a deny rule.
        oRule.Mode = 1 : oRule.AddressMask = "192.168.*" : oRule.Status = 1 : oRule.Account = sAccount : oRule.Right = "allow"
        Assert.Equal(1, oRule.AddAccess())
        oRule.AddressMask = "10.*" : oRule.Right = "deny"
        Assert.Equal(1, oRule.AddAccess())

        oRule = New POPAccess
        oRule.Account = sAccount
        oRule.Right = "deny"
        ' With Account and Right set, only the deny rule matches, so FindNextAccess then returns
        ' 0.
        Assert.Equal(1, oRule.FindFirstAccess())
        Assert.Equal("10.*", oRule.AddressMask)
        Assert.Equal(0, oRule.FindNextAccess())

        ' The fields keep the old values after an edit: they name the rule until they are set again.
        Assert.Equal(1, oRule.EditAccess(2, "10.0.*", 1, sAccount, "deny"))
        Assert.Equal("10.*", oRule.AddressMask)
        ' The stale mask "10.*" no longer names any rule.
        Assert.Equal(0, oRule.GetAccess())
        ' Mode 0 still finds the rule stored with mode 2, and GetAccess then refills Mode from
        ' that rule.
        oRule.AddressMask = "10.0.*" : oRule.Mode = 0
        Assert.Equal(1, oRule.GetAccess())
        Assert.Equal(2, oRule.Mode)

        Assert.Equal(1, oRule.RemoveAccess())
        oRule = New POPAccess
        ' Once the deny rule is removed, the account alone finds the allow rule that remains, and
        ' removing it leaves none.
        oRule.Account = sAccount
        Assert.Equal(1, oRule.FindFirstAccess())
        Assert.Equal("192.168.*", oRule.AddressMask)
        Assert.Equal(1, oRule.RemoveAccess())
        Assert.Equal(0, oRule.FindFirstAccess())
    End Sub

    <Fact>
    Public Sub SMTPAccessRulesAreAddedFoundEditedAndRemoved()
        Dim sAccount As String = "example.com"
        Dim oRule As New SMTPAccess

        oRule.Mode = 1 : oRule.AddressMask = "*@example.com" : oRule.Status = 1 : oRule.Account = sAccount : oRule.Right = "relay"
        Assert.Equal(1, oRule.AddAccess())

        oRule = New SMTPAccess
        oRule.Account = sAccount
        ' FindFirstAccess fills the mask and the right from the only rule of the account.
        Assert.Equal(1, oRule.FindFirstAccess())
        Assert.Equal("*@example.com", oRule.AddressMask)
        Assert.Equal("relay", oRule.Right)
        Assert.Equal(0, oRule.FindNextAccess())

        Assert.Equal(1, oRule.EditAccess(1, "*@example.org", 1, sAccount, "relay"))
        ' After the edit, the object still holds the old mask, so it is set to the new one before
        ' GetAccess can find the rule.
        oRule.AddressMask = "*@example.org"
        Assert.Equal(1, oRule.GetAccess())

        Assert.Equal(1, oRule.RemoveAccess())
        oRule = New SMTPAccess
        oRule.Account = sAccount
        Assert.Equal(0, oRule.FindFirstAccess())
    End Sub

End Class
