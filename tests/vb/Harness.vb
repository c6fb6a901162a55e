Imports System.IO
Imports ExampleHost
Imports Interfaces
Imports Sites
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the stand-in server and an example host that reaches it.</summary>
Module Harness
    ReadOnly Folder As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)

    ''' <summary>Two ports: the first open, the second asking for joe:secret as a proxy.</summary>
    Function StartServer() As Server
        Dim server As New Server With {.Wait = 1}
        server.Load(Path.Combine(Folder, "catalogue.txt"))
        server.Start(0, 0)
        server.Auth(server.Ports(1)) = "joe:secret"
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", server.Ports(0))
        Return server
    End Function

    Function NewHost(Of T As Host)(ByVal server As Server, ByVal host As T) As T
        host.OutputDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        host.Proxy = "127.0.0.1:" & server.Ports(0)
        host.LoadPlugins(Folder)
        Return host
    End Function

    Function NewHost(ByVal server As Server) As Host
        Return NewHost(server, New Host())
    End Function

    ''' <summary>Runs the link and checks that the catalogue's file was saved under its name.</summary>
    Sub AssertSaved(ByVal server As Server, ByVal host As Host, ByVal link As String, ByVal site As String, ByVal id As String)
        Dim file = server.Find(site, id)
        Assert.True(host.Run(link))
        Assert.Equal(file.Name, Path.GetFileName(host.SavedFile))
        Assert.Equal(file.Content(), IO.File.ReadAllBytes(host.SavedFile))
    End Sub

    ''' <summary>Runs a dead link: it is marked red and the host moves to the next link.</summary>
    Sub AssertDeadLink(ByVal host As Host, ByVal link As String)
        Assert.False(host.Run(link))
        Assert.Contains("set_linkToRed 0", host.Calls)
        Assert.Equal("Next_Link", host.Calls.Last())
    End Sub

    ''' <summary>True when the server saw every request of the run on that port.</summary>
    Function AllOn(ByVal server As Server, ByVal port As Integer) As Boolean
        Return server.Seen.Count > 0 AndAlso server.Seen.All(Function(s) s.StartsWith(port & " "))
    End Function

    ''' <summary>Runs the link through the list's entries, one run each, then the fixed proxy, and checks each run's port.</summary>
    Sub ProxiesCarryTheRequests(ByVal server As Server, ByVal link As String)
        Dim host = NewHost(server)
        host.ProxyList.AddRange({"joe:secret@127.0.0.1:" & server.Ports(1), "127.0.0.1:" & server.Ports(0)})
        For Each port In {server.Ports(1), server.Ports(0), -1}
            If port = -1 Then
                host.ProxyList.Clear()
                host.Proxy = "joe:secret@127.0.0.1:" & server.Ports(1)
                port = server.Ports(1)
            End If
            server.Seen.Clear()
            Assert.True(host.Run(link))
            Assert.True(AllOn(server, port))
            Assert.Contains("listbox -1 proxy: 127.0.0.1 : " & port, host.Calls)
        Next
        server.Stop()
    End Sub

    ''' <summary>A host that runs a hook just before it fetches the direct link.</summary>
    Class HookedHost
        Inherits Host
        Implements Ihost
        Public BeforeDownload As Action

        Private Sub HookedStart(ByVal timeToDownload As Integer, ByVal tab As Integer) Implements Ihost.start_download_directLink
            start_download_directLink(timeToDownload, tab)
            BeforeDownload?.Invoke()
        End Sub
    End Class

    ''' <summary>Starts a slow download of the link from the port and returns once it is running.</summary>
    Function StartSlowDownload(ByVal server As Server, ByVal port As Integer, ByVal link As String, ByVal site As String) As Threading.Thread
        Dim other = NewHost(server)
        other.Proxy = "127.0.0.1:" & port
        Dim thread As New Threading.Thread(Sub() other.Run(link))
        thread.Start()
        While thread.IsAlive AndAlso server.Running(site, port) = 0
            Threading.Thread.Sleep(20)
        End While
        Return thread
    End Function
End Module
