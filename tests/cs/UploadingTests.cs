using System.IO;
using System.Linq;
using Xunit;
using static Harness;

public class UploadingTests
{
    const string Link = "http://uploading.com/files/u1/report.pdf/";

    [Fact]
    public void DownloadSavesTheFile()
    {
        var server = StartServer();
        var host = NewHost(server);
        Assert.True(host.Run(Link));
        Assert.Equal("report.pdf", Path.GetFileName(host.SavedFile));
        Assert.Equal(server.Find("uploading.com", "u1").Content(), File.ReadAllBytes(host.SavedFile));
        server.Stop();
    }

    [Fact]
    public void InfoGivesNameAndSize()
    {
        var server = StartServer();
        var host = NewHost(server);
        host.Mode = 2;
        host.Run(Link);
        Assert.Contains("set_Filename report.pdf", host.Calls);
        Assert.Contains("set_velkostSubora 29.3 KB", host.Calls);
        server.Stop();
    }

    [Fact]
    public void DeadLinkIsMarkedRedAndSkipped()
    {
        var server = StartServer();
        var host = NewHost(server);
        Assert.False(host.Run("http://uploading.com/files/none/x/"));
        Assert.Contains("set_linkToRed 0", host.Calls);
        Assert.Equal("Next_Link", host.Calls.Last());
        server.Stop();
    }

    [Fact]
    public void ProxiesCarryTheRequests() => Harness.ProxiesCarryTheRequests(Link);
}
