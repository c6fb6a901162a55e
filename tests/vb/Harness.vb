Imports System.IO
Imports ExampleHost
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

    Function NewHost(ByVal server As Server) As Host
        Dim host As New Host With {.OutputDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), .Proxy = "127.0.0.1:" & server.Ports(0)}
        host.LoadPlugins(Folder)
        Return host
    End Function

    ''' <summary>True when the server saw every request of the run on that port.</summary>
    Function AllOn(ByVal server As Server, ByVal port As Integer) As Boolean
        Return server.Seen.Count > 0 AndAlso server.Seen.All(Function(s) s.StartsWith(port & " "))
    End Function
End Module
