/*
 * Checks the uploading.com plugin through its steps: the file page, the second page with a
 * countdown, and the get_link call that gives the direct link. Harness sets Wait to 1, so the
 * countdown is short. The dead-link and proxy cases are checked too.
 */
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
        AssertSaved(server, host, Link, "uploading.com", "u1");
        server.Stop();
    }

    [Fact]
    public void InfoGivesNameAndSize()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertInfo(host, Link, "report.pdf", "29.3 KB");
        server.Stop();
    }

    [Fact]
    public void DeadLinkIsMarkedRedAndSkipped()
    {
        var server = StartServer();
        var host = NewHost(server);
        AssertDeadLink(host, "http://uploading.com/files/none/x/");
        server.Stop();
    }

    [Fact]
    public void ProxiesCarryTheRequests() => Harness.ProxiesCarryTheRequests(Link);
}
