Imports System.IO
Imports Xunit

Public Class UploadedTests
    <Fact>
    Public Sub DownloadSavesTheFileForBothHosts()
        Dim server = StartServer()
        Dim host = NewHost(server)
        For Each link In {"http://uploaded.to/file/ab12cd", "http://ul.to/ab12cd"}
            Assert.True(host.Run(link))
            Assert.Equal("manual.pdf", Path.GetFileName(host.SavedFile))
            Assert.Equal(server.Find("uploaded.to", "ab12cd").Content(), File.ReadAllBytes(host.SavedFile))
        Next
        server.Stop()
    End Sub

    <Fact>
    Public Sub MissingFileAndUsedUpTrafficStopTheLink()
        Dim server = StartServer()
        server.FreeLimit = 1
        server.LimitMinutes = 27
        Dim host = NewHost(server)
        Assert.False(host.Run("http://uploaded.to/file/none"))
        Assert.Contains("set_linkToRed 0", host.Calls)
        Assert.Equal("Next_Link", host.Calls.Last())
        Assert.True(host.Run("http://ul.to/ab12cd"))
        Assert.False(host.Run("http://ul.to/ab12cd"))
        Assert.Contains("listbox 65 27 min", host.Calls)
        Assert.Equal("reconect 27", host.Calls.Last())
        server.Stop()
    End Sub

    <Fact>
    Public Sub ProxiesCarryTheRequests()
        Harness.ProxiesCarryTheRequests(StartServer(), "http://uploaded.to/file/ab12cd")
    End Sub
End Class
