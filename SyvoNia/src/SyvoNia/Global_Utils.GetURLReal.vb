Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>
    ''' Fetches host_str &amp; page on the calling thread (GetURLHelper's worker) through clsWebRetrieval and
    ''' gives the page as text, decoded as UTF-8 when UTF8 is set, else with the default code page;
    ''' tags stripped when asked. A failure gives clsWebRetrieval's "ERROR: ..." text.
    ''' </summary>
    Public Function GetURLReal(ByVal host_str As String, ByVal page As String, ByVal strip_tags As Boolean, ByVal port As Integer, Optional ByVal UTF8 As Boolean = False) As String
        Dim wr As New clsWebRetrieval()
        wr.Host = host_str
        wr.WebPage = If(page, "")
        wr.Port = port
        wr.ByteArray = True
        Dim r As Object = wr.WebRetrieval_Real()
        Dim data As Byte() = TryCast(r, Byte())
        If data Is Nothing Then Return If(r Is Nothing, "", r.ToString)
        Dim s As String = If(UTF8, System.Text.Encoding.UTF8.GetString(data), System.Text.Encoding.Default.GetString(data))
        If strip_tags Then s = StripTags(s)
        Return s
    End Function

End Module
End Namespace
