''' <summary>
''' mono ExampleHost.exe [-out DIR] [-mode N] [-user U -pass P] [-special S] [-ua AGENT]
'''     [-proxy [user:pw@]host:port] [-proxylist entry,entry...] [-plugins DIR] LINK
''' </summary>
Module Program
    ''' <summary>
    ''' Reads options as flag and value pairs and takes the last argument as the link; returns 0
    ''' when a file was saved, 1 when not, and 2 for an unknown option or a missing value.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim host As New Host
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        For i = 0 To args.Length - 2 Step 2
            Dim value = args(i + 1)
            Select Case args(i)
                Case "-out" : host.OutputDir = value
                Case "-mode" : host.Mode = CInt(value)
                Case "-user" : host.User = value
                Case "-pass" : host.Pass = value
                Case "-special" : host.Special = value
                Case "-ua" : host.UserAgent = value
                Case "-proxy" : host.Proxy = value
                Case "-proxylist" : host.ProxyList.AddRange(value.Split(","c))
                Case "-plugins" : folder = value
                Case Else
                    Console.WriteLine("unknown option " & args(i))
                    Return 2
            End Select
        Next
        ' An even count means the link or a value is missing; "-out d LINK" has 3 arguments, so
        ' the loop stops after i = 0 and LINK is the link.
        If args.Length Mod 2 = 0 Then
            Console.WriteLine("usage: ExampleHost.exe [options] LINK")
            Return 2
        End If
        host.LoadPlugins(folder)
        Return If(host.Run(args(args.Length - 1)), 0, 1)
    End Function
End Module
