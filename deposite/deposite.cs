/*
 * Works as a host-driven plugin that loads a depositfiles.com page, reads what the page says and
 * passes either a direct download link or a status back to the host. The host calls Initialize,
 * fills the settings properties (URL, user agent, proxy options, tab) and then calls run_plugin,
 * where 0 runs the download step and 2 the file-info step. startDownload sets up a WebClient with
 * the chosen proxy, collects cookies from the first response and branches on fixed English phrases
 * in the page. getinfo scrapes the file name and size. FailedDwnlLink lets the host pass a later
 * error text back so the plugin can decide on a retry. Every host call passes the tab index.
 */
using Interfaces;
using System;
using System.Net;
using System.Threading;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Web;

namespace deposite
{
    public class deposite : Interfaces.Iplugin
    {
        /// <summary>
        /// Set only by Initialize. The download and info steps report through it without a null
        /// check, so Initialize has to run before run_plugin.
        /// </summary>
        private Interfaces.Ihost objHost;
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
        private bool mproxy;
        private string mspecial;
        /// <summary>
        /// Passed as the last argument of every host call so the host knows which entry the result
        /// belongs to. It is 0 until tab is set.
        /// </summary>
        private int mtab;
        private string murl;
        private string mUsrAgnt;

        public deposite()
        {
        }

        /// <summary>
        /// Returns one fixed host name. The page and form URLs built in startDownload and getinfo
        /// use the same host.
        /// </summary>
        public string supportedServers
        {
            get
            {
                return "depositfiles.com";
            }
        }

        public void Initialize(Interfaces.Ihost Host)
        {
            this.objHost = Host;
        }

        public string Nick_Dvk
        {
            get
            {
                return this.mnick_dvk;
            }
            set
            {
                this.mnick_dvk = value;
            }
        }

        public bool ocr
        {
            get
            {
                return this.mocr;
            }
            set
            {
                this.mocr = value;
            }
        }

        public bool ocr_dvk
        {
            get
            {
                return this.mocr_dvk;
            }
            set
            {
                this.mocr_dvk = value;
            }
        }

        public bool ocr_manual
        {
            get
            {
                return this.mocr_manual;
            }
            set
            {
                this.mocr_manual = value;
            }
        }

        public int ocr_pokus
        {
            get
            {
                return this.mocrpokus;
            }
            set
            {
                this.mocrpokus = value;
            }
        }

        public string PA_heslo
        {
            get
            {
                return this.mpa_heslo;
            }
            set
            {
                this.mpa_heslo = value;
            }
        }

        public string PA_meno
        {
            get
            {
                return this.mpa_meno;
            }
            set
            {
                this.mpa_meno = value;
            }
        }

        public string Pass_dvk
        {
            get
            {
                return this.mpass_dvk;
            }
            set
            {
                this.mpass_dvk = value;
            }
        }

        public int Points_dvk
        {
            get
            {
                return this.mpoints_dvk;
            }
            set
            {
                this.mpoints_dvk = value;
            }
        }

        public string proxy_heslo
        {
            get
            {
                return this.mproxy_heslo;
            }
            set
            {
                this.mproxy_heslo = value;
            }
        }

        public bool proxy_list_use
        {
            get
            {
                return this.mproxy_list;
            }
            set
            {
                this.mproxy_list = value;
            }
        }

        public string proxy_meno
        {
            get
            {
                return this.mproxy_meno;
            }
            set
            {
                this.mproxy_meno = value;
            }
        }

        public int proxy_port
        {
            get
            {
                return this.mproxy_port;
            }
            set
            {
                this.mproxy_port = value;
            }
        }

        public string proxy_url
        {
            get
            {
                return this.mproxy_url;
            }
            set
            {
                this.mproxy_url = value;
            }
        }

        public bool proxy_use
        {
            get
            {
                return this.mproxy;
            }
            set
            {
                this.mproxy = value;
            }
        }

        public object special
        {
            get
            {
                return this.mspecial;
            }
            set
            {
                // Stores the value's string form, so special always returns a string or null. A
                // null argument throws here.
                this.mspecial = value.ToString();
            }
        }

        /// <summary>
        /// Write-only. Inside the class the value is read only through mtab.
        /// </summary>
        public int tab
        {
            set
            {
                this.mtab = value;
            }
        }

        public string url
        {
            get
            {
                return this.murl;
            }
            set
            {
                this.murl = value;
            }
        }

        public string UsrAgnt
        {
            get
            {
                return this.mUsrAgnt;
            }
            set
            {
                this.mUsrAgnt = value;
            }
        }

