// Stand-in pages of share-rapid and its other host names: /prihlaseni/ logs an account in (session
// cookie, form hash) and shows its credit and the free downloads left this hour; /soubor/ID/NAME is
// the file's page, whose link "stahnout" (/stahuj/ID/NAME) serves the file to the logged-in account,
// taken off its credit or else off the address's free limit.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;

namespace Sites
{
    public partial class Server
    {
        static readonly string[] ShareRapidHosts = ("share-rapid.com e-stahuj.cz jirkasekyrka.com kadzet.com mediatack.cz premium-rapidshare.cz " +
            "rapidshare-premium.cz share-credit.cz share-free.cz share-ms.net share-rapid.biz share-rapid.cz share-rapid.info share-rapid.net " +
            "share-rapid.sk sharerapid.net sharerapid.org strelci.net universal-share.com").Split(' ');

        Response Sharerapid(Request r)
        {
            r.Site = "share-rapid.com";
            Account account;
            r.Cookies.TryGetValue("PHPSESSID", out var sid);
            lock (logins) logins.TryGetValue(sid ?? "", out account);
            if (r.Segment(0) == "prihlaseni")
            {
                r.Form.TryGetValue("login", out var name);
                r.Form.TryGetValue("pass1", out var password);
                r.Form.TryGetValue("hash", out var hash);
                var found = Accounts.FirstOrDefault(a => a.Site == r.Site && a.Name == name && a.Password == password);
                if (r.Method == "POST" && found != null && IsSession(hash ?? "") && IsSession(sid ?? ""))
                {
                    lock (logins) logins[sid] = found;
                    return Response.Page($@"<html><body><table><tr><th>Kredit:</th><td>{found.Credit.ToString("0.0", CultureInfo.InvariantCulture)} KB </td></tr>
<tr><th>Do další hodiny můžete zdarma stáhnout ještě:</th><td>{FreeLeft(r)} souborů</td></tr></table></body></html>");
                }
                var login = Response.Page($@"<html><body><form action=""/prihlaseni/"" method=""post""><input type=""hidden"" name=""hash"" value=""{NewSession()}"">
<input name=""login""><input name=""pass1"" type=""password""><input type=""submit"" name=""sbmt"" value=""Přihlásit""></form>{(r.Method == "POST" ? "<p>Špatné jméno nebo heslo.</p>" : "")}</body></html>");
                if (sid == null) login.Headers.Add("Set-Cookie: PHPSESSID=" + NewSession() + "; path=/");
                return login;
            }
            var entry = Find(r.Site, r.Segment(1));
            if (entry == null) return Error("Soubor nebyl nalezen.");
            bool paid = account != null && account.Credit >= entry.SizeInKb;
            if (account != null && !paid && FreeLeft(r) == 0) return Error("Již vám došel kredit a vyčerpal jste free limit.");
            if (r.Segment(0) == "stahuj")
            {
                if (account == null) return Error("Pro stažení se musíte přihlásit.");
                if (!paid) return FreeFile(r, entry);
                lock (logins) account.Credit -= entry.SizeInKb;
                return Response.File(entry);
            }
            return Response.Page($@"<html><head><title>{entry.Name} - Share-Rapid</title></head><body>
<p>Velikost: <strong>{KiloBytes(entry.Size)}</strong></p>
{(account == null ? "<p>Pro stažení se přihlaste.</p>" : $@"<a href=""/stahuj/{entry.Id}/{WebUtility.HtmlEncode(entry.Name)}"" title=""stahnout"">Stáhnout</a>")}</body></html>");
        }
    }
}
