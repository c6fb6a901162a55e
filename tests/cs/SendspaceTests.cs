/*
 * Checks the sendspace.com plugin: a plain download with its cookies, a name with accents and an
 * ampersand, and the info mode. A dead link, a running download or full capacity met at the file
 * page send the host to the next link. Full capacity met only at the direct link makes the host
 * reload.
 */
using System.Linq;
using Sites;
using Xunit;
using static Harness;

public class SendspaceTests
{
    const string Link = "http://www.sendspace.com/file/s5x";

    [Fact]
    public void DownloadDecodesTheLinkAndSavesTheFile()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertSaved(server, host, Link, "sendspace.com", "s5x");
        // The cookie string handed to the host holds the server's SID and ends with OAGEO=SK.
        Assert.Contains(host.Calls, c => c.StartsWith("set_cookies SID=") && c.EndsWith("; OAGEO=SK; "));
        server.Stop();
    }

    [Fact]
    public void LinkWithAccentsAndEntitiesIsDecoded()
    {
        var server = StartServer();
        // The accents and & in the name must come back decoded in the direct link and in the saved
        // file's name.
        server.Files.Add(new FileEntry { Site = "sendspace.com", Id = "s6", Name = "přednáška&co.ppt", Size = 3000 });
        var host = NewHost(server);
        AssertSaved(server, host, "http://www.sendspace.com/file/s6", "sendspace.com", "s6");
        Assert.Contains(host.Calls, c => c.StartsWith("set_directLink GET http://fs12.sendspace.com/dl/") && c.EndsWith("/s6/přednáška&co.ppt"));
        server.Stop();
    }

    [Fact]
    public void InfoGivesNameAndSize()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertInfo(host, Link, "slides.ppt", "34.2 KB");
        server.Stop();
    }

    [Fact]
    public void DeadLinkFullCapacityAndRunningDownloadMoveOn()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertDeadLink(host, "http://www.sendspace.com/file/none");
        // The slow download holds the open port, which is the one the host uses too, so the host's
        // run meets the one-file-at-a-time notice.
        server.Speed = 15000;
        var slow = StartSlowDownload(server, server.Ports[0], Link, "sendspace.com");
        Assert.False(host.Run(Link));
        Assert.Contains("toolstrip -1 You cannot download more than one file at a time", host.Calls);
        Assert.Equal("Next_Link", host.Calls.Last());
        slow.Join();
        server.Capacity = 0;
        Assert.False(host.Run(Link));
        Assert.Contains("toolstrip -1 Sorry, the free service is at full capacity.", host.Calls);
        Assert.Equal("Next_Link", host.Calls.Last());
        server.Stop();
    }

    [Fact]
    public void FullCapacityAtTheDirectLinkReloads()
    {
        var server = StartServer();
        var host = NewHost(server, new HookedHost());
        // Capacity drops to zero from the hook, after the page was passed, so the full-capacity
        // answer comes at the direct link and the host reloads.
        host.BeforeDownload = () => server.Capacity = 0;
        Assert.False(host.Run(Link));
        Assert.Contains("toolstrip -1 sorry, the free service is at full capacity", host.Calls);
        Assert.Contains("FailedDwnlLink True", host.Calls);
        Assert.Equal("reload 0", host.Calls[host.Calls.IndexOf("FailedDwnlLink True") - 1]);
        server.Stop();
    }

    [Fact]
    public void ProxiesCarryTheRequests() => Harness.ProxiesCarryTheRequests(Link);
}
