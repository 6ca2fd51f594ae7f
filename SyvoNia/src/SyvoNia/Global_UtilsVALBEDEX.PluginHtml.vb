Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
    Partial Public Class functions
        ''' <summary>
        ''' The plug-in page html that plugwrapper.html shows; set before that page is built.
        ''' </summary>
        Public Shared Property plugin_html As String
            Get
                Return _plugin_html
            End Get
            Set(value As String)
                _plugin_html = value
            End Set
        End Property

        Public Shared Property plugwrapper_pluginid As String
            Get
                Return _plugwrapper_pluginid
            End Get
            Set(value As String)
                _plugwrapper_pluginid = value
            End Set
        End Property
    End Class
End Module
End Namespace
