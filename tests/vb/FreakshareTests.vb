' Checks the freakshare.net plug-in: the wait form posted to the file URL with the site's cookies,
' a missing file, a limit with a long wait, and proxy use.
Imports Xunit

Public Class FreakshareTests
    Const Link = "http://freakshare.net/files/fs7/clip.mp4.html"

    <Fact>
    Public Sub DownloadPostsTheWaitForm()
        Dim server = StartServer()
        Dim host = NewHost(server)
        AssertSaved(server, host, Link, "freakshare.net", "fs7")
        Assert.Contains("toolstrip 63 0", host.Calls)
        Assert.Contains(host.Calls, Function(c) c.StartsWith("set_cookies PHPSESSID=") AndAlso c.EndsWith("; fb_language=en; "))
        Assert.EndsWith("POST http://freakshare.net/files/fs7/clip.mp4", server.Seen.Last())
        server.Stop()
    End Sub

    <Fact>
    Public Sub MissingFileIsSkippedAndLongWaitReconnects()
        Dim server = StartServer()
        Dim host = NewHost(server)
        AssertDeadLink(host, "http://freakshare.net/files/none/x.zip.html")
        ' With a free limit of 1 the first run saves and the second is refused, ending in reconect
        ' with the 5 minutes set here.
        server.FreeLimit = 1
        server.LimitMinutes = 5
        Assert.True(host.Run(Link))
        Assert.False(host.Run(Link))
        Assert.Contains("listbox 65 5 min", host.Calls)
        Assert.Equal("reconect 5", host.Calls.Last())
        server.Stop()
    End Sub

    <Fact>
    Public Sub ProxiesCarryTheRequests()
        Harness.ProxiesCarryTheRequests(StartServer(), Link)
    End Sub
End Class
