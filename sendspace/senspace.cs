/*
 * Implements a host plugin for sendspace.com links: the host sets the public properties, calls
 * Initialize with its callback object, then calls run_plugin to either resolve a direct download
 * link or fetch file name and size. The link path downloads the file page through an optional
 * proxy, keeps selected cookies, reads a key length, key and encoded payload out of the page
 * script, and decodes them with dec into HTML holding the real link. The result goes back through
 * objHost calls tagged with the tab id in mtab.
 */
using System.Resources;

using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Net;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Web;
namespace sendspace
{
	public class senspace : Interfaces.Iplugin
	{
		/// <summary>
		/// Host callback object stored by Initialize; every status, result and error report in this
		/// class goes through it, so Initialize must run before run_plugin.
		/// </summary>
		private Interfaces.Ihost objHost;
		public string supportedServers {
			get {
				return "sendspace.com";
				
			}
		}

		public void Initialize(Interfaces.Ihost Host)
		{
			objHost = Host;
		}
		private string mnick_dvk;

		public string Nick_Dvk {
			get {
				
				return mnick_dvk;
			}
			set {
				
				mnick_dvk = System.Convert.ToString(value);
			}
		}
		
		private bool mocr;

		public bool ocr {
			get {
				
				return mocr;
			}
			set {
				
				mocr = System.Convert.ToBoolean(value);
			}
		}
		
		private bool mocr_dvk;

		public bool ocr_dvk {
			get {
				
				return mocr_dvk;
			}
			set {
				
				mocr_dvk = System.Convert.ToBoolean(value);
			}
		}
		
		private bool mocr_manual;

		public bool ocr_manual {
			get {
				
				return mocr_manual;
			}
			set {
				
				mocr_manual = System.Convert.ToBoolean(value);
			}
		}
		
		private int mocrpokus;

		public int ocr_pokus {
			get {
				
				return mocrpokus;
			}
			set {
				
				mocrpokus = System.Convert.ToInt32(value);
			}
		}
		
		private string mpa_meno;

		public string PA_heslo {
			get {
				
				return mpa_heslo;
			}
			set {
				
				mpa_heslo = System.Convert.ToString(value);
			}
		}
		
		private string mpa_heslo;

		public string PA_meno {
			get {
				
				return mpa_meno;
			}
			set {
				
				mpa_meno = System.Convert.ToString(value);
			}
		}
		
		private string mpass_dvk;

		public string Pass_dvk {
			get {
				
				return mpass_dvk;
			}
			set {
				
				mpass_dvk = System.Convert.ToString(value);
			}
		}
		
		private int mpoints_dvk;

		public int Points_dvk {
			get {
				
				return mpoints_dvk;
			}
			set {
				
				mpoints_dvk = System.Convert.ToInt32(value);
			}
		}
		
		private string mproxy_heslo;

		public string proxy_heslo {
			get {
				
				return mproxy_heslo;
			}
			set {
				
				mproxy_heslo = System.Convert.ToString(value);
			}
		}
		
		private bool mproxy_list;

		public bool proxy_list_use {
			get {
				
				return mproxy_list;
			}
			set {
				
				mproxy_list = System.Convert.ToBoolean(value);
			}
		}
		
		private string mproxy_meno;

		public string proxy_meno {
			get {
				
				return mproxy_meno;
			}
			set {
				
				mproxy_meno = System.Convert.ToString(value);
			}
		}
		
		private int mproxy_port;

		public int proxy_port {
			get {
				
				return mproxy_port;
			}
			set {
				
				mproxy_port = System.Convert.ToInt32(value);
			}
		}
		
		private string mproxy_url;

		public string proxy_url {
			get {
				
				return mproxy_url;
			}
			set {
				
				mproxy_url = System.Convert.ToString(value);
			}
		}
		
		private bool mproxy;

		public bool proxy_use {
			get {
				
				return mproxy;
			}
			set {
				
				mproxy = System.Convert.ToBoolean(value);
			}
		}
		
		private string mspecial;

		public object special {
			get {
				
				return mspecial;
			}
			set {
				
				mspecial = value.ToString();
			}
		}
		
		/// <summary>
		/// Tab id passed to every host call so the host can route messages and results to the right
		/// entry; settable only.
		/// </summary>
		private int mtab;

