' Turns one link into a started download by driving the host through a fixed sequence of calls.
' The host first sets the plain properties: url, tab, UsrAgnt and the proxy fields. It then calls
' run_plugin, which runs runMe once. runMe fetches the page, through the proxy chosen from those
' fields, and checks whether the file is gone. If the file exists, it cuts the direct link out of
' the HTML and takes the file name and id from the link's path. It then hands link, referer and
' POST body to the host before asking it to start the download.
Imports Interfaces
Imports System.Net
Imports System.Threading

Public Class dataup
    Implements Iplugin

    ''' <summary>
    ''' Set only by Initialize, so Initialize must be called before run_plugin or every host call in
    ''' runMe fails on Nothing.
    ''' </summary>
    Private objHost As Ihost
    Public ReadOnly Property supportedServers As String Implements Iplugin.supportedServers
        Get
            Return "dataup.de"
        End Get
    End Property

    Public Sub Initialize(ByVal Host As Interfaces.Ihost) Implements Interfaces.Iplugin.Initialize
        objHost = Host
    End Sub

    Private mnick_dvk As String
    Public Property Nick_Dvk As String Implements Iplugin.Nick_Dvk
        Get
            Return mnick_dvk
        End Get
        Set(ByVal value As String)
            mnick_dvk = value
        End Set
    End Property


    Private mocr As Boolean
    Public Property ocr As Boolean Implements Iplugin.ocr
        Get
            Return mocr
        End Get
        Set(ByVal value As Boolean)
            mocr = value
        End Set
    End Property

    Private mocr_dvk As Boolean
    Public Property ocr_dvk As Boolean Implements Iplugin.ocr_dvk
        Get
            Return mocr_dvk
        End Get
        Set(ByVal value As Boolean)
            mocr_dvk = value
        End Set
    End Property

    Private mocr_manual As Boolean
    Public Property ocr_manual As Boolean Implements Iplugin.ocr_manual
        Get
            Return mocr_manual
        End Get
        Set(ByVal value As Boolean)
            mocr_manual = value
        End Set
    End Property


    Private mocrpokus As Integer
    Public Property ocr_pokus As Integer Implements Iplugin.ocr_pokus
        Get
            Return mocrpokus
        End Get
        Set(ByVal value As Integer)
            mocrpokus = value
        End Set
    End Property

    Private mpa_heslo As String
    Public Property PA_heslo As String Implements Iplugin.PA_heslo
        Get
            Return mpa_heslo
        End Get
        Set(ByVal value As String)
            mpa_heslo = value
        End Set
    End Property

    Private mpa_meno As String
    Public Property PA_meno As String Implements Iplugin.PA_meno
        Get
            Return mpa_meno
        End Get
        Set(ByVal value As String)
            mpa_meno = value
        End Set
    End Property

    Private mpass_dvk As String
    Public Property Pass_dvk As String Implements Iplugin.Pass_dvk
        Get
            Return mpass_dvk
        End Get
        Set(ByVal value As String)
            mpass_dvk = value
        End Set
    End Property

    Private mpoints_dvk As Integer
    Public Property Points_dvk As Integer Implements Iplugin.Points_dvk
        Get
            Return mpoints_dvk
        End Get
        Set(ByVal value As Integer)
            mpoints_dvk = value
        End Set
    End Property

    Private mproxy_heslo As String
    Public Property proxy_heslo As String Implements Iplugin.proxy_heslo
        Get
            Return mproxy_heslo
        End Get
        Set(ByVal value As String)
            mproxy_heslo = value
        End Set
    End Property

    Private mproxy_list As Boolean
    Public Property proxy_list_use As Boolean Implements Iplugin.proxy_list_use
        Get
            Return mproxy_list
        End Get
        Set(ByVal value As Boolean)
            mproxy_list = value
        End Set
    End Property

    Private mproxy_meno As String
    Public Property proxy_meno As String Implements Iplugin.proxy_meno
        Get
            Return mproxy_meno
        End Get
        Set(ByVal value As String)
            mproxy_meno = value
        End Set
    End Property

    Private mproxy_port As Integer
    Public Property proxy_port As Integer Implements Iplugin.proxy_port
        Get
            Return mproxy_port
        End Get
        Set(ByVal value As Integer)
            mproxy_port = value
        End Set
    End Property

    Private mproxy_url As String
    Public Property proxy_url As String Implements Iplugin.proxy_url
        Get
            Return mproxy_url
        End Get
        Set(ByVal value As String)
            mproxy_url = value
        End Set
    End Property

    Private mproxy As Boolean
    Public Property proxy_use As Boolean Implements Iplugin.proxy_use
        Get
            Return mproxy
        End Get
        Set(ByVal value As Boolean)
            mproxy = value
        End Set
    End Property

    Private mspecial As String
    Public Property special As Object Implements Iplugin.special
        Get
            Return mspecial
        End Get
        Set(ByVal value As Object)
            ' The object is stored as its ToString text, so the getter returns a String, not the
            ' object that was assigned.
            mspecial = value.ToString
        End Set
    End Property


    Private mtab As Integer
    Public WriteOnly Property tab As Integer Implements Iplugin.tab
        Set(ByVal value As Integer)
            ' Write-only index that runMe passes to every host call, so that messages, file name
            ' and link state all land on the same download row.
            mtab = value
        End Set
    End Property

    Private murl As String
    Public Property url As String Implements Iplugin.url
        Get
            Return murl
        End Get
        Set(ByVal value As String)
            murl = value
        End Set
    End Property

    Private mUsrAgnt As String
    Public Property UsrAgnt As String Implements Iplugin.UsrAgnt
        Get
            Return mUsrAgnt
        End Get
        Set(ByVal value As String)
            mUsrAgnt = value
        End Set
    End Property


    Public Function FailedDwnlLink(ByVal o As Object) As Boolean Implements Iplugin.FailedDwnlLink
        ' Always answers False, whatever object is passed.
        Return False
    End Function

    Public Sub run_plugin(ByVal plugin As Integer) Implements Iplugin.run_plugin
        runMe()
    End Sub

    ''' <summary>
    ''' Runs synchronously on the caller's thread. Every outcome (missing file, started download or
    ''' error) is reported to the host through mtab rather than returned.
    ''' </summary>
    Private Sub runMe()

        Dim wReq As New WebClient

        wReq.Headers.Set(HttpRequestHeader.UserAgent, mUsrAgnt)
        wReq.Headers.Set(HttpRequestHeader.Accept, "text/html, application/xml, application/xhtml+xml, image/png, image/jpeg, image/gif, image/x-xbitmap, */*")
        wReq.Headers.Set(HttpRequestHeader.AcceptLanguage, "en")


        ' When neither proxy option is on, this address-less WebProxy is what gets assigned, so
        ' the request goes out directly.
        Dim proxy As New WebProxy


        Try
        If mproxy_list Then
            ' The host-supplied list entry is either "host:port" or "user:pw@host:port". The user
            ' part is split at the first colon and the host part at its colon.
            Dim ppomoc = CType(objHost.get_value(4, mtab), String)
            Dim ip_port() As String

            If ppomoc.Contains("@") Then
                Dim pom_proxy = ppomoc.Split("@")

                Dim heslo_def = pom_proxy(0).Split(":")
                ip_port = pom_proxy(1).Split(":")

                ' For "user:pw@host:3128", pom_proxy is {"user:pw", "host:3128"}, giving a proxy at
                ' host port 3128 with credentials user / pw.
                proxy = New WebProxy(ip_port(0), CType(ip_port(1), Integer))
                proxy.Credentials = New NetworkCredential(heslo_def(0), heslo_def(1))

            Else
                ip_port = ppomoc.Split(":")
                proxy = New WebProxy(ip_port(0), CType(ip_port(1), Integer))
                proxy.UseDefaultCredentials = True
            End If

            objHost.send_text_to_listbox("proxy: " & ip_port(0) & " : " & ip_port(1), Cls_SharedV.MessType.Ok, mtab)

        Else

            ' The proxy list takes precedence. The single configured proxy is used only when
            ' proxy_list_use is off and proxy_use is on.
            If mproxy Then
                proxy = New WebProxy(mproxy_url, mproxy_port)

                ' An empty user name means no explicit login, so the current Windows credentials
                ' are offered instead.
                If mproxy_meno <> "" Then
                    proxy.Credentials = New NetworkCredential(mproxy_meno, mproxy_heslo)

                Else
                    proxy.UseDefaultCredentials = True

                End If


                objHost.send_text_to_listbox("proxy: " & mproxy_url & " : " & CStr(mproxy_port), Cls_SharedV.MessType.Ok, mtab)

            End If
        End If

        wReq.Proxy = proxy

            objHost.send_text_to_listbox(Me.url, Cls_SharedV.MessType.Url, mtab)
            Dim html_f As String = ""


            ' Uses the url property, which reads the same field murl that is parsed below.
            html_f = wReq.DownloadString(url)

            ' The site's "no download" message is matched case-insensitively. The link is then
            ' marked red and the host moves to the next link without reaching the parsing steps.
            If html_f.ToLower.Contains("there was no download at this link") Then

                objHost.send_text_to_listbox("", Cls_SharedV.MessType.NoFile, mtab)
                objHost.set_linkToRed(mtab, 0)
                objHost.Next_Link(mtab)
                Exit Sub
            End If
            ' The search position is found in a lowercased copy and then used on the original
            ' text, relying on both having the same length.
            Dim pos As Integer = html_f.ToLower.IndexOf("dl_button")
            Dim pom_pos As String

            Do
                pos -= 1
                pom_pos = html_f.Substring(pos, 4)
            Loop Until pom_pos = "http"


            Dim pos2 As Integer = html_f.ToLower.IndexOf("""", pos)

            Dim direct_link As String = html_f.Substring(pos, pos2 - pos)


            ' For a link whose path is /12345/file.zip, Segments is {"/", "12345/", "file.zip"}.
            ' The last segment, file.zip, becomes the file name.
            Dim pom As Uri = New Uri(murl)
            Dim pom2 = pom.Segments
            Dim dalsi_pom = pom2(pom2.Length - 1)
            Dim filename As String = dalsi_pom
            objHost.set_Filename(filename, mtab)


            ' The second segment with its slash removed is the file id. The example yields
            ' "referer=&fileid=12345".
            Dim post As String = "referer=&fileid=" & pom2(1).Replace("/", "")

            ' Link, referer and POST body are all registered on the row before
            ' start_download_directLink, which reads them when the download begins.
            objHost.set_directLink(direct_link, "POST", mtab)
            objHost.set_Referer(murl, mtab)
            objHost.set_Postdata(post, mtab)

            ' The meaning of the first argument is defined by the host and not by this code.
            objHost.start_download_directLink(10, mtab)



       
        Catch ex As Threading.ThreadAbortException


        Catch ex As Exception

            ' Any fetch or parse failure, including an index or substring error from the scan
            ' above, is shown with its inner message and reported as a plugin error. An aborted
            ' thread is caught separately and reports nothing.
            objHost.send_text_to_toolstrip("", Cls_SharedV.MessType.Warning, mtab)

            objHost.send_text_to_listbox(ex.Message.ToString, Cls_SharedV.MessType.Ok, mtab)
            If Not ex.InnerException Is Nothing Then
                objHost.send_text_to_listbox(ex.InnerException.Message.ToString, Cls_SharedV.MessType.Ok, mtab)
            End If
            objHost.errorInPlugin(mtab)


        Finally
            ' The WebClient is disposed on every path, including the early Exit Sub for a missing
            ' file.
            wReq.Dispose()

        End Try
    End Sub
End Class
