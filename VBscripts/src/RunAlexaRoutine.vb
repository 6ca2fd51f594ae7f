Imports System.Net
Imports HomeSeer
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports Scheduler

Public Class RunAlexaRoutine

    Public Function Main(ByVal Parms As Object) As String
        Try
            Dim response As String
            Dim AccessToken As String = "YOUR_VOICEMONKEY_TOKEN"
            Dim boilerplate As String = "https://api-v2.voicemonkey.io/trigger?token="
            Dim TheDevice As String = Parms.ToString.ToLower.Trim
            Dim TheRequest As String = boilerplate & AccessToken & "&device=" & TheDevice

            response = WebRequest(TheRequest)
            If Not response.Contains("success") Then
                valbedex.WriteLog(ELogType.Error, "Bad return from WebRequest:", "RunAlexaRoutine")
                valbedex.WriteLog(ELogType.Error, "   " & response, "RunAlexaRoutine")
            End If


        Catch ex As Exception
            Dim InnerMessage As String = ""
            If ex.InnerException IsNot Nothing Then InnerMessage = ex.InnerException.Message
            valbedex.WriteLog(ELogType.Error, "Exception: " & ex.Message & " " & InnerMessage, "RunAlexaRoutine")
        End Try

        Return ""


    End Function

    ' Create web request and return results.
    Public Function WebRequest(ByVal sURL As String) As String
        Dim Result As String = ""
        Try
            Dim wrq As HttpWebRequest
            wrq = System.Net.WebRequest.Create(sURL)
            wrq.ContentType = "text/html"
            wrq.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            wrq.Method = "GET"
            wrq.Timeout = 10000  ' 10 seconds
            wrq.AllowAutoRedirect = True
            Dim wrpVideos As HttpWebResponse = wrq.GetResponse()
            Dim iStatusCode As Int32 = CInt(wrpVideos.StatusCode)
            If iStatusCode = 200 Then
                Result = New IO.StreamReader(wrpVideos.GetResponseStream).ReadToEnd
            Else
                wrpVideos.Close()
                Return "WebRequest Failed with Response Code: " + iStatusCode.ToString()
            End If
            wrpVideos.Close()
        Catch ex As Exception
            valbedex.WriteLog(ELogType.Error, "HTTP Request Failed: " & ex.ToString, "RunAlexaRoutine/WebRequest")
        End Try
        Return Result
    End Function

    Public Sub TestIt(ByVal Routine As Object)
        Main("testvoicemonkeyroutines")
    End Sub

End Class