		public int tab {
			set {
				
				mtab = System.Convert.ToInt32(value);
			}
		}
		
		private string murl;

		public string url {
			get {
				
				return murl;
			}
			set {
				
				murl = System.Convert.ToString(value);
			}
		}
		
		/// <summary>
		/// Sent as the User-Agent header by both the link lookup and the info lookup.
		/// </summary>
		private string mUsrAgnt;

		public string UsrAgnt {
			get {
				
				return mUsrAgnt;
			}
			set {
				
				mUsrAgnt = System.Convert.ToString(value);
			}
		}
		
		// Dekodovanie linku
		private string dec(string t, string d1, int d2) {
			// Works in three stages: unpack the text into bytes, run a key-scheduled swap-and-XOR
			// stream over those bytes, then read the result as UTF-8. The key d1 must be
			// non-empty, since its length is used as a modulus.
			int a;
			
			// Sixty-four symbols, so each input character that is found carries 6 bits; any
			// character not in this set is skipped.
			string b = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789_\"";
			int c;
			int d;
			int f;
			int g;
			int h;
			int i;
			int j;
			int k;
			string l;
			string m = "";
			
			j = 0;
			a = 0;
			// Bits are packed low-first. For four symbols with values v0..v3, j runs 0, 2, 4, 6
			// and the bytes produced are (v1<<6 & 255)|v0, (v2<<4 & 255)|(v1>>2), (v3<<2 &
			// 255)|(v2>>4), so 4 symbols give 3 bytes and j wraps back to 0.
			for (int index = 0; index <= t.Length - 1; index++) {
				d = b.IndexOf(t[index]);
				if (d >= 0) {
					if (j != 0) {
						m += Strings.Chr(d << (8 - j) & 255 | a);
					}
					a = d >> j;
					j += 2;
					if (j == 8) {
						j = 0;
					}
				}
			}
			string o = m;
			h = d2;
			// Permutation table of size d2, starting as the identity 0..d2-1.
			int[] r = new int[(h - 1) + 1];
			for (int index = 0; index <= h - 1; index++) {
				r[index] = index;
			}
			
			l = d1;
			k = 0;
			// Key schedule: walks the table, adding the next key character code (cycling through
			// the key) and the current entry to k, swaps entries index and k, then XORs the entry
			// now at k with 5, so the table stops being a strict permutation of 0..h-1.
			for (int index = 0; index <= h - 1; index++) {
				k = checked(Strings.Asc(l[index % l.Length]) + r[index] + k);
				k %= h;
				int swap = r[index];
				r[index] = r[k];
				r[k] = swap;
				r[k] = r[k] ^ 5;
			}
			
			string p = "";
			k = 0;
			// Stream stage: for each byte, steps g through the table, advances k by r[g], swaps
			// the two entries, and XORs the byte with the table entry at (r[g]+r[k]) mod h.
			for (int index = 0; index <= o.Length - 1; index++) {
				g = index % h;
				k = checked(r[g] + k) % h;
				int swap = r[g];
				r[g] = r[k];
				r[k] = swap;
				int charCode = Strings.Asc(o[index]);
				int keyIndex = checked(r[g] + r[k]) % h;
				c = charCode ^ r[keyIndex];
				p += Strings.Chr(c);
			}
			
			string q = p;
			string n = "";
			i = 0;
			c = 0;
			f = 0;
			g = 0;
			// UTF-8 reading: a byte below 128 is one character, a lead byte 192..223 takes 5 bits
			// plus 6 from the next byte, and anything else is read as a three-byte sequence (4+6+6
			// bits).
			while (i < q.Length) {
				c = Strings.Asc(q[i]);
				if (c < 128) {
					n += Strings.ChrW(c);
					i += 1;
				} else if (c > 191 & c < 224) {
					f = Strings.Asc(q[i + 1]);
					n += Strings.ChrW((c & 31) << 6 | f & 63);
					i += 2;
				} else {
					f = Strings.Asc(q[i + 1]);
					g = Strings.Asc(q[i + 2]);
					n += Strings.ChrW((c & 15) << 12 | (f & 63) << 6 | g & 63);
					i += 3;
				}
			}
			
			return n;
		}
		
