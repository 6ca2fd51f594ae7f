' Downloads one URL on a worker thread while a watchdog thread waits up to 15 minutes and aborts
' the worker if it is still running. Callers set Host, WebPage, Port and the option fields, call
' GetURL, and then watch Finished, which either thread may set, before reading ReturnValue and
' ElapsedTime. WebRetrieval_Real does the work: it builds the URL, takes credentials written as
' user:pass@ in the host, downloads the bytes and optionally saves them. It then returns raw bytes
' or text decoded by the page's meta charset, and failures come back as strings beginning "ERROR"
' rather than as exceptions.
Imports System.Net
Imports Scheduler

Namespace SyvoNia
Public Class clsWebRetrieval

    ''' <summary>
    ''' The thread is created with the object, and a .NET thread can be started only once, so each
    ''' instance serves a single GetURL call.
    ''' </summary>
    Private WRThread As New Threading.Thread(AddressOf GetURLProc)

    Public Host As String
    Public WebPage As String
    Public Strip_Tags As Boolean
    Public ByteArray As Boolean = False
    Public FileName As String = ""
    Public Port As Integer = 80

    ''' <summary>
    ''' Written by the worker or the watchdog and polled by the watchdog; once it is True,
    ''' ElapsedTime reads "Aborted" if the time limit was hit.
    ''' </summary>
    Friend Finished As Boolean = False
    Public ReturnValue As Object = Nothing
    Public ElapsedTime As String
    'In some weired way this watchdog timer stops the webpage retrieval from hanging the system, same with the Threading
    Private WDThread As System.Threading.Thread
    ''' <summary>
    ''' Returns right after starting both threads; the result arrives later through Finished and
    ''' ReturnValue.
    ''' </summary>
    Public Sub GetURL()
        WRThread.Name = "clsWebRetrieval Process"
        WRThread.Start()

        WatchDog()
    End Sub
    Private Sub WatchDog()
        WDThread = New System.Threading.Thread(AddressOf WatchDog_Proc)
        WDThread.Name = "clsWebRetrieval WatchDog"
        WDThread.Start()
    End Sub
    Private Sub WatchDog_Proc()
        Dim stopWatch As New System.Diagnostics.Stopwatch()
        Dim LFinished As Boolean

        stopWatch.Start()
        ' Polls every 10 ms, so the watchdog notices a finished worker within about that long.
        Do
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
            LFinished = Finished
        Loop Until (LFinished = True) Or (stopWatch.Elapsed.TotalMinutes > 15)  ' This loops till the flag is set or up to 15 min max.
        stopWatch.Stop()

        'Time to die
        If Finished = False Then
            ElapsedTime = "Aborted"
            If WRThread.IsAlive Then
                WRThread.Abort()
                Finished = True
            Else
                Finished = True
            End If
        End If

    End Sub
    Private Sub GetURLProc()
        Dim stopWatch As New System.Diagnostics.Stopwatch()
        stopWatch.Start()
        ReturnValue = WebRetrieval_Real()
        stopWatch.Stop()
        ' Each time unit is reported on its own, so 75.2 seconds reads "1 Minutes, 15 Seconds, 200
        ' Milliseconds".
        ElapsedTime = stopWatch.Elapsed.Minutes.ToString & " Minutes, " & stopWatch.Elapsed.Seconds.ToString & " Seconds, " & stopWatch.Elapsed.Milliseconds.ToString & " Milliseconds"
        Finished = True
    End Sub

    Public Function WebRetrieval_Real() As Object
        Dim Temp As String = ""
        Dim Username As String = ""
        Dim Password As String = ""
        Dim HasCreds As Boolean
        Dim tmpAddr As String = ""
        Dim data() As Byte = New Byte(0) {}
        Dim i As Integer
        Dim URLPath As String = ""
        Dim SaveString As String = ""


        SaveString = FileName

        URLPath = Host

        'If start of Web Address doesn't contain HTTP prefix or is missing in entirety then add "HTTP://" to the URL
        If Not URLPath.ToUpper.StartsWith("HTTP") And Not URLPath.ToUpper.StartsWith("HTTPS") Then
            URLPath = "HTTP://" & URLPath
        End If

        ' Extract user/pass
        i = InStr(URLPath, "//")
        tmpAddr = Mid(URLPath, i + 2)
        i = InStr(tmpAddr, "@")
        If i = 0 Then
            HasCreds = False
        Else
            HasCreds = True
            tmpAddr = Mid(tmpAddr, 1, i - 1)

            Username = MidString(tmpAddr, 1, ":")
            Password = MidString(tmpAddr, 2, ":")
        End If

        If Port <> 80 Then
            URLPath = URLPath & ":" & Port.ToString
        End If

        Temp = URLPath & WebPage

        Try
            Using myClient As New WebClient

            If HasCreds Then
                Dim myCredential As New NetworkCredential(Username, Password)
                myClient.Credentials = myCredential
            Else
                myClient.Credentials = CredentialCache.DefaultCredentials
            End If

            data = myClient.DownloadData(Temp)
            End Using

        Catch ex As Exception
            ' Network and HTTP errors are returned as text, so callers must check for the "ERROR:
            ' " prefix rather than catch exceptions.
            Return "ERROR: " & ex.Message
        End Try

        If data Is Nothing Then
            If ByteArray = True Then
                WebRetrieval_Real = Nothing
            Else
                WebRetrieval_Real = ""
            End If
            Exit Function
        End If

        Dim FileSaveSet As Boolean = False

        'Save file to disk if instructed
        If Not String.IsNullOrEmpty(SaveString) Then
            FileSaveSet = True
            ' A name without ":\" is treated as relative to gExePath.
            If Not SaveString.Contains(":\") Then
                SaveString = gExePath & "\" & SaveString
            End If

        End If

        'Make sure file save doesn't crash app
        Try

            'Save anything, including binary, skipping ASCII conversion
            If FileSaveSet = True And Strip_Tags = False Then
                SaveToFileBinary(SaveString, data)
                Return data
            End If

        Catch ex As Exception
            Return "ERROR on Filewrite: " & ex.Message
        End Try

        If ByteArray = True Then
            WebRetrieval_Real = data
            Exit Function
        End If

        'Convert data to ASCII

        Dim pageString As String = ""
        Try
            pageString = System.Text.ASCIIEncoding.ASCII.GetString(data)

            ' Searches the lowercased page for "meta http-equiv=" and then for "charset=" from its
            ' "=" at index + 15. The loop ends with index at the "charset=" match, or at 0 when
            ' either text is missing.
            Dim index As Integer = 1
            Do

                index = InStr(index, pageString.ToLower, "meta http-equiv=")
                If (index <> 0) Then
                    index = InStr(index + 15, pageString.ToLower, "charset=")
                    If (index <> 0) Then
                        Exit Do
                    End If
                End If

            Loop While index <> 0


            If (index <> 0) Then
                ' The charset text runs from just after the 8 characters of "charset=" to the next
                ' ">". For example, charset=utf-8"> yields utf-8", which still matches "utf-8";
                ' any other charset is decoded with the system default encoding.
                Dim ind As Integer = InStr(index + 8, pageString.ToLower, ">")
                If (ind <> 0) Then
                    Dim charset As String = Mid(pageString, index + 8, ind - (index + 8))
                    If charset.ToLower.Contains("utf8") Or charset.ToLower.Contains("utf-8") Then
                        pageString = Text.Encoding.UTF8.GetString(data)

                        'Save ASCII data
                        If FileSaveSet = True Then
                            ' Here a set FileName implies Strip_Tags is True, because the binary
                            ' branch above returned otherwise. So the file receives the decoded
                            ' page with its tags, while the caller gets the stripped text.
                            My.Computer.FileSystem.WriteAllText(SaveString, pageString, False)

                            If Strip_Tags Then Return StripTags(pageString)

                            Return pageString
                        End If

                        If Strip_Tags Then Return StripTags(pageString)

                        Return pageString



                    Else

                        'Default method
                        pageString = Text.Encoding.Default.GetString(data)

                        'Save ASCII data
                        If FileSaveSet = True Then
                            My.Computer.FileSystem.WriteAllText(SaveString, pageString, False)

                            If Strip_Tags Then Return StripTags(pageString)

                            Return pageString
                        End If

                        If Strip_Tags Then Return StripTags(pageString)

                        Return pageString

                    End If
                End If
            End If
        Catch ex As Exception
            ' If decoding or a file write above throws, the page is decoded as plain ASCII, and
            ' the file is written again with any second failure ignored.
            Try
                pageString = System.Text.ASCIIEncoding.ASCII.GetString(data)
            Catch ex2 As Exception

            End Try


            'Save ASCII data
            If FileSaveSet = True Then

                Try
                    My.Computer.FileSystem.WriteAllText(SaveString, pageString, False)
                Catch ex2 As Exception
                End Try

                If Strip_Tags Then Return StripTags(pageString)

                Return pageString
            End If

            If Strip_Tags Then Return StripTags(pageString)

            Return pageString

        End Try

        Try
            ' Reached when no meta charset followed by ">" was found, so the page is decoded with
            ' the system default encoding.
            pageString = System.Text.ASCIIEncoding.Default.GetString(data)
        Catch ex As Exception

        End Try

        'Save ASCII data
        If FileSaveSet = True Then

            Try
                My.Computer.FileSystem.WriteAllText(SaveString, pageString, False)
            Catch ex As Exception

            End Try
            If Strip_Tags Then Return StripTags(pageString)
            Return pageString

        End If

        If Strip_Tags Then Return StripTags(pageString)
        Return pageString

    End Function
End Class
End Namespace
