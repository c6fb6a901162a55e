/*
 * Implements a host plugin that reads a file host's download pages and hands a direct link back to
 * the host. The host must call Initialize before run_plugin, because every step reports through
 * the stored host object. The host also sets the properties first. url names the page to read, tab
 * picks the host entry that every callback refers to, and the proxy and user-agent values shape
 * each request. run_plugin chooses between two paths. getinfo only reads the file name and size.
 * upload loads the page, posts the download form, waits out the page's timer and asks for the
 * link, carrying cookies from step to step.
 */
using System;
using System.Net;
using System.Threading;
using System.Web;
using Microsoft.VisualBasic.CompilerServices;

namespace uploading
{
	public class uploading : Interfaces.Iplugin
	{
		
		public string supportedServers
		{
			get
			{
				return "uploading.com";
			}
		}

		public void Initialize(Interfaces.Ihost Host)
		{
			objHost = Host;
		}
		
		public string Nick_Dvk
		{
			get
			{
				return mnick_dvk;
			}
			set
			{
				mnick_dvk = value;
			}
		}
		
		
		public bool ocr
		{
			get
			{
				return mocr;
			}
			set
			{
				mocr = value;
			}
		}
		
		
		public bool ocr_dvk
		{
			get
			{
				return mocr_dvk;
			}
			set
			{
				mocr_dvk = value;
			}
		}
		
		
		public bool ocr_manual
		{
			get
			{
				return mocr_manual;
			}
			set
			{
				mocr_manual = value;
			}
		}
		
		
		public int ocr_pokus
		{
			get
			{
				return mocrpokus;
			}
			set
			{
				mocrpokus = value;
			}
		}
		
		
		public string PA_heslo
		{
			get
			{
				return mpa_heslo;
			}
			set
			{
				mpa_heslo = value;
			}
		}
		
		
		public string PA_meno
		{
			get
			{
				return mpa_meno;
			}
			set
			{
				mpa_meno = value;
			}
		}
		
		
		public string Pass_dvk
		{
			get
			{
				return mpass_dvk;
			}
			set
			{
				mpass_dvk = value;
			}
		}
		
		
		public int Points_dvk
		{
			get
			{
				return mpoints_dvk;
			}
			set
			{
				mpoints_dvk = value;
			}
		}
		
		
		public string proxy_heslo
		{
			get
			{
				return mproxy_heslo;
			}
			set
			{
				mproxy_heslo = value;
			}
		}
		
		
		public bool proxy_list_use
		{
			get
			{
				return mproxy_list;
			}
			set
			{
				mproxy_list = value;
			}
		}
		
		
		public string proxy_meno
		{
			get
			{
				return mproxy_meno;
			}
			set
			{
				mproxy_meno = value;
			}
		}
		
		
		public int proxy_port
		{
			get
			{
				return mproxy_port;
			}
			set
			{
				mproxy_port = value;
			}
		}
		
		
		public string proxy_url
		{
			get
			{
				return mproxy_url;
			}
			set
			{
				mproxy_url = value;
			}
		}
		
		
		public bool proxy_use
		{
			get
			{
				return mproxy;
			}
			set
			{
				mproxy = value;
			}
		}
		
		
		public object special
		{
			get
			{
				return mspecial;
			}
			set
			{
				// The value is stored as its string form, so the getter returns a string whatever
				// type was assigned.
				mspecial = value.ToString();
			}
		}

		/// <summary>
		/// Write-only; the stored value is passed as the last argument of every host callback, so
		/// output lands on the matching host entry.
		/// </summary>
		public int tab
		{
			set
			{
				mtab = value;
			}
		}
		
		
		public string url
		{
			get
			{
				return murl;
			}
			set
			{
				murl = value;
			}
		}
		
		
		public string UsrAgnt
		{
			get
			{
				return mUsrAgnt;
			}
			set
			{
				mUsrAgnt = value;
			}
		}
		
		/// <summary>
		/// Set only by Initialize; both work paths dereference it, so run_plugin before Initialize
		/// throws.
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
		private int mtab;
		private string murl;
		private string mUsrAgnt;

		/// <summary>
		/// Reports false for every argument, whatever is passed.
		/// </summary>
		public bool FailedDwnlLink(object o)
		{
			return false;
		}
		/// <summary>
		/// Only 0 and 2 are acted on; any other value returns without doing anything.
		/// </summary>
		public void run_plugin(int plugin)
		{
			if (plugin == 0)
			{
				upload();
			}
			else if (plugin == 2)
			{
				getinfo();
			}
		}