		// ----------------------------------------
		// Hlavna funkcia pluginu
		// Vstupom je URL na subor, ktory sa ma stiahnut
		public void sendspace() {
			string cookies = "";
			int start;
			int end;
			string link;
			WebClient client = new WebClient();
			try {
				client.Dispose();
				client = new WebClient();
				client.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt);
				client.Headers.Set(HttpRequestHeader.Accept, "*/*");
				client.Headers.Set(HttpRequestHeader.AcceptLanguage, "en");
				// Without a proxy setting this default WebProxy is assigned, so the request goes
				// out with no proxy address.
				WebProxy proxy = new WebProxy();
				if (mproxy_list) {
					// Proxy-list lines are read from the host per tab as either
					// user:pass@host:port or host:port; a line of the first form sets explicit
					// credentials, the second uses the default ones.
					string proxyLine = System.Convert.ToString(objHost.get_value(4, mtab));
					string[] proxyParts;
					if (proxyLine.Contains("@")) {
						string[] proxyLineParts = proxyLine.Split('@');
						proxyParts = proxyLineParts[0].Split(':');
						string[] hostParts = proxyLineParts[1].Split(':');
						proxy = new WebProxy(hostParts[0], Conversions.ToInteger(hostParts[1]));
						proxy.Credentials = new NetworkCredential(proxyParts[0], proxyParts[1]);
					} else {
						proxyParts = proxyLine.Split(':');
						proxy = new WebProxy(proxyParts[0], Conversions.ToInteger(proxyParts[1]));
						proxy.UseDefaultCredentials = true;
					}
					objHost.send_text_to_listbox("proxy: " + proxy.Address.Host + " : " + proxy.Address.Port.ToString(), -1, mtab);
				} else if (mproxy) {
					// Single configured proxy; credentials are set only when a user name is given.
					proxy = new WebProxy(mproxy_url, mproxy_port);
					if (!string.IsNullOrEmpty(mproxy_meno)) {
						proxy.Credentials = new NetworkCredential(mproxy_meno, mproxy_heslo);
					} else {
						proxy.UseDefaultCredentials = true;
					}
					objHost.send_text_to_listbox("proxy: " + mproxy_url + " : " + mproxy_port.ToString(), -1, mtab);
				}
				client.Proxy = proxy;
				objHost.send_text_to_listbox(murl, 44, mtab);
				string page = client.DownloadString(url);
				try {
					// Keeps only Set-Cookie values containing SID, hi, OAID or OAGEO, cut just
					// after the first "; ", so "SID=abc; path=/" becomes "SID=abc; ". When the
					// response has no Set-Cookie header the array is null, the loop throws, and
					// cookies ends up null.
					string[] setCookies = client.ResponseHeaders.GetValues("Set-Cookie");
					for (int index = 0; index <= setCookies.Length - 1; index++) {
						if (setCookies[index].Contains("SID") | setCookies[index].Contains("hi") | setCookies[index].Contains("OAID") | setCookies[index].Contains("OAGEO")) {
							cookies += setCookies[index].Contains(";") ? setCookies[index].Remove(setCookies[index].IndexOf(";") + 2) : setCookies[index] + "; ";
						}
					}
				} catch (Exception) {
					cookies = null;
				}
				client.Headers.Set(HttpRequestHeader.Cookie, cookies);
				// Each known error page ends the attempt and moves the host on to the next link;
				// only the not-available case also marks the link red.
				if (page.ToLower().Contains("sorry, the file you requested is not available.")) {
					objHost.send_text_to_toolstrip("", 136, mtab);
					objHost.set_linkToRed(mtab, 0);
					objHost.Next_Link(mtab);
					return;
				}
				if (page.ToLower().Contains("sorry, the free service is at full capacity.")) {
					objHost.send_text_to_toolstrip("Sorry, the free service is at full capacity.", -1, mtab);
					objHost.Next_Link(mtab);
					return;
				}
				if (page.ToLower().Contains("you cannot download more than one file at a time")) {
					objHost.send_text_to_toolstrip("You cannot download more than one file at a time", -1, mtab);
					objHost.Next_Link(mtab);
					return;
				}
				// Locates the key length as the text between the first "=" after the first ";"
				// following "function enc" and the next ";", then takes the next single-quoted
				// string after that as the key.
				start = page.ToLower().IndexOf("function enc");
				start = page.ToLower().IndexOf(";", start);
				start = page.ToLower().IndexOf("=", start) + 1;
				end = page.IndexOf(";", start);
				int keyLength = Conversions.ToInteger(page.Substring(start, end - start));
				start = page.ToLower().IndexOf("'", end) + 1;
				end = page.IndexOf("'", start);
				string key = page.Substring(start, end - start);
				// The encoded payload is the first single-quoted string after "base64totext".
				start = page.ToLower().IndexOf("base64totext", end);
				start = page.IndexOf("'", start) + 1;
				end = page.IndexOf("'", start);
				string encoded = page.Substring(start, end - start);
				page = dec(encoded, key, keyLength);
				// The offset of 6 skips past href=" to reach the start of the URL, which runs up
				// to the next double quote.
				start = page.ToLower().IndexOf("href") + 6;
				end = page.IndexOf("\"", start);
				link = page.Substring(start, end - start);
				link = HttpUtility.HtmlDecode(link);
				Uri linkUri = new Uri(link);
				// File name is the last path segment of the direct link, with percent escapes
				// removed.
				string fileName = Uri.UnescapeDataString(linkUri.Segments[linkUri.Segments.Length - 1]);
				objHost.set_Filename(fileName, mtab);
				objHost.set_cookies(cookies, mtab);
				objHost.set_directLink(link, "GET", mtab);
				// Hands the host the name, the filtered cookies and the GET link, then asks it to
				// start downloading.
				objHost.start_download_directLink(3, mtab);
			} catch (ThreadAbortException) {
				return;
			} catch (Exception ex) {
				// Any other failure, including parse failures from IndexOf returning -1, is
				// reported to the host with its message and inner message, then flagged as a
				// plugin error.
				objHost.send_text_to_toolstrip("", 64, mtab);
				objHost.send_text_to_listbox(ex.Message.ToString(), -1, mtab);
				if (ex.InnerException != null) {
					objHost.send_text_to_listbox(ex.InnerException.Message.ToString(), -1, mtab);
				}
				objHost.errorInPlugin(mtab);
			} finally {
				client.Dispose();
			}
		}
		
