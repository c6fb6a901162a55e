using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using ExampleHost;
using Interfaces;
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

    public static T NewHost<T>(Server server, T host) where T : Host
    {
        host.OutputDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        host.Proxy = "127.0.0.1:" + server.Ports[0];
        host.LoadPlugins(Folder);
        return host;
    }

    public static Host NewHost(Server server) => NewHost(server, new Host());

    /// <summary>A host that runs a hook just before it fetches the direct link.</summary>
    public class HookedHost : Host, Ihost
    {
        public Action BeforeDownload;

        void Ihost.start_download_directLink(int timeToDownload, int tab)
        {
            start_download_directLink(timeToDownload, tab);
            BeforeDownload?.Invoke();
        }
    }

    /// <summary>Starts a slow download of the link from the port and returns once it is running.</summary>
    public static Thread StartSlowDownload(Server server, int port, string link, string site)
    {
        var other = NewHost(server);
        other.Proxy = "127.0.0.1:" + port;
        var thread = new Thread(() => other.Run(link));
        thread.Start();
        while (thread.IsAlive && server.Running(site, port) == 0) Thread.Sleep(20);
        return thread;
    }

    /// <summary>Runs the link and checks that the catalogue's file was saved under its name.</summary>
    public static void AssertSaved(Server server, Host host, string link, string site, string id)
    {
        var file = server.Find(site, id);
        Assert.True(host.Run(link));
        Assert.Equal(file.Name, Path.GetFileName(host.SavedFile));
        Assert.Equal(file.Content(), File.ReadAllBytes(host.SavedFile));
    }

    /// <summary>Runs a dead link: it is marked red and the host moves to the next link.</summary>
    public static void AssertDeadLink(Host host, string link)
    {
        Assert.False(host.Run(link));
        Assert.Contains("set_linkToRed 0", host.Calls);
        Assert.Equal("Next_Link", host.Calls.Last());
    }

    /// <summary>Runs the link in mode 2 and checks the name and size handed over.</summary>
    public static void AssertInfo(Host host, string link, string name, string size)
    {
        host.Mode = 2;
        host.Run(link);
        Assert.Contains("set_Filename " + name, host.Calls);
        Assert.Contains("set_velkostSubora " + size, host.Calls);
    }

    /// <summary>True when the server saw every request of the run on that port.</summary>
    public static bool AllOn(Server server, int port) =>
        server.Seen.Count > 0 && server.Seen.All(s => s.StartsWith(port + " "));

    /// <summary>Runs the link through the list's entries, one run each, and checks each run's port.</summary>
    public static void ProxiesCarryTheRequests(string link)
    {
        var server = StartServer();
        var host = NewHost(server);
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
