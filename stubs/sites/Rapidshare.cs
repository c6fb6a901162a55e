// Stand-in pages of rapidshare.com. Free: /files/ID/NAME is the file's page with the form "ff";
// posting dl.start=Free to its mirror gives the ticket page (wait "var c=", form "dlf" and the
// other mirrors), whose link /files/ID/TICKET/NAME serves the file once the wait is over and
// until the ticket has expired. Premium: https://ssl.rapidshare.com/cgi-bin/premiumzone.cgi logs
// an account in (cookie "enc", traffic left in KB); its file pages then redirect to the file,
// whose size is taken off the traffic.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Sites
{
    public partial class Server
    {
        /// <summary>Minutes a free ticket stays valid after its wait.</summary>
        public int TicketMinutes = 10;
        readonly Dictionary<string, DateTime> tickets = new Dictionary<string, DateTime>();
        readonly Dictionary<string, Account> logins = new Dictionary<string, Account>();

        Response Rapidshare(Request r)
        {
            bool onMirror = r.Site != "rapidshare.com";
            r.Site = "rapidshare.com";
            if (r.Path == "/cgi-bin/premiumzone.cgi") return PremiumZone(r);
            var entry = Find(r.Site, r.Segment(1));
            Account account;
            lock (logins) logins.TryGetValue(r.Cookies.TryGetValue("enc", out var enc) ? enc : "", out account);
            if (entry == null) return Error("The file could not be found. Please check the download link.");
            if (r.Segment(3) != "") return Ticket(r, entry);
            if (account != null)
            {
                if (account.Credit < entry.SizeInKb) return Error("You have exceeded the download limit.");
                if (!onMirror) return new Response { Status = 302, Headers = { $"Location: http://rs42l3.rapidshare.com/files/{entry.Id}/{entry.Name}" } };
                lock (logins) account.Credit -= entry.SizeInKb;
                return Response.File(entry);
            }
            if (r.Method == "POST" && r.Form.TryGetValue("dl.start", out var start) && start == "Free")
            {
                if (Running(r.Site, r.Port) > 0) return Error("Your IP address 127.0.0.1 is already downloading a file. Please wait until the download is completed.");
                if (Running(r.Site) >= FreeSlots) return Error("Currently a lot of users are downloading files. Please try again in 2 minutes.");
                int minutes = LimitLeft(r);
                if (minutes > 0) return Error($"You have reached the download limit for free-users. Would you like more? Or try again in about {minutes} minutes.");
                if (Wait >= 60) return Error($"You have reached the limit for free users. Alternatively you can wait {(Wait + 59) / 60} minutes.");
                var ticket = NewSession();
                lock (tickets) tickets[ticket] = DateTime.Now.AddSeconds(Wait);
                string link(string mirror) => $"http://rs42{mirror}.rapidshare.com/files/{entry.Id}/{ticket}/{entry.Name}";
                return Response.Page($@"<html><body><script>var c={Wait};</script>
<form name=""dlf"" action=""{link("l3")}"" method=""post""><input type=""submit"" value=""Download {entry.Name}""></form>
<p>Other mirrors:</p>" + string.Concat(new[] { "tl", "cg", "gc" }.Select(m =>
$@"<input type=""radio"" name=""mirror"" onclick=""document.dlf.action=\'{link(m)}\';"" /> {m}<br />")) + "</body></html>");
            }
            return Response.Page($@"<html><body><h1>{entry.Name}</h1>
<p class=""downloadlink"">http://rapidshare.com/files/{entry.Id}/{entry.Name} <font>| {entry.SizeInKb} KB</font></p>
<form id=""ff"" action=""http://rs42.rapidshare.com/files/{entry.Id}/{entry.Name}"" method=""post""><input type=""submit"" name=""dl.start"" value=""Free""></form></body></html>");
        }

        Response Ticket(Request r, FileEntry entry)
        {
            DateTime ready;
            lock (tickets) if (!tickets.TryGetValue(r.Segment(2), out ready) || ready.AddMinutes(TicketMinutes) <= DateTime.Now)
                    return Error("The download session has expired. Please request the file again.");
            if (Running(r.Site, r.Port) > 0) return Error("Your IP address 127.0.0.1 is already downloading a file.");
            if (ready > DateTime.Now) return Error("Please check, if your browser supports Javascript.");
            return FreeFile(r, entry);
        }

        Response PremiumZone(Request r)
        {
            r.Form.TryGetValue("login", out var name);
            r.Form.TryGetValue("password", out var password);
            var account = Accounts.FirstOrDefault(a => a.Site == r.Site && a.Name == name);
            if (account == null) return Error("Your Premium Account has not been found.");
            if (account.Password != password) return Error("The Account has been found, but the password is incorrect.");
            var token = NewSession();
            lock (logins) logins[token] = account;
            var page = Response.Page($"<html><body><table><tr><td>Traffic left:</td><td><script>document.write(Math.ceil({account.Credit}/1000));</script> MB</td></tr></table></body></html>");
            page.Headers.Add("Set-Cookie: enc=" + token + "; path=/");
            return page;
        }
    }
}
