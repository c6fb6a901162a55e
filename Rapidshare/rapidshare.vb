' Implements a download plugin for rapidshare.com links. The host first hands over its Ihost
' object through Initialize and fills the link, tab, user agent, proxy, account and server-choice
' properties. It then calls run_plugin to start the free flow, the premium-account flow or a
' file-info lookup. Each flow fetches pages, finds fixed text markers by IndexOf and Substring,
' and reports file name, size, progress codes, wait times and errors back through Ihost. Every
' host call carries the stored tab value. A flow ends by handing a direct link to the host to
' download, or by asking it to reload, reconnect, skip to the next link or record an error.
Imports System.Net
Imports System.Web.HttpUtility
Imports System.Math
Imports Interfaces
Public Class rapidshare
    Implements Iplugin

    ''' <summary>
    ''' Host callback object set by Initialize. Every method except the property accessors calls
    ''' through it, so Initialize must run before run_plugin or FailedDwnlLink.
    ''' </summary>
    Private objHost As Ihost
    Public ReadOnly Property supportedServers() As String Implements Iplugin.supportedServers
        Get
            Return "rapidshare.com"
        End Get
    End Property

    Public Sub Initialize(ByVal Host As Interfaces.Ihost) Implements Iplugin.Initialize
        objHost = Host
    End Sub

#Region "parametre pluginu"
    Private mnick_dvk As String
    Public Property Nick_Dvk() As String Implements Iplugin.Nick_Dvk
        Get
            Return mnick_dvk
        End Get
        Set(ByVal value As String)
            mnick_dvk = value
        End Set
    End Property

    Private mpass_dvk As String
    Public Property Pass_dvk() As String Implements Iplugin.Pass_dvk
        Get
            Return mpass_dvk
        End Get
        Set(ByVal value As String)
            mpass_dvk = value
        End Set
    End Property

    Private mocr As Boolean
    Public Property ocr() As Boolean Implements Iplugin.ocr
        Get
            Return mocr
        End Get
        Set(ByVal value As Boolean)
            mocr = value
        End Set
    End Property

    Private mocr_dvk As Boolean
    Public Property ocr_dvk() As Boolean Implements Iplugin.ocr_dvk
        Get
            Return mocr_dvk
        End Get
        Set(ByVal value As Boolean)
            mocr_dvk = value
        End Set
    End Property

    Private mocr_manual As Boolean
    Public Property ocr_manual() As Boolean Implements Iplugin.ocr_manual
        Get
            Return mocr_manual
        End Get
        Set(ByVal value As Boolean)
            mocr_manual = value
        End Set
    End Property


    Private mocrpokus As Integer
    Public Property ocr_pokus() As Integer Implements Iplugin.ocr_pokus
        Get
            Return mocrpokus
        End Get
        Set(ByVal value As Integer)
            mocrpokus = value
        End Set
    End Property

    Private mpa_meno As String
    Public Property PA_meno() As String Implements Iplugin.PA_meno
        Get
            Return mpa_meno
        End Get
        Set(ByVal value As String)
            mpa_meno = value
        End Set
    End Property

    Private mpa_heslo As String
    Public Property PA_heslo() As String Implements Iplugin.PA_heslo
        Get
            Return mpa_heslo
        End Get
        Set(ByVal value As String)
            mpa_heslo = value
        End Set
    End Property

    Private mpoints_dvk As Integer
    Public Property Points_dvk() As Integer Implements Iplugin.Points_dvk
        Get
            Return mpoints_dvk
        End Get
        Set(ByVal value As Integer)
            mpoints_dvk = value
        End Set
    End Property

    Private mproxy_heslo As String
    Public Property proxy_heslo() As String Implements Iplugin.proxy_heslo
        Get
            Return mproxy_heslo
        End Get
        Set(ByVal value As String)
            mproxy_heslo = value
        End Set
    End Property

    Private mproxy_list As Boolean
    Public Property proxy_list_use() As Boolean Implements Iplugin.proxy_list_use
        Get
            Return mproxy_list
        End Get
        Set(ByVal value As Boolean)
            mproxy_list = value
        End Set
    End Property

    Private mproxy_meno As String
    Public Property proxy_meno() As String Implements Iplugin.proxy_meno
        Get
            Return mproxy_meno
        End Get
        Set(ByVal value As String)
            mproxy_meno = value
        End Set
    End Property

    Private mproxy_port As Integer
    Public Property proxy_port() As Integer Implements Iplugin.proxy_port
        Get
            Return mproxy_port
        End Get
        Set(ByVal value As Integer)
            mproxy_port = value
        End Set
    End Property

    Private mproxy_url As String
    Public Property proxy_url() As String Implements Iplugin.proxy_url
        Get
            Return mproxy_url
        End Get
        Set(ByVal value As String)
            mproxy_url = value
        End Set
    End Property

    Private mproxy As Boolean
    Public Property proxy_use() As Boolean Implements Iplugin.proxy_use
        Get
            Return mproxy
        End Get
        Set(ByVal value As Boolean)
            mproxy = value
        End Set
    End Property

    ''' <summary>
    ''' Server choice read by RapidFree and RapidPA. The literal "deafult" keeps the link found on
    ''' the page, and any other text is passed to server as the name to look for.
    ''' </summary>
    Private mserver As String
    Public Property special() As Object Implements Iplugin.special
        Get
            Return mserver
        End Get
        Set(ByVal value As Object)
            ' Stores the text form of whatever object is assigned, so a Nothing value throws here.
            mserver = value.ToString
        End Set
    End Property

    ''' <summary>
    ''' Tab index passed as the last argument of every host call, so the host knows which entry a
    ''' message, link or error belongs to.
    ''' </summary>
    Private mtab As Integer
    WriteOnly Property tab() As Integer Implements Iplugin.tab
        Set(ByVal value As Integer)
            mtab = value
        End Set
    End Property

    Private murl As String
    Public Property url() As String Implements Iplugin.url
        Get
            Return murl
        End Get
        Set(ByVal value As String)
            murl = value
        End Set
    End Property

    Private mUsrAgnt As String
    Public Property UsrAgnt() As String Implements Iplugin.UsrAgnt
        Get
            Return mUsrAgnt
        End Get
        Set(ByVal value As String)
            mUsrAgnt = value
        End Set
    End Property


