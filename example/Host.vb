' Stands in for a download manager's host so plug-ins can be run and checked outside it.
' LoadPlugins collects plug-in types from DLLs, Pick matches a link's server against them, and Run
' copies the settings into the chosen plug-in and runs it in passes. The plug-in talks back only
' through the Ihost callbacks, each logged by Say; the set_ calls store what the host's own
' Download later uses. The field pending carries each pass's outcome back to Run: finished, run
' again, or fetch the direct link. get_value hands out ProxyList entries in turn, and the download
' goes through the same entry.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports Interfaces

''' <summary>
''' The download manager's part: picks the plug-in for a link, runs it, prints every call it makes
''' and downloads the direct link it hands over.
''' </summary>
Public Class Host
    Implements Ihost

    ''' <summary>
    ''' Filled by LoadPlugins in file and type order; Pick takes the first type whose servers match,
    ''' so this order decides between overlapping plug-ins.
    ''' </summary>
    Public Plugins As New List(Of Type)
    Public OutputDir As String = "."
    Public Mode, Tab As Integer
    Public UserAgent As String = "Mozilla/5.0"
    Public User, Pass As String
    Public Special As Object = "deafult"
    ''' <summary>Fixed proxy, "[user:pw@]host:port".</summary>
    Public Proxy As String
    ''' <summary>
    ''' When not empty, get_value hands out its entries in turn and UsedProxy prefers the current
    ''' entry over Proxy.
    ''' </summary>
    Public ProxyList As New List(Of String)
    ''' <summary>
    ''' Caps the passes of one Run; a plug-in that keeps asking to reload ends with False after this
    ''' many.
    ''' </summary>
    Public MaxRuns As Integer = 3
    ''' <summary>
    ''' Say appends every callback and host step here and the host never clears it, so it spans
    ''' several Run calls unless the caller clears it.
    ''' </summary>
    Public Calls As New List(Of String)
    Public SavedFile As String

    Private plugin As Iplugin
    ''' <summary>
    ''' -1 means no entry handed out yet; it is kept across Run calls, so a second Run continues the
    ''' rotation where the first stopped.
    ''' </summary>
    Private proxyIndex As Integer = -1
    ''' <summary>
    ''' pending is "", "end", "again" or "download"; the other fields hold what the plug-in set and
    ''' keep their values between passes and Run calls until it sets them again.
    ''' </summary>
    Private pending, fileName, directLink, method, postData, cookies, referer As String

    Private Sub Say(ByVal text As String)
        Calls.Add(text)
        Console.WriteLine(text)
    End Sub

    Public Sub LoadPlugins(ByVal folder As String)
        For Each f In Directory.GetFiles(folder, "*.dll")
            ' Assemblies whose types fail to load, or that are not .NET images, are skipped; any
            ' other exception leaves this method.
            Try
                For Each t In Assembly.LoadFrom(f).GetTypes()
                    If GetType(Iplugin).IsAssignableFrom(t) AndAlso t.IsClass AndAlso Not t.IsAbstract Then Plugins.Add(t)
                Next
            Catch ex As Exception When TypeOf ex Is ReflectionTypeLoadException OrElse TypeOf ex Is BadImageFormatException
            End Try
        Next
    End Sub

    Public Function Pick(ByVal link As String) As Iplugin
        Dim server = New Uri(link).Host.ToLower
        If server.StartsWith("www.") Then server = server.Substring(4)
        For Each t In Plugins
            ' A fresh instance is made for each type tried, and the one that matches is the
            ' instance Run configures.
            Dim p = CType(Activator.CreateInstance(t), Iplugin)
            If p.supportedServers.ToLower.Split(","c).Any(Function(s) s.Trim = server) Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>Runs the link through its plug-in; True when the file was saved.</summary>
    Public Function Run(ByVal link As String) As Boolean
        plugin = Pick(link)
        If plugin Is Nothing Then
            Say("no plug-in for " & link)
            Return False
        End If
        Say("plug-in " & plugin.GetType.FullName)
        plugin.url = link
        plugin.tab = Tab
        plugin.UsrAgnt = UserAgent
        plugin.PA_meno = User
        plugin.PA_heslo = Pass
        plugin.special = Special
        ' The list and the fixed proxy are flagged independently; only the fixed one is parsed
        ' here, and list entries reach the plug-in through get_value.
        plugin.proxy_list_use = ProxyList.Count > 0
        plugin.proxy_use = Not String.IsNullOrEmpty(Proxy)
        If plugin.proxy_use Then
            Dim p = ParseProxy(Proxy)
            plugin.proxy_url = p(2)
            plugin.proxy_port = CInt(p(3))
            plugin.proxy_meno = p(0)
            plugin.proxy_heslo = p(1)
        End If
        plugin.Initialize(Me)
        ' Each pass clears pending, runs the plug-in, then acts on the last callback that set it:
        ' "download" fetches the direct link, "again" loops, and anything else ends the run with
        ' False.
        For i = 1 To MaxRuns
            pending = ""
            plugin.run_plugin(Mode)
            If pending = "download" Then
                Dim page = Download()
                ' Nothing means no page came back: either the file was saved or a WebException was
                ' logged, and SavedFile tells which.
                If page Is Nothing Then Return SavedFile IsNot Nothing
                ' A text page came instead of the file; if the plug-in answers it with reload or
                ' changeProxylist, pending becomes "again" and the loop goes on.
                Say("FailedDwnlLink " & plugin.FailedDwnlLink(page))
            End If
            If pending <> "again" Then Return False
        Next
        Return False
    End Function

    ''' <summary>"user:pw@host:port" or "host:port" as {user, pw, host, port}.</summary>
    Private Shared Function ParseProxy(ByVal entry As String) As String()
        Dim cred = If(entry.Contains("@"), entry.Split("@"c)(0).Split(":"c), {"", ""})
        Dim address = entry.Substring(entry.IndexOf("@"c) + 1).Split(":"c)
        Return {cred(0), cred(1), address(0), address(1)}
    End Function

    ''' <summary>The proxy the plug-in was handed last, or the system's default one.</summary>
    Private Function UsedProxy() As IWebProxy
        ' Math.Max maps the initial -1 to the first entry, so a download before any get_value call
        ' still goes through the list.
        Dim entry = If(ProxyList.Count > 0, ProxyList(Math.Max(proxyIndex, 0)), Proxy)
        ' With no list and no fixed proxy, the request uses the process-wide default proxy.
        If String.IsNullOrEmpty(entry) Then Return WebRequest.DefaultWebProxy
        Dim p = ParseProxy(entry)
        Dim result As New WebProxy(p(2), CInt(p(3)))
        If p(0) <> "" Then result.Credentials = New NetworkCredential(p(0), p(1))
        Return result
    End Function

    ''' <summary>Saves the direct link's file; returns the page's text when a page comes instead.</summary>
    Private Function Download() As String
        SavedFile = Nothing
        Try
            Dim req = CType(WebRequest.Create(directLink), HttpWebRequest)
            req.Method = If(method, "GET")
            req.UserAgent = UserAgent
            req.Proxy = UsedProxy()
            If Not String.IsNullOrEmpty(referer) Then req.Referer = referer
            If Not String.IsNullOrEmpty(cookies) Then req.Headers.Add(HttpRequestHeader.Cookie, cookies)
            If req.Method = "POST" Then
                Dim data = System.Text.Encoding.ASCII.GetBytes(If(postData, ""))
                req.ContentType = "application/x-www-form-urlencoded"
                Using s = req.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
            End If
            Using resp = req.GetResponse(), s = resp.GetResponseStream()
                ' A text/ content type counts as an error page: its body is returned for
                ' FailedDwnlLink and nothing is saved.
                If resp.ContentType.StartsWith("text/") Then Return New StreamReader(s).ReadToEnd()
                Directory.CreateDirectory(OutputDir)
                ' The file goes into OutputDir, created first if missing, under the name from
                ' set_Filename.
                Dim target = Path.Combine(OutputDir, fileName)
                Using f = File.Create(target)
                    s.CopyTo(f)
                End Using
                SavedFile = target
            End Using
            Say("saved " & SavedFile)
        Catch ex As WebException
            Say("download failed: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets pending to "end", which Again and start_download_directLink then leave alone, so a
    ''' later call in the same pass cannot revive the run.
    ''' </summary>
    Private Sub Finish(ByVal text As String)
        Say(text)
        pending = "end"
    End Sub

    Private Sub Again(ByVal text As String, ByVal seconds As Integer)
        Say(text)
        If pending = "end" Then Return
        pending = "again"
        Threading.Thread.Sleep(seconds * 1000)
    End Sub

    Public Function get_value(ByVal index As Integer, ByVal tab As Integer) As Object Implements Ihost.get_value
        ' Only index 4 is answered, with the next ProxyList entry; with two entries the index goes
        ' -1, 0, 1, 0, so successive calls alternate.
        If index <> 4 OrElse ProxyList.Count = 0 Then Return Nothing
        proxyIndex = (proxyIndex + 1) Mod ProxyList.Count
        Say("get_value 4 -> " & ProxyList(proxyIndex))
        Return ProxyList(proxyIndex)
    End Function

    ''' <summary>
    ''' Always answers with an empty code; no image is shown.
    ''' </summary>
    Public Function OcrWindow(ByVal code As String, ByVal images As Image, ByVal tab As Integer, Optional ByVal mesage As String = "") As String Implements Ihost.OcrWindow
        Say("OcrWindow " & code & " " & mesage)
        Return ""
    End Function

    Public Sub send_text_to_listbox(ByVal s As String, ByVal index As Integer, ByVal tab As Integer) Implements Ihost.send_text_to_listbox
        Say("listbox " & index & " " & s)
    End Sub

    Public Sub send_text_to_toolstrip(ByVal s As String, ByVal index As Integer, ByVal tab As Integer) Implements Ihost.send_text_to_toolstrip
        Say("toolstrip " & index & " " & s)
    End Sub

    Public Sub send_Ocr_image(ByVal i As Image, ByVal tab As Integer) Implements Ihost.send_Ocr_image
        Say("send_Ocr_image")
    End Sub

    Public Sub send_text_to_notify(ByVal s As String, ByVal indx As Integer) Implements Ihost.send_text_to_notify
        Say("notify " & indx & " " & s)
    End Sub

    Public Sub set_Postdata(ByVal data As String, ByVal tab As Integer) Implements Ihost.set_Postdata
        postData = data
        Say("set_Postdata " & data)
    End Sub

    Public Sub set_directLink(ByVal link As String, ByVal Http_metod As String, ByVal tab As Integer) Implements Ihost.set_directLink
        directLink = link
        method = Http_metod
        Say("set_directLink " & Http_metod & " " & link)
    End Sub

    Public Sub set_Filename(ByVal name As String, ByVal tab As Integer) Implements Ihost.set_Filename
        fileName = name
        Say("set_Filename " & name)
    End Sub

    Public Sub set_cookies(ByVal cookies As String, ByVal tab As Integer) Implements Ihost.set_cookies
        Me.cookies = cookies
        Say("set_cookies " & cookies)
    End Sub

    Public Sub set_Referer(ByVal referrer As String, ByVal tab As Integer) Implements Ihost.set_Referer
        referer = referrer
        Say("set_Referer " & referrer)
    End Sub

    Public Sub set_linkToRed(ByVal tab As Integer, Optional ByVal index As Integer = 0) Implements Ihost.set_linkToRed
        Finish("set_linkToRed " & index)
    End Sub

    Public Sub set_OcrCode(ByVal code As String, ByVal tab As Integer) Implements Ihost.set_OcrCode
        Say("set_OcrCode " & code)
    End Sub

    Public Sub set_velkostSubora(ByVal velkost As String, ByVal tab As Integer) Implements Ihost.set_velkostSubora
        Say("set_velkostSubora " & velkost)
    End Sub

    Public Sub start_download_directLink(ByVal timeToDownload As Integer, ByVal tab As Integer) Implements Ihost.start_download_directLink
        Say("start_download_directLink " & timeToDownload)
        If pending = "end" Then Return
        pending = "download"
        ' Sleeps for the plug-in's countdown; Download only runs after run_plugin returns.
        Threading.Thread.Sleep(timeToDownload * 1000)
    End Sub

    Public Sub Next_Link(ByVal tab As Integer) Implements Ihost.Next_Link
        Finish("Next_Link")
    End Sub

    Public Sub errorInPlugin(ByVal tab As Integer) Implements Ihost.errorInPlugin
        Finish("errorInPlugin")
    End Sub

    Public Sub reload(ByVal tab As Integer, Optional ByVal setWaitTime As Integer = 0) Implements Ihost.reload
        Again("reload " & setWaitTime, setWaitTime)
    End Sub

    Public Sub reconect(ByVal waittime As Integer, ByVal mtab As Integer) Implements Ihost.reconect
        Finish("reconect " & waittime)
    End Sub

    Public Sub changeProxylist(ByVal mtab As Integer) Implements Ihost.changeProxylist
        Again("changeProxylist", 0)
    End Sub
End Class
