''' <summary>
''' Message codes that the plug-ins pass to send_text_to_listbox and send_text_to_toolstrip; the
''' host turns each code into its text.
''' </summary>
Public Class Cls_SharedV
    Public Enum MessType
        ''' <summary>The text passed is shown as it is.</summary>
        Ok = -1
        ''' <summary>The link being resolved.</summary>
        Url = 44
        ''' <summary>Failure in the plug-in.</summary>
        Warning = 64
        ''' <summary>File not found.</summary>
        NoFile = 136
    End Enum
End Class
