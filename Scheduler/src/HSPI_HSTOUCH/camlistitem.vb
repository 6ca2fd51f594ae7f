' Holds two string fields that start as empty strings rather than Nothing.
Namespace HSPI_HSTOUCH
    Public Class camlistitem
        Inherits Object
        Public cam_name As String = ""
        Public cam_mac As String = ""
    End Class
End Namespace