		/// <summary>
		/// Works with no proxy and reports nothing on failure, so a page that fails to parse simply
		/// leaves the host's name and size unset.
		/// </summary>
		private void getinfo()
		{
			WebClient webClient = new WebClient();
			Thread.Sleep(50);
			checked
			{
				try
				{
					webClient.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt);
					webClient.Headers.Set(HttpRequestHeader.Accept, "*/*");
					webClient.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3");
					// The name is the text between the first "<h2>" after "File download" and the
					// next '<'.
					string page = webClient.DownloadString(murl);
					int start = page.IndexOf("File download");
					// If "<h2>" is missing, IndexOf gives -1 and start becomes 3. Substring then
					// reads the wrong text or throws, and any failure in getinfo is swallowed
					// without a message.
					start = page.IndexOf("<h2>", start) + 4;
					int end = page.IndexOf("<", start);
					string fileName = page.Substring(start, end - start);
					// HTML entities are decoded before percent escapes, so "a%20b&amp;c" becomes
					// "a b&c".
					fileName = Uri.UnescapeDataString(HttpUtility.HtmlDecode(fileName)).Trim();
					objHost.set_Filename(fileName, mtab);
					// The size search resumes after the name, taking the text between the next '>'
					// after "Size:" and the following '<'.
					start = page.IndexOf("Size:", start);
					start = page.IndexOf(">", start) + 1;
					end = page.IndexOf("<", start);
					string size = page.Substring(start, end - start).Trim();
					objHost.set_velkostSubora(size, mtab);
				}
				catch (Exception)
				{
				}
				finally
				{
					webClient.Dispose();
				}
			}
		}
		private void upload()
		{
			WebClient webClient = new WebClient();
			checked
			{
				try
				{
					webClient.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt);
					webClient.Headers.Set(HttpRequestHeader.Accept, "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8");
					webClient.Headers.Set(HttpRequestHeader.AcceptLanguage, "en;");
					// If neither proxy option is on, this empty proxy object is the one assigned
					// to the client.
					WebProxy webProxy = new WebProxy();
					if (mproxy_list)
					{
						string proxyEntry = objHost.get_value(4, mtab).ToString();
						
						string[] hostPort;
						if (proxyEntry.Contains("@"))
						{
							string[] parts = proxyEntry.Split('@');
							string[] credentials = parts[0].Split(':');
							hostPort = parts[1].Split(':');
							webProxy = new WebProxy(hostPort[0], Conversions.ToInteger(hostPort[1]));
							webProxy.Credentials = new NetworkCredential(credentials[0], credentials[1]);
						}
						else
						{
							hostPort = proxyEntry.Split(':');
							webProxy = new WebProxy(hostPort[0], Conversions.ToInteger(hostPort[1]));
							webProxy.UseDefaultCredentials = true;
						}
						objHost.send_text_to_listbox("proxy: " + hostPort[0] + " : " + hostPort[1], -1, mtab);
					}
					else if (mproxy)
					{
						webProxy = new WebProxy(mproxy_url, mproxy_port);
						// An empty user name means the proxy gets the default credentials rather
						// than a named login.
						if (Operators.CompareString(mproxy_meno, "", false) != 0)
						{
							webProxy.Credentials = new NetworkCredential(mproxy_meno, mproxy_heslo);
						}
						else
						{
							webProxy.UseDefaultCredentials = true;
						}
						objHost.send_text_to_listbox("proxy: " + mproxy_url + " : " + Conversions.ToString(mproxy_port), -1, mtab);
					}
					webClient.Proxy = webProxy;
					string link = murl;
					Uri uri = new Uri(link);
					objHost.send_text_to_toolstrip(murl, 44, mtab);
					string page = webClient.DownloadString(link);
					// A missing file marks the link and moves the host to the next one without
					// raising an error.
					if (page.Contains("Requested file not found"))
					{
						objHost.send_text_to_listbox("", 45, mtab);
						objHost.set_linkToRed(mtab, 0);
						objHost.Next_Link(mtab);
					}
					else
					{
						int start;
						int end;
						// A failure to find the file name is ignored here, so the download still
						// goes ahead without a name.
						try
						{
							start = page.IndexOf("File download");
							start = page.IndexOf("<h2>", start) + 4;
							end = page.IndexOf("<", start);
							string fileName = page.Substring(start, end - start).Trim();
							fileName = Uri.UnescapeDataString(HttpUtility.HtmlDecode(fileName));
							objHost.set_Filename(fileName, mtab);
						}
						catch (Exception)
						{
						}
						string[] values = webClient.ResponseHeaders.GetValues("set-cookie");
						string cookies = "";
						int i = 0;
						while (true)
						{
							// The loop breaks after index 0, so only the first Set-Cookie value is
							// kept. Taking up to IndexOf(";") + 2 keeps the "; " separator, so
							// "a=1; path=/" gives "a=1; ". A value with no ';' is kept whole and
							// given the separator. A response with no Set-Cookie leaves values
							// null, and the outer catch reports it.
							cookies += values[i].Contains(";") ? values[i].Substring(0, values[i].IndexOf(";") + 2) : values[i] + "; ";
							if (i == 0)
							{
								break;
							}
							i++;
						}
						// The cookie and referer headers set here ride on the form post that
						// follows.
						webClient.Headers.Set(HttpRequestHeader.Cookie, cookies);
						webClient.Headers.Set(HttpRequestHeader.Referer, link);
						start = page.IndexOf("downloadform");
						// This walks backwards from "downloadform" to the nearest "http", which is
						// taken as the start of the form's action URL. If either string is
						// missing, start drops below zero and Substring throws into the outer catch.
						do
						{
							start--;
						}
						while (Operators.CompareString(page.Substring(start, 4), "http", false) != 0);
						// The form address ends at the first double quote after "http".
						end = page.IndexOf("\"", start);
						link = page.Substring(start, end - start).Trim();
						// The file id is the quoted text after the first "value" that follows
						// "file_id".
						start = page.IndexOf("file_id", start);
						start = page.IndexOf("value", start);
						start = page.IndexOf("\"", start) + 1;
						end = page.IndexOf("\"", start);
						string fileId = page.Substring(start, end - start).Trim();
						string postData = "action=second_page&file_id=" + fileId;
						webClient.Headers.Set(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded");
						// UploadString posts the form and returns the reply, which holds the timer
						// and new cookies.
						page = webClient.UploadString(link, postData);
						string[] values2 = webClient.ResponseHeaders.GetValues("set-cookie");
						i = 0;
						while (true)
						{
							// This appends only the first new cookie to cookies. Cookies from the
							// first page stay in front.
							cookies += values2[i].Contains(";") ? values2[i].Substring(0, values2[i].IndexOf(";") + 2) : values2[i] + "; ";
							if (i == 0)
							{
								break;
							}
							i++;
						}
						webClient.Headers.Set(HttpRequestHeader.Cookie, cookies);
						// LastIndexOf takes the last start_timer call on the page; its argument in
						// parentheses is the wait in seconds.
						start = page.LastIndexOf("start_timer");
						start = page.IndexOf("(", start) + 1;
						end = page.IndexOf(")", start);
						// One second is added to the page's countdown, and pause sleeps x + 1
						// times. A timer of 60 gives waitSeconds = 61, which means 62 one-second
						// sleeps, with the toolstrip counting 61 down to 0.
						int waitSeconds = Conversions.ToInteger(page.Substring(start, end - start).Trim()) + 1;
						// The form address is handed to the host as the referer before the wait
						// starts.
						objHost.set_Referer(link, mtab);
						pause(waitSeconds);
						// The link request reuses the cookie header from the second page and sends
						// an empty pass field.
						page = webClient.UploadString("http://uploading.com/files/get/?JsHttpRequest=-xml", "file_id=" + fileId + "&action=get_link&pass=");
						start = page.IndexOf("http");
						end = page.IndexOf("\"", start);
						link = page.Substring(start, end - start).Trim().Replace("\\", "");
						if (link.StartsWith("http"))
						{
							// The host gets the link, method and the built-up cookie string, then
							// starts the download itself.
							objHost.set_directLink(link, "GET", mtab);
							objHost.set_cookies(cookies, mtab);
							objHost.start_download_directLink(2, mtab);
						}
						else
						{
							objHost.send_text_to_toolstrip("", 135, mtab);
							objHost.errorInPlugin(mtab);
						}
					}
				}
				catch (ThreadAbortException)
				{
				}
				catch (Exception ex)
				{
					// Both the outer and any inner exception message go to the tab's list before
					// the host is told the plugin failed.
					objHost.send_text_to_toolstrip("", 64, mtab);
					objHost.send_text_to_listbox(ex.Message, -1, mtab);
					if (ex.InnerException != null)
					{
						objHost.send_text_to_listbox(ex.InnerException.Message, -1, mtab);
					}
					objHost.errorInPlugin(mtab);
				}
				finally
				{
					// The client is disposed on every path, including the abort and the early
					// not-found exit.
					webClient.Dispose();
				}
			}
		}
		private void pause(int x)
		{
			checked
			{
				// The loop runs from 0 through x inclusive, so x = 0 still sleeps once.
				// Because the block is checked, x = int.MaxValue would overflow i and
				// throw.
				for (int i = 0; i <= x; i++)
				{
					Thread.Sleep(1000);
					// The toolstrip gets the seconds still left after each one-second sleep.
					objHost.send_text_to_toolstrip((x - i).ToString(), 63, mtab);
				}
			}
		}
	}
}
