using System.IO;
using System.Linq;
using System.Net;
using ExampleHost;
using Sites;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>Starts the stand-in server and an example host that reaches it.</summary>
static class Harness
{
    static readonly string Folder = Path.GetDirectoryName(typeof(Harness).Assembly.Location);

    /// <summary>Two ports: the first open, the second asking for joe:secret as a proxy.</summary>
    public static Server StartServer()
    {
        var server = new Server { Wait = 1 };
        server.Load(Path.Combine(Folder, "catalogue.txt"));
        server.Start(0, 0);
        server.Auth[server.Ports[1]] = "joe:secret";
        WebRequest.DefaultWebProxy = new WebProxy("127.0.0.1", server.Ports[0]);
        return server;
    }

    public static Host NewHost(Server server)
    {
        var host = new Host { OutputDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), Proxy = "127.0.0.1:" + server.Ports[0] };
        host.LoadPlugins(Folder);
        return host;
    }

    /// <summary>True when the server saw every request of the run on that port.</summary>
    public static bool AllOn(Server server, int port) =>
        server.Seen.Count > 0 && server.Seen.All(s => s.StartsWith(port + " "));

    /// <summary>Runs the link through the list's entries, one run each, and checks each run's port.</summary>
    public static void ProxiesCarryTheRequests(string link, string user = null, string pass = null)
    {
        var server = StartServer();
        var host = NewHost(server);
        host.User = user;
        host.Pass = pass;
        host.ProxyList.AddRange(new[] { "joe:secret@127.0.0.1:" + server.Ports[1], "127.0.0.1:" + server.Ports[0] });
        Assert.True(host.Run(link));
        Assert.True(AllOn(server, server.Ports[1]));
        Assert.Contains("listbox -1 proxy: 127.0.0.1 : " + server.Ports[1], host.Calls);
        server.Seen.Clear();
        Assert.True(host.Run(link));
        Assert.True(AllOn(server, server.Ports[0]));
        server.Seen.Clear();
        host.ProxyList.Clear();
        host.Proxy = "joe:secret@127.0.0.1:" + server.Ports[1];
        Assert.True(host.Run(link));
        Assert.True(AllOn(server, server.Ports[1]));
        server.Stop();
    }
}
