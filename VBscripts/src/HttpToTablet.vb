' Sends a one-word command to the tablet as an HTTP GET. Main takes the first parameter, trims it,
' lowercases it, logs it and appends it to a fixed base address. It then logs the address if the
' reply is not "OK". SendPush returns "OK" when the page body contains OK in any letter case,
' "HTTP Error" for a non-200 status it gets back, or an empty string when the request throws.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Scheduler
Imports System.Data.SqlClient

Public Class HttpToTablet

    Public Sub Main(Parms As Object)
        ' Parameters come either as a string, split on "|", or as a string array, which is cast
        ' directly. Only the first element is used, and any other type fails the cast.
        Dim parts(0) As String
        If Parms.GetType.ToString = "System.String" Then
            parts(0) = ""
            If Parms.ToString.Contains("|") Then
                parts = Parms.ToString.Split(Convert.ToChar("|"))
            Else
                parts(0) = Parms.ToString
            End If
        Else
            parts = DirectCast(Parms, String())
        End If

        Dim url = "http://192.168.1.247:8037/"
        ' For example, " Beep|x" becomes "beep", which is added to the URL path.
        Dim newMsg As String = parts(0).ToString.Trim.ToLower
        hs.WriteLog("HttpToTablet", newMsg)
        Dim rc = SendPush(url & newMsg)
        If rc <> "OK" Then
            hs.WriteLog("HttpToTablet", "Bad RC from SendPush: " & rc)
            hs.WriteLog("HttpToTablet", "URL: " & url & newMsg)
        End If

    End Sub

    Public Sub Testit(parms As Object)
        Me.Main("beep")
    End Sub

    Public Function SendPush(ByVal sURL As String) As String

        SendPush = ""
        Try
            Dim wRequest As System.Net.HttpWebRequest = Nothing
            wRequest = System.Net.WebRequest.Create(sURL)
            wRequest.ContentType = "text/html"
            wRequest.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.2; WOW64; Trident/6.0)"
            wRequest.Method = "GET"
            wRequest.Timeout = 10000
            wRequest.AllowAutoRedirect = True
            ' GetResponse raises a WebException for error statuses. Those end in the Catch, so the
            ' function returns an empty string for them, not "HTTP Error".
            Using wResponse As System.Net.HttpWebResponse = wRequest.GetResponse()
                Dim wResponseStatus As System.Net.HttpStatusCode = wResponse.StatusCode

                If wResponseStatus = 200 Then ' HTTP 200 OK
                    Dim sr As IO.StreamReader = New IO.StreamReader(wResponse.GetResponseStream())
                    SendPush = sr.ReadToEnd() ' This is the body
                    ' The match is a substring test. A body of "Token" upper-cases to "TOKEN",
                    ' which contains "OK", so it also returns "OK".
                    If SendPush.ToUpper.Contains("OK") Then SendPush = "OK"
                Else
                    Return "HTTP Error"
                End If
            End Using
        Catch ex As Exception
            hs.WriteLog("HttpToTablet", "HTTP Request Failed: " & ex.ToString)
        End Try

        Return SendPush

    End Function
End Class
