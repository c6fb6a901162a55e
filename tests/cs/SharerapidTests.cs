/*
 * Runs the share-rapid plugin with the catalogue account karel. The pages log the account in by
 * POST, then serve the file off its credit or else off the address's free limit. The tests cover a
 * second host name, reserved characters in the password and the file name, the info mode, used-up
 * credit and limit, and a fixed proxy on either port.
 */
using System.IO;
using System.Linq;
using Sites;
using Xunit;
using static Harness;

public class SharerapidTests
{
    const string Link = "http://share-rapid.com/soubor/3301/song.mp3";

    [Fact]
    public void DownloadOnEveryHostTakesTheSizeOffTheCredit()
    {
        var server = StartServer();
        var host = NewHost(server);
        host.User = "karel";
        host.Pass = "heslo";
        Assert.True(host.Run(Link));
        // The credit is shown before the file's 60 KB comes off it: 150 here, 90 on the second
        // run, and 30 left in the account at the end.
        Assert.Contains("listbox -1 Kredit: 150 KB", host.Calls);
        Assert.Contains("listbox -1 Do další hodiny můžete stáhnout ještě: 10 souborů", host.Calls);
        Assert.Equal(server.Find("share-rapid.com", "3301").Content(), File.ReadAllBytes(host.SavedFile));
        Assert.Contains(server.Seen, s => s.EndsWith("POST https://share-rapid.com/prihlaseni/"));
        // e-stahuj.cz is one of the host names that the server answers as share-rapid.com, so the
        // same file and account are used.
        Assert.True(host.Run("http://e-stahuj.cz/soubor/3301/song.mp3"));
        Assert.Contains("listbox -1 Kredit: 90 KB", host.Calls);
        Assert.Equal(30, server.Accounts.Single(a => a.Name == "karel").Credit);
        server.Stop();
    }

    [Fact]
    public void ReservedCharactersOfPasswordAndLinkArriveIntact()
    {
        var server = StartServer();
        // The &, + and % in the password must be form-encoded to match. The link says rock.mp3,
        // but the server finds the file by its id alone, so the saved name and the direct link
        // come from the page, where the name is HTML-encoded.
        server.Accounts.Add(new Account { Site = "share-rapid.com", Name = "eva", Password = "a&b+c%d", Credit = 150 });
        server.Files.Add(new FileEntry { Site = "share-rapid.com", Id = "3302", Name = "rock&roll.mp3", Size = 2000 });
        var host = NewHost(server);
        host.User = "eva";
        host.Pass = "a&b+c%d";
        AssertSaved(server, host, "http://share-rapid.com/soubor/3302/rock.mp3", "share-rapid.com", "3302");
        Assert.Contains("set_directLink GET https://share-rapid.com/stahuj/3302/rock&roll.mp3", host.Calls);
        server.Stop();
    }

    [Fact]
    public void InfoGivesNameAndSize()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertInfo(host, Link, "song.mp3", "60.0 KB");
        server.Stop();
    }

    [Fact]
    public void UsedUpCreditAndFreeLimitStopTheDownload()
    {
        var server = StartServer();
        // A credit of 10 is less than the 60 KB file, so the first download is free and leaves the
        // credit at 10; with FreeLimit 1 the second run finds both used up.
        server.Accounts.Single(a => a.Name == "karel").Credit = 10;
        server.FreeLimit = 1;
        var host = NewHost(server);
        host.User = "karel";
        host.Pass = "heslo";
        Assert.True(host.Run(Link));
        Assert.Equal(10, server.Accounts.Single(a => a.Name == "karel").Credit);
        Assert.False(host.Run(Link));
        Assert.Contains("toolstrip -1 Již vám došel kredit a vyčerpal jste Free limit", host.Calls);
        Assert.Equal("errorInPlugin", host.Calls.Last());
        server.Stop();
    }

    [Fact]
    public void FixedProxyCarriesTheRequests()
    {
        var server = StartServer();
        var host = NewHost(server);
        host.User = "karel";
        host.Pass = "heslo";
        // Each pass clears Seen so that AllOn judges only that run; the second port needs
        // joe:secret in the proxy string.
        foreach (var port in server.Ports)
        {
            host.Proxy = (port == server.Ports[1] ? "joe:secret@" : "") + "127.0.0.1:" + port;
            server.Seen.Clear();
            Assert.True(host.Run(Link));
            Assert.True(AllOn(server, port));
            Assert.Contains("listbox -1 proxy: 127.0.0.1 : " + port, host.Calls);
        }
        server.Stop();
    }
}
