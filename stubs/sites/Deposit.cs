// Stand-in pages of depositfiles.com: /files/ID (and /en/files/ID) is the file's page (session
// cookie) with the free-download form; posting gateway_result=1 gives the wait and the direct link
// /get/ID/TICKET/NAME. The pages turn the server's slots, limits, running transfers and capacity
// into the site's messages.
namespace Sites
{
    public partial class Server
    {
        Response Deposit(Request r)
        {
            int first = r.Segment(0) == "en" ? 1 : 0;
            var entry = Find(r.Site, r.Segment(first + 1));
            if (r.Segment(first) == "get")
            {
                if (Capacity <= 0) return Error("Sorry, the free service is at full capacity.");
                if (Running(r.Site, r.Port) > 0) return Error("You are already downloading a file!");
                return entry != null && IsSession(r.Segment(2)) && HasSession(r, "PHPSESSID") ? FreeFile(r, entry) : Error("This download link has expired.");
            }
            if (entry == null) return Error("Such file does not exist or it has been removed.");
            if (Running(r.Site) >= FreeSlots) return Error("We are sorry, but all downloading slots for your country are busy.");
            int minutes = LimitLeft(r);
            if (minutes > 0)
                return Error("Attention! You used up your limit for file downloading! Please try in " +
                    (minutes < 60 ? minutes + " minute(s)." : minutes / 60 + ":" + (minutes % 60).ToString("00") + " hour(s)."));
            if (Running(r.Site, r.Port) > 0) return Error("Your IP is already downloading a file from our system.");
            if (r.Method == "POST" && r.Form.TryGetValue("gateway_result", out var gateway) && gateway == "1" && HasSession(r, "PHPSESSID"))
                return Response.Page($@"<html><body><h1>{entry.Name}</h1>
<p>Please wait <span class=""download_waiter_remain"">{Wait}</span> seconds.</p>
<div id=""download_container""><a href=""http://depositfiles.com/get/{entry.Id}/{NewSession()}/{entry.Name}"">Download the file</a></div></body></html>");
            var page = Response.Page($@"<html><body><h1>File download</h1>
<div class=""file_info"">File name: <b title=""{entry.Name}"">{entry.Name}</b><br>File size: <b>{KiloBytes(entry.Size)}</b></div>
<form action=""/files/{entry.Id}"" method=""post""><input type=""hidden"" name=""gateway_result"" value=""1"">
<input type=""submit"" class=""button"" value=""FREE downloading""></form></body></html>");
            page.Headers.Add("Set-Cookie: PHPSESSID=" + NewSession() + "; path=/");
            return page;
        }
    }
}
