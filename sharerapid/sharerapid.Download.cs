/*
 * Logs in to a file host's site with the stored account, reads the download link from the file's
 * page and hands it to the host application to download; getinfo only reads the name and size from
 * the page. Both work on shared fields that sharerapid.cs fills in: murl for the file page,
 * mUsrAgnt for the request header, and mtab, the last argument of each host call. share_rapid
 * makes its requests in a fixed order: GET the login page for a cookie and the form hash, POST the
 * credentials, GET the file page, then pass the filename, cookie and link to the host. Pages are
 * parsed with string searches for fixed markers, not with an HTML parser.
 */
using Interfaces;
using System;
using System.Globalization;
using System.Net;
using System.Web;

namespace sharerapid
{
    public partial class sharerapid : Iplugin
    {
        private Ihost objHost;

        private string mnick_dvk;

        private string mpass_dvk;

        private bool mocr;

        private bool mocr_dvk;

        private bool mocr_manual;

        private int mocrpokus;

        private string mpa_meno;

        private string mpa_heslo;

        private int mpoints_dvk;

        private string mproxy_heslo;

        private bool mproxy_list;

        private string mproxy_meno;

        private int mproxy_port;

        private string mproxy_url;

        /// <summary>
        /// When false, share_rapid assigns an empty WebProxy instead of one built from mproxy_url
        /// and mproxy_port.
        /// </summary>
        private bool mproxy;

        private string mspecial;

        private int mtab;

        /// <summary>
        /// Address of the file page. Its host also gives the site root used for the login page and
        /// for relative download links.
        /// </summary>
        private string murl;

        private string mUsrAgnt;

