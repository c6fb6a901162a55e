' Checks the dataup.de plug-in against the test server: a file saved through the credential port,
' a dead link, and rotation through the proxy list.
Imports Xunit

Public Class DataupTests
    <Fact>
    Public Sub DownloadSavesTheFileThroughTheFixedProxy()
        Dim server = StartServer()
        Dim host = NewHost(server)
        host.Proxy = "joe:secret@127.0.0.1:" & server.Ports(1)
        AssertSaved(server, host, "http://dataup.de/12345/file.zip", "dataup.de", "12345")
        Assert.True(AllOn(server, server.Ports(1)))
        server.Stop()
    End Sub

    <Fact>
    Public Sub DeadLinkIsMarkedRedAndSkipped()
        Dim server = StartServer()
        Dim host = NewHost(server)
        AssertDeadLink(host, "http://dataup.de/999/none.zip")
        server.Stop()
    End Sub

    <Fact>
    Public Sub ProxyListEntriesOfBothFormsCarryTheRequests()
        Dim server = StartServer()
        Dim host = NewHost(server)
        ' proxyIndex carries over between runs, so the first run goes through the first entry and
        ' the second through the next; a portless entry then ends in errorInPlugin.
        host.ProxyList.AddRange({"joe:secret@127.0.0.1:" & server.Ports(1), "127.0.0.1:" & server.Ports(0)})
        Assert.True(host.Run("http://dataup.de/12345/file.zip"))
        Assert.True(AllOn(server, server.Ports(1)))
        server.Seen.Clear()
        Assert.True(host.Run("http://dataup.de/12345/file.zip"))
        Assert.True(AllOn(server, server.Ports(0)))
        host.ProxyList.Clear()
        host.ProxyList.Add("127.0.0.1")
        Assert.False(host.Run("http://dataup.de/12345/file.zip"))
        Assert.Equal("errorInPlugin", host.Calls.Last())
        server.Stop()
    End Sub
End Class
