/*
 * Runs the depositfiles.com plugin through the example host against the test server. Each test
 * starts its own server and, where a case needs it, changes the server's FreeSlots, Capacity,
 * FreeLimit, LimitMinutes or Speed. It then runs the link and checks the calls the host recorded
 * and the requests the server saw in Seen. The assembly turns off parallel runs, so the default
 * proxy that StartServer sets points at the server of the test that is running.
 */
using System.Linq;
using System.Threading;
using Xunit;
using static Harness;

public class DepositeTests
{
    /// <summary>
    /// Catalogue entry d77 of depositfiles.com, the file photos.rar, whose size the info test
    /// expects as 19.5 KB.
    /// </summary>
    const string Link = "http://depositfiles.com/files/d77";

    [Fact]
    public void DownloadSavesTheFile()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertSaved(server, host, Link, "depositfiles.com", "d77");
        server.Stop();
    }

    [Fact]
    public void InfoGivesNameAndSize()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertInfo(host, Link, "photos.rar", "19.5 KB");
        // Seen entries end in the method and the URL, so this checks that the info run fetched the
        // file's English page, /en/files/d77, not only the link as given.
        Assert.Contains(server.Seen, s => s.EndsWith("GET http://depositfiles.com/en/files/d77"));
        server.Stop();
    }

    [Fact]
    public void DeadLinkIsMarkedRedAndSkipped()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertDeadLink(host, "http://depositfiles.com/files/none");
        server.Stop();
    }

    [Fact]
    public void ProxiesCarryTheRequests() => Harness.ProxiesCarryTheRequests(Link);

    [Fact]
    public void BusySlotsAndFullCapacityReload()
    {
        var server = StartServer();
        // With no free slots every run ends in "reload 0" and Run returns false; their count must
        // equal host.MaxRuns, one for each run the host allows.
        server.FreeSlots = 0;
        var host = NewHost(server);
        Assert.False(host.Run(Link));
        Assert.Contains("listbox -1 We are sorry, but all downloading slots for your country are busy.", host.Calls);
        Assert.Equal(host.MaxRuns, host.Calls.Count(c => c == "reload 0"));
        // Slots are opened again so that the capacity check is reached, and a new host starts a
        // call list that holds only these runs.
        server.FreeSlots = 10;
        server.Capacity = 0;
        host = NewHost(server);
        Assert.False(host.Run(Link));
        Assert.Contains("toolstrip -1 sorry, the free service is at full capacity", host.Calls);
        Assert.Contains("FailedDwnlLink True", host.Calls);
        Assert.Equal(host.MaxRuns, host.Calls.Count(c => c == "reload 0"));
        server.Stop();
    }

    [Fact]
    public void UsedUpLimitReconnectsAfterTheMinutesGiven()
    {
        var server = StartServer();
        // One free download is allowed, so the first run succeeds and the second finds the limit
        // used up and tells the host to reconnect after LimitMinutes; the switch to 90 shows that
        // the minutes come from the server's answer and are not fixed.
        server.FreeLimit = 1;
        server.LimitMinutes = 45;
        var host = NewHost(server);
        Assert.True(host.Run(Link));
        Assert.False(host.Run(Link));
        Assert.Equal("reconect 45", host.Calls.Last());
        server.LimitMinutes = 90;
        Assert.False(host.Run(Link));
        Assert.Equal("reconect 90", host.Calls.Last());
        server.Stop();
    }

    [Fact]
    public void RunningDownloadMovesToTheNextProxy()
    {
        var server = StartServer();
        server.Speed = 10000;
        // busy is the open port that the slow download holds; free is the second port, which asks
        // for joe:secret, so its entry carries the credentials.
        string busy = "127.0.0.1:" + server.Ports[0], free = "joe:secret@127.0.0.1:" + server.Ports[1];
        // The page already tells of the running download.
        var slow = StartSlowDownload(server, server.Ports[0], Link, "depositfiles.com");
        var host = NewHost(server);
        host.ProxyList.AddRange(new[] { busy, free });
        Assert.True(host.Run(Link));
        Assert.Contains("toolstrip 47 ", host.Calls);
        // The notice of a running download on the page makes the host switch to the next list
        // entry, where the run then succeeds.
        Assert.Contains("changeProxylist", host.Calls);
        // Join waits for the slow download to end, so StartSlowWhenIdle finds the thread Stopped
        // and starts a new one from the hook.
        slow.Join();
        // The download starts between the page and the direct link.
        void StartSlowWhenIdle() { if (slow.ThreadState == ThreadState.Stopped) slow = StartSlowDownload(server, server.Ports[0], Link, "depositfiles.com"); }
        var hooked = NewHost(server, new HookedHost());
        hooked.ProxyList.AddRange(new[] { busy, free });
        hooked.BeforeDownload = StartSlowWhenIdle;
        // The direct link fails with the running-download notice, yet the run still returns true
        // and saves photos.rar.
        Assert.True(hooked.Run(Link));
        Assert.Contains("toolstrip -1 You are already downloading a file!", hooked.Calls);
        Assert.Contains("FailedDwnlLink True", hooked.Calls);
        Assert.EndsWith("photos.rar", hooked.SavedFile);
        slow.Join();
        // Without a list the host is asked to load the link again.
        var single = NewHost(server, new HookedHost());
        single.BeforeDownload = StartSlowWhenIdle;
        single.Run(Link);
        // The result of single.Run is not checked; only the order of the calls is.
        Assert.Equal("reload 0", single.Calls[single.Calls.IndexOf("FailedDwnlLink True") - 1]);
        slow.Join();
        server.Stop();
    }
}
