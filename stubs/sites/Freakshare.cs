// Stand-in pages of freakshare.net: /files/ID/NAME.html is the file's page (cookies PHPSESSID and
// fb_language) with the wait in "var secs =" (the server's wait, or the minutes of the address's
// used-up limit) and the form waitform, whose POST of code, cid and tid to /files/ID/NAME serves
// the file once the wait is over.
namespace Sites
{
    public partial class Server
    {
        Response Freakshare(Request r)
        {
            var entry = Find(r.Site, r.Segment(1));
            if (entry == null || r.Segment(2) != entry.Name + ".html" && r.Segment(2) != entry.Name) return Error("Error: File not found.");
            string key = "freakshare " + entry.Id;
            if (r.Method == "POST")
            {
                r.Form.TryGetValue("code", out var code);
                if (!IsSession(code ?? "") || !HasSession(r, "PHPSESSID") || !r.Form.TryGetValue("cid", out var cid) || cid != entry.Id || Remaining(r, key) > 0)
                    return Error("Your download could not be started. Please wait and try again.");
                return FreeFile(r, entry);
            }
            int minutes = LimitLeft(r);
            StartWait(r, key, Wait);
            var page = Response.Page($@"<html><head><script>var secs = {(minutes > 0 ? minutes * 60 : Wait)};</script></head><body><h1>{entry.Name}</h1>
<form name=""waitform"" action=""http://freakshare.net/files/{entry.Id}/{entry.Name}"" method=""post"">
<input type=""hidden"" name=""code"" value=""{NewSession()}""><input type=""hidden"" name=""cid"" value=""{entry.Id}""><input type=""hidden"" name=""tid"" value=""{System.DateTime.Now.Ticks}"">
<input type=""submit"" name=""wait"" value=""Download""></form></body></html>");
            page.Headers.Add("Set-Cookie: PHPSESSID=" + NewSession() + "; path=/");
            page.Headers.Add("Set-Cookie: fb_language=en; path=/");
            page.Headers.Add("Set-Cookie: visits=1; path=/");
            return page;
        }
    }
}
