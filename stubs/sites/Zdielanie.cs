// Stand-in pages of zdielanie.sk, in windows-1250 with no charset in the header: /ID/NAME is the
// file's page (session cookie) with its name and, while the site's free slots are taken, the busy
// notice with a countdown of the server's wait; otherwise its link //zdielanie.sk/stiahni/ID/TOKEN/NAME.
using System.Text;

namespace Sites
{
    public partial class Server
    {
        Response Zdielanie(Request r)
        {
            var entry = Find(r.Site, r.Segment(r.Segment(0) == "stiahni" ? 1 : 0));
            if (r.Segment(0) == "stiahni")
                return entry != null && IsSession(r.Segment(2)) && HasSession(r, "PHPSESSID") ? FreeFile(r, entry) : Error("Neplatný odkaz.");
            var body = entry == null ? "<p>Tento soubor neexistuje.</p>" : $"<p>Súbor: <b>{entry.Name}</b></p>\n" + (Running(r.Site) >= FreeSlots
                ? $"<p>O tento súbor je veľký záujem. Sťahuje ho príliš veľa ľudí naraz. Preto prosím počkaj <span id=\"downH\">{Wait / 3600}</span>:<span id=\"downM\">{Wait / 60 % 60}</span>:<span id=\"downS\">{Wait % 60}</span></p>"
                : $"<p><a href=\"//zdielanie.sk/stiahni/{entry.Id}/{NewSession()}/{entry.Name}\">Stiahnuť</a></p>");
            var page = new Response { Type = "text/html", Body = Encoding.GetEncoding(1250).GetBytes("<html><body>" + body + "</body></html>") };
            page.Headers.Add("Set-Cookie: PHPSESSID=" + NewSession() + "; path=/");
            return page;
        }
    }
}
