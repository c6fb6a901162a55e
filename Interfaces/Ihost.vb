' Declares the callbacks a host offers to plugins. They cover reading values, showing OCR images
' and prompts, and sending text to listbox, toolstrip and notify targets. They also set request
' details such as post data, cookies, referer, file name and direct link, and control downloads,
' reloads, reconnects and proxy list changes. Every member except send_text_to_notify takes a tab
' or mtab integer.
Imports System.Drawing
Public Interface Ihost
    Function get_value(ByVal index As Integer, ByVal tab As Integer) As Object
    ''' <summary>
    ''' OcrWindow takes a code, an image and the tab and returns a String; mesage is optional.
    ''' </summary>
    Function OcrWindow(ByVal code As String, ByVal images As Image, ByVal tab As Integer, Optional ByVal mesage As String = "") As String
    Sub send_text_to_listbox(ByVal s As String, ByVal index As Integer, ByVal tab As Integer)
    Sub send_text_to_toolstrip(ByVal s As String, ByVal index As Integer, ByVal tab As Integer)
    Sub send_Ocr_image(ByVal i As Image, ByVal tab As Integer)
    Sub send_text_to_notify(ByVal s As String, ByVal indx As Integer)
    Sub set_Postdata(ByVal data As String, ByVal tab As Integer)
    Sub set_directLink(ByVal link As String, ByVal Http_metod As String, ByVal tab As Integer)
    Sub set_Filename(ByVal name As String, ByVal tab As Integer)
    Sub set_cookies(ByVal cookies As String, ByVal tab As Integer)
    Sub set_Referer(ByVal referrer As String, ByVal tab As Integer)
    ''' <summary>
    ''' index is optional and is 0 when omitted.
    ''' </summary>
    Sub set_linkToRed(ByVal tab As Integer, Optional ByVal index As Integer = 0)
    Sub set_OcrCode(ByVal code As String, ByVal tab As Integer)
    Sub set_velkostSubora(ByVal velkost As String, ByVal tab As Integer)
    Sub start_download_directLink(ByVal timeToDownload As Integer, ByVal tab As Integer)
    Sub Next_Link(ByVal tab As Integer)
    Sub errorInPlugin(ByVal tab As Integer)
    ''' <summary>
    ''' setWaitTime is optional and is 0 when omitted.
    ''' </summary>
    Sub reload(ByVal tab As Integer, Optional ByVal setWaitTime As Integer = 0)
    Sub reconect(ByVal waittime As Integer, ByVal mtab As Integer)
    Sub changeProxylist(ByVal mtab As Integer)
End Interface