        private void share_rapid()
        {
            WebClient web = new WebClient();
            string cookie = null;

            try
            {
                web.Dispose();
                web = new WebClient();
                web.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt);
                web.Headers.Set(HttpRequestHeader.Accept, "*/*");
                web.Headers.Set(HttpRequestHeader.AcceptLanguage, "cs");

                // A WebProxy with no address makes requests go direct, so when proxy use is off
                // the system default proxy is not used either.
                WebProxy proxy = new WebProxy();

                if (mproxy)
                {
                    proxy = new WebProxy(mproxy_url, mproxy_port);

                    // With no proxy user name, the proxy uses the default credentials of the
                    // process's user.
                    if (!string.IsNullOrEmpty(mproxy_meno))
                    {
                        proxy.Credentials = new NetworkCredential(mproxy_meno, mproxy_heslo);
                    }
                    else
                    {
                        proxy.UseDefaultCredentials = true;
                    }

                    objHost.send_text_to_listbox("proxy: " + mproxy_url + " : " + Convert.ToString(mproxy_port), -1, mtab);
                }

                web.Proxy = proxy;
                objHost.send_text_to_listbox(murl, 44, mtab);

                string url, tmp;
                int pos1, pos2;
                string hash;
                string downlink;

                url = "https://" + new Uri(murl).Host;

                // This GET of the login page supplies the session cookie and the form's hash
                // field.
                tmp = web.DownloadString(url + "/prihlaseni/");

                try
                {
                    string[] hlavicky;
                    hlavicky = web.ResponseHeaders.GetValues("Set-Cookie");
                    // Keeps only the first cookie, cut after its first ';'. Example: "sid=abc;
                    // path=/" becomes "sid=abc;"; a cookie with no ';' is kept whole.
                    cookie = hlavicky[0].Contains(";") ? hlavicky[0].Remove(hlavicky[0].IndexOf(";") + 1) : hlavicky[0];
                }
                catch (Exception e)
                {
                    // GetValues returns null when the response has no Set-Cookie header, so
                    // indexing it throws and the requests go on with no cookie.
                    cookie = null;
                }

                // This header stays on the WebClient, so the same cookie goes with the login POST
                // and with the file page request.
                web.Headers.Set(HttpRequestHeader.Cookie, cookie);

                // The +7 skips the seven characters of value=" to reach the hash. Example:
                // name="hash" value="ab12" gives ab12.
                pos1 = tmp.ToLower().IndexOf("name=\"hash\"");
                pos1 = tmp.IndexOf("value", pos1) + 7;
                pos2 = tmp.IndexOf("\"", pos1);
                hash = tmp.Substring(pos1, pos2 - pos1);

                var postdata = "hash=" + hash;
                postdata = postdata + "&login=" + HttpUtility.UrlEncode(mpa_meno);
                postdata = postdata + "&pass1=" + HttpUtility.UrlEncode(mpa_heslo);
                postdata = postdata + "&sbmt=Přihlásit";

                web.Headers.Set(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded");

                // The reply to the POST is the page searched below for the credit and the hourly
                // traffic.
                tmp = web.UploadString(url + "/prihlaseni/", postdata);

                try
                {
                    // Each figure sits in the first <td> after its label, and the number runs to
                    // the next space. Any failed search or parse lands in the empty catch, so the
                    // balance is not shown but the download still goes ahead.
                    pos1 = tmp.ToLower().IndexOf("kredit:");
                    pos1 = tmp.ToLower().IndexOf("<td>", pos1) + 4;
                    pos2 = tmp.ToLower().IndexOf(" ", pos1);
                    // The page writes a decimal dot. Example: "12.5" parses as 12.5.
                    float kredit = Convert.ToSingle(tmp.Substring(pos1, pos2 - pos1).Trim(), CultureInfo.InvariantCulture);

                    pos1 = pos2 + 1;
                    pos2 = tmp.ToLower().IndexOf(" ", pos1);
                    string jednotka = tmp.Substring(pos1, pos2 - pos1).Trim();

                    objHost.send_text_to_listbox("Kredit: " + kredit.ToString() + " " + jednotka, -1, mtab);

                    pos1 = tmp.ToLower().IndexOf("hodiny", pos2);
                    pos1 = tmp.ToLower().IndexOf("<td>", pos1) + 4;
                    pos2 = tmp.ToLower().IndexOf(" ", pos1);
                    float hours = Convert.ToSingle(tmp.Substring(pos1, pos2 - pos1).Trim(), CultureInfo.InvariantCulture);

                    // Here the unit runs from the end of the number to </td>, not to the next
                    // space. Example: <td>3.2 GB</td> gives 3.2 and GB.
                    pos1 = pos2;
                    pos2 = tmp.ToLower().IndexOf("</td>", pos1);
                    string jednotka_traffic = tmp.Substring(pos1, pos2 - pos1).Trim();

                    objHost.send_text_to_listbox("Do další hodiny můžete stáhnout ještě: " + hours.ToString() + " " + jednotka_traffic, -1, mtab);
                }
                catch (Exception ex)
                {
                }

                // UTF-8 decoding lets the lower-cased page match the accented out-of-credit
                // message checked below.
                web.Encoding = System.Text.Encoding.UTF8;
                tmp = web.DownloadString(murl);

                // When this message appears, it is shown and an error is signalled to the host
                // instead of downloading.
                if (tmp.ToLower().Contains("již vám došel kredit a vyčerpal jste free limit"))
                {
                    objHost.send_text_to_toolstrip("Již vám došel kredit a vyčerpal jste Free limit", -1, mtab);
                    objHost.errorInPlugin(mtab);
                    return;
                }

                // Scans backwards one character at a time from the title="stahnout" marker until
                // the four characters at pos2 read href. pos1 moves in step and ends one before
                // that href. Example: for <a href="/f/1" title="stahnout">, the first quote after
                // pos1 opens the href value, so downlink becomes /f/1.
                pos1 = tmp.ToLower().IndexOf("title=\"stahnout\"");
                pos2 = pos1;
                string pomstr = "";

                do
                {
                    pomstr = tmp.Substring(pos2, 4);
                    pos2 -= 1;
                    pos1 -= 1;
                }
                while ((pomstr != "href"));

                pos1 = tmp.ToLower().IndexOf("\"", pos1) + 1;
                pos2 = tmp.ToLower().IndexOf("\"", pos1);
                downlink = tmp.Substring(pos1, pos2 - pos1);

                // Relative links are made absolute against the https base. Both "/f" and "f" become
                // url + "/f".
                if (!downlink.StartsWith("http"))
                {
                    if (downlink.StartsWith("/"))
                    {
                        downlink = url + downlink;
                    }
                    else
                    {
                        downlink = url + "/" + downlink;
                    }
                }

                // Entities such as &amp; are decoded before the Uri is built. The file name is the
                // unescaped last path segment. Example: /file/My%20Doc.zip gives My Doc.zip.
                downlink = HttpUtility.HtmlDecode(downlink);
                Uri newPath = new Uri(downlink);
                string newfilename = Uri.UnescapeDataString(newPath.Segments[newPath.Segments.Length - 1]);
                objHost.set_Filename(newfilename, mtab);

                // The cookie from the login page goes to the host along with the link, so the
                // host's own GET carries the same session.
                objHost.set_cookies(cookie, mtab);
                objHost.set_directLink(downlink, "GET", mtab);
                objHost.start_download_directLink(2, mtab);
            }
            catch (System.Threading.ThreadAbortException ex)
            {
            }
            catch (Exception ex)
            {
                // A ThreadAbortException stops in the catch above with no message. Any other
                // failure is reported as its message and inner message, then errorInPlugin is
                // called.
                objHost.send_text_to_toolstrip("", 64, mtab);
                objHost.send_text_to_listbox(ex.Message.ToString(), -1, mtab);
                if (ex.InnerException != null)
                {
                    objHost.send_text_to_listbox(ex.InnerException.Message.ToString(), -1, mtab);
                }

                objHost.errorInPlugin(mtab);
            }
            finally
            {
                web.Dispose();
            }
        }

        /// <summary>
        /// Reads the file name from the page title and the size from the text after Velikost:,
        /// without logging in. Example: &lt;title&gt;My%20Doc.zip - Share-Rapid&lt;/title&gt; gives
        /// My Doc.zip. All failures are swallowed, so if the size search fails the name may already
        /// have been set.
        /// </summary>
        private void getinfo()
        {
            WebClient web = new WebClient();
            int pos1;
            int pos2;
            string fname;
            string fsize;
            System.Threading.Thread.Sleep(50);
            try
            {
                web.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt);
                web.Headers.Set(HttpRequestHeader.Accept, "text/html");
                web.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3");

                string data;
                data = web.DownloadString(murl);

                pos1 = data.IndexOf("<title>");
                pos1 = data.IndexOf(">", pos1) + 1;
                pos2 = data.IndexOf("- Share-Rapid", pos1);
                fname = data.Substring(pos1, pos2 - pos1);
                fname = Uri.UnescapeDataString(HttpUtility.HtmlDecode(fname)).Trim();
                objHost.set_Filename(fname, mtab);

                pos1 = data.IndexOf("Velikost:");
                pos1 = data.IndexOf("<strong>", pos1);
                pos1 = data.IndexOf(">", pos1) + 1;
                pos2 = data.IndexOf("<", pos1);
                fsize = data.Substring(pos1, pos2 - pos1).Trim();
                objHost.set_velkostSubora(fsize, mtab);
            }
            catch (Exception ex)
            {
            }
            finally
            {
                web.Dispose();
            }
        }
    }
}
