using System.Threading;
using Microsoft.VisualBasic.CompilerServices;
using System;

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
				// A null value throws NullReferenceException here.
				mspecial = value.ToString();
			}
		}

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

		public bool FailedDwnlLink(object o)
		{
			return false;
		}
		public void run_plugin(int plugin)
		{
			// Mode 0 resolves and starts the download, and mode 2 only fetches the name and size.
			// Any other value does nothing.
			if (plugin == 0)
			{
				upload();
			}
			else if (plugin == 2)
			{
				getinfo();
			}
		}

		private void getinfo()
		{
			global::System.Net.WebClient webClient = new global::System.Net.WebClient();
			Thread.Sleep(50);
			checked
			{
				try
				{
					webClient.Headers.Set(global::System.Net.HttpRequestHeader.UserAgent, mUsrAgnt);
					webClient.Headers.Set(global::System.Net.HttpRequestHeader.Accept, "*/*");
					webClient.Headers.Set(global::System.Net.HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3");
					string text = webClient.DownloadString(murl);
					int num = text.IndexOf("File download");
					// If "<h2>" is missing, IndexOf gives -1 and num becomes 3. Substring then
					// reads the wrong text or throws, and any failure in getinfo is swallowed
					// without a message.
					num = text.IndexOf("<h2>", num) + 4;
					int num2 = text.IndexOf("<", num);
					string nameFromUrl_and_FixName = text.Substring(num, num2 - num);
					// The name is HTML-decoded first and then URL-unescaped.
					nameFromUrl_and_FixName = global::System.Uri.UnescapeDataString(global::System.Web.HttpUtility.HtmlDecode(nameFromUrl_and_FixName)).Trim();
					objHost.set_Filename(nameFromUrl_and_FixName, mtab);
					num = text.IndexOf("Size:", num);
					num = text.IndexOf(">", num) + 1;
					num2 = text.IndexOf("<", num);
					string text2 = text.Substring(num, num2 - num).Trim();
					objHost.set_velkostSubora(text2, mtab);
				}
				catch (global::System.Exception)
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
			object[] array = new object[2 + 1];
			// Every host message in upload targets the tab stored in this slot.
			array[2] = mtab;
		
			global::System.Net.WebClient webClient = new global::System.Net.WebClient();
			checked
			{
				try
				{
					webClient.Headers.Set(global::System.Net.HttpRequestHeader.UserAgent, mUsrAgnt);
					webClient.Headers.Set(global::System.Net.HttpRequestHeader.Accept, "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8");
					webClient.Headers.Set(global::System.Net.HttpRequestHeader.AcceptLanguage, "en;");
					global::System.Net.WebProxy webProxy = new global::System.Net.WebProxy();
					if (mproxy_list)
					{
						// The proxy entry is either "user:pass@host:port" or "host:port". A
						// missing port or password throws IndexOutOfRangeException, and the outer
						// catch reports it.
						string text = objHost.get_value(4, mtab).ToString();
						
						string[] array2;
						if (text.Contains("@"))
						{
							array2 = text.Split(new char[]
							{
								'@'
							});
							string[] array3 = array2[0].Split(new char[]
							{
								':'
							});
							string[] array4 = array2[1].Split(new char[]
							{
								':'
							});
							webProxy = new global::System.Net.WebProxy(array4[0], Conversions.ToInteger(array4[1]));
							webProxy.Credentials = new global::System.Net.NetworkCredential(array3[0], array3[1]);
							array2 = array4;
						}
						else
						{
							array2 = text.Split(new char[]
							{
								':'
							});
							webProxy = new global::System.Net.WebProxy(array2[0], Conversions.ToInteger(array2[1]));
							webProxy.UseDefaultCredentials = true;
						}
						// Slot 0 holds the message, slot 1 the message code (-1 here), and slot 2
						// the tab set at 380.
						array[0] = string.Concat(new string[]
						{
							"proxy: ",
							array2[0],
							" : ",
							array2[1]
						});
						array[1] = -1;
						objHost.send_text_to_listbox(Conversions.ToString(array[0]), Conversions.ToInteger(array[1]), Conversions.ToInteger(array[2]));
					}
					else if (mproxy)
					{
						webProxy = new global::System.Net.WebProxy(mproxy_url, mproxy_port);
						// VB string comparison treats null as "", so a null or empty user name
						// falls back to default credentials.
						if (!Operators.CompareString(mproxy_meno, "", false).Equals(0))
						{
							webProxy.Credentials = new global::System.Net.NetworkCredential(mproxy_meno, mproxy_heslo);
						}
						else
						{
							webProxy.UseDefaultCredentials = true;
						}
						array[0] = string.Concat(new string[]
						{
							"proxy: ",
							mproxy_url,
							" : ",
							Conversions.ToString(mproxy_port)
						});
						array[1] = -1;
						objHost.send_text_to_listbox(Conversions.ToString(array[0]), Conversions.ToInteger(array[1]), Conversions.ToInteger(array[2]));
					}
					// When neither proxy option is set, an empty WebProxy is assigned.
					webClient.Proxy = webProxy;
					string text2 = murl;
					global::System.Uri uri = new global::System.Uri(text2);
					array[0] = murl;
					array[1] = 44;
					objHost.send_text_to_toolstrip(Conversions.ToString(array[0]), Conversions.ToInteger(array[1]), Conversions.ToInteger(array[2]));
					string text3 = webClient.DownloadString(text2);
					// For a missing file the link is marked red and the host moves to the next
					// link. No error is raised.
					if (text3.Contains("Requested file not found"))
					{
						objHost.send_text_to_listbox("", 45, mtab);
						objHost.set_linkToRed(mtab, 0);
						objHost.Next_Link(mtab);
					}
					else
					{
						int num;
						int num2;
						try
						{
							// A name that cannot be parsed is ignored, so the download still goes
							// ahead without it.
							num = text3.IndexOf("File download");
							num = text3.IndexOf("<h2>", num) + 4;
							num2 = text3.IndexOf("<", num);
							string text4 = text3.Substring(num, num2 - num).Trim();
							text4 = global::System.Uri.UnescapeDataString(global::System.Web.HttpUtility.HtmlDecode(text4));
							objHost.set_Filename(text4, mtab);
						}
						catch (global::System.Exception)
						{
						}
						string[] values = webClient.ResponseHeaders.GetValues("set-cookie");
						string text5 = "";
						int num3 = 0;
						while (true)
						{
							// The loop breaks after index 0, so only the first Set-Cookie value is
							// kept. Taking up to IndexOf(";") + 2 keeps the "; " separator, so
							// "a=1; path=/" gives "a=1; ". A value with no ';' is kept whole and
							// given the separator. A response with no Set-Cookie leaves values
							// null, and the outer catch reports it.
							text5 += values[num3].Contains(";") ? values[num3].Substring(0, values[num3].IndexOf(";") + 2) : values[num3] + "; ";
							if (num3 == 0)
							{
								break;
							}
							num3++;
						}
						webClient.Headers.Set(global::System.Net.HttpRequestHeader.Cookie, text5);
						webClient.Headers.Set(global::System.Net.HttpRequestHeader.Referer, text2);
						num = text3.IndexOf("downloadform");
						// This walks backwards from "downloadform" to the nearest "http", which is
						// taken as the start of the form's action URL. If either string is
						// missing, num drops below zero and Substring throws into the outer catch.
						do
						{
							num--;
						}
						while (!Operators.CompareString(text3.Substring(num, 4), "http", false).Equals(0));
						num2 = text3.IndexOf("\"", num);
						text2 = text3.Substring(num, num2 - num).Trim();
						num = text3.IndexOf("file_id", num);
						num = text3.IndexOf("value", num);
						num = text3.IndexOf("\"", num) + 1;
						num2 = text3.IndexOf("\"", num);
						string text6 = text3.Substring(num, num2 - num).Trim();
						string text7 = "action=second_page&file_id=" + text6;
						webClient.Headers.Set(global::System.Net.HttpRequestHeader.ContentType, "application/x-www-form-urlencoded");
						text3 = webClient.UploadString(text2, text7);
						string[] values2 = webClient.ResponseHeaders.GetValues("set-cookie");
						num3 = 0;
						while (true)
						{
							// This appends only the first new cookie to text5. Cookies from the
							// first page stay in front.
							text5 += values2[num3].Contains(";") ? values2[num3].Substring(0, values2[num3].IndexOf(";") + 2) : values2[num3] + "; ";
							if (num3 == 0)
							{
								break;
							}
							num3++;
						}
						webClient.Headers.Set(global::System.Net.HttpRequestHeader.Cookie, text5);
						num = text3.LastIndexOf("start_timer");
						num = text3.IndexOf("(", num) + 1;
						num2 = text3.IndexOf(")", num);
						// One second is added to the page's countdown, and pause sleeps x + 1
						// times. A timer of 60 gives num7 = 61, which means 62 one-second sleeps,
						// with the toolstrip counting 61 down to 0.
						int num7 = Conversions.ToInteger(text3.Substring(num, num2 - num).Trim()) + 1;
						objHost.set_Referer(text2, mtab);
						// The get_link request is sent only after the countdown, and it reuses the
						// cookies and Referer set earlier.
						pause(num7);
						text3 = webClient.UploadString("http://uploading.com/files/get/?JsHttpRequest=-xml", "file_id=" + text6 + "&action=get_link&pass=");
						num = text3.IndexOf("http");
						num2 = text3.IndexOf("\"", num);
						// Backslashes are stripped because the response escapes slashes, for
						// example "http:\/\/".
						text2 = text3.Substring(num, num2 - num).Trim().Replace("\\", "");
						// A response with no "http" already throws at Substring, so this branch
						// handles only text that fails the prefix check.
						if (text2.StartsWith("http"))
						{
							objHost.set_directLink(text2, "GET", mtab);
							objHost.set_cookies(text5, mtab);
							objHost.start_download_directLink(2, mtab);
						}
						else
						{
							objHost.send_text_to_toolstrip("", 135, mtab);
							objHost.errorInPlugin(mtab);
						}
					}
				}
				catch (global::System.Threading.ThreadAbortException)
				{
				}
				catch (global::System.Exception ex5)
				{
					global::System.Exception ex6 = ex5;
					// Code 64 marks the failure on the toolstrip. The exception and inner
					// exception messages then go to the listbox.
					objHost.send_text_to_toolstrip("", 64, mtab);
					objHost.send_text_to_listbox(ex6.Message.ToString(), -1, mtab);
					if (ex6.InnerException != null)
					{
						objHost.send_text_to_listbox(ex6.InnerException.Message.ToString(), -1, mtab);
					}
					objHost.errorInPlugin(mtab);
				}
				finally
				{
					webClient.Dispose();
				}
			}
		}
		private void pause(int x)
		{
			checked
			{
				int num = 0;
				int num2 = x;
				int num3 = num;
				for (;;)
				{
					// The loop runs from 0 through x inclusive, so x = 0 still sleeps once.
					// Because the block is checked, x = int.MaxValue would overflow num3 and
					// throw.
					int num4 = num3;
					int num5 = num2;
					if (num4 > num5)
					{
						break;
					}
					Thread.Sleep(1000);
					objHost.send_text_to_toolstrip((x - num3).ToString(), 63, mtab);
					num3++;
				}
			}
		}
	}
}
