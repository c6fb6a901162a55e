' Turns one file-page link into a POST download that the host program carries out. The host calls
' Initialize, sets properties such as url, tab, UsrAgnt and the proxy settings, then calls
' run_plugin, which runs eleventh_format on the calling thread. That method fetches the page once
' without following redirects and keeps selected session cookies. It stops early on a dead link or
' a long wait, and counts down a short wait with pause. It then scrapes the wait form's action URL
' and three hidden values. Every report and the final hand-off go through the Ihost object along
' with the tab number, so the host can match results to the right slot.
Imports Interfaces
Imports System.Net

Public Class freakshare
    Implements Interfaces.Iplugin
    ''' <summary>
    ''' Host callback set by Initialize. Every status message and the final hand-off use it, so
    ''' Initialize has to run before run_plugin.
    ''' </summary>
    Dim objHost As Ihost
    Dim mnick_dvk As String         'Nick_Dvk
    Dim mpass_dvk As String         'Pass_dvk
    Dim mocr As Boolean             'ocr
    Dim mocr_dvk As Boolean         'ocr_dvk
    Dim mocr_manual As Boolean      'ocr_manual
    Dim mocrpokus As Integer        'ocr_pokus
    Dim mpa_meno As String          'PA_meno
    Dim mpa_heslo As String         'PA_heslo
    Dim mpoints_dvk As Integer      'Points_dvk
    Dim mproxy_heslo As String      'proxy_heslo
    Dim mproxy_list As Boolean      'proxy_list_use
    Dim mproxy_meno As String       'proxy_meno
    Dim mproxy_port As Integer      'proxy_port
    Dim mproxy_url As String        'proxy_url
    Dim mproxy As Boolean           'proxy_use
    Dim mspecial As String          'special
    ''' <summary>
    ''' Slot number passed on every host call so messages and results land on the matching entry. It
    ''' is set only through the write-only tab property.
    ''' </summary>
    Dim mtab As Integer             'tab
    Dim murl As String              'url
    ''' <summary>
    ''' Used only on the WebClient headers. The page request itself sends a fixed browser string.
    ''' </summary>
    Dim mUsrAgnt As String          'UsrAgnt

    ReadOnly Property supportedServers As String Implements Iplugin.supportedServers
        Get
            Return "freakshare.net"
        End Get
    End Property

    Sub Initialize(ByVal Host As Ihost) Implements Iplugin.Initialize
        objHost = Host
    End Sub

    Property Nick_Dvk() As String Implements Iplugin.Nick_Dvk
        Get
            Return mnick_dvk
        End Get

        Set(ByVal Value As String)
            mnick_dvk = Value
        End Set
    End Property

    Property ocr() As Boolean Implements Iplugin.ocr
        Get
            Return mocr
        End Get
        Set(ByVal Value As Boolean)
            mocr = Value
        End Set
    End Property

    Property ocr_dvk() As Boolean Implements Iplugin.ocr_dvk
        Get
            Return mocr_dvk
        End Get
        Set(ByVal Value As Boolean)
            mocr_dvk = Value
        End Set
    End Property

    Property ocr_manual() As Boolean Implements Iplugin.ocr_manual
        Get
            Return mocr_manual
        End Get
        Set(ByVal Value As Boolean)
            mocr_manual = Value
        End Set
    End Property

    Property ocr_pokus() As Integer Implements Iplugin.ocr_pokus
        Get
            Return mocrpokus
        End Get
        Set(ByVal Value As Integer)
            mocrpokus = Value
        End Set
    End Property

    Property PA_heslo() As String Implements Iplugin.PA_heslo
        Get
            Return mpa_heslo
        End Get
        Set(ByVal Value As String)
            mpa_heslo = Value
        End Set
    End Property

    Property PA_meno() As String Implements Iplugin.PA_meno
        Get
            Return mpa_meno
        End Get
        Set(ByVal Value As String)
            mpa_meno = Value
        End Set
    End Property

    Property Pass_dvk() As String Implements Iplugin.Pass_dvk
        Get
            Return mpass_dvk
        End Get
        Set(ByVal Value As String)
            mpass_dvk = Value
        End Set
    End Property

    Property Points_dvk() As Integer Implements Iplugin.Points_dvk
        Get
            Return mpoints_dvk
        End Get
        Set(ByVal Value As Integer)
            mpoints_dvk = Value
        End Set
    End Property

    Property proxy_heslo() As String Implements Iplugin.proxy_heslo
        Get
            Return mproxy_heslo
        End Get
        Set(ByVal Value As String)
            mproxy_heslo = Value
        End Set
    End Property

    Property proxy_list_use() As Boolean Implements Iplugin.proxy_list_use
        Get
            Return mproxy_list
        End Get
        Set(ByVal Value As Boolean)
            mproxy_list = Value
        End Set
    End Property

    Property proxy_meno() As String Implements Iplugin.proxy_meno
        Get
            Return mproxy_meno
        End Get
        Set(ByVal Value As String)
            mproxy_meno = Value
        End Set
    End Property

    Property proxy_port() As Integer Implements Iplugin.proxy_port
        Get
            Return mproxy_port
        End Get
        Set(ByVal Value As Integer)
            mproxy_port = Value
        End Set
    End Property

    Property proxy_url() As String Implements Iplugin.proxy_url
        Get
            Return mproxy_url
        End Get
        Set(ByVal Value As String)
            mproxy_url = Value
        End Set
    End Property

    Property proxy_use() As Boolean Implements Iplugin.proxy_use
        Get
            Return mproxy
        End Get
        Set(ByVal Value As Boolean)
            mproxy = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the string form of whatever object is given, so reading it back yields that string,
    ''' and setting Nothing throws.
    ''' </summary>
    Property special() As Object Implements Iplugin.special
        Get
            Return mspecial
        End Get
        Set(ByVal Value As Object)
            mspecial = Value.ToString
        End Set
    End Property

    WriteOnly Property tab() As Integer Implements Iplugin.tab
        Set(ByVal Value As Integer)
            mtab = Value
        End Set
    End Property

    Property url() As String Implements Iplugin.url
        Get
            Return murl
        End Get
        Set(ByVal Value As String)
            murl = Value
        End Set
    End Property

    Property UsrAgnt() As String Implements Iplugin.UsrAgnt
        Get
            Return mUsrAgnt
        End Get
        Set(ByVal Value As String)
            mUsrAgnt = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the whole resolve flow synchronously on the caller's thread.
    ''' </summary>
    Sub run_plugin(ByVal plugin As Integer) Implements Iplugin.run_plugin
        eleventh_format()
    End Sub

    Sub eleventh_format()
        Dim cookies As String = ""
        Dim client As New WebClient
        Try
            client.Dispose()
            client = New WebClient
            client.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt)
            client.Headers.Set(HttpRequestHeader.Accept, "*/*")
            client.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3")


            'proxy
            Dim proxy As New WebProxy
            ' A proxy-list entry takes precedence over the single configured proxy. With neither
            ' set, the empty WebProxy created above is used.
            If mproxy_list = True Then
                ' The entry is either user:password@host:port or host:port. For
                ' "user:pw@proxyhost:8080", tmp1 becomes "user:pw" and "proxyhost:8080", giving
                ' credentials user/pw and port 8080. A missing colon makes server(1) or auth(1)
                ' throw, which is reported through the general catch.
                Dim str_array_proxy As String = objHost.get_value(4, mtab)
                Dim server() As String
                If str_array_proxy.Contains("@") Then
                    Dim tmp1() As String = str_array_proxy.Split("@")
                    Dim auth() As String = tmp1(0).Split(":")
                    server = tmp1(1).Split(":")
                    proxy = New System.Net.WebProxy(server(0), CInt(server(1)))
                    proxy.Credentials = New System.Net.NetworkCredential(auth(0), auth(1))
                Else
                    server = str_array_proxy.Split(":")
                    proxy = New System.Net.WebProxy(server(0), CInt(server(1)))
                    proxy.UseDefaultCredentials = True
                End If
                objHost.send_text_to_listbox("proxy: " & server(0) & " : " & server(1), -1, mtab)
            ElseIf mproxy = True Then

                ' Credentials are attached only when a proxy user name is filled in; otherwise the
                ' default credentials are used.
                proxy = New System.Net.WebProxy(mproxy_url, mproxy_port)
                If mproxy_meno <> "" Then
                    proxy.Credentials = New System.Net.NetworkCredential(mproxy_meno, mproxy_heslo)
                Else
                    proxy.UseDefaultCredentials = True
                End If
                objHost.send_text_to_listbox("proxy: " & mproxy_url & " : " & mproxy_port, -1, mtab)
            End If
            ' The same proxy object is given to both the WebClient and the page request below.
            client.Proxy = proxy


            objHost.send_text_to_listbox(murl, 44, mtab)

            Dim request As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(murl)
            ' Redirects are not followed, so the body and Set-Cookie headers of the first response
            ' are what get parsed.
            request.AllowAutoRedirect = False
            request.Accept = "*/*"
            request.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.8.1.11) Gecko/20071127 Firefox/2.0.0.11"
            request.Method = "GET"
            request.ContentType = "application/x-www-form-urlencoded"
            request.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3")

            request.Proxy = proxy

            ' An HTTP error status makes GetResponse throw a WebException, which ends in the
            ' general catch and is reported as a plugin error.
            Dim response As System.Net.HttpWebResponse = request.GetResponse
            Dim ResponseStream As System.IO.Stream = response.GetResponseStream
            Dim MyReader As New System.IO.StreamReader(ResponseStream)
            Dim myHTML As String = MyReader.ReadToEnd
            Dim html As String = myHTML

            ResponseStream.Close()
            MyReader.Close()
            response.Close()

            Try

                ' GetValues returns Nothing when no Set-Cookie header came back. cook.Length then
                ' throws, and the catch leaves cookies as Nothing for the host.
                Dim cook As String() = response.Headers.GetValues("Set-Cookie")
                For i = 0 To cook.Length - 1

                    ' Keeps only the session and language cookies, cut at the first semicolon. For
                    ' example, "PHPSESSID=abc; path=/" adds "PHPSESSID=abc; " to the string.
                    If cook(i).ToString.ToLower.Contains("phpsessid") = True Or cook(i).ToString.ToLower.Contains("fb_languag") = True Then
                        cookies &= If(cook(i).Contains(";"), cook(i).Remove(cook(i).IndexOf(";")), cook(i)) & "; "
                    End If

                Next
            Catch ex As Exception
                cookies = Nothing
            End Try

            'link nie je platny
            If html.ToLower.Contains("file not found") = True Then
                ' Dead link: mark it red and move to the next link without handing anything to the
                ' download step.
                objHost.send_text_to_toolstrip("", 136, mtab)
                objHost.set_linkToRed(mtab, 0)
                objHost.Next_Link(mtab)
                Exit Sub
            End If
            
            'Cakanie 
            Dim index1 As Integer = html.ToLower.IndexOf("var secs =") + 10
            ' For "var secs = 45;" the +10 lands on the space after "=". The search finds that
            ' same space, and +1 points at "4", so the substring up to ";" is "45".
            index1 = html.ToLower.IndexOf(" ", index1) + 1
            Dim index2 As Integer = html.IndexOf(";", index1)
            Dim wait As Integer = CInt(html.Substring(index1, index2 - index1).Trim)

            ' Waits over 30 seconds are handed to the host as whole minutes, rounded up so that
            ' the wait is over: 89 s gives 2 and 150 s gives 3. The host reconnects, and this
            ' method returns without downloading.
            If wait > 30 Then
                wait = CInt(Math.Ceiling(wait / 60))
                objHost.send_text_to_listbox(wait.ToString & " min", 65, mtab)

                objHost.reconect(wait, mtab)
                Exit Sub
            Else
                ' Waits of 30 seconds or less are counted down here, blocking this thread before
                ' the form is read.
                pause(wait)
            End If

            Dim port_url As String

            'ziskavam code z url
            'http://freakshare.com/files/katc4ghv/A_Talk_to_You_%5BVOV%5D.mp4.html?c=wait
            index1 = html.ToLower.IndexOf("<form name=""waitform""")
            ' The action URL is the first "http" after the wait form tag, up to the next double
            ' quote.
            index1 = html.ToLower.IndexOf("http", index1)
            index2 = html.IndexOf("""", index1)
            port_url = html.Substring(index1, index2 - index1)

            ' Each hidden value is read after the next "value" following the previous closing
            ' quote. The +7 skips past value=" so the substring stops at the closing quote. The
            ' fields must therefore appear in the page in the order code, cid, tid.
            Dim Postdata As String = ""

            ' obsahuje code: (211777422) 
            index1 = html.ToLower.IndexOf("value", index2) + 7
            index2 = html.IndexOf("""", index1)
            Postdata = "code=" & html.Substring(index1, index2 - index1) & "&"


            'cid
            index1 = html.ToLower.IndexOf("value", index2) + 7
            ' Same step, starting after the code value's closing quote.
            index2 = html.IndexOf("""", index1)
            Postdata &= "cid=" & html.Substring(index1, index2 - index1) & "&"

            'tid
            index1 = html.ToLower.IndexOf("value", index2) + 7
            index2 = html.IndexOf("""", index1)
            Postdata &= "tid=" & html.Substring(index1, index2 - index1) & "&"

            'userid
            Postdata &= "userid=&usermd5=&wait=Download"


            'Filename
            Dim uri As New Uri(port_url)
            Dim fn As String = uri.Segments(uri.Segments.Length - 1)
            ' The file name is the last path segment of the action URL, still URL-encoded and
            ' without the query. For example, ".../files/abc/name.zip" gives "name.zip". File
            ' name, cookies and post data are all set before set_directLink and
            ' start_download_directLink, so the host has them when the POST starts.
            objHost.set_Filename(fn, mtab)


            'cookies
            objHost.set_cookies(cookies, mtab)

            'postdata
            objHost.set_Postdata(Postdata, mtab)

            'vlozenie linku na stiahnutie do app
            objHost.set_directLink(port_url, "POST", mtab)

            'spustenie stahovania
            objHost.start_download_directLink(3, mtab)

            

        Catch ex1 As Threading.ThreadAbortException

        Catch ex As Exception
            ' Any other failure, including a missing marker that makes Substring or CInt throw, is
            ' shown with its message and the inner message. The host is then told the plugin
            ' failed.
            objHost.send_text_to_toolstrip("", 64, mtab)
            objHost.send_text_to_listbox(ex.Message.ToString, -1, mtab)
            If Not ex.InnerException Is Nothing Then
                objHost.send_text_to_listbox(ex.InnerException.Message.ToString, -1, mtab)
            End If
            objHost.errorInPlugin(mtab)
        Finally
            ' Runs on every exit path, including the early Exit Sub returns.
            client.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Sleeps one second per step for x+1 steps and reports the remaining count after each. For x =
    ''' 3, it shows 3, 2, 1, 0 over four seconds.
    ''' </summary>
    Private Sub pause(ByVal x As Integer)
        For i As Integer = 0 To (x)
            Threading.Thread.Sleep(1000)
            objHost.send_text_to_toolstrip((x - i).ToString, 63, mtab)
        Next
    End Sub

    ''' <summary>
    ''' Returns False for any input.
    ''' </summary>
    Function FailedDwnlLink(ByVal o As Object) As Boolean Implements Iplugin.FailedDwnlLink
        Return False

    End Function

End Class
