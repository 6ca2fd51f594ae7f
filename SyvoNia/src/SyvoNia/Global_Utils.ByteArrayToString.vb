Namespace SyvoNia
Partial Module Global_Utils
    ' The first len bytes as text, read as the plain (non-SSL) web read does.
    Public Function ByteArrayToString(bytes() As Byte, len As Integer) As String
        Return System.Text.Encoding.UTF8.GetString(bytes, 0, len)
    End Function
End Module
End Namespace
