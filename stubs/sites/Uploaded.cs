// Stand-in pages of uploaded.to and ul.to: /file/ID (or ul.to/ID) is the file's page with its name,
// type and the form download_form, whose action /dl/ID/TICKET serves the file; an address over its
// free limit gets the free-traffic page with the minutes to wait.
namespace Sites
{
    public partial class Server
    {
        Response Uploaded(Request r)
        {
            bool shortLink = r.Site == "ul.to";
            r.Site = "uploaded.to";
            if (r.Segment(0) == "dl")
            {
                var file = Find(r.Site, r.Segment(1));
                return file != null && IsSession(r.Segment(2)) ? FreeFile(r, file) : Error("Invalid download request.");
            }
            var entry = Find(r.Site, r.Segment(shortLink ? 0 : 1));
            if (entry == null) return Error("Sorry, this file doesn't exist.");
            int minutes = LimitLeft(r);
            if (minutes > 0) return Error($"Your Free-Traffic is exceeded! Please buy premium or wait {minutes} minutes.");
            int dot = entry.Name.LastIndexOf('.');
            return Response.Page($@"<html><body><table>
<tr><td>Filename:</td><td><b>{entry.Name.Substring(0, dot)}</b></td></tr>
<tr><td>Filetype:</td><td>{entry.Name.Substring(dot)}</td></tr>
<tr><td>Filesize:</td><td>{KiloBytes(entry.Size)}</td></tr></table>
<form name=""download_form"" method=""post"" action=""http://s12.uploaded.to/dl/{entry.Id}/{NewSession()}""><input type=""submit"" value=""Free Download""></form></body></html>");
        }
    }
}