        /// <summary>
        /// Does the whole free-download exchange in one pass: a GET of url, then, for an ordinary
        /// file page, a form POST whose reply holds the real link. Every outcome ends in a host
        /// call, either a status text with reload, reconect or Next_Link, or set_directLink
        /// followed by start_download_directLink. It runs synchronously on the caller's thread.
        /// </summary>
        private void startDownload()
        {
            string cookies;
            int start;
            int end;
            string link;
            // The client is created before the try so that the finally block can dispose whichever
            // instance is current.
            WebClient webClient = new WebClient();
            cookies = "";
            try
            {
                webClient.Dispose();
                webClient = new WebClient();
                webClient.Headers.Set(HttpRequestHeader.UserAgent, this.mUsrAgnt);
                webClient.Headers.Set(HttpRequestHeader.Accept, "*/*");
                webClient.Headers.Set(HttpRequestHeader.AcceptLanguage, "en");
                // A WebProxy with no address is used when neither proxy option is on. The proxy
                // list takes precedence over the single configured proxy.
                WebProxy webProxy = new WebProxy();
                if (this.mproxy_list)
                {
                    // The entry is expected as "user:pass@host:port" or "host:port". For example,
                    // "u:p@host:8080" gives credentials ["u","p"] and hostPort ["host","8080"]. A
                    // missing port or password part causes an IndexOutOfRangeException, and a
                    // non-numeric port causes a conversion error. Both end in the general catch.
                    string proxyEntry = Conversions.ToString(this.objHost.get_value(4, this.mtab));
                    string[] hostPort;
                    if (proxyEntry.Contains("@"))
                    {
                        string[] parts = proxyEntry.Split('@');
                        string[] credentials = parts[0].Split(':');
                        hostPort = parts[1].Split(':');
                        webProxy = new WebProxy(hostPort[0], Conversions.ToInteger(hostPort[1]))
                        {
                            Credentials = new NetworkCredential(credentials[0], credentials[1])
                        };
                    }
                    else
                    {
                        hostPort = proxyEntry.Split(':');
                        webProxy = new WebProxy(hostPort[0], Conversions.ToInteger(hostPort[1]))
                        {
                            UseDefaultCredentials = true
                        };
                    }
                    this.objHost.send_text_to_listbox(string.Concat("proxy: ", hostPort[0], " : ", hostPort[1]), -1, this.mtab);
                }
                else if (this.mproxy)
                {
                    webProxy = new WebProxy(this.mproxy_url, this.mproxy_port);
                    // An empty user name means the proxy gets default credentials. Any other name
                    // is paired with proxy_heslo.
                    if (Operators.CompareString(this.mproxy_meno, "", false) == 0)
                    {
                        webProxy.UseDefaultCredentials = true;
                    }
                    else
                    {
                        webProxy.Credentials = new NetworkCredential(this.mproxy_meno, this.mproxy_heslo);
                    }
                    this.objHost.send_text_to_listbox(string.Concat("proxy: ", this.mproxy_url, " : ", Conversions.ToString(this.mproxy_port)), -1, this.mtab);
                }
                webClient.Proxy = webProxy;
                this.objHost.send_text_to_listbox(this.murl, 44, this.mtab);
                string page = webClient.DownloadString(this.url);
                try
                {
                    // GetValues returns null when there is no Set-Cookie header, so Length throws
                    // and cookies becomes null. A value whose ";" is its last character also
                    // throws, because Remove gets an index past the end. For example, in "a=1;"
                    // the ";" is at 3 and Remove(5) exceeds the length of 4.
                    string[] values = webClient.ResponseHeaders.GetValues("Set-Cookie");
                    for (int i = 0; i < values.Length; i++)
                    {
                        // Keeps each Set-Cookie value up to its first ";" plus one more character,
                        // which is normally the space. For example, "a=1; path=/" becomes "a=1; ",
                        // so the joined values form a "k=v; k=v; " cookie string. A value with no
                        // ";" is kept whole and given the separator.
                        cookies = string.Concat(cookies, values[i].Contains(";") ? values[i].Remove(checked(values[i].IndexOf(";", StringComparison.CurrentCulture) + 1 + 1)) : values[i] + "; ");
                    }
                }
                catch (Exception)
                {
                    cookies = null;
                }
                // The cookie header is set here so that the later form POST carries the session
                // cookies from the first page.
                webClient.Headers.Set(HttpRequestHeader.Cookie, cookies);
                // The first two phrases are matched case-insensitively and the next two
                // case-sensitively. The order matters, because a page containing several of them
                // takes the first matching branch.
                if (page.ToLower().Contains("such file does not exist or it has been removed"))
                {
                    // A removed file is marked red and the host moves on to the next link, with no
                    // reload.
                    this.objHost.send_text_to_toolstrip("", 136, this.mtab);
                    this.objHost.set_linkToRed(this.mtab, 0);
                    this.objHost.Next_Link(this.mtab);
                }
                else if (page.ToLower().Contains("we are sorry, but all downloading slots for your country are busy."))
                {
                    this.objHost.send_text_to_listbox("We are sorry, but all downloading slots for your country are busy.", -1, this.mtab);
                    this.objHost.reload(this.mtab, 0);
                }
                else if (page.Contains("Attention! You used up your limit for file downloading!"))
                {
                    // The wait is read after "try in". Adding 7 skips the six letters and the
                    // following space. For example, "try in 12 minutes" starts at "12", end stops
                    // at "minute", and the trimmed "12" gives 12.
                    start = page.IndexOf("Attention! You used up your limit for file downloading!", StringComparison.CurrentCulture);
                    start = checked(page.IndexOf("try in", start, StringComparison.CurrentCulture) + 1 + 6);
                    int minutes;
                    end = page.IndexOf("minute", start, StringComparison.CurrentCulture);
                    if (end != -1)
                    {
                        minutes = Conversions.ToInteger(page.Substring(start, checked(end - start)).Trim());
                    }
                    else
                    {
                        // The other form is "h:mm" before "hour". For example, "1:30 hour" gives
                        // 1*60+30 = 90. If "hour" is also missing, end is -1 and Substring throws.
                        // A plain "2 hours" has no ":" and fails on hoursMinutes[1].
                        end = page.IndexOf("hour", start, StringComparison.CurrentCulture);
                        string[] hoursMinutes = page.Substring(start, checked(end - start)).Trim().Split(':');
                        minutes = checked(Conversions.ToInteger(hoursMinutes[0]) * 60 + Conversions.ToInteger(hoursMinutes[1]));
                    }
                    this.objHost.send_text_to_listbox(string.Concat(Conversions.ToString(minutes), " min"), 65, this.mtab);
                    // The host gets the wait in minutes, after the same number has been shown in
                    // the list box.
                    this.objHost.reconect(minutes, this.mtab);
                }
                else if (!page.Contains("Your IP is already downloading a file from our system."))
                {
                    // Walks backwards from "FREE downloading" one character at a time until the
                    // six characters at start spell "action", the form's action attribute. The
                    // loop decrements once more after the match, so the next search finds the
                    // opening quote of its value. If the phrase is absent, start is -1 and
                    // Substring throws. If "action" is never reached, start goes negative and
                    // Substring also throws.
                    start = page.IndexOf("FREE downloading", StringComparison.CurrentCulture);
                    string marker = "";
                    do
                    {
                        marker = page.Substring(start, 6);
                        start = checked(start - 1);
                    }
                    while (Operators.CompareString(marker, "action", false) != 0);
                    start = checked(page.IndexOf("\"", start, StringComparison.CurrentCulture) + 1);
                    end = page.IndexOf("\"", start, StringComparison.CurrentCulture);
                    link = string.Concat("http://depositfiles.com", page.Substring(start, checked(end - start)));
                    webClient.Headers.Set(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded");
                    // The POST reuses the client, so the user agent, proxy and cookie headers set
                    // above also go with this request.
                    page = webClient.UploadString(link, "gateway_result=1");
                    start = page.ToLower().IndexOf("download_waiter_remain", StringComparison.CurrentCulture);
                    start = checked(page.ToLower().IndexOf(">", start, StringComparison.CurrentCulture) + 1);
                    end = page.ToLower().IndexOf("<", start);
                    // The number between the ">" after "download_waiter_remain" and the next "<"
                    // is parsed and then left unused. Its only role is to place end, which the
                    // search for the "http" link below starts from. If the text is not a plain
                    // integer, ToInteger throws and the whole attempt fails.
                    int waitSeconds = Conversions.ToInteger(page.Substring(start, checked(end - start)).Trim());
                    // The direct link is the first "http" after the countdown number, taken up to
                    // the next double quote.
                    start = page.IndexOf("http", end, StringComparison.CurrentCulture);
                    end = page.ToLower().IndexOf("\"", start);
                    link = page.Substring(start, checked(end - start));
                    // The link is HTML-decoded once, for the Uri, whose last path segment is the
                    // file name, and for set_directLink.
                    link = HttpUtility.HtmlDecode(link);
                    Uri uri = new Uri(link);
                    // The last path segment is percent-decoded for the file name. For example,
                    // ".../My%20File.zip" gives "My File.zip".
                    string fileName = Uri.UnescapeDataString(uri.Segments[checked(uri.Segments.Length - 1)]);
                    this.objHost.set_Filename(fileName, this.mtab);
                    this.objHost.set_cookies(cookies, this.mtab);
                    this.objHost.set_directLink(link, "GET", this.mtab);
                    // The host is given the file name, cookies and link first, and only then told
                    // to start, so the download begins with all three in place.
                    this.objHost.start_download_directLink(2, this.mtab);
                }
                else
                {
                    // When the site reports the IP as busy, the plugin moves to the next proxy
                    // (only when a proxy list is in use) and asks for a reload.
                    this.objHost.send_text_to_toolstrip("", 47, this.mtab);
                    if (this.mproxy_list)
                    {
                        this.objHost.changeProxylist(this.mtab);
                    }
                    this.objHost.reload(this.mtab, 0);
                }
            }
            catch (ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                // A thread abort is caught above and reported nowhere. Every other failure shows
                // code 64, the exception message and one level of inner message, then calls
                // errorInPlugin.
                this.objHost.send_text_to_toolstrip("", 64, this.mtab);
                this.objHost.send_text_to_listbox(ex.Message, -1, this.mtab);
                if (ex.InnerException != null)
                {
                    this.objHost.send_text_to_listbox(ex.InnerException.Message, -1, this.mtab);
                }
                this.objHost.errorInPlugin(this.mtab);
            }
            finally
            {
                // Runs on every path, including the abort, so the client used by the last request
                // is always disposed.
                webClient.Dispose();
            }
        }

        /// <summary>
        /// Dispatches on the host's request code. 0 starts the download and 2 fetches file info. 1
        /// and any other value return without doing anything.
        /// </summary>
        public void run_plugin(int plugin)
        {
            switch (plugin)
            {
                case 0:
                    {
                        this.startDownload();
                        break;
                    }
                case 1:
                    {
                        break;
                    }
                case 2:
                    {
                        this.getinfo();
                        break;
                    }
                default:
                    {
                        break;
                    }
            }
        }

        /// <summary>
        /// Fetches the English file page for the id at the end of murl and reports the name and
        /// then the size to the host. Any failure is swallowed without a report. If only the size
        /// step fails, the name has already been set.
        /// </summary>
        private void getinfo()
        {
            WebClient webClient = new WebClient();
            // The 50 ms pause comes before any request is made.
            Thread.Sleep(50);
            try
            {
                webClient.Headers.Set(HttpRequestHeader.UserAgent, this.mUsrAgnt);
                webClient.Headers.Set(HttpRequestHeader.Accept, "*/*");
                webClient.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3");
                string page = webClient.DownloadString(string.Concat("http://depositfiles.com/en/files", this.murl.Substring(this.murl.LastIndexOf("/", StringComparison.CurrentCulture))));
                int start = page.IndexOf("File name:", StringComparison.CurrentCulture);
                // The name is the first double-quoted text after "File name:". It is HTML-decoded
                // before it is percent-decoded, so entities are resolved before %xx escapes.
                start = checked(page.IndexOf("\"", start, StringComparison.CurrentCulture) + 1);
                int end = page.IndexOf("\"", start, StringComparison.CurrentCulture);
                string fileName = page.Substring(start, checked(end - start));
                fileName = Uri.UnescapeDataString(HttpUtility.HtmlDecode(fileName)).Trim();
                this.objHost.set_Filename(fileName, this.mtab);
                start = page.IndexOf("File size:", StringComparison.CurrentCulture);
                // The size is the text between the next ">" and "<" after "File size:", kept as
                // display text rather than parsed into a number.
                start = checked(page.IndexOf(">", start, StringComparison.CurrentCulture) + 1);
                end = page.IndexOf("<", start, StringComparison.CurrentCulture);
                string size = page.Substring(start, checked(end - start)).Trim();
                size = HttpUtility.HtmlDecode(size);
                this.objHost.set_velkostSubora(size, this.mtab);
            }
            catch (Exception)
            {
            }
            finally
            {
                webClient.Dispose();
            }
        }

        /// <summary>
        /// Handles an error text passed back by the host after a direct-link attempt. It returns
        /// true only when it recognised the text and asked for a reload. Non-string arguments and
        /// any other text return false. Both phrases are matched case-insensitively.
        /// </summary>
        public bool FailedDwnlLink(object o)
        {
            if (o is string)
            {
                string message = o.ToString();
                if (message.ToLower().Contains("sorry, the free service is at full capacity"))
                {
                    this.objHost.send_text_to_toolstrip("sorry, the free service is at full capacity", -1, this.mtab);
                    this.objHost.reload(this.mtab, 0);
                    return true;
                }
                if (message.ToLower().Contains("you are already downloading a file!"))
                {
                    this.objHost.send_text_to_toolstrip("You are already downloading a file!", -1, this.mtab);
                    if (this.mproxy_list)
                    {
                        // As in startDownload, a proxy-list user moves to the next proxy before
                        // the reload.
                        this.objHost.changeProxylist(this.mtab);
                    }
                    this.objHost.reload(this.mtab, 0);
                    return true;
                }
            }
            return false;
        }
    }
}
