' Sends an HTTP GET or POST and returns the response body as text, or an error message. URLAction
' checks the verb, turns a single "name: value" header string into either a content type or a
' header collection, and hands off to getPage. getPage form-encodes the payload, installs
' MyCertificateValidation as the process-wide certificate callback while the request runs, and
' reads the reply. The callback records a rejected certificate in BadHSCertificate, which getPage
' resets on each call and turns into "CertificateError".
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web


Public Class hswebrequest
    ''' <summary>
    ''' Set by MyCertificateValidation during a request and read by getPage afterwards; it is
    ''' cleared at the start of each getPage call.
    ''' </summary>
    Private BadHSCertificate As Boolean
    Public Function URLAction(url As String, ByRef action As String, ByRef data As String, headers As String, Optional silent As Boolean = False) As String

        Dim arrHeader() As String
        Dim objHeaders As New WebHeaderCollection
        Dim s As String = ""

        ' Any other verb, or an exception thrown while handling the header or calling getPage,
        ' yields an empty string.
        If (action = "POST") Or (action = "GET") Then
            Try
                If InStr(headers, ":") > 0 Then
                    ' The limit of 2 keeps colons inside the value, so "X-Token: a:b" gives the
                    ' name "X-Token" and the value "a:b"; only one header is parsed.
                    arrHeader = Split(headers, ":", 2)
                    ' Restricted headers cannot be added to the collection, so Content-Type is
                    ' passed to getPage instead: "Content-Type: application/json" replaces the
                    ' form-encoded default, and other restricted names are not sent.
                    If WebHeaderCollection.IsRestricted(arrHeader(0).Trim) Then
                        'Only allow the webrequest to set the Content-Type header (AllowWriteStreamBuffering). Everything else must be controled by the webrequest
                        If LCase(arrHeader(0).Trim) = "content-type" Then
                            s = getPage(url, data, action, objHeaders, silent, arrHeader(1).Trim)
                            Return s
                        End If
                    Else
                        objHeaders.Add(arrHeader(0).Trim, arrHeader(1).Trim)
                    End If
                End If

                s = getPage(url, data, action, objHeaders, silent)
            Catch

            End Try
        End If

        Return s
    End Function
    Private Function getPage(url As String, payload As String, action As String, headers As WebHeaderCollection, Optional silent As Boolean = False, Optional ContentType As String = "application/x-www-form-urlencoded") As String
        'is this a post or get?
        Dim HomeSeer As String
        Dim objResp As WebResponse = Nothing
        Dim objStream As IO.Stream
        Dim objEncode As Encoding
        Dim objReq As WebRequest
        Dim objReader As IO.StreamReader
        Dim bytePayload() As Byte

        BadHSCertificate = False

        Try
            objEncode = Encoding.UTF8
            objReq = WebRequest.Create(url) 'create the request
            ' Timeout is in milliseconds, so the setting in seconds is multiplied by 1000.
            objReq.Timeout = gRemoteTimeout * 1000 'seconds

            objReq.Method = action 'either get or post
            objReq.ContentType = ContentType

            'add the request headers
            objReq.Headers.Add(headers)

            'what to post if this is a post
            'UrlEncode
            Dim responseStr As String
            Dim sb As StringBuilder

            ' The callback applies to the whole process, so it is cleared again after the response
            ' and in Finally.
            ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf MyCertificateValidation)

            ' VB treats Nothing as an empty string in this comparison, so an empty payload also
            ' takes the GET branch.
            If payload <> Nothing Then
                Dim delimiters As Char() = {"?"C, "="C, "&"C}
                Dim startIndex As Integer = 0
                'POST
                sb = New StringBuilder()
                ' Encodes the text between delimiters and copies ?, = and & literally, so "a
                ' b=c&d" becomes "a+b=c&d".
                While startIndex < payload.Length
                    Dim charIndex As Integer = payload.IndexOfAny(delimiters, startIndex)
                    If charIndex = -1 Then
                        sb.Append(HttpUtility.UrlEncode(payload.Substring(startIndex, payload.Length - startIndex), objEncode))
                        Exit While
                    End If

                    'send unencoded the following characters: "?", "=", "&"
                    sb.Append(HttpUtility.UrlEncode(payload.Substring(startIndex, charIndex - startIndex), objEncode))
                    sb.Append(payload.Substring(charIndex, 1))
                    startIndex = charIndex + 1
                End While

                bytePayload = objEncode.GetBytes(sb.ToString())

                ' ContentLength is the UTF-8 byte count, not the character count.
                objReq.ContentLength = bytePayload.Length

                objStream = objReq.GetRequestStream()
                objStream.Write(bytePayload, 0, bytePayload.Length)
                objStream.Close()
            Else
                'GET
                objReq.ContentLength = 0
            End If

            'get the response
            objResp = objReq.GetResponse()

            'open the stream from the response, to be read
            objStream = objResp.GetResponseStream

            ServicePointManager.ServerCertificateValidationCallback = Nothing

            ' When the callback rejected the certificate, the marker string is returned instead of
            ' the body.
            If BadHSCertificate Then
                HomeSeer = "CertificateError" 'send to the caller
                Exit Try
            End If

            'read the stream
            objReader = New IO.StreamReader(objStream, objEncode)
            ' An upper bound of 256 gives 257 elements, but each Read fills at most 256.
            Dim outputB = New [Char](256) {}

            ' Read 256 charcters at a time.
            Dim len As Integer = objReader.Read(outputB, 0, 256)
            responseStr = ""

            Do While ((len) > 0)
                Dim outputStr As [String] = New [String](outputB, 0, len)
                responseStr = responseStr + outputStr
                len = objReader.Read(outputB, 0, 256)
            Loop

            'send back the data
            HomeSeer = responseStr
        Catch ex As Exception
            ' Silent mode returns the message without logging it; in every branch, a rejected
            ' certificate replaces the message with "CertificateError".
            If silent Then
                HomeSeer = ex.Message
                If BadHSCertificate Then HomeSeer = "CertificateError"
            Else
                ' Messages that end with either registration host name are logged with that host
                ' replaced by "registration server".
                If ex.Message.ToLower.TrimEnd.EndsWith("'regseer.homeseer.com'") Or ex.Message.ToLower.TrimEnd.EndsWith("'homeseer.net'") Then
                    HomeSeer = ex.Message
                    If BadHSCertificate Then HomeSeer = "CertificateError"
                    WriteMon("Error", "In URLAction " & action & ": " & Replace(Replace(ex.Message.ToLower, "regseer.homeseer.com", "registration server"), "homeseer.net", "registration server"), "", 0, "HomeSeer", 0, True)
                Else
                    HomeSeer = ex.Message
                    If BadHSCertificate Then HomeSeer = "CertificateError"
                    WriteMon("Error", "In URLAction " & action & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                End If
            End If
        Finally
            ' Closing the response also releases the stream taken from it.
            If Not objResp Is Nothing Then
                objResp.Close()
            End If
            ServicePointManager.ServerCertificateValidationCallback = Nothing
        End Try
        Return HomeSeer
    End Function

    Private Function MyCertificateValidation(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean

        ' Any policy error rejects the certificate and sets the flag that getPage checks.
        If sslPolicyErrors = SslPolicyErrors.None Then
            MyCertificateValidation = True
        Else
            BadHSCertificate = True
            MyCertificateValidation = False
        End If

    End Function

End Class