#End Region


    ''' <summary>
    ''' Counts down on the host toolstrip with code 63, one update per second. The loop runs from 0
    ''' to x inclusive, so pause(30) sleeps 31 seconds and shows 30, 29, and so on down to 0.
    ''' </summary>
    Private Sub pause(ByVal x As Integer)
        Dim i As Integer
        For i = 0 To x
            System.Threading.Thread.Sleep(1000)
            objHost.send_text_to_toolstrip((x - i).ToString, 63, mtab)
        Next
    End Sub

    ''' <summary>
    ''' Selects the flow by number: 0 runs the free download, 1 the premium download, 2 only fetches
    ''' name and size. Any other value does nothing.
    ''' </summary>
    Public Sub run_plugin(ByVal plg As Integer) Implements Iplugin.run_plugin
        If plg = 0 Then
            RapidFree()
        ElseIf plg = 1 Then
            RapidPA()
        ElseIf plg = 2 Then
            GetInfo()
        End If
    End Sub

    ''' <summary>
    ''' Reads the file name from the link and the size from the page without starting a download.
    ''' Unlike the download flows, failures here go to message boxes rather than to the host.
    ''' </summary>
    Private Sub GetInfo()
        Dim wc As New WebClient()
        Threading.Thread.Sleep(50)

        Try
            wc.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt)
            wc.Headers.Set(HttpRequestHeader.Accept, "*/*")
            wc.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3")

            Dim down As String = wc.DownloadString(murl)

            Dim ind1, ind2 As Integer
            Dim filename As String

            Dim uri As New System.Uri(HtmlDecode(murl))
            ' The name is the last path segment of the HTML-decoded link with percent-escapes
            ' removed, so ".../files/123/my%20file.zip.html" gives "my file.zip.html" before the
            ' extension is stripped.
            filename = Uri.UnescapeDataString(uri.Segments(uri.Segments.Length - 1))

            ' The tests check the lower-cased name, but Replace removes every occurrence of the
            ' lowercase extension anywhere in the name. The .html test runs first, so ".htm" is
            ' not left behind as "l".
            If filename.ToLower.EndsWith(".html") Then filename = filename.Replace(".html", "")
            If filename.ToLower.EndsWith(".htm") Then filename = filename.Replace(".htm", "")

            objHost.set_Filename(filename, mtab)

            ' The size is the text between the first "|" after "downloadlink" and the next "<".
            ind1 = down.IndexOf("downloadlink")
            ind1 = down.IndexOf("|", ind1) + 1
            ind2 = down.IndexOf("<", ind1)

            Dim fssize As String = down.Substring(ind1, (ind2 - ind1))
            fssize = fssize.Replace("KB", "")
            ' Kilobytes are turned into a two-decimal megabyte string. For example " 2048 "
            ' becomes 2048 / 1048.576 = 1.953125, shown as "1.95 MB" with the current culture's
            ' number format. Text CInt cannot read throws into the Catch below.
            fssize = FormatNumber(CInt(fssize) / 1048.576, 2) & " MB"

            objHost.set_velkostSubora(fssize, mtab)

        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox(ex.InnerException)
        Finally
            wc.Dispose()
        End Try
    End Sub

