// Stand-in pages of uploading.com: /files/ID/NAME/ is the file's page (session cookie); its form
// posts action=second_page (countdown, timer cookie); after the countdown the get_link call
// answers with the direct link /get_file/ID/NAME, served to that session.
namespace Sites
{
    public partial class Server
    {
        Response Uploading(Request r)
        {
            if (r.Segment(0) == "files" && r.Segment(1) == "get")
            {
                r.Form.TryGetValue("file_id", out var id);
                var file = Find(r.Site, id ?? "");
                if (file == null || !HasSession(r, "SID") || !HasSession(r, "timer") || Remaining(r, "uploading " + id) > 0)
                    return Response.Page("{\"js\":{\"answer\":{\"error\":\"Your download is not ready.\"}},\"text\":\"\"}");
                return Response.Page("{\"js\":{\"answer\":{\"link\":\"http:\\/\\/uploading.com\\/get_file\\/" + file.Id + "\\/" + file.Name + "\"}},\"text\":\"\"}");
            }
            var entry = Find(r.Site, r.Segment(1));
            if (r.Segment(0) == "get_file")
                return entry != null && HasSession(r, "SID") && HasSession(r, "timer") ? Response.File(entry) : Error("Your download link has expired.");
            if (entry == null) return Error("Requested file not found");
            if (r.Method == "POST" && r.Form.TryGetValue("action", out var action) && action == "second_page" && HasSession(r, "SID"))
            {
                StartWait(r, "uploading " + entry.Id, Wait);
                var second = Response.Page($"<html><body><h2>{entry.Name}</h2><p>Please wait <span id=\"timer\"></span></p><script>start_timer({Wait});</script></body></html>");
                second.Headers.Add("Set-Cookie: timer=" + NewSession() + "; path=/");
                return second;
            }
            var page = Response.Page($@"<html><body><h1>File download</h1><h2>{entry.Name}</h2>
<p>Size: <b>{KiloBytes(entry.Size)}</b></p>
<form action=""http://uploading.com/files/{entry.Id}/{entry.Name}/"" method=""post"" id=""downloadform"">
<input type=""hidden"" name=""action"" value=""second_page""><input type=""hidden"" name=""file_id"" value=""{entry.Id}"">
<input type=""submit"" value=""Free Download""></form></body></html>");
            page.Headers.Add("Set-Cookie: SID=" + NewSession() + "; path=/");
            return page;
        }

        static string KiloBytes(int size) => (size / 1024.0).ToString("0.0", System.Globalization.CultureInfo.InvariantCulture) + " KB";
    }
}
