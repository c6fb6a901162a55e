' Implements the host's plugin contract for one file-sharing site. The host sets credentials,
' proxy settings, the tab and the page address through the properties, calls Initialize with
' itself, and then calls run_plugin. run_plugin runs get_link, which fetches the page (through a
' proxy if one is set) and reports the file name to the host. It then either sleeps through the
' site's countdown using pause and fetches the page again, or hands the session cookie and direct
' link to the host and starts the download. Every host call carries the tab number so that results
' reach the right download entry.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Interfaces
Imports System.Threading
Imports System.Net

Public Class zdielanie
    Implements Iplugin
    ''' <summary>
    ''' Set by Initialize, and every later method calls back through it, so Initialize must run
    ''' before run_plugin.
    ''' </summary>
    Private objHost As Ihost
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
    ''' Given by the host through the write-only tab property and passed as the last argument of
    ''' every host call, so messages, file name and link land on this download's entry.
    ''' </summary>
    Private mtab As Integer
    Private murl As String
    Private mUsrAgnt As String

    Public ReadOnly Property supportedServers() As String Implements Iplugin.supportedServers
        Get
            Return "zdielanie.sk"
        End Get
    End Property

    Public Sub Initialize(ByVal Host As Ihost) Implements Iplugin.Initialize
        objHost = Host
    End Sub

    Public Property Nick_Dvk() As String Implements Iplugin.Nick_Dvk
        Get
            Return mnick_dvk
        End Get
        Set(ByVal value As String)
            mnick_dvk = value
        End Set
    End Property
    Public Property ocr() As Boolean Implements Iplugin.ocr
        Get
            Return mocr
        End Get
        Set(ByVal value As Boolean)
            mocr = value
        End Set
    End Property
    Public Property ocr_dvk() As Boolean Implements Iplugin.ocr_dvk
        Get
            Return mocr_dvk
        End Get
        Set(ByVal value As Boolean)
            mocr_dvk = value
        End Set
    End Property
    Public Property ocr_manual() As Boolean Implements Iplugin.ocr_manual
        Get
            Return mocr_manual
        End Get
        Set(ByVal value As Boolean)
            mocr_manual = value
        End Set
    End Property
    Public Property ocr_pokus() As Integer Implements Iplugin.ocr_pokus
        Get
            Return mocrpokus
        End Get
        Set(ByVal value As Integer)
            mocrpokus = value
        End Set
    End Property
    Public Property PA_heslo() As String Implements Iplugin.PA_heslo
        Get
            Return mpa_heslo
        End Get
        Set(ByVal value As String)
            mpa_heslo = value
        End Set
    End Property
    Public Property PA_meno() As String Implements Iplugin.PA_meno
        Get
            Return mpa_meno
        End Get
        Set(ByVal value As String)
            mpa_meno = value
        End Set
    End Property
    Public Property Pass_dvk() As String Implements Iplugin.Pass_dvk
        Get
            Return mpass_dvk
        End Get
        Set(ByVal value As String)
            mpass_dvk = value
        End Set
    End Property
    Public Property Points_dvk() As Integer Implements Iplugin.Points_dvk
        Get
            Return mpoints_dvk
        End Get
        Set(ByVal value As Integer)
            mpoints_dvk = value
        End Set
    End Property
    Public Property proxy_heslo() As String Implements Iplugin.proxy_heslo
        Get
            Return mproxy_heslo
        End Get
        Set(ByVal value As String)
            mproxy_heslo = value
        End Set
    End Property
    Public Property proxy_list_use() As Boolean Implements Iplugin.proxy_list_use
        Get
            Return mproxy_list
        End Get
        Set(ByVal value As Boolean)
            mproxy_list = value
        End Set
    End Property
    Public Property proxy_meno() As String Implements Iplugin.proxy_meno
        Get
            Return mproxy_meno
        End Get
        Set(ByVal value As String)
            mproxy_meno = value
        End Set
    End Property
    Public Property proxy_port() As Integer Implements Iplugin.proxy_port
        Get
            Return mproxy_port
        End Get
        Set(ByVal value As Integer)
            mproxy_port = value
        End Set
    End Property
    Public Property proxy_url() As String Implements Iplugin.proxy_url
        Get
            Return mproxy_url
        End Get
        Set(ByVal value As String)
            mproxy_url = value
        End Set
    End Property
    Public Property proxy_use() As Boolean Implements Iplugin.proxy_use
        Get
            Return mproxy
        End Get
        Set(ByVal value As Boolean)
            mproxy = value
        End Set
    End Property
    Public Property special() As Object Implements Iplugin.special
        Get
            Return mspecial
        End Get
        Set(ByVal value As Object)
            ' Stores value.ToString, so the getter returns a String whatever type was set, and
            ' setting Nothing throws here.
            mspecial = value.ToString
        End Set
    End Property
    Public WriteOnly Property tab() As Integer Implements Iplugin.tab
        Set(ByVal value As Integer)
            mtab = value
        End Set
    End Property
    Public Property url() As String Implements Iplugin.url
        Get
            Return murl
        End Get
        Set(ByVal value As String)
            murl = value
        End Set
    End Property
    Public Property UsrAgnt() As String Implements Iplugin.UsrAgnt
        Get
            Return mUsrAgnt
        End Get
        Set(ByVal value As String)
            mUsrAgnt = value
        End Set
    End Property

    ''' <summary>
    ''' Loops until one outcome ends it: the file is missing, the link is handed to the host, the
    ''' thread is aborted, or an error occurs. Only the busy countdown goes round again, and each
    ''' pass builds a fresh WebClient and proxy.
    ''' </summary>
    Private Sub get_link()
        Do
            Dim wClient As New WebClient
            Dim r_proxy As WebProxy
            Try
            wClient.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt)
            wClient.Headers.Set(HttpRequestHeader.Accept, "*/*")
            wClient.Headers.Set(HttpRequestHeader.AcceptLanguage, "sk")
            ' A WebProxy with no address is the default, so with neither proxy option on, requests
            ' connect directly rather than through the system proxy.
            r_proxy = New WebProxy
            ' Proxy-list mode takes precedence over the single configured proxy.
            If mproxy_list Then
                Dim zx() As String
                Dim uzy() As String
                ' The host's value is parsed as user:password@host:port or as host:port. For
                ' example, user:pw@proxyhost:8080 gives credentials user/pw and proxy proxyhost on
                ' port 8080. A part without a colon, or a port that is not a number, throws into
                ' the general handler below, which reports it through errorInPlugin.
                Dim proxy As String = objHost.get_value(4, mtab)

                If proxy.Contains("@") Then
                    Dim xzz() As String = proxy.Split("@"c)
                    zx = xzz(0).Split(":"c)
                    uzy = xzz(1).Split(":"c)
                    r_proxy = New WebProxy(uzy(0), CInt(uzy(1)))
                    r_proxy.Credentials = New NetworkCredential(zx(0), zx(1))
                Else
                    zx = proxy.Split(":"c)
                    ' uzy refers to the same parts, so the log line below works for both forms.
                    uzy = zx
                    r_proxy = New WebProxy(zx(0), CInt(zx(1)))
                    r_proxy.UseDefaultCredentials = True

                End If
                objHost.send_text_to_listbox("proxy: " & uzy(0) & " : " & uzy(1), -1, mtab)
            Else
                If mproxy Then
                    r_proxy = New WebProxy(mproxy_url, mproxy_port)
                    ' An empty user name means no explicit credentials, and default credentials
                    ' are sent instead.
                    If mproxy_meno <> "" Then
                        r_proxy.Credentials = New NetworkCredential(mproxy_meno, mproxy_heslo)
                    Else
                        r_proxy.UseDefaultCredentials = True
                    End If
                    objHost.send_text_to_listbox("proxy: " & mproxy_url & " : " & CStr(mproxy_port), -1, mtab)
                End If
            End If
            wClient.Proxy = r_proxy
                objHost.send_text_to_listbox(murl, 44, mtab)
                ' The page is in the Central European code page (windows-1250), in which the Slovak
                ' markers searched for below are written.
                wClient.Encoding = Encoding.GetEncoding(1250)
                Dim x As String = wClient.DownloadString(url)

                ' If the response has no Set-Cookie header this returns Nothing, and cooks(0)
                ' throws into the general handler below.
                Dim cooks() As String = wClient.ResponseHeaders.GetValues("set-cookie")

                Dim cookie As String = cooks(0)
                ' Keeps the text up to and including the first semicolon, so "SID=abc; path=/"
                ' becomes "SID=abc;". A cookie with no semicolon is kept whole.
                If cookie.Contains(";") Then cookie = cookie.Remove(cookie.IndexOf(";") + 1)

                ' Matched on the lowercased page, so any capitalization counts. The link is marked
                ' red and the host moves to its next link without downloading.
                If x.ToLower.Contains("soubor neexistuje") Then
                    objHost.send_text_to_toolstrip("", 45, mtab)
                    objHost.set_linkToRed(mtab, 0)
                    objHost.Next_Link(mtab)
                    Exit Do
                End If

                ' The file name is the text between the first <b> and </b> after "Súbor:",
                ' trimmed. If the marker is absent, IndexOf returns -1 and the following search
                ' throws into the error handler.
                Dim index As Integer = x.IndexOf("Súbor:")
                index = x.ToLower.IndexOf("<b>", index) + 3
                Dim index2 As Integer = x.ToLower.IndexOf("</b>", index)
                Dim url_FN As String = x.Substring(index, (index2 - index)).Trim
                objHost.set_Filename(url_FN, mtab)

                ' The wait is hours*3600 + minutes*60 + seconds, read from the elements after the
                ' downH, downM and downS markers. For example, 0, 2 and 30 give 150 seconds.
                Dim _pause As Integer = 0
                If x.Contains("O tento súbor je veľký záujem. Sťahuje ho príliš veľa ľudí naraz. Preto prosím počkaj") Then
                    index = x.IndexOf("downH")
                    index = x.IndexOf(">", index) + 1
                    index2 = x.IndexOf("<", index)
                    _pause = CInt(x.Substring(index, index2 - index)) * 3600
                    index = x.IndexOf("downM", index2)
                    index = x.IndexOf(">", index) + 1
                    index2 = x.IndexOf("<", index)
                    _pause += CInt(x.Substring(index, index2 - index)) * 60
                    index = x.IndexOf("downS", index2)
                    index = x.IndexOf(">", index) + 1
                    index2 = x.IndexOf("<", index)
                    _pause += CInt(x.Substring(index, index2 - index))
                    ' Logged in whole minutes, so 150 seconds shows as Int(150 / 60) = 2.
                    objHost.send_text_to_listbox("O súbor je veľký záujem, počkaj: " & (Int(_pause / 60)) & " min", -1, mtab)
                    pause(_pause)
                    ' Fetches the page again after waiting, because the busy notice may still be
                    ' there.
                    Continue Do
                Else
                    ' The search starts after the file name's closing </b>, so the first href
                    ' after it is taken. Adding 6 skips href=" and the value runs to the next
                    ' quote. The http: prefix completes a protocol-relative //host/path value.
                    index = x.IndexOf("href", index2) + 6
                    index2 = x.IndexOf("""", index)
                    Dim url As String = "http:" & x.Substring(index, index2 - index)

                    ' The cookie is handed over before the link and the download start, so the
                    ' host's request carries this session.
                    objHost.set_cookies(cookie, mtab)
                    objHost.set_directLink(url, "GET", mtab)
                    objHost.start_download_directLink(2, mtab)
                    Exit Do
                End If


            Catch exp As ThreadAbortException
                ' Ends quietly without reporting an error. The runtime rethrows the abort after
                ' this block.
                Exit Do
            Catch exp As Exception
                ' Any other failure, such as a missing marker, a missing cookie header or a bad
                ' countdown number, is reported with its message and any inner message.
                ' errorInPlugin is then called and the loop ends without a retry.
                objHost.send_text_to_toolstrip("", 64, mtab)
                objHost.send_text_to_listbox(exp.Message.ToString, -1, mtab)
                If Not exp.InnerException Is Nothing Then
                    objHost.send_text_to_listbox(exp.InnerException.Message.ToString, -1, mtab)
                End If
                objHost.errorInPlugin(mtab)
                Exit Do
            Finally
                ' Runs on every path, Continue Do included, so each pass disposes its own client.
                wClient.Dispose()
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Counts down from x to 0 with one-second sleeps, sending the remaining seconds to the host
    ''' after each one. For x = 3 it sends 3, 2, 1, 0, so the wait lasts about x + 1 seconds.
    ''' </summary>
    Private Sub pause(ByVal x As Integer)

        For i As Integer = 0 To x
            Thread.Sleep(1000)
            objHost.send_text_to_toolstrip((x - i).ToString, 63, mtab)
        Next
    End Sub

    ''' <summary>
    ''' Blocks the calling thread until get_link finishes, including any countdowns.
    ''' </summary>
    Public Sub run_plugin(ByVal plugin As Integer) Implements Iplugin.run_plugin
        get_link()
    End Sub

    ''' <summary>
    ''' Returns False for any argument without examining it.
    ''' </summary>
    Public Function FailedDwnlLink(ByVal o As Object) As Boolean Implements Iplugin.FailedDwnlLink
        Return False
    End Function

End Class
