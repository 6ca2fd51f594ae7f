Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace HSPI_HSTOUCH
    ''' <summary>
    ''' The cameras found on the network (CamList, keyed by MAC) and the calls that reach a camera
    ''' over HTTP: snapshot and pan URLs, pan commands and recordings. Pan and recording also take
    ''' the ID of a manual camera (HST_Server.ManualCameraAccess). Discovery runs only between init
    ''' and Shutdown; it asks the address in hspi_HSTouch.ini [Settings] CameraDiscoveryAddress.
    ''' </summary>
    Public Class FoscamFinder
        Public Enum CameraTypes
            FOSCAM = 0
            AMCREST = 1
            BRAVOBEX = 2
            VSTARCAM = 3
            REOLINKDUO = 4
            MANUAL = 5
        End Enum

        ' numbered as the cameras' decoder_control command (start, then stop, of each direction)
        Public Enum CameraActions
            PAN_UP_START = 0
            PAN_UP_STOP = 1
            PAN_DOWN_START = 2
            PAN_DOWN_STOP = 3
            PAN_LEFT_START = 4
            PAN_LEFT_STOP = 5
            PAN_RIGHT_START = 6
            PAN_RIGHT_STOP = 7
        End Enum

        Public Enum PanCommand
            PAN_UP_START = 0
            PAN_UP_STOP = 1
            PAN_DOWN_START = 2
            PAN_DOWN_STOP = 3
            PAN_LEFT_START = 4
            PAN_LEFT_STOP = 5
            PAN_RIGHT_START = 6
            PAN_RIGHT_STOP = 7
        End Enum

        Public Enum FileTypes
            VIDEO = 0
            BACKUP = 1
        End Enum

        Public Enum BackupTypes
            NONE = 0
            DATA = 1
        End Enum

        ''' <summary>
        ''' Written as .json beside a recording in html\captures or a backup; read back by the lists.
        ''' </summary>
        Public Class FileDesc
            Public Filename As String = ""
            Public FileType As FileTypes
            Public StartTime As Date
            Public Duration As Integer
            Public CamName As String = ""
            Public CamMAC As String = ""
            Public Reason As String = ""
            Public BackupDate As Date
            Public BackupType As BackupTypes
            Public LicenseID As Integer
            Public md5sum As String = ""
            Public FileSize As Long
        End Class

        Public Class CamDesc
            Public CamName As String = ""
            Public CamMAC As String = ""
            Public CamModel As CameraTypes = CameraTypes.FOSCAM
            Public CamModelSpecific As String = ""
            Public CamIP As String = ""
            Public CamPort As Integer = 80
            Public LastSeen As Date = Date.Now

            ' address as used in a URL: ip, or ip:port when the port is not 80
            Public ReadOnly Property CamIPAdd As String
                Get
                    If CamPort = 80 OrElse CamPort = 0 Then Return CamIP
                    Return CamIP & ":" & CamPort.ToString
                End Get
            End Property

            Public ReadOnly Property CamUser As String
                Get
                    Dim s As String = GetSettingWithFile("", "Cameras", "user_" & CamMAC, "", "hspi_HSTouch.ini")
                    If s = "" Then s = GetSettingWithFile("", "Cameras", "user_" & CamName, "admin", "hspi_HSTouch.ini")
                    Return s
                End Get
            End Property

            Public ReadOnly Property CamPass As String
                Get
                    Dim s As String = GetSettingWithFile("", "Cameras", "pass_" & CamMAC, "", "hspi_HSTouch.ini")
                    If s = "" Then s = GetSettingWithFile("", "Cameras", "pass_" & CamName, "", "hspi_HSTouch.ini")
                    Return s
                End Get
            End Property

            Public ReadOnly Property CamSupportsPanTilt As Boolean
                Get
                    If CamModel = CameraTypes.BRAVOBEX Or CamModel = CameraTypes.REOLINKDUO Then Return False
                    Return GetSettingWithFile("", "Cameras", "pantiltsupport_" & CamMAC, "True", "hspi_HSTouch.ini").ToLower = "true"
                End Get
            End Property

            ' cameras that give their picture only over RTSP
            Public ReadOnly Property CamUseFFMPEGForSnapshot As Boolean
                Get
                    Return CamModel = CameraTypes.BRAVOBEX
                End Get
            End Property

            Public Function CamHasMJPEGStream() As Boolean
                Return CamModel = CameraTypes.FOSCAM
            End Function

            Public Function StreamURL() As String
                Select Case CamModel
                    Case CameraTypes.FOSCAM
                        Return "http://" & CamIPAdd & "/videostream.cgi?resolution=32&rate=0&user=" & Uri.EscapeDataString(CamUser) & "&pwd=" & Uri.EscapeDataString(CamPass)
                    Case CameraTypes.AMCREST
                        Return "rtsp://" & CamUser & ":" & CamPass & "@" & CamIP & "/cam/realmonitor?channel=1&subtype=0"
                    Case CameraTypes.VSTARCAM
                        Return "rtsp://" & CamUser & ":" & CamPass & "@" & CamIP & "/tcp/av0_0"
                    Case CameraTypes.REOLINKDUO
                        Return "rtsp://" & CamUser & ":" & CamPass & "@" & CamIP & "/h264Preview_01_main"
                    Case Else
                        Return "rtsp://" & CamUser & ":" & CamPass & "@" & CamIP & "/live/ch0"
                End Select
            End Function

            ''' <summary>
            ''' Reads the camera's MJPEG stream up to the end of its first JPEG frame. Nothing when
            ''' the camera gives none within 5 seconds. The size arguments are not used: the camera
            ''' sends the size it is set to.
            ''' </summary>
            Public Function GetMJPEGImage(ByVal client_name As String, ByVal hor_res As Integer, ByVal vert_res As Integer) As Byte()
                Try
                    Dim req As HttpWebRequest = CType(WebRequest.Create(StreamURL()), HttpWebRequest)
                    req.Timeout = 5000
                    req.ReadWriteTimeout = 5000
                    Using resp As WebResponse = req.GetResponse(), st As IO.Stream = resp.GetResponseStream()
                        Dim ms As New IO.MemoryStream
                        Dim prev As Integer = -1
                        Dim started As Boolean = False
                        Dim b As Integer = st.ReadByte()
                        Do While b >= 0 AndAlso ms.Length < 4000000
                            If Not started AndAlso prev = &HFF AndAlso b = &HD8 Then
                                started = True
                                ms.WriteByte(&HFF)
                            End If
                            If started Then
                                ms.WriteByte(CByte(b))
                                If prev = &HFF AndAlso b = &HD9 Then Return ms.ToArray()
                            End If
                            prev = b
                            b = st.ReadByte()
                        Loop
                    End Using
                Catch ex As Exception
                    WriteMon("HSTouch Server", "Error reading MJPEG stream of camera " & CamName & ": " & ex.Message)
                End Try
                Return Nothing
            End Function

            ''' <summary>
            ''' Writes one frame of the RTSP stream to html\snapshots\fName through ffmpeg.
            ''' </summary>
            Public Function CreateSnapshotFileUsingRTSP(ByVal fName As String) As Boolean
                Dim dest As String = IO.Path.Combine(IO.Path.Combine(gExePath, "html"), "snapshots")
                IO.Directory.CreateDirectory(dest)
                Return RunFFMpeg("-y -loglevel error -rtsp_transport tcp -i """ & StreamURL() & """ -frames:v 1 """ & IO.Path.Combine(dest, fName) & """", 20000)
            End Function
        End Class

        ''' <summary>
        ''' Keyed by MAC. Whoever walks it while discovery may add takes SyncRoot.
        ''' </summary>
        Public CamList As New SortedList

        Private DiscoverThread As Thread
        Private DiscoverSocket As UdpClient
        Private _running As Boolean

        Public ReadOnly Property Running As Boolean
            Get
                Return _running
            End Get
        End Property

        Public Sub init()
            If _running Then Exit Sub
            _running = True
            DiscoverThread = New Thread(AddressOf DiscoverProc)
            DiscoverThread.IsBackground = True
            DiscoverThread.Name = "CameraDiscovery"
            DiscoverThread.Start()
        End Sub

        Public Sub Shutdown()
            _running = False
            Try
                If DiscoverSocket IsNot Nothing Then DiscoverSocket.Close()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Every minute sends the camera search request (UDP 10000) to the configured address (the
        ''' network's broadcast address by default) and adds each camera that answers.
        ''' </summary>
        Private Sub DiscoverProc()
            Dim target As String = GetSettingWithFile("", "Settings", "CameraDiscoveryAddress", "255.255.255.255", "hspi_HSTouch.ini")
            Dim port As Integer = CInt(Val(GetSettingWithFile("", "Settings", "CameraDiscoveryPort", "10000", "hspi_HSTouch.ini")))
            Try
                DiscoverSocket = New UdpClient(0) With {.EnableBroadcast = True}
                DiscoverSocket.Client.ReceiveTimeout = 2000
                Dim search(26) As Byte
                Text.Encoding.ASCII.GetBytes("MO_I").CopyTo(search, 0)
                search(15) = 4
                Dim lastSent As Date = Date.MinValue
                Do While _running
                    If Date.Now.Subtract(lastSent).TotalSeconds >= 60 Then
                        DiscoverSocket.Send(search, search.Length, target, port)
                        lastSent = Date.Now
                    End If
                    Try
                        Dim from As New IPEndPoint(IPAddress.Any, 0)
                        Dim reply() As Byte = DiscoverSocket.Receive(from)
                        ParseSearchReply(reply)
                    Catch ex As SocketException
                    End Try
                Loop
            Catch ex As Exception
                If _running Then WriteMon("HSTouch Server", "Camera discovery stopped: " & ex.Message)
            End Try
            _running = False
        End Sub

        ' "MO_I", op code 1, then at 23: id (13), name (21), ip (4) ... port (2, big-endian) at 80
        Private Sub ParseSearchReply(ByVal r() As Byte)
            If r Is Nothing OrElse r.Length < 82 Then Exit Sub
            If Text.Encoding.ASCII.GetString(r, 0, 4) <> "MO_I" OrElse r(4) <> 1 Then Exit Sub
            Dim mac As String = Text.Encoding.ASCII.GetString(r, 23, 13).TrimEnd(Chr(0)).Trim
            If mac = "" Then Exit Sub
            Dim cd As CamDesc
            SyncLock CamList.SyncRoot
                If CamList.ContainsKey(mac) Then
                    cd = CType(CamList(mac), CamDesc)
                Else
                    cd = New CamDesc
                    cd.CamMAC = mac
                    CamList.Add(mac, cd)
                End If
                cd.CamName = GetSettingWithFile("", "Cameras", "NameOverRide_" & mac, Text.Encoding.ASCII.GetString(r, 36, 21).TrimEnd(Chr(0)).Trim, "hspi_HSTouch.ini")
                cd.CamIP = r(57).ToString & "." & r(58).ToString & "." & r(59).ToString & "." & r(60).ToString
                cd.CamPort = r(80) * 256 + r(81)
                cd.CamModel = CameraTypes.FOSCAM
                cd.LastSeen = Date.Now
            End SyncLock
        End Sub

        Private Function FindCam(ByVal id As String) As CamDesc
            SyncLock CamList.SyncRoot
                For Each de As DictionaryEntry In CamList
                    Dim cd As CamDesc = CType(de.Value, CamDesc)
                    If cd.CamMAC = id Then Return cd
                Next
            End SyncLock
            Return Nothing
        End Function

        ' the manual camera (ManualCamera.CamDescManual) of that ID, late bound
        Private Function FindManualCam(ByVal id As String) As Object
            Try
                If HST_Server Is Nothing Then Return Nothing
                For Each de As DictionaryEntry In HST_Server.ManualCameraAccess.CamList
                    If de.Value.CamID = id Then Return de.Value
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Function RemoveCamera(ByVal id As String) As Boolean
            SyncLock CamList.SyncRoot
                If CamList.ContainsKey(id) Then
                    CamList.Remove(id)
                    Return True
                End If
            End SyncLock
            Return False
        End Function

        Public Function CameraName(ByVal id As String) As String
            Dim cd As CamDesc = FindCam(id)
            If cd IsNot Nothing Then Return cd.CamName
            Dim m As Object = FindManualCam(id)
            If m IsNot Nothing Then Return m.CamName
            Return ""
        End Function

        Public Function CamLisForRecording() As List(Of camlistitem)
            Dim res As New List(Of camlistitem)
            SyncLock CamList.SyncRoot
                For Each de As DictionaryEntry In CamList
                    Dim cd As CamDesc = CType(de.Value, CamDesc)
                    res.Add(New camlistitem With {.cam_name = cd.CamName, .cam_mac = cd.CamMAC})
                Next
            End SyncLock
            Try
                If HST_Server IsNot Nothing Then
                    For Each de As DictionaryEntry In HST_Server.ManualCameraAccess.CamList
                        If de.Value.CamURLStream <> "" Then res.Add(New camlistitem With {.cam_name = de.Value.CamName, .cam_mac = de.Value.CamID})
                    Next
                End If
            Catch ex As Exception
            End Try
            Return res
        End Function

        ''' <summary>
        ''' The snapshot URL, credentials included. channel picks the lens of a dual camera (-1: first).
        ''' </summary>
        Public Function GetURL(ByVal cam As CamDesc, Optional ByVal channel As Integer = -1) As String
            If cam Is Nothing Then Return ""
            Dim u As String = Uri.EscapeDataString(cam.CamUser)
            Dim p As String = Uri.EscapeDataString(cam.CamPass)
            Select Case cam.CamModel
                Case CameraTypes.FOSCAM, CameraTypes.VSTARCAM
                    Return "http://" & cam.CamIPAdd & "/snapshot.cgi?user=" & u & "&pwd=" & p
                Case CameraTypes.AMCREST
                    Return "http://" & u & ":" & p & "@" & cam.CamIPAdd & "/cgi-bin/snapshot.cgi?channel=" & Math.Max(channel, 0) + 1
                Case CameraTypes.REOLINKDUO
                    Return "http://" & cam.CamIPAdd & "/cgi-bin/api.cgi?cmd=Snap&channel=" & Math.Max(channel, 0) & "&rs=" & Guid.NewGuid.ToString("N") & "&user=" & u & "&password=" & p
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' The URL that moves the camera; for a touch client wrapped in the script call it runs.
        ''' "" when the camera is unknown or cannot pan.
        ''' </summary>
        Public Function GetURLPan(ByVal cam_name As String, ByVal pan_type As PanCommand, ByVal forhstouch As Boolean, ByVal mac As String) As String
            Dim cd As CamDesc = FindCam(mac)
            If cd Is Nothing OrElse Not cd.CamSupportsPanTilt Then Return ""
            Dim url As String = PanURL(cd, CInt(pan_type))
            If url = "" Then Return ""
            If forhstouch Then Return "&fhs.GetURL(""" & url & ""","""",true,80);"
            Return url
        End Function

        Private Function PanURL(ByVal cd As CamDesc, ByVal cmd As Integer) As String
            Dim u As String = Uri.EscapeDataString(cd.CamUser)
            Dim p As String = Uri.EscapeDataString(cd.CamPass)
            Select Case cd.CamModel
                Case CameraTypes.FOSCAM
                    Return "http://" & cd.CamIPAdd & "/decoder_control.cgi?command=" & cmd.ToString & "&user=" & u & "&pwd=" & p
                Case CameraTypes.VSTARCAM
                    Return "http://" & cd.CamIPAdd & "/decoder_control.cgi?loginuse=" & u & "&loginpas=" & p & "&command=" & cmd.ToString & "&onestep=0"
                Case CameraTypes.AMCREST
                    Dim codes() As String = {"Up", "Up", "Down", "Down", "Left", "Left", "Right", "Right"}
                    Return "http://" & u & ":" & p & "@" & cd.CamIPAdd & "/cgi-bin/ptz.cgi?action=" & If(cmd Mod 2 = 0, "start", "stop") & "&channel=0&code=" & codes(cmd) & "&arg1=0&arg2=1&arg3=0"
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' Sends the pan command to the camera with that MAC, or to the manual camera with that ID
        ''' (its pan URL for the action). False when no URL is known or the camera does not answer.
        ''' </summary>
        Public Function PanCamera(ByVal action As CameraActions, ByVal mac As String) As Boolean
            Dim url As String = ""
            Dim cd As CamDesc = FindCam(mac)
            If cd IsNot Nothing Then
                url = PanURL(cd, CInt(action))
            Else
                Dim m As Object = FindManualCam(mac)
                If m Is Nothing Then Return False
                Select Case action
                    Case CameraActions.PAN_UP_START : url = m.CamURLPanUpStart
                    Case CameraActions.PAN_UP_STOP : url = m.CamURLPanUpStop
                    Case CameraActions.PAN_DOWN_START : url = m.CamURLPanDownStart
                    Case CameraActions.PAN_DOWN_STOP : url = m.CamURLPanDownStop
                    Case CameraActions.PAN_LEFT_START : url = m.CamURLPanLeftStart
                    Case CameraActions.PAN_LEFT_STOP : url = m.CamURLPanLeftStop
                    Case CameraActions.PAN_RIGHT_START : url = m.CamURLPanRightStart
                    Case CameraActions.PAN_RIGHT_STOP : url = m.CamURLPanRightStop
                End Select
            End If
            If url = "" Then Return False
            Return HttpGet(url) IsNot Nothing
        End Function

        ' GET with user:pass@ of the URL as credentials; Nothing on failure
        Private Shared Function HttpGet(ByVal url As String) As Byte()
            Try
                Using wc As New WebClient
                    Dim u As New Uri(url)
                    If u.UserInfo <> "" Then
                        Dim ui() As String = Uri.UnescapeDataString(u.UserInfo).Split(New Char() {":"c}, 2)
                        wc.Credentials = New NetworkCredential(ui(0), If(ui.Length > 1, ui(1), ""))
                        Dim ub As New UriBuilder(u)
                        ub.UserName = ""
                        ub.Password = ""
                        u = ub.Uri
                    End If
                    Return wc.DownloadData(u)
                End Using
            Catch ex As Exception
                WriteMon("HSTouch Server", "Camera request failed: " & ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Records seconds of the camera's stream to html\captures (name_yyyyMMdd_HHmmss.mp4, with
        ''' .json and a .jpg thumbnail) through ffmpeg, on its own thread. A copy goes to html\uploads
        ''' when gUploadRecordings is set.
        ''' </summary>
        Public Sub StartVideoCapture(ByVal mac As String, ByVal seconds As Integer, ByVal reason As String)
            Dim name As String
            Dim src As String
            Dim cd As CamDesc = FindCam(mac)
            If cd IsNot Nothing Then
                name = cd.CamName
                src = cd.StreamURL()
            Else
                Dim m As Object = FindManualCam(mac)
                If m Is Nothing Then
                    WriteMon("HSTouch Server", "Cannot record, no camera with ID " & mac)
                    Exit Sub
                End If
                name = m.CamName
                src = m.CamURLStream
            End If
            If src = "" Then Exit Sub
            Dim t As New Thread(Sub() RecordVideo(mac, name, src, seconds, reason))
            t.IsBackground = True
            t.Start()
        End Sub

        Private Sub RecordVideo(ByVal mac As String, ByVal name As String, ByVal src As String, ByVal seconds As Integer, ByVal reason As String)
            Try
                Dim dir As String = IO.Path.Combine(IO.Path.Combine(gExePath, "html"), "captures")
                IO.Directory.CreateDirectory(dir)
                Dim start As Date = Date.Now
                Dim baseName As String = String.Join("_", name.Split(IO.Path.GetInvalidFileNameChars())).Replace(" ", "_") & "_" & start.ToString("yyyyMMdd_HHmmss")
                Dim mp4 As String = IO.Path.Combine(dir, baseName & ".mp4")
                Dim rtsp As String = If(src.ToLower.StartsWith("rtsp:"), "-rtsp_transport tcp ", "")
                If Not RunFFMpeg("-y -loglevel error " & rtsp & "-i """ & src & """ -t " & seconds.ToString & " -an -c:v libx264 -pix_fmt yuv420p """ & mp4 & """", (seconds + 30) * 1000) Then Exit Sub
                RunFFMpeg("-y -loglevel error -i """ & mp4 & """ -frames:v 1 """ & IO.Path.Combine(dir, baseName & ".jpg") & """", 20000)
                Dim fd As New FileDesc
                fd.Filename = baseName & ".mp4"
                fd.FileType = FileTypes.VIDEO
                fd.StartTime = start
                fd.Duration = seconds
                fd.CamName = name
                fd.CamMAC = mac
                fd.Reason = reason
                fd.FileSize = New IO.FileInfo(mp4).Length
                fd.md5sum = MD5Gen(mp4)
                Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(fd)
                IO.File.WriteAllText(IO.Path.Combine(dir, baseName & ".json"), json)
                If GetSettingWithFile("", "Settings", "gUploadRecordings", "False", "hspi_HSTouch.ini").ToLower = "true" Then
                    Dim up As String = IO.Path.Combine(IO.Path.Combine(gExePath, "html"), "uploads")
                    IO.Directory.CreateDirectory(up)
                    IO.File.Copy(mp4, IO.Path.Combine(up, baseName & ".mp4"), True)
                    IO.File.WriteAllText(IO.Path.Combine(up, baseName & ".json"), json)
                End If
                If GetSettingWithFile("", "Settings", "gKeepRecordings", "False", "hspi_HSTouch.ini").ToLower <> "true" Then
                    IO.File.Delete(mp4)
                End If
                WriteMon("HSTouch Server", "Recorded " & seconds.ToString & " seconds from camera " & name & " (" & reason & ")")
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error recording camera " & name & ": " & ex.Message)
            End Try
        End Sub

        ' runs ffmpeg from the program folder or the PATH; True when it ends with code 0
        Private Shared Function RunFFMpeg(ByVal args As String, ByVal timeoutMs As Integer) As Boolean
            Try
                Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(IO.Path.DirectorySeparatorChar = "\"c, "ffmpeg.exe", "ffmpeg"))
                If Not IO.File.Exists(exe) Then exe = "ffmpeg"
                Dim psi As New ProcessStartInfo(exe, args)
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                Using p As Process = Process.Start(psi)
                    If Not p.WaitForExit(timeoutMs) Then
                        p.Kill()
                        Return False
                    End If
                    Return p.ExitCode = 0
                End Using
            Catch ex As Exception
                WriteMon("HSTouch Server", "Cannot run ffmpeg: " & ex.Message)
            End Try
            Return False
        End Function

    End Class
End Namespace
