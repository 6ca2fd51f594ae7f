Imports System.Threading
Imports SyvoNia

Namespace Scheduler
    Partial Public Class hsapplication

        ''' <summary>
        ''' host is the whole address. The page comes back as text (tags stripped when asked), or
        ''' "ERROR: ..." text, the way GetURLEx fetches it.
        ''' </summary>
        Private Function GetURLIEReal(host As String, strip_tags As Boolean) As String
            Dim wr As New clsWebRetrieval()
            wr.Host = host
            wr.WebPage = ""
            wr.Strip_Tags = strip_tags
            wr.GetURL()
            Do
                SyvoNia.Global_Utils.Application.DoEvents()
                Thread.Sleep(10)
            Loop While wr.Finished = False
            Return CStr(wr.ReturnValue)
        End Function

        ''' <summary>
        ''' Downloads host_str &amp; page as bytes; a filename saves them there. as_image gives the
        ''' picture as an Image; otherwise "" once saved. A failure gives its "ERROR: ..." text.
        ''' </summary>
        Private Function GetURLImageReal(host_str As String, page As String, port As Integer, as_image As Boolean, filename As String) As Object
            Dim wr As New clsWebRetrieval()
            wr.Host = host_str
            wr.WebPage = If(page, "")
            wr.Port = port
            wr.ByteArray = True
            wr.FileName = If(filename, "")
            wr.GetURL()
            Do
                SyvoNia.Global_Utils.Application.DoEvents()
                Thread.Sleep(10)
            Loop While wr.Finished = False
            Dim data As Byte() = TryCast(wr.ReturnValue, Byte())
            If data Is Nothing Then Return wr.ReturnValue
            If Not as_image Then Return ""
            Try
                Return System.Drawing.Image.FromStream(New IO.MemoryStream(data))
            Catch ex As Exception
                Return "ERROR: " & ex.Message
            End Try
        End Function

    End Class
End Namespace
