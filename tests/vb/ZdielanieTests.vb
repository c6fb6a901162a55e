Imports Xunit

Public Class ZdielanieTests
    Const Link = "http://www.zdielanie.sk/Z9/archiv.zip"

    <Fact>
    Public Sub DownloadSavesTheFile()
        Dim server = StartServer()
        Dim host = NewHost(server)
        AssertSaved(server, host, Link, "zdielanie.sk", "Z9")
        server.Stop()
    End Sub

    <Fact>
    Public Sub MissingFileIsSkippedAndBusyFileWaitedOut()
        Dim server = StartServer()
        Dim host = NewHost(server)
        AssertDeadLink(host, "http://www.zdielanie.sk/Z8/none.zip")
        ' A slow download on port 0 holds the one slot, so this host, on the credential port, has
        ' to wait before it saves the file.
        server.FreeSlots = 1
        server.Speed = 15000
        Dim slow = StartSlowDownload(server, server.Ports(0), Link, "zdielanie.sk")
        host.Proxy = "joe:secret@127.0.0.1:" & server.Ports(1)
        Assert.True(host.Run(Link))
        Assert.Contains("listbox -1 O súbor je veľký záujem, počkaj: 0 min", host.Calls)
        Assert.Contains("toolstrip 63 0", host.Calls)
        slow.Join()
        server.Stop()
    End Sub

    <Fact>
    Public Sub ProxiesCarryTheRequests()
        Harness.ProxiesCarryTheRequests(StartServer(), Link)
    End Sub
End Class
