' Checks the uploaded.to plug-in under both of its server names, plus a missing file, a used-up
' free limit and proxy entries.
Imports Xunit

Public Class UploadedTests
    <Fact>
    Public Sub DownloadSavesTheFileForBothHosts()
        Dim server = StartServer()
        Dim host = NewHost(server)
        ' Pick has to match both uploaded.to and ul.to to this plug-in, and both links reach the
        ' same catalogue file.
        For Each link In {"http://uploaded.to/file/ab12cd", "http://ul.to/ab12cd"}
            AssertSaved(server, host, link, "uploaded.to", "ab12cd")
        Next
        server.Stop()
    End Sub

    <Fact>
    Public Sub MissingFileAndUsedUpTrafficStopTheLink()
        Dim server = StartServer()
        server.FreeLimit = 1
        server.LimitMinutes = 27
        Dim host = NewHost(server)
        AssertDeadLink(host, "http://uploaded.to/file/none")
        Assert.True(host.Run("http://ul.to/ab12cd"))
        Assert.False(host.Run("http://ul.to/ab12cd"))
        Assert.Contains("listbox 65 27 min", host.Calls)
        Assert.Equal("reconect 27", host.Calls.Last())
        server.Stop()
    End Sub

    <Fact>
    Public Sub ProxyEntryWithoutPortIsAPluginError()
        Dim server = StartServer()
        Dim host = NewHost(server)
        ' The list entry has no port, and the run ends in errorInPlugin instead of a download.
        host.ProxyList.Add("127.0.0.1")
        Assert.False(host.Run("http://ul.to/ab12cd"))
        Assert.Equal("errorInPlugin", host.Calls.Last())
        server.Stop()
    End Sub

    <Fact>
    Public Sub ProxiesCarryTheRequests()
        Harness.ProxiesCarryTheRequests(StartServer(), "http://uploaded.to/file/ab12cd")
    End Sub
End Class
