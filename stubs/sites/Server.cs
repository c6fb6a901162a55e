// Stand-in for the file-hosting sites, which can't be reached from here. One small server on
// 127.0.0.1 that is both the sites' origin and an HTTP proxy: it serves each site's pages from its
// own state (a catalogue of files, accounts, per-address waits and limits) and the files themselves.
// Each listening port counts as one client address.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace Sites
{
    public class FileEntry
    {
        public string Site, Id, Name;
        public int Size;

        /// <summary>The size in whole KB, rounded up, as accounts are charged.</summary>
        public int SizeInKb => (Size + 1023) / 1024;

        /// <summary>The file's bytes, made from its size.</summary>
        public byte[] Content()
        {
            var data = new byte[Size];
            for (int i = 0; i < Size; i++) data[i] = (byte)(i * 7 % 251);
            return data;
        }
    }

    public class Account
    {
        public string Site, Name, Password;
        public double Credit;
    }

    public class Request
    {
        public int Port;
        public string Method, Site, Path, Body = "";
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public Dictionary<string, string> Form = new Dictionary<string, string>();
        public Dictionary<string, string> Cookies = new Dictionary<string, string>();

        /// <summary>"port site": the client address on this site, which its free downloads count against.</summary>
        public string OnSite => Port + " " + Site;

        public string Segment(int index)
        {
            var parts = Path.Split('?')[0].Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            return index < parts.Length ? Uri.UnescapeDataString(parts[index]) : "";
        }
    }

    public class Response
    {
        public int Status = 200;
        public string Type = "text/html; charset=utf-8";
        public byte[] Body = new byte[0];
        public List<string> Headers = new List<string>();
        /// <summary>"port site" of a free transfer, which counts as running while it is sent.</summary>
        public string Transfer;

        public static Response Page(string html, Encoding encoding = null) =>
            new Response { Body = (encoding ?? Encoding.UTF8).GetBytes(html), Type = "text/html; charset=" + (encoding ?? Encoding.UTF8).WebName };

        public static Response File(FileEntry file) =>
            new Response { Body = file.Content(), Type = "application/octet-stream" };
    }

    public partial class Server
    {
        public List<FileEntry> Files = new List<FileEntry>();
        public List<Account> Accounts = new List<Account>();
        /// <summary>Seconds of every wait the sites impose.</summary>
        public int Wait = 2;
        /// <summary>Port to "user:password" that the port asks for as a proxy.</summary>
        public Dictionary<int, string> Auth = new Dictionary<int, string>();
        /// <summary>"port method url" of every request served.</summary>
        public List<string> Seen = new List<string>();
        public List<int> Ports = new List<int>();
        /// <summary>Bytes a second of each free transfer (0: no limit).</summary>
        public int Speed;
        /// <summary>Free transfers a site runs at once.</summary>
        public int FreeSlots = 10;
        /// <summary>Free downloads an address may start on a site within LimitMinutes.</summary>
        public int FreeLimit = 10, LimitMinutes = 60;
        /// <summary>Free downloads the sites can still serve.</summary>
        public int Capacity = 1000;
        readonly List<TcpListener> listeners = new List<TcpListener>();
        /// <summary>The certificate the https tunnels are answered with (ssl.pfx, whose ssl.crt the run trusts).</summary>
        static readonly Lazy<X509Certificate2> certificate = new Lazy<X509Certificate2>(() =>
            new X509Certificate2(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(Server).Assembly.Location), "ssl.pfx"), ""));

        public void Load(string path)
        {
            foreach (var line in System.IO.File.ReadAllLines(path))
            {
                var f = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (f.Length == 5 && f[0] == "file")
                    Files.Add(new FileEntry { Site = f[1], Id = f[2], Name = f[3], Size = int.Parse(f[4]) });
                else if (f.Length == 5 && f[0] == "account")
                    Accounts.Add(new Account { Site = f[1], Name = f[2], Password = f[3], Credit = double.Parse(f[4]) });
            }
        }

        readonly HashSet<string> sessions = new HashSet<string>();
        readonly Dictionary<string, DateTime> readyAt = new Dictionary<string, DateTime>();

        /// <summary>A new session token, remembered until the server stops.</summary>
        internal string NewSession()
        {
            var token = Guid.NewGuid().ToString("N");
            lock (sessions) sessions.Add(token);
            return token;
        }

        internal bool HasSession(Request r, string cookie) => r.Cookies.TryGetValue(cookie, out var token) && IsSession(token);

        internal bool IsSession(string token)
        {
            lock (sessions) return sessions.Contains(token);
        }

        readonly List<string> running = new List<string>();
        readonly List<KeyValuePair<string, DateTime>> started = new List<KeyValuePair<string, DateTime>>();

        /// <summary>Free transfers running on the site, from one port or (0) from all.</summary>
        public int Running(string site, int port = 0)
        {
            lock (running) return running.Count(t => port == 0 ? t.EndsWith(" " + site) : t == port + " " + site);
        }

        /// <summary>When this address started its free downloads on the site within LimitMinutes.</summary>
        List<DateTime> Recent(Request r)
        {
            lock (started) return started.Where(s => s.Key == r.OnSite && s.Value > DateTime.Now.AddMinutes(-LimitMinutes)).Select(s => s.Value).ToList();
        }

        /// <summary>Free downloads this address may still start on the site within LimitMinutes.</summary>
        internal int FreeLeft(Request r) => Math.Max(0, FreeLimit - Recent(r).Count);

        /// <summary>Minutes until this address may start another free download on the site (0: now).</summary>
        internal int LimitLeft(Request r)
        {
            var mine = Recent(r);
            return mine.Count < FreeLimit ? 0 : mine.Count == 0 ? LimitMinutes : (int)Math.Ceiling((mine[0].AddMinutes(LimitMinutes) - DateTime.Now).TotalMinutes);
        }

        /// <summary>The file as a free download: counted against the address's limit and the capacity.</summary>
        internal Response FreeFile(Request r, FileEntry file)
        {
            lock (started)
            {
                started.Add(new KeyValuePair<string, DateTime>(r.OnSite, DateTime.Now));
                Capacity--;
            }
            var response = Response.File(file);
            response.Transfer = r.OnSite;
            return response;
        }

        /// <summary>Starts a wait of the given seconds for this address and key.</summary>
        internal void StartWait(Request r, string key, int seconds)
        {
            lock (readyAt) readyAt[r.Port + " " + key] = DateTime.Now.AddSeconds(seconds);
        }

        /// <summary>Seconds still to wait for this address and key (0 when none is running).</summary>
        internal int Remaining(Request r, string key)
        {
            lock (readyAt)
                return readyAt.TryGetValue(r.Port + " " + key, out var at) ? Math.Max(0, (int)Math.Ceiling((at - DateTime.Now).TotalSeconds)) : 0;
        }

        public FileEntry Find(string site, string id) => Files.FirstOrDefault(f => f.Site == site && f.Id == id);

        /// <summary>Listens on each port (0 picks a free one); the ports taken are in Ports.</summary>
        public void Start(params int[] ports)
        {
            foreach (var wanted in ports)
            {
                var listener = new TcpListener(IPAddress.Loopback, wanted);
                listener.Start();
                int port = ((IPEndPoint)listener.LocalEndpoint).Port;
                Ports.Add(port);
                listeners.Add(listener);
                new Thread(() => Accept(listener, port)) { IsBackground = true }.Start();
            }
        }

        public void Stop() => listeners.ForEach(l => l.Stop());

        void Accept(TcpListener listener, int port)
        {
            try
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient();
                    ThreadPool.QueueUserWorkItem(_ => Handle(client, port));
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        void Handle(TcpClient client, int port)
        {
            using (client)
            using (Stream stream = client.GetStream())
            {
                try
                {
                    var request = Read(stream, port);
                    if (request == null) return;
                    if (Auth.ContainsKey(port) && !Authorized(request, Auth[port]))
                    {
                        // Answered before any body is sent; the client's side is read to its end
                        // so that closing does not reset the connection under its reply.
                        Write(stream, new Response { Status = 407, Headers = { "Proxy-Authenticate: Basic realm=\"sites\"" } });
                        client.Client.Shutdown(SocketShutdown.Send);
                        client.ReceiveTimeout = 5000;
                        while (stream.ReadByte() >= 0) { }
                        return;
                    }
                    if (request.Method == "CONNECT")
                    {
                        // A tunnel for https: the site's requests come through it encrypted with
                        // the stand-in's certificate.
                        var greeting = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established\r\n\r\n");
                        stream.Write(greeting, 0, greeting.Length);
                        using (var ssl = new SslStream(stream))
                        {
                            ssl.AuthenticateAsServer(certificate.Value);
                            request = Read(ssl, port);
                            if (request != null) Answer(ssl, request, "https://");
                        }
                        return;
                    }
                    Answer(stream, request, "http://");
                }
                catch (Exception e) when (e is IOException || e is SocketException) { }
            }
        }

        void Answer(Stream stream, Request request, string scheme)
        {
            ReadBody(stream, request);
            lock (Seen) Seen.Add(request.Port + " " + request.Method + " " + scheme + request.Site + request.Path);
            var response = Serve(request);
            if (response.Transfer != null) lock (running) running.Add(response.Transfer);
            try { Write(stream, response, Speed); }
            finally { if (response.Transfer != null) lock (running) running.Remove(response.Transfer); }
        }

        static bool Authorized(Request request, string userAndPassword)
        {
            request.Headers.TryGetValue("Proxy-Authorization", out var given);
            return given == "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(userAndPassword));
        }

        static string ReadLine(Stream stream)
        {
            var bytes = new List<byte>();
            int b;
            while ((b = stream.ReadByte()) >= 0 && b != '\n') if (b != '\r') bytes.Add((byte)b);
            return b < 0 && bytes.Count == 0 ? null : Encoding.UTF8.GetString(bytes.ToArray());
        }

        static Request Read(Stream stream, int port)
        {
            var first = ReadLine(stream);
            if (string.IsNullOrEmpty(first)) return null;
            var parts = first.Split(' ');
            var request = new Request { Port = port, Method = parts[0], Path = parts[1] };
            string line;
            while (!string.IsNullOrEmpty(line = ReadLine(stream)))
            {
                int colon = line.IndexOf(':');
                request.Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
            }
            if (request.Method == "CONNECT") request.Site = request.Path.Split(':')[0];
            else if (request.Path.StartsWith("http"))
            {
                var uri = new Uri(request.Path);
                request.Site = uri.Host;
                request.Path = uri.PathAndQuery;
            }
            else request.Site = request.Headers["Host"].Split(':')[0];
            request.Site = request.Site.ToLower();
            if (request.Site.StartsWith("www.")) request.Site = request.Site.Substring(4);
            return request;
        }

        static void ReadBody(Stream stream, Request request)
        {
            if (request.Headers.TryGetValue("Expect", out var expect) && expect == "100-continue")
                stream.Write(Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n"), 0, 25);
            if (request.Headers.TryGetValue("Content-Length", out var length))
            {
                var body = new byte[int.Parse(length)];
                for (int read = 0; read < body.Length;) read += stream.Read(body, read, body.Length - read);
                request.Body = Encoding.UTF8.GetString(body);
            }
            foreach (var pair in request.Body.Split('&').Where(p => p.Contains("=")))
                request.Form[pair.Substring(0, pair.IndexOf('='))] = Uri.UnescapeDataString(pair.Substring(pair.IndexOf('=') + 1).Replace('+', ' '));
            if (request.Headers.TryGetValue("Cookie", out var cookies))
                foreach (var pair in cookies.Split(';').Where(p => p.Contains("=")))
                    request.Cookies[pair.Substring(0, pair.IndexOf('=')).Trim()] = pair.Substring(pair.IndexOf('=') + 1).Trim();
        }

        static void Write(Stream stream, Response response, int speed = 0)
        {
            var head = new StringBuilder($"HTTP/1.1 {response.Status} {(HttpStatusCode)response.Status}\r\n");
            head.Append($"Content-Type: {response.Type}\r\nContent-Length: {response.Body.Length}\r\nConnection: close\r\nProxy-Connection: close\r\n");
            response.Headers.ForEach(h => head.Append(h + "\r\n"));
            var bytes = Encoding.ASCII.GetBytes(head.Append("\r\n").ToString());
            stream.Write(bytes, 0, bytes.Length);
            int chunk = speed > 0 && response.Transfer != null ? Math.Max(1, speed / 10) : response.Body.Length;
            for (int sent = 0; sent < response.Body.Length; sent += chunk)
            {
                if (sent > 0) Thread.Sleep(100);
                stream.Write(response.Body, sent, Math.Min(chunk, response.Body.Length - sent));
            }
        }

        Response Serve(Request r)
        {
            switch (r.Site)
            {
                case "dataup.de": return Dataup(r);
                case "uploading.com": return Uploading(r);
                case "depositfiles.com": return Deposit(r);
                case var site when site.EndsWith("rapidshare.com"): return Rapidshare(r);
                case var site when site.EndsWith("uploaded.to") || site == "ul.to": return Uploaded(r);
                case var site when ShareRapidHosts.Contains(site): return Sharerapid(r);
                case "zdielanie.sk": return Zdielanie(r);
                case "freakshare.net": return Freakshare(r);
                case var site when site.EndsWith("sendspace.com"): return Sendspace(r);
                default: return new Response { Status = 404, Body = Encoding.UTF8.GetBytes("no such site") };
            }
        }

        static Response Error(string text) => Response.Page("<html><body><p>" + text + "</p></body></html>");

        public static int Main(string[] args)
        {
            var server = new Server();
            var catalogue = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.txt");
            var ports = new List<int>();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "-ports") ports.AddRange(args[i + 1].Split(',').Select(int.Parse));
                else if (args[i] == "-auth") server.Auth[int.Parse(args[i + 1].Split('=')[0])] = args[i + 1].Substring(args[i + 1].IndexOf('=') + 1);
                else if (args[i] == "-catalogue") catalogue = args[i + 1];
                else if (args[i] == "-wait") server.Wait = int.Parse(args[i + 1]);
                else if (args[i] == "-speed") server.Speed = int.Parse(args[i + 1]);
                else if (args[i] == "-slots") server.FreeSlots = int.Parse(args[i + 1]);
                else if (args[i] == "-limit") server.FreeLimit = int.Parse(args[i + 1]);
                else if (args[i] == "-minutes") server.LimitMinutes = int.Parse(args[i + 1]);
                else if (args[i] == "-capacity") server.Capacity = int.Parse(args[i + 1]);
            }
            server.Load(catalogue);
            server.Start(ports.Count > 0 ? ports.ToArray() : new[] { 8080 });
            Console.WriteLine("sites listening on 127.0.0.1:" + string.Join(",", server.Ports));
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
