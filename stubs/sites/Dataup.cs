// Stand-in pages of dataup.de: /ID/NAME is the file's page, its form posts fileid to /dl/ID/NAME.
namespace Sites
{
    public partial class Server
    {
        Response Dataup(Request r)
        {
            if (r.Segment(0) == "dl")
            {
                var file = Find(r.Site, r.Segment(1));
                if (file == null || r.Method != "POST" || !r.Form.TryGetValue("fileid", out var id) || id != file.Id)
                    return Error("Invalid download request.");
                return Response.File(file);
            }
            var entry = Find(r.Site, r.Segment(0));
            if (entry == null) return Error("Sorry, there was no download at this link.");
            return Response.Page($@"<html><head><title>{entry.Name}</title></head><body>
<h1>{entry.Name}</h1><p>{entry.Size} bytes</p>
<form action=""http://dataup.de/dl/{entry.Id}/{entry.Name}"" method=""post"">
<input type=""hidden"" name=""fileid"" value=""{entry.Id}""><input type=""submit"" class=""dl_button"" value=""Download""></form>
</body></html>");
        }
    }
}