#Region "Rapidshare Free"
    ''' <summary>
    ''' Free-user download. It picks a proxy, loads the link page, posts the free-download form, and
    ''' handles the busy and limit pages. It then chooses a mirror, reads the page's countdown and
    ''' hands the direct link and wait to the host.
    ''' </summary>
    Private Sub RapidFree()
        ' Reused argument triple for host calls: text, code, tab. Slot 2 is fixed to the tab,
        ' while slots 0 and 1 are overwritten before each call. Calls with literal text use -1 as
        ' the code.
        Dim param(2) As Object
        param(2) = mtab

        Dim wc As New WebClient()

        Try
            Dim down As String
            Dim ind1, ind2, ind3 As Integer

            Dim file_name As String
            Dim url1 As String

            wc.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt)
            wc.Headers.Set(HttpRequestHeader.Accept, "*/*")
            wc.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3")

            ' setting proxy
            Dim proxy As New WebProxy()
            If mproxy_list Then
                ' The list entry is either "user:password@host:port" or "host:port". Without "@",
                ' the default credentials are used. A port CInt cannot read throws to the general
                ' Catch.
                Dim proxytext As String = objHost.get_value(4, mtab).ToString
                Dim cred() As String
                Dim prox() As String
                If proxytext.Contains("@") Then
                    cred = proxytext.Split("@"c)(0).Split(":"c)
                    prox = proxytext.Split("@"c)(1).Split(":"c)
                    proxy = New WebProxy(prox(0), CInt(prox(1)))
                    proxy.Credentials = New NetworkCredential(cred(0), cred(1))
                Else
                    prox = proxytext.Split(":"c)
                    proxy = New WebProxy(prox(0), CInt(prox(1)))
                    proxy.UseDefaultCredentials = True
                End If
                param(0) = "proxy: " & prox(0) & " : " & prox(1)
                param(1) = -1
                objHost.send_text_to_listbox(param(0), param(1), param(2))
            ElseIf mproxy Then
                proxy = New WebProxy(mproxy_url, mproxy_port)
                If mproxy_meno <> "" Then
                    proxy.Credentials = New NetworkCredential(mproxy_meno, mproxy_heslo)
                Else
                    proxy.UseDefaultCredentials = True
                End If
                param(0) = "proxy: " & mproxy_url & " : " & mproxy_port
                param(1) = -1
                objHost.send_text_to_listbox(param(0), param(1), param(2))
            End If
            wc.Proxy = proxy
            '---------------------

            url1 = murl

            Dim uri As New System.Uri(HtmlDecode(murl))
            file_name = Uri.UnescapeDataString(uri.Segments(uri.Segments.Length - 1))

            If file_name.ToLower.EndsWith(".html") Then file_name = file_name.Replace(".html", "")
            If file_name.ToLower.EndsWith(".htm") Then file_name = file_name.Replace(".htm", "")

            objHost.set_Filename(file_name, mtab)

            param(0) = murl
            param(1) = 44

            objHost.send_text_to_toolstrip(param(0), param(1), param(2))


            down = wc.DownloadString(url1)
            ' The whole page is lower-cased, so every marker tested below is written in lower
            ' case. Any URL cut out of this page, including the posted action and the final direct
            ' link, is lower case too.
            down = down.ToLower

            ind1 = down.IndexOf("<form id=""ff""")
            ' A page with no form "ff" either reports a missing file, marks the link red and moves
            ' to the next link, or reports code 46 and hands the error to the host.
            If ind1 = -1 Then
                If down.Contains("the file could not be found") Then
                    param(0) = ""
                    param(1) = 45

                    objHost.send_text_to_toolstrip(param(0), param(1), param(2))
                    objHost.set_linkToRed(mtab, 0)
                    objHost.Next_Link(mtab)
                Else
                    objHost.send_text_to_toolstrip("", 46, param(2))
                    objHost.errorInPlugin(mtab)
                End If


                Exit Sub
            End If

            ' Adding 8 skips the seven characters of "action=" plus the opening quote, so the URL
            ' runs up to the next double quote.
            ind1 = down.IndexOf("action=", ind1) + 8
            ind2 = down.IndexOf("""", ind1)
            url1 = down.Substring(ind1, ind2 - ind1)

            ' Kept so it can be sent as the Referer of the final download request.
            Dim url_next_posted As String = url1

            wc.Headers.Set(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded")
            ' Posting "dl.start=Free" to the form action returns the wait page. It is lower-cased
            ' again so the phrase checks below match.
            down = wc.UploadString(url1, "dl.start=Free").ToLower

            ' Another download from the same address: switch to the next list proxy if lists are
            ' in use, then have the host reload this entry.
            If down.Contains("your ip address") And down.Contains("is already downloading a file") Then
                param(0) = ""
                param(1) = 47
                objHost.send_text_to_toolstrip(param(0), param(1), param(2))
                If mproxy_list Then objHost.changeProxylist(mtab)
                objHost.reload(mtab, 0)
                Exit Sub

            ElseIf down.Contains("a lot of users are downloading files") Then
                objHost.send_text_to_toolstrip("", 48, param(2))
                ' Servers busy: wait 121 seconds with a countdown before reporting the error, so
                ' the host does not retry at once.
                pause(120)
                objHost.errorInPlugin(mtab)
                Exit Sub


            ElseIf down.Contains("you have reached the download limit for free-users") Then
                Dim cas_do_zaciatku As Integer

                Try
                    ' Adding 22 skips "or try again in about" and the space after it. For "... try
                    ' again in about 12 min", the slice is "12 " and the wait is 12 minutes. Any
                    ' parse failure falls back to 16 minutes.
                    ind1 = down.IndexOf("or try again in about") + 22
                    ind2 = down.IndexOf("min", ind1)

                    Dim xx As String = down.Substring(ind1, ind2 - ind1)
                    cas_do_zaciatku = CInt(xx)
                Catch ex As Exception
                    cas_do_zaciatku = 16
                End Try

                param(0) = cas_do_zaciatku.ToString & " min"
                param(1) = 65

                objHost.send_text_to_listbox(param(0), param(1), param(2))
                objHost.reconect(cas_do_zaciatku, mtab)
                Exit Sub

            ElseIf down.Contains("you have reached the limit for free users") Then
                ' This wording carries its minutes after "alternatively you can wait", and
                ' cakaci_cas extracts them. It returns 0 if no number is found there.
                objHost.reconect(cakaci_cas(down), mtab)
                Exit Sub
            End If

            ' IndexOf returns -1 when a marker is missing, so ind1 becomes 7 and ind3 becomes -3.
            ' These are the sentinel values tested next. The -2 moves back from method="post" past
            ' the space and the closing quote of the action URL.
            ind1 = down.IndexOf("action=") + 8
            ind3 = down.IndexOf("method=""post""") - 2

            If ind3 = -3 Or ind1 = 7 Then
                objHost.send_text_to_toolstrip("", 52, param(2))
                objHost.errorInPlugin(mtab)
                Exit Sub
            End If

            ' With "deafult", the form action is the link. Otherwise the named mirror is searched
            ' for, and the form action is used if server returns empty text.
            If mserver = "deafult" Then
                url1 = down.Substring(ind1, ind3 - ind1)
            Else
                url1 = server(down, mserver)
                If url1 = "" Then
                    url1 = down.Substring(ind1, ind3 - ind1)
                End If
            End If


            ' The countdown follows "var c=". cas_listka adds 5 seconds and this adds 1 more. For
            ' example, "var c=45;" yields 45 + 5 + 1 = 51. A page without the marker passes index
            ' 5 and yields 6.
            Dim i1 As Integer = cas_listka(down.IndexOf("var c=") + 6, down)

            i1 += 1

            objHost.set_Referer(url_next_posted, mtab)
            objHost.set_directLink(url1, "GET", mtab)
            objHost.start_download_directLink(i1, mtab)


        Catch ex2 As Threading.ThreadAbortException
            Exit Sub

        Catch ex As Exception

            ' Any other failure shows code 64, lists the message and any inner message, then hands
            ' the error to the host.
            objHost.send_text_to_toolstrip("", 64, mtab)
            objHost.send_text_to_listbox(ex.Message.ToString, -1, mtab)

            If ex.InnerException IsNot Nothing Then objHost.send_text_to_listbox(ex.InnerException.Message.ToString, -1, mtab)
            objHost.errorInPlugin(mtab)
        Finally
            wc.Dispose()
        End Try
    End Sub

#End Region

#Region "Rapidshare Premium Account"
    ''' <summary>
    ''' Premium download. It logs in to the premium zone, lists the remaining traffic, and carries
    ''' the session cookie into a non-redirecting request for the link. It then takes either the
    ''' redirect target or the link from the premium form as the direct link. Only the single
    ''' configured proxy is used here, not the proxy list.
    ''' </summary>
    Private Sub RapidPA()
        Dim wc As New WebClient()

        Try
            wc.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt)
            wc.Headers.Set(HttpRequestHeader.Accept, "*/*")
            wc.Headers.Set(HttpRequestHeader.AcceptLanguage, "en-us;q=0.5,en;q=0.3")

            Dim params, data, pom As String
            Dim iifds1, ind1, ind2 As Integer
            Dim url1, file_name As String
            Dim webreq As HttpWebRequest
            Dim webres As HttpWebResponse
            Dim reader1 As System.IO.Stream
            Dim reader As System.IO.StreamReader

            Dim proxy As New WebProxy()
            If mproxy Then
                proxy = New WebProxy(mproxy_url, mproxy_port)
                If mproxy_meno <> "" Then
                    proxy.Credentials = New NetworkCredential(mproxy_meno, mproxy_heslo)
                Else
                    proxy.UseDefaultCredentials = True
                End If
                objHost.send_text_to_listbox("proxy: " & mproxy_url & " : " & mproxy_port, -1, mtab)
            End If
            wc.Proxy = proxy

            url1 = murl

            Dim uri As New System.Uri(HtmlDecode(murl))
            file_name = Uri.UnescapeDataString(uri.Segments(uri.Segments.Length - 1))

            If file_name.ToLower.EndsWith(".html") Then file_name = file_name.Replace(".html", "")
            If file_name.ToLower.EndsWith(".htm") Then file_name = file_name.Replace(".htm", "")

            objHost.set_Filename(file_name, mtab)

            objHost.send_text_to_toolstrip(murl, 44, mtab)

            wc.Headers.Set(HttpRequestHeader.Referer, "https://ssl.rapidshare.com/premiumzone.html")
            wc.Headers.Set(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded")

            params = "uselandingpage=1&login=" & mpa_meno & "&password=" & mpa_heslo
            ' The login form is posted with the account name and password. The reply is checked
            ' for the known failure phrases before anything else is read.
            data = wc.UploadString("https://ssl.rapidshare.com/cgi-bin/premiumzone.cgi", params)

            If data.ToLower.Contains("spam protection activated") Then
                objHost.send_text_to_listbox("Spam protection activated", -1, mtab)
                ' Spam protection: wait 31 seconds with a countdown, then let the host reload the
                ' entry.
                pause(30)
                objHost.reload(mtab, 0)
                Exit Sub
            ElseIf data.ToLower.Contains("the account has been found, but the password is incorrect.") Then
                objHost.send_text_to_listbox("The Account has been found, but the password is incorrect.", -1, mtab)
                objHost.errorInPlugin(mtab)
                Exit Sub
            ElseIf data.ToLower.Contains("your premium account has not been found") Then
                objHost.send_text_to_listbox("Your Premium Account has not been found.", -1, mtab)
                objHost.errorInPlugin(mtab)
                Exit Sub
            End If

            Try
                ' Adding 10 skips "Math.ceil(". The number up to "/" is divided by 1000 and
                ' rounded by CInt, so 2500500 becomes 2500 (CInt rounds halves to even). The unit
                ' is the text between the next ">" and "<". Any parse failure skips the line
                ' silently.
                ind1 = data.IndexOf("Math.ceil") + 10
                ind2 = data.IndexOf("/", ind1)
                Dim trafic_left_unit As String
                Dim trafic_left As Integer = CInt(CInt(data.Substring(ind1, ind2 - ind1)) / 1000)
                ind1 = data.IndexOf(">", ind1) + 1
                ind2 = data.IndexOf("<", ind1)
                trafic_left_unit = " " & data.Substring(ind1, ind2 - ind1).Trim
                objHost.send_text_to_listbox("Traffic left: " & trafic_left & trafic_left_unit, -1, mtab)

            Catch ex As Exception

            End Try

            pom = ""
            Try
                ' Keeps only the first Set-Cookie header up to and including its first ";", which
                ' is the name=value pair; one with no ";" is kept whole. If there is no such header,
                ' pom stays empty, and the empty cookie is still sent and handed to the host.
                pom = wc.ResponseHeaders.GetValues("set-cookie")(0).ToString
                If pom.Contains(";") Then pom = pom.Remove(pom.IndexOf(";") + 1)
                wc.Headers.Set(HttpRequestHeader.Cookie, pom)
            Catch ex As Exception

            End Try

            iifds1 = 0
            webreq = CType(System.Net.WebRequest.Create(murl), HttpWebRequest)
            ' Redirects are not followed so a 302 can be caught below; its Location is taken as
            ' the direct link without loading the form page. The 3 second timeout applies to this
            ' request only.
            webreq.AllowAutoRedirect = False
            webreq.Accept = "*/*"
            webreq.UserAgent = mUsrAgnt
            webreq.KeepAlive = True
            webreq.Timeout = 3000
            webreq.Method = "GET"
            webreq.ContentType = ""
            webreq.Proxy = proxy
            webreq.Headers.Set(HttpRequestHeader.Cookie, pom)
            webres = CType(webreq.GetResponse, HttpWebResponse)
            reader1 = webres.GetResponseStream
            reader = New System.IO.StreamReader(reader1)
            data = reader.ReadToEnd()
            reader1.Close()
            reader.Close()

            ' A 302 Found means the link redirects straight to the file. Any other status is
            ' treated as a form page and parsed like the free flow.
            If webres.StatusCode = HttpStatusCode.Found Then
                url1 = webres.Headers.GetValues("Location")(0)
            Else
                ind1 = data.IndexOf("<form id=""ff""")
                If ind1 = -1 Then
                    If data.ToLower.Contains("the file could not be found") Then
                        objHost.send_text_to_toolstrip("", 45, mtab)
                        objHost.set_linkToRed(mtab, 0)
                        objHost.Next_Link(mtab)
                        Exit Sub
                    ElseIf data.ToLower.Contains("you have exceeded the download limit") Then
                        objHost.send_text_to_listbox("you have exceeded the download limit", -1, mtab)
                        objHost.errorInPlugin(mtab)
                        Exit Sub
                    ElseIf data.ToLower.Contains("sie haben heute das limit &uuml;berschritten") Then
                        objHost.send_text_to_listbox("you have exceeded the download limit", -1, mtab)
                        objHost.errorInPlugin(mtab)
                        Exit Sub
                    Else
                        objHost.send_text_to_listbox("", 46, mtab)
                        objHost.errorInPlugin(mtab)
                        Exit Sub
                    End If
                End If

                ind1 = data.IndexOf("action=", ind1) + 8
                ind2 = data.IndexOf("""", ind1)
                url1 = data.Substring(ind1, ind2 - ind1)

                wc.Headers.Set(HttpRequestHeader.ContentType, "application/x-www-form-urlencoded")
                ' The premium form is posted with the session cookie set on the WebClient earlier.
                ' The reply's "dlf" form holds the direct link, from its first "http" to the next
                ' double quote.
                data = wc.UploadString(url1, "dl.start=PREMIUM")

                ind1 = data.IndexOf("form name=""dlf""")
                ind1 = data.IndexOf("http", ind1)
                ind2 = data.IndexOf("""", ind1)

                If ind2 = -1 Or ind1 = -1 Then
                    objHost.send_text_to_toolstrip("", 52, mtab)
                    objHost.errorInPlugin(mtab)
                    Exit Sub
                End If

                If mserver = "deafult" Then
                    url1 = data.Substring(ind1, ind2 - ind1)
                Else
                    url1 = server(data, mserver)
                    If url1 = "" Then
                        url1 = data.Substring(ind1, ind2 - ind1)
                    End If
                End If
            End If

            ' The host gets the same cookie for the download request. The wait argument is the
            ' fixed 2 here, where the free flow passes the computed countdown.
            objHost.set_cookies(pom, mtab)
            objHost.set_directLink(url1, "GET", mtab)
            objHost.start_download_directLink(2, mtab)

        Catch ex2 As Threading.ThreadAbortException
            Exit Sub

        Catch ex As Exception
            objHost.send_text_to_toolstrip("", 64, mtab)
            objHost.send_text_to_listbox(ex.Message.ToString, -1, mtab)

            If ex.InnerException IsNot Nothing Then objHost.send_text_to_listbox(ex.InnerException.Message.ToString, -1, mtab)
            objHost.errorInPlugin(mtab)
        Finally
            wc.Dispose()
        End Try
    End Sub

#End Region

#Region "pomocne subroutiny"
    'subrutina na urcenie koho server nahradzuje
    Private Function server(ByVal s As String, ByVal ktory As String) As String
        Dim autoserv As String
        autoserv = ""

        Dim opt() As String = Split(s, "=")
        Dim str_up As Integer = opt.GetUpperBound(0)
        Dim i As Integer

        For i = 0 To str_up
            If opt(i).Contains(ktory & ".rapidshare") Then
                Dim n1, n2 As Integer

                n1 = opt(i).IndexOf("http")
                n2 = opt(i).IndexOf("'", n1)
                autoserv = opt(i).Substring(n1, n2 - n1)

                If autoserv.EndsWith("\") Then
                    autoserv = autoserv.Remove(autoserv.Length - 1)
                End If
                objHost.send_text_to_listbox("", 84, mtab)
                Return autoserv
            End If
        Next
        objHost.send_text_to_listbox("", 85, mtab)
        Return autoserv
    End Function

    ''' <summary>
    ''' Reads the free-user wait in minutes after "alternatively you can wait". Adding 26 skips
    ''' exactly that phrase. It tries a 4-character slice, then 3, then 2, keeping the first that
    ''' CInt accepts, and leaves 0 if none parse or the limit phrase is absent. The result is also
    ''' shown on the toolstrip with code 65.
    ''' </summary>
    Private Function cakaci_cas(ByVal stranka As String) As Integer
        Dim pos As Integer
        Dim s As String
        Dim cas_cakania As Integer

        cas_cakania = 0

        If stranka.Contains("you have reached the limit for free users") Then

            s = "you have reached the limit for free users"
            pos = stranka.IndexOf(s)
            pos = stranka.IndexOf("alternatively you can wait", pos) + 26
            Try
                s = stranka.Substring(pos, 4)
                cas_cakania = CInt(s)
            Catch
                Try
                    s = stranka.Substring(pos, 3)
                    cas_cakania = CInt(s)
                Catch
                    Try
                        s = stranka.Substring(pos, 2)
                        cas_cakania = CInt(s)
                    Catch
                    End Try
                End Try
            End Try

        End If

        objHost.send_text_to_toolstrip(cas_cakania.ToString & " min", 65, mtab)

        Return cas_cakania

    End Function

    ''' <summary>
    ''' Reads up to three characters at ind1 as a number of seconds, trying 3, then 2, then 1
    ''' characters until one parses, and adds 5. An ind1 of 5 means the caller's IndexOf found
    ''' nothing, so the result is 5. A digit-less slice also gives 5.
    ''' </summary>
    Private Function cas_listka(ByVal ind1 As Integer, ByVal down As String) As Integer
        Dim cas As Integer
        If ind1 = 5 Then
            cas = 0
        Else
            Try
                cas = CType(down.Substring(ind1, 3), Integer)
            Catch
                Try
                    cas = CType(down.Substring(ind1, 2), Integer)
                Catch
                    Try
                        cas = CType(down.Substring(ind1, 1), Integer)
                    Catch
                        cas = 0
                    End Try
                End Try
            End Try
        End If
        Return (cas + 5)

    End Function

#End Region

    ''' <summary>
    ''' Called with the host's error text for a failed direct link. It shows code 155, 156 or 157
    ''' for the known phrases, switching the list proxy on "already downloading". It then reloads
    ''' the entry and returns True for any string, even an unrecognised one. A non-string or Nothing
    ''' argument returns False without action.
    ''' </summary>
    Public Function FailedDwnlLink(ByVal o As Object) As Boolean Implements Iplugin.FailedDwnlLink
        If TypeOf o Is String Then
            Dim msg As String = o.ToString
            If msg.ToLower.Contains("the download session has expired") Then
                objHost.send_text_to_toolstrip("", 155, mtab)
            ElseIf msg.ToLower.Contains("is already downloading a file") Then
                objHost.send_text_to_toolstrip("", 156, mtab)
                If mproxy_list Then
                    objHost.changeProxylist(mtab)
                End If
            ElseIf msg.ToLower.Contains("please check, if your browser supports javascript") Then
                objHost.send_text_to_toolstrip("", 157, mtab)
            End If
            objHost.reload(mtab, 0)
            Return True
        End If
        Return False
    End Function

End Class
