' Checks the rapidshare.com plug-in in free mode, premium mode 1 and info mode 2: mirror choice,
' account credit, login refusals, dead links, limits, expired tickets, proxies, and leaving a
' proxy that already has a download running.
Imports Xunit

Public Class RapidshareTests
    Const Link = "http://rapidshare.com/files/4711/holiday.avi"

    <Fact>
    Public Sub FreeDownloadSavesTheFile()
        Dim server = StartServer()
        Dim host = NewHost(server)
        AssertSaved(server, host, Link, "rapidshare.com", "4711")
        Assert.Contains("set_Referer http://rs42.rapidshare.com/files/4711/holiday.avi", host.Calls)
        Assert.Contains("start_download_directLink 7", host.Calls)
        server.Stop()
    End Sub

    <Fact>
    Public Sub MirrorIsChosenBySpecialOrTheFormsOwn()
        Dim server = StartServer()
        Dim host = NewHost(server)
        ' Special "tl" names the mirror in the direct link; "xx" is not offered, so the plug-in
        ' logs a message and takes the l3 mirror from the form.
        host.Special = "tl"
        Assert.True(host.Run(Link))
        Assert.Contains(host.Calls, Function(c) c.StartsWith("set_directLink GET http://rs42tl.rapidshare.com/files/4711/"))
        host.Special = "xx"
        Assert.True(host.Run(Link))
        Assert.Contains("listbox 85 ", host.Calls)
        Assert.Contains(host.Calls, Function(c) c.StartsWith("set_directLink GET http://rs42l3.rapidshare.com/files/4711/"))
        server.Stop()
    End Sub

    <Fact>
    Public Sub PremiumDownloadTakesItsTraffic()
        Dim server = StartServer()
        Dim host = NewHost(server)
        host.Mode = 1
        host.User = "pauser"
        host.Pass = "pw123"
        AssertSaved(server, host, Link, "rapidshare.com", "4711")
        Assert.Contains("listbox -1 Traffic left: 100 MB", host.Calls)
        Assert.Equal(100000 - 512, server.Accounts.Single(Function(a) a.Name = "pauser").Credit)
        Assert.Contains(server.Seen, Function(s) s.EndsWith("POST https://ssl.rapidshare.com/cgi-bin/premiumzone.cgi"))
        server.Stop()
    End Sub

    <Fact>
    Public Sub PremiumRefusalsGiveThePluginsMessages()
        Dim server = StartServer()
        Dim host = NewHost(server)
        host.Mode = 1
        For Each login In {({"pauser", "wrong", "The Account has been found, but the password is incorrect."}),
                           ({"nobody", "pw123", "Your Premium Account has not been found."}),
                           ({"pauser", "pw123", "you have exceeded the download limit"})}
            ' The credit of 100 is set before the rows with the right password, so the last row is
            ' refused for its limit, not its login.
            If login(1) = "pw123" Then server.Accounts.Single(Function(a) a.Name = "pauser").Credit = 100
            host.User = login(0)
            host.Pass = login(1)
            ' Calls is cleared for each row so Last and Contains see only this run.
            host.Calls.Clear()
            Assert.False(host.Run(Link))
            Assert.Contains("listbox -1 " & login(2), host.Calls)
            Assert.Equal("errorInPlugin", host.Calls.Last())
        Next
        server.Stop()
    End Sub

    <Fact>
    Public Sub InfoGivesNameAndSize()
        Dim server = StartServer()
        Dim host = NewHost(server)
        ' Mode 2 only reads name and size; the result of Run is not checked.
        host.Mode = 2
        host.Run(Link)
        Assert.Contains("set_Filename holiday.avi", host.Calls)
        Assert.Contains("set_velkostSubora 0.49 MB", host.Calls)
        server.Stop()
    End Sub

    <Fact>
    Public Sub DeadLinkIsMarkedRedAndSkipped()
        Dim server = StartServer()
        Dim host = NewHost(server)
        AssertDeadLink(host, "http://rapidshare.com/files/1/none.zip")
        ' The same dead link is checked again in premium mode with a valid account.
        host.Mode = 1
        host.User = "pauser"
        host.Pass = "pw123"
        host.Calls.Clear()
        AssertDeadLink(host, "http://rapidshare.com/files/1/none.zip")
        server.Stop()
    End Sub

    <Fact>
    Public Sub ProxiesCarryTheRequests()
        Harness.ProxiesCarryTheRequests(StartServer(), Link)
    End Sub

    <Fact>
    Public Sub LimitsAndLongWaitsReconnect()
        Dim server = StartServer()
        server.FreeLimit = 1
        server.LimitMinutes = 30
        Dim host = NewHost(server)
        Assert.True(host.Run(Link))
        Assert.False(host.Run(Link))
        Assert.Equal("reconect 30", host.Calls.Last())
        ' Raising the free limit to 10 removes the limit refusal, so the next refusal comes from
        ' the wait of 120, shown as 2 min and passed to reconect.
        server.FreeLimit = 10
        server.Wait = 120
        Assert.False(host.Run(Link))
        Assert.Contains("toolstrip 65 2 min", host.Calls)
        Assert.Equal("reconect 2", host.Calls.Last())
        server.Stop()
    End Sub

    <Fact>
    Public Sub ExpiredTicketsReload()
        Dim server = StartServer()
        ' Every ticket is already expired, so each pass ends in reload 0 and Run gives up with
        ' False after MaxRuns passes.
        server.TicketMinutes = 0
        Dim host = NewHost(server)
        Assert.False(host.Run(Link))
        Assert.Contains("toolstrip 155 ", host.Calls)
        Assert.Equal(host.MaxRuns, host.Calls.Where(Function(c) c = "reload 0").Count())
        server.Stop()
    End Sub

    <Fact>
    Public Sub RunningDownloadMovesToTheNextProxy()
        Dim server = StartServer()
        ' The low speed keeps the other download running on port 0 while this host starts on that
        ' busy first entry; changeProxylist makes Run start another pass, and get_value hands out
        ' the free entry.
        server.Speed = 200000
        Dim busy = "127.0.0.1:" & server.Ports(0), free = "joe:secret@127.0.0.1:" & server.Ports(1)
        Dim slow = StartSlowDownload(server, server.Ports(0), Link, "rapidshare.com")
        Dim host = NewHost(server)
        host.ProxyList.AddRange({busy, free})
        Assert.True(host.Run(Link))
        Assert.Contains("toolstrip 47 ", host.Calls)
        Assert.Contains("changeProxylist", host.Calls)
        ' Waits for the first slow download so port 0 is free when the second half starts.
        slow.Join()
        Dim hooked = NewHost(server, New HookedHost())
        hooked.ProxyList.AddRange({busy, free})
        ' The hook starts the busy download only after the page stage, so Download gets a text
        ' page, FailedDwnlLink answers it, and the next pass moves to the free entry; it clears
        ' itself so it fires once.
        hooked.BeforeDownload = Sub()
                                    slow = StartSlowDownload(server, server.Ports(0), Link, "rapidshare.com")
                                    hooked.BeforeDownload = Nothing
                                End Sub
        Assert.True(hooked.Run(Link))
        Assert.Contains("toolstrip 156 ", hooked.Calls)
        Assert.Contains("changeProxylist", hooked.Calls)
        slow.Join()
        server.Stop()
    End Sub
End Class