		/// <summary>
		/// Dispatches on the host's request code: 0 resolves and starts the download, 2 fetches
		/// file info, and any other value does nothing.
		/// </summary>
		public void run_plugin(int plugin) {
			if (plugin == 0) {
				this.sendspace();
			} else if (plugin == 2) {
				Getinfo();
			}
		}
		
		/// <summary>
		/// Reads the text after the first "&gt;" following "Name:" and "Size:" up to the next
		/// "&lt;" and reports them as file name and size. Any failure is swallowed, so the host
		/// simply gets no info.
		/// </summary>
		private void Getinfo() {
			WebClient client = new WebClient();
			Thread.Sleep(50);
			try {
				client.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt);
				client.Headers.Set(HttpRequestHeader.Accept, "*/*");
				client.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3");
				string page = client.DownloadString(murl);
				int start = page.IndexOf("Name:");
				start = page.IndexOf(">", start) + 1;
				int end = page.IndexOf("<", start);
				string fileName = page.Substring(start, end - start);
				// Name is HTML-decoded before percent escapes are removed, then trimmed.
				fileName = Uri.UnescapeDataString(HttpUtility.HtmlDecode(fileName)).Trim();
				objHost.set_Filename(fileName, mtab);
				start = page.IndexOf("Size:");
				start = page.IndexOf(">", start) + 1;
				end = page.IndexOf("<", start);
				string fileSize = page.Substring(start, end - start).Trim();
				objHost.set_velkostSubora(fileSize, mtab);
			} catch (Exception) {
			} finally {
				client.Dispose();
			}
		}
		
		/// <summary>
		/// Called by the host with a failed download response; returns true and asks the host to
		/// reload the tab only when a string response reports full capacity, otherwise returns
		/// false so the host handles the failure itself.
		/// </summary>
		public bool FailedDwnlLink(object o) {
			if (o is string) {
				string text = o.ToString();
				if (text.ToLower().Contains("sorry, the free service is at full capacity")) {
					objHost.send_text_to_toolstrip("sorry, the free service is at full capacity", -1, mtab);
					objHost.reload(mtab, 0);
					return true;
				}
			}
			return false;
		}
	}
}
