''' <summary>
''' Declares what a plugin implements: Initialize receives the Ihost it can call back into, and
''' run_plugin takes an Integer. Settings such as url, user agent, proxy and OCR options are
''' read-write properties, while supportedServers can only be read and tab only written.
''' </summary>
Public Interface Iplugin

    Sub run_plugin(ByVal plugin As Integer)

    Sub Initialize(ByVal objHost As Ihost)
    ReadOnly Property supportedServers() As String
    WriteOnly Property tab() As Integer
    Property url() As String
    Property UsrAgnt() As String
    Property PA_meno() As String
    Property PA_heslo() As String
    Property special() As Object
    Property proxy_list_use() As Boolean
    Property proxy_use() As Boolean
    Property proxy_url() As String
    Property proxy_port() As Integer
    Property proxy_meno() As String
    Property proxy_heslo() As String


    Property ocr_dvk() As Boolean
    Property ocr() As Boolean
    Property ocr_manual() As Boolean
    Property ocr_pokus() As Integer

    Property Nick_Dvk() As String
    Property Pass_dvk() As String

    Property Points_dvk() As Integer

    Function FailedDwnlLink(ByVal o As Object) As Boolean
End Interface
