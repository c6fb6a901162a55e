' Fetches the page for the current download url with a WebClient, optionally through a proxy taken
' from the host's per-tab list or from the single configured proxy, and then reads the page text
' by plain string search. A missing-file page marks the link red and moves the host on to the next
' link. A free-traffic notice has its wait in minutes parsed and handed to the host's reconnect.
' Any other page has the download form's action URL, the file name and the file type cut out and
' passed to the host, which starts the direct download. The host must call Initialize, then set
' url, tab and the proxy properties, and then call run_plugin; every report goes back tagged with
' the tab index.
Imports System.Net, System.IO, System.Text.RegularExpressions
Public Class uploaded : Implements Interfaces.Iplugin
    ''' <summary>
    ''' Set only by Initialize and dereferenced without a check throughout geturl, so Initialize
    ''' must run before run_plugin.
    ''' </summary>
    Dim objHost As Interfaces.Ihost
    ''' <summary>
    ''' Each of these fields backs one Iplugin property; geturl reads only the proxy fields, mtab,
    ''' murl and mUsrAgnt.
    ''' </summary>
    Private mnick_dvk As String
    Private mpass_dvk As String
    Private mocr As Boolean
    Private mocr_dvk As Boolean
    Private mocr_manual As Boolean
    Private mocrpokus As Integer
    Private mpa_meno As String
    Private mpa_heslo As String
    Private mpoints_dvk As Integer
    Private mproxy_heslo As String
    Private mproxy_list As Boolean
    Private mproxy_meno As String
    Private mproxy_port As Integer
    Private mproxy_url As String
    Private mproxy As Boolean
    Private mspecial As String
    ''' <summary>
    ''' Tab index sent with every host call so messages, link state and the download land on the
    ''' right entry; it also selects which proxy-list entry the host returns.
    ''' </summary>
    Private mtab As Integer
    Private murl As String
    Private mUsrAgnt As String

    ''' <summary>
    ''' Initialize the plugin.
    ''' </summary>
    ''' <param name="Host">Link to the host, so that plugin has an access to the functions stored in the host.</param>
    Public Sub Initialize(ByVal Host As Interfaces.Ihost) Implements Interfaces.Iplugin.Initialize
        objHost = Host
    End Sub

    ''' <summary>
    ''' Contains the nick for the DeathByCaptcha service.
    ''' </summary>
    ''' <value>string</value>
    Public Property Nick_Dvk() As String Implements Interfaces.Iplugin.Nick_Dvk
        Get
            Return mnick_dvk
        End Get
        Set(ByVal Value As String)
            mnick_dvk = Value
        End Set
    End Property

    ''' <summary>
    ''' Contains the password for the DeathByCaptcha service.
    ''' </summary>
    ''' <value>string</value>
    Public Property Pass_dvk() As String Implements Interfaces.Iplugin.Pass_dvk
        Get
            Return mpass_dvk
        End Get
        Set(ByVal Value As String)
            mpass_dvk = Value
        End Set
    End Property

    ''' <summary>
    ''' Turn on/off OCR recognitions.
    ''' </summary>
    ''' <value>boolean</value>
    Public Property ocr() As Boolean Implements Interfaces.Iplugin.ocr
        Get
            Return mocr
        End Get
        Set(ByVal Value As Boolean)
            mocr = Value
        End Set
    End Property

    ''' <summary>
    ''' Turn on/off DeathByCaptcha for OCR.If both manual and DeathByCaptcha tested for just one link, then DeathByCaptcha is used.
    ''' </summary>
    ''' <value>boolean</value>
    Public Property ocr_dvk() As Boolean Implements Interfaces.Iplugin.ocr_dvk
        Get
            Return mocr_dvk
        End Get
        Set(ByVal Value As Boolean)
            mocr_dvk = Value
        End Set
    End Property

    ''' <summary>
    ''' Turn on/off manual wait in OCR or not.
    ''' </summary>
    ''' <value>bolean</value>
    Public Property ocr_manual() As Boolean Implements Interfaces.Iplugin.ocr_manual
        Get
            Return mocr_manual
        End Get
        Set(ByVal Value As Boolean)
            mocr_manual = Value
        End Set
    End Property

    ''' <summary>
    ''' If the OCR neural network method fails, then it tests 100x before using manual or DeathByCaptcha techniques.
    ''' </summary>
    ''' <value>int</value>
    Public Property ocr_pokus() As Integer Implements Interfaces.Iplugin.ocr_pokus
        Get
            Return mocrpokus
        End Get
        Set(ByVal Value As Integer)
            mocrpokus = Value
        End Set
    End Property

    ''' <summary>
    ''' Contains the password for the premium account.
    ''' </summary>
    ''' <value>string</value>
    Public Property PA_heslo() As String Implements Interfaces.Iplugin.PA_heslo
        Get
            Return mpa_heslo
        End Get
        Set(ByVal Value As String)
            mpa_heslo = Value
        End Set
    End Property

    ''' <summary>
    ''' Contains the nick for the premium account.
    ''' </summary>
    ''' <value>string</value>
    Public Property PA_meno() As String Implements Interfaces.Iplugin.PA_meno
        Get
            Return mpa_meno
        End Get
        Set(ByVal Value As String)
            mpa_meno = Value
        End Set
    End Property

    ''' <summary>
    ''' Property for the points you got for DeathByCaptcha service. Since the DeathyByCaptcha guys have changed, you have to download files and handle captcha for the points.
    ''' How this acts is that, the host doesn't allow to start the next download, until the points reach 10.
    ''' </summary>
    ''' <value>int</value>
    Public Property Points_dvk() As Integer Implements Interfaces.Iplugin.Points_dvk
        Get
            Return mpoints_dvk
        End Get
        Set(ByVal Value As Integer)
            mpoints_dvk = Value
        End Set
    End Property

    ''' <summary>
    ''' The password that is neccessry for proxy if proxy is activated and requires password.
    ''' </summary>
    ''' <value>string</value>
    Public Property proxy_heslo() As String Implements Interfaces.Iplugin.proxy_heslo
        Get
            Return mproxy_heslo
        End Get
        Set(ByVal Value As String)
            mproxy_heslo = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that shows if proxy list is used. Each plugin should have an instance of proxy list, in which user has to input servers in format of user:passs@server:port or server:ports for servers not requiring any password.
    ''' Proxy format is distributed and each download gets one proxy from the ListBox until it reaches the end. When there are no proxies left, proxy is not used.
    ''' </summary>
    ''' <value>boolean</value>
    Public Property proxy_list_use() As Boolean Implements Interfaces.Iplugin.proxy_list_use
        Get
            Return mproxy_list
        End Get
        Set(ByVal Value As Boolean)
            mproxy_list = Value
        End Set
    End Property

    ''' <summary>
    ''' The nick that is neccessary for proxy if proxy is permitted and requires password.
    ''' </summary>
    ''' <value>string</value>
    Public Property proxy_meno() As String Implements Interfaces.Iplugin.proxy_meno
        Get
            Return mproxy_meno
        End Get
        Set(ByVal Value As String)
            mproxy_meno = Value
        End Set
    End Property

    ''' <summary>
    ''' Contains the port for proxy.
    ''' </summary>
    ''' <value>integer</value>
    Public Property proxy_port() As Integer Implements Interfaces.Iplugin.proxy_port
        Get
            Return mproxy_port
        End Get
        Set(ByVal Value As Integer)
            mproxy_port = Value
        End Set
    End Property

    ''' <summary>
    ''' Contains the url for proxy.
    ''' </summary>
    ''' <value>string</value>
    Public Property proxy_url() As String Implements Interfaces.Iplugin.proxy_url
        Get
            Return mproxy_url
        End Get
        Set(ByVal Value As String)
            mproxy_url = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that shows if proxy is used.
    ''' </summary>
    ''' <value>boolean</value>
    Public Property proxy_use() As Boolean Implements Interfaces.Iplugin.proxy_use
        Get
            Return mproxy
        End Get
        Set(ByVal Value As Boolean)
            mproxy = Value
        End Set
    End Property

    ''' <summary>
    ''' Special property that has multiple uses. It was first developed
    ''' to show the pattern of the captcha, as well as the free count of try to download for black list hosts.
    ''' </summary>
    ''' <value>string</value>
    Public Property special() As Object Implements Interfaces.Iplugin.special
        Get
            Return mspecial
        End Get
        Set(ByVal Value As Object)
            ' The value is stored as its ToString text, so the getter always hands back a string,
            ' and setting Nothing throws NullReferenceException.
            mspecial = Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Property that shows which tab plugin gets to work with.
    ''' </summary>
    ''' <value>int</value>
    Public WriteOnly Property tab() As Integer Implements Interfaces.Iplugin.tab
        Set(ByVal Value As Integer)
            ' Write-only: the host sets it before run_plugin, and the plugin only passes it back.
            mtab = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that contains the url for the current download being handled.
    ''' </summary>
    ''' <value>string</value>
    Public Property url() As String Implements Interfaces.Iplugin.url
        Get
            Return murl
        End Get
        Set(ByVal Value As String)
            murl = Value
        End Set
    End Property

    ''' <summary>
    ''' Property that has user agent string that allows the plugin to download files. User agent is set in the main form, and each plugin can view the childs str on each form.
    ''' </summary>
    ''' <value>string</value>
    Public Property UsrAgnt() As String Implements Interfaces.Iplugin.UsrAgnt
        Get
            Return mUsrAgnt
        End Get
        Set(ByVal Value As String)
            mUsrAgnt = Value
        End Set
    End Property

    ''' <summary>
    ''' This gets the information from the HTML source code of the url you download about filename, filetype, filesize and others.
    ''' </summary>
    Public Sub run_plugin(ByVal plg As Integer) Implements Interfaces.Iplugin.run_plugin
        ' plg is not used; the whole fetch, parse and hand-off runs synchronously on the caller's
        ' thread.
        geturl()
    End Sub

    ''' <summary>
    ''' Property that provides supported servers( or domains) for certain file to embedd.
    ''' </summary>
    ''' <value>string</value>
    Public ReadOnly Property supportedServers() As String Implements Interfaces.Iplugin.supportedServers
        Get
            ' Both domains come back in one comma-separated string with no spaces.
            Return "uploaded.to,ul.to"
        End Get
    End Property

    Private Sub geturl()
        Dim proxystring, strSource As String
        Dim wPos, wPosend As Integer
        Dim a, DirectURL As String
        ' A fresh client per call, disposed in the Finally whether the page was parsed, skipped or
        ' failed.
        Dim webget As New System.Net.WebClient
        webget.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt)
        webget.Headers.Set(HttpRequestHeader.Accept, "*/*")
        webget.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3")
        ' A WebProxy with no address sends requests directly, so when neither proxy option is on,
        ' the system default proxy is not used either.
        Dim proxy As WebProxy = New WebProxy

        Try
        ' The proxy list takes precedence; the single configured proxy is used only when the list
        ' option is off.
        If mproxy_list Then
            ' The entry is expected as user:pass@host:port or host:port; a malformed entry or
            ' non-numeric port throws into the Catch, which reports it through errorInPlugin.
            proxystring = CStr(objHost.get_value(4, mtab))


            Dim creds(), strproxy() As String

            ' Example: "u:p@host:8080" splits on @ into "u:p" and "host:8080", giving creds u and
            ' p, proxy host "host" and port 8080.
            If proxystring.Contains("@") Then
                strproxy = proxystring.Split("@"c)
                creds = strproxy(0).Split(":"c)
                strproxy = strproxy(1).Split(":"c)
                proxy = New WebProxy(strproxy(0), CInt(strproxy(1)))
                proxy.Credentials = New NetworkCredential(creds(0), creds(1))
            Else
                ' Without @, "host:8080" yields creds(0) = "host" and creds(1) = "8080", and the
                ' proxy falls back to the process's default credentials.
                creds = proxystring.Split(":"c)
                proxy = New WebProxy(creds(0), CInt(creds(1)))
                proxy.UseDefaultCredentials = True
            End If


            objHost.send_text_to_listbox("proxy: " & proxy.Address.Host & " : " & proxy.Address.Port, -1, mtab)
        ElseIf mproxy Then

            proxy = New WebProxy(mproxy_url, mproxy_port)

            ' In VB an unset (Nothing) name also compares equal to "", so a never-set proxy user
            ' also gets default credentials rather than an empty NetworkCredential.
            If mproxy_meno <> "" Then
                proxy.Credentials = New NetworkCredential(mproxy_meno, mproxy_heslo)
            Else
                proxy.UseDefaultCredentials = True
            End If

            objHost.send_text_to_listbox("proxy: " & mproxy_url & " : " & CStr(mproxy_port), -1, mtab)

        End If
        webget.Proxy = proxy


            ' Goes through the url property, which returns murl, so the host must set url before
            ' run_plugin.
            strSource = webget.DownloadString(url)
            objHost.send_text_to_listbox(murl, 44, mtab)
            ' The lower-cased copy makes both phrase checks case-insensitive; a missing file is
            ' not reported as an error, it just ends this link and advances the host.
            If strSource.ToLower.Contains("file doesn't exist") Then
                objHost.send_text_to_toolstrip(String.Empty, 45, mtab)
                objHost.set_linkToRed(mtab, 0)
                objHost.Next_Link(mtab)
                Return
            ElseIf strSource.ToLower.Contains("your free-traffic is exceeded") Then
                ' Example: "...or wait 27 minutes" puts IndexOf on the "o", +8 skips "or wait " to
                ' the "2", the next space ends the number, and the slice "27" gives numbino = 27;
                ' a non-numeric slice makes CInt throw into the Catch.
                wPos = strSource.ToLower.IndexOf("or wait") + 8
                wPosend = strSource.ToLower.IndexOf(" ", wPos)
                Dim numbino As Integer = CInt(strSource.Substring(wPos, wPosend - wPos))
                objHost.send_text_to_listbox(numbino.ToString & " min", 65, mtab)
                ' The Return leaves the link unparsed; the host gets the minutes and the tab and
                ' decides when to retry.
                objHost.reconect(numbino, mtab)
                Return
            Else
                ' Reports a zero wait so the tab's wait display is reset whenever the page is
                ' downloadable.
                objHost.send_text_to_listbox("0 min", 65, mtab)
            End If

            ' Each search starts from the previous hit: the form named download_form, then its
            ' action attribute, then the first "http" after it, up to the closing quote; if any
            ' anchor is absent, IndexOf gets -1 as a start index and throws
            ' ArgumentOutOfRangeException into the Catch.
            wPos = strSource.IndexOf("name=""download_form""")
            wPos = strSource.IndexOf("action", wPos)
            wPos = strSource.IndexOf("http", wPos)
            wPosend = strSource.IndexOf("""", wPos)
            DirectURL = strSource.Substring(wPos, wPosend - wPos)

            'filename
            wPos = strSource.IndexOf("Filename:")
            ' +3 skips the "<b>" tag, and the name between it and "</b>" after the Filename label
            ' is trimmed.
            wPos = strSource.IndexOf("<b>", wPos) + 3
            wPosend = strSource.IndexOf("</b>", wPos)
            a = strSource.Substring(wPos, wPosend - wPos).Trim

            'filetype
            wPos = strSource.IndexOf("Filetype:")
            ' +4 skips "<td>"; the type text is appended untrimmed with no separator, so name
            ' "report" and type ".pdf" become "report.pdf".
            wPos = strSource.IndexOf("<td>", wPos) + 4
            wPosend = strSource.IndexOf("</td>", wPos)
            a += strSource.Substring(wPos, wPosend - wPos)

            ' The file name and direct link are both set before the start call so the host has
            ' them when the download begins.
            objHost.set_Filename(a, mtab)

            'direct URL adress with method
            objHost.set_directLink(DirectURL, "GET", mtab)
            objHost.start_download_directLink(15, mtab)
        Catch threadAbort As Threading.ThreadAbortException
        Catch ex As Exception
            ' Any other failure is reported as its message plus any inner message, and
            ' errorInPlugin then lets the host handle the failed tab; a ThreadAbortException is
            ' caught above and reports nothing.
            objHost.send_text_to_toolstrip(String.Empty, 64, mtab)
            objHost.send_text_to_listbox(ex.Message.ToString, -1, mtab)
            If ex.InnerException IsNot Nothing Then
                objHost.send_text_to_listbox(ex.InnerException.Message.ToString, -1, mtab)
            End If
            objHost.errorInPlugin(mtab)
        Finally
            ' Runs on every exit path, including both early Returns inside the Try.
            webget.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether the download failed because it is blacklisted.
    ''' </summary>
    ''' <param name="o">Object that takes the source of the page as a parameter to check if download is blacklisted.</param>
    ''' <returns>Always false for this host.</returns>
    Public Function FailedDwnlLink(ByVal o As Object) As Boolean Implements Interfaces.Iplugin.FailedDwnlLink
        ' The argument is never inspected, so no page is treated as blacklisted for these domains.
        Return False
    End Function
End Class
