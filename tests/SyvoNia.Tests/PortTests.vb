Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Xunit

''' <summary>The program with the ASCII port on, camera discovery off and the tunnel pointed at this machine.</summary>
Public Class PortsProgram
    Inherits RunningProgram
    ' a stand-in of the remote tunnel server, listening before the program starts
    Public Shared ReadOnly Tunnel As TcpListener = StartTunnel()
    ' where a camera search would arrive (CameraDiscoveryAddress is 127.0.0.1)
    Public Shared ReadOnly Discovery As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Public ReadOnly LampRef As Integer

    Public Sub New()
        MyBase.New("gEnableASCIIPort=True", "gFoscamDiscover=False", "CameraDiscoveryPort=" & CType(Discovery.Client.LocalEndPoint, IPEndPoint).Port, "TunnelServer=127.0.0.1")
        WaitFor(Function() PortOpen(11000) AndAlso PortOpen(10200), 60)
        Dim r As String = Http("/devices.html", "action=new_device&device_type=virtual&virtual_device_name=Lamp&pluginid=")
        ' the device's On/Off feature follows its root
        LampRef = CInt(Regex.Match(r, "ref=(\d+)").Groups(1).Value) + 1
    End Sub

    Private Shared Function StartTunnel() As TcpListener
        Dim l As New TcpListener(IPAddress.Loopback, 10300)
        l.Start()
        Return l
    End Function
End Class

''' <summary>A line client of the ASCII port: each command ends in CR, each answer in CR LF.</summary>
Friend Class LineClient
    Implements IDisposable
    Private ReadOnly c As New TcpClient()
    Public Sub New(port As Integer)
        c.Connect("127.0.0.1", port)
        c.ReceiveTimeout = 5000
    End Sub
    Public Sub Send(text As String)
        Dim b As Byte() = Encoding.UTF8.GetBytes(text)
        c.GetStream().Write(b, 0, b.Length)
    End Sub
    ' reads until the text read so far ends with term
    Public Function ReadTo(term As String) As String
        Dim sb As New StringBuilder
        Dim buf(65535) As Byte
        Do
            Dim n As Integer = c.GetStream().Read(buf, 0, buf.Length)
            If n = 0 Then Exit Do
            sb.Append(Encoding.UTF8.GetString(buf, 0, n))
        Loop Until sb.ToString().EndsWith(term)
        Return sb.ToString()
    End Function
    Public Function Cmd(line As String) As String
        Send(line & vbCr)
        Return ReadTo(vbCrLf).TrimEnd()
    End Function
    ' a touch-client frame cmd_type|id|cmd|parms ends in Chr(2); the answer id|reply too
    Public Function Frame(f As String) As String
        Send(f & ChrW(2))
        Return ReadTo(ChrW(2)).TrimEnd(ChrW(2))
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        c.Close()
    End Sub
End Class

Public Class PortTests
    Implements IClassFixture(Of PortsProgram)
    Private ReadOnly prog As PortsProgram

    Public Sub New(p As PortsProgram)
        prog = p
    End Sub

    ' A telnet-like client logs in, reads a status and controls a device
    <Fact>
    Public Sub AsciiPortControlsDevice()
        Using a As New LineClient(11000)
            Assert.Equal("ok", a.Cmd("AU,default,default"))
            Assert.Equal(prog.LampRef & ",On=100,Off=0", a.Cmd("GC," & prog.LampRef))
            Assert.Equal("ok", a.Cmd("CV," & prog.LampRef & ",100"))
            Assert.Equal("DC," & prog.LampRef & ",100,0", a.ReadTo(vbCrLf).TrimEnd())
            Assert.StartsWith(prog.LampRef & "," & (prog.LampRef - 1) & ",On,Control,", a.Cmd("GS," & prog.LampRef))
        End Using
    End Sub

    ' ASCII rules: nothing before AU, a bad password refused, a command in two packets, two commands in one, LO ends the rights,
    ' bad format
    <Fact>
    Public Sub AsciiPortAuthorisationAndParsing()
        Using a As New LineClient(11000)
            Assert.Equal("error, not authorized", a.Cmd("VR"))
            Assert.Equal("error, no user or bad pass", a.Cmd("AU,default,wrong"))
            Assert.Equal("error, not authorized", a.Cmd("VR"))
            Assert.Equal("ok", a.Cmd("AU,default,default"))
            a.Send("G")
            Threading.Thread.Sleep(300)
            Assert.StartsWith(prog.LampRef & ",", a.Cmd("S," & prog.LampRef))
            Assert.Equal("error, bad format", a.Cmd("GS,abc"))
            a.Send("GS," & prog.LampRef & vbCr & "GC," & prog.LampRef & vbCr)
            Assert.StartsWith(prog.LampRef & "," & (prog.LampRef - 1) & ",", a.ReadTo(",On=100,Off=0" & vbCrLf))
            Assert.Equal("ok", a.Cmd("LO"))
            Assert.Equal("error, not authorized", a.Cmd("GS," & prog.LampRef))
        End Using
    End Sub

    ' A touch client connects, authenticates, lists devices, sets one and reads its controls
    <Fact>
    Public Sub TouchClientListsAndControlsDevice()
        Using t As New LineClient(10200)
            Assert.Equal("1|ok", t.Frame("CONNECT|1|x|tester:panel:2:3.0:1"))
            Dim auth As String = t.Frame("COMMAND|2|authenticate|default::default")
            Assert.StartsWith("2|ok2", auth)
            If Not auth.Contains("TIMECHANGE|") Then t.ReadTo(ChrW(2)) ' the clock pushed to a new panel
            Assert.Contains(ChrW(3) & "Lamp" & ChrW(3), t.Frame("COMMAND|3|getalldevices"))
            Assert.Equal("4|ok", t.Frame("COMMAND|4|setdevicevalue|" & prog.LampRef & "|0"))
            ' the control is carried out in the background
            RunningProgram.WaitFor(Function() t.Frame("COMMAND|5|getdevicevalue|" & prog.LampRef) = "5|0", 10)
            Assert.Equal("6|" & prog.WebPort, t.Frame("COMMAND|6|getinisetting|Settings|gWebSvrPort|settings.ini"))
            ' On, Off and the added Toggle On/Off, each a record of its own
            Assert.Equal(3, t.Frame("COMMAND|7|getdevicecontrol|" & prog.LampRef).Split(ChrW(6)).Length)
        End Using
    End Sub

    ' A thermostat's heat setpoint feature, typed as a plug-in types it, is set by thermostatcommand and read back
    ' by getthermostatinfo (root, number, zone, temperature, heat setpoint, ...)
    <Fact>
    Public Sub TouchClientSetsThermostatSetpoint()
        Dim root As Integer
        Using c = Connect(Of HomeSeer.PluginSdk.IHsController)()
            Dim data = DeviceFactory.CreateDevice("").WithName("Hall stat").WithFeature(FeatureFactory.CreateFeature("").WithName("Heat")).PrepareForHs()
            data.FeatureData(0)(EProperty.DeviceType) = New TypeInfo With {.ApiType = EApiType.Feature,
                .Type = EFeatureType.ThermostatControl, .SubType = EThermostatControlFeatureSubType.HeatingSetpoint}
            root = c.ServiceProxy.CreateDevice(data)
        End Using
        Using t As New LineClient(10200)
            t.Frame("CONNECT|1|x|stat:panel:2:3.0:1")
            If Not t.Frame("COMMAND|2|authenticate|default::default").Contains("TIMECHANGE|") Then t.ReadTo(ChrW(2))
            Assert.Equal("3|ok", t.Frame("COMMAND|3|thermostatcommand|" & root & "|1|1|68|-1|-1|-1|-1"))
            ' the control is carried out in the background
            RunningProgram.WaitFor(Function() prog.Http("/JSON?request=getstatus&ref=" & root + 1).Contains("""value"":68.0"), 10)
            Assert.StartsWith(String.Join(ChrW(3), "4|" & root, "1", "0", "0", "68"), t.Frame("COMMAND|4|getthermostatinfo|" & root & "|1|0"))
        End Using
    End Sub

    ' touch rules: a frame split over packets, two frames in one packet, commands refused before authentication
    <Fact>
    Public Sub TouchFramesSplitAndAuthRefused()
        Using t As New LineClient(10200)
            t.Send("CONN")
            Threading.Thread.Sleep(300)
            Assert.Equal("1|ok", t.Frame("ECT|1|x|split:panel"))
            t.Send("COMMAND|2|authenticate|default::wrong" & ChrW(2) & "COMMAND|3|getdevicevalue|" & prog.LampRef & ChrW(2))
            Assert.Equal("2|Bad user/pass" & ChrW(2) & "3|Unauthorized" & ChrW(2), t.ReadTo("Unauthorized" & ChrW(2)))
            Assert.Equal("4|", t.Frame("COMMAND|4|getinisetting|Settings|gWebSvrPort|../../etc/passwd"))
            ' a message to BROADCAST reaches every connected panel
            Using b As New LineClient(10200), c As New LineClient(10200)
                b.Frame("CONNECT|1|x|hall:panel")
                c.Frame("CONNECT|1|x|porch:panel")
                t.Send("COMMAND|5|message|hello|5|BROADCAST" & ChrW(2))
                Assert.Equal("BROADCAST|hello|5|" & ChrW(2), b.ReadTo(ChrW(2)))
                Assert.Equal("BROADCAST|hello|5|" & ChrW(2), c.ReadTo(ChrW(2)))
            End Using
        End Using
    End Sub

    ' A manual camera set up on the cameras page; listed, snapshot saved, panned, against a stand-in camera
    <Fact>
    Public Sub ManualCameraSnapshotAndPan()
        Dim jpeg As Byte()
        Using bmp As New Drawing.Bitmap(8, 8), ms As New MemoryStream()
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Jpeg)
            jpeg = ms.ToArray()
        End Using
        Dim panned As New List(Of String)
        Dim cam As HttpListener = ServeHttp(Function(ctx)
                                                If ctx.Request.Url.AbsolutePath = "/pan" Then SyncLock panned : panned.Add(ctx.Request.QueryString("dir")) : End SyncLock
                                                Return If(ctx.Request.Url.AbsolutePath = "/snap.jpg", jpeg, Encoding.ASCII.GetBytes("ok"))
                                            End Function)
        Dim port As Integer = New Uri(cam.Prefixes.First()).Port
        Try
            Dim hex As String = BitConverter.ToString(Encoding.ASCII.GetBytes("Porch")).Replace("-", "")
            Dim base As String = "http://127.0.0.1:" & port
            prog.Http("/setup.html", "action=change_tab&id=cameras")
            prog.Http("/setup.html", "action=add_manual_camera&camera_name=Porch")
            prog.Http("/setup.html", "action=save_settings&url_-" & hex & "=" & WebUtility.UrlEncode(base & "/snap.jpg") &
                      "&urlpanleftstart_-" & hex & "=" & WebUtility.UrlEncode(base & "/pan?dir=left") &
                      "&urlpandownstart_-" & hex & "=" & WebUtility.UrlEncode(base & "/pan?dir=down"))
            Dim list As String = prog.Http("/JSON?request=getcameras")
            Dim id As String = Regex.Match(list, """Name"":""Porch"",""ID"":""([^""]+)""").Groups(1).Value
            Assert.NotEqual("", id)
            Assert.Contains(Convert.ToBase64String(jpeg), prog.Http("/JSON?request=getcamerasnapshot&camid=" & id))
            prog.Http("/cameras.html", "action=updatecam&camid=" & id & "&width=320")
            Dim snap As String = Path.Combine(prog.Folder, "html", "snapshots", id & ".jpg")
            RunningProgram.WaitFor(Function() File.Exists(snap), 10)
            Using img As Drawing.Image = Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(snap)))
                Assert.Equal(320, img.Width)
            End Using
            Assert.Contains("OK", prog.Http("/JSON?request=pancamera&camid=" & id & "&direction=leftstart"))
            Assert.Contains("Error", prog.Http("/JSON?request=pancamera&camid=" & id & "&direction=rightstart"))
            SyncLock panned
                Assert.Equal({"left"}, panned.ToArray())
            End SyncLock
        Finally
            cam.Stop()
        End Try
    End Sub

    ' Unregistered (licence ID 0), the tunnel client says so in the log and never reaches the stand-in server
    <Fact>
    Public Sub TunnelRefusesWithoutLicence()
        RunningProgram.WaitFor(Function() prog.Http("/log.html").Contains("Unable to connect to MyHS service, license ID is 0."), 30)
        Assert.False(PortsProgram.Tunnel.Pending())
    End Sub

    ' A touch client asks for an image at a smaller size and gets it resized, and for a found camera's picture by name
    <Fact>
    Public Sub TouchImageIsResized()
        Directory.CreateDirectory(Path.Combine(prog.Folder, "html", "images"))
        Using bmp As New Drawing.Bitmap(64, 32)
            bmp.Save(Path.Combine(prog.Folder, "html", "images", "p3wide.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        Using t As New LineClient(10200)
            t.Frame("CONNECT|1|x|images:panel")
            If Not t.Frame("COMMAND|2|authenticate|default::default").Contains("TIMECHANGE|") Then t.ReadTo(ChrW(2))
            Dim reply As String = t.Frame("COMMAND|3|getimage|images/p3wide.png|16|8")
            Assert.StartsWith("3|FILE", reply)
            Using img As Drawing.Image = Drawing.Image.FromStream(New MemoryStream(Convert.FromBase64String(reply.Substring(6))))
                Assert.Equal(16, img.Width)
            End Using
            ' with discovery on, a camera named Gate10 answers the search; its first lens's picture is asked for by name
            Dim frame As Byte() = {&HFF, &HD8, 1, &HFF, &HD9}
            ' the camera's settings calls ask for a login and are recorded with the login given
            Dim cgi As New Concurrent.ConcurrentQueue(Of String)
            Dim cam As HttpListener = ServeHttp(Function(ctx)
                                                    If Not ctx.Request.RawUrl.StartsWith("/hy-cgi/") Then Return frame
                                                    Dim auth As String = ctx.Request.Headers("Authorization")
                                                    If auth Is Nothing Then
                                                        ctx.Response.StatusCode = 401
                                                        ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""cam""")
                                                    Else
                                                        cgi.Enqueue(Encoding.ASCII.GetString(Convert.FromBase64String(auth.Substring(6))) & " " & ctx.Request.RawUrl)
                                                    End If
                                                    Return {}
                                                End Function)
            Try
                prog.Http("/setup.html", "action=change_tab&id=cameras")
                prog.Http("/setup.html", "action=save_settings&gFoscamDiscover=on")
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                PortsProgram.Discovery.Client.ReceiveTimeout = 10000
                PortsProgram.Discovery.Receive(from)
                Dim r(81) As Byte, port As Integer = New Uri(cam.Prefixes.First()).Port
                Encoding.ASCII.GetBytes("MO_I").CopyTo(r, 0) : r(4) = 1
                Encoding.ASCII.GetBytes("00626E0A0B0C").CopyTo(r, 23)
                Encoding.ASCII.GetBytes("Gate10").CopyTo(r, 36)
                r(57) = 127 : r(60) = 1 : r(80) = CByte(port \ 256) : r(81) = CByte(port Mod 256)
                PortsProgram.Discovery.Send(r, r.Length, from)
                RunningProgram.WaitFor(Function() prog.Http("/JSON?request=getcameras").Contains("""Gate10"""), 10)
                Assert.Equal("4|FILE" & Convert.ToBase64String(frame), t.Frame("COMMAND|4|getimage|CAMNAME=Gate10_0"))
                ' its password is changed with the one it has, and the new one is used and kept from then on
                Assert.Contains("ok", prog.Http("/JSON", "{""action"":""configurecamera"",""user"":""default"",""pass"":""default"",""camera_id"":""00626E0A0B0C"",""camera_name"":""Gate10"",""username"":""admin"",""password"":""old1"",""newpassword"":""new2""}"))
                Assert.StartsWith("admin:old1 /hy-cgi/user.cgi?cmd=edituser&at_username=admin&at_newpassword=new2&", cgi.First())
                Assert.Equal(3, cgi.Count)
                Assert.All(cgi.Skip(1), Sub(q) Assert.StartsWith("admin:new2 ", q))
                Assert.Contains("pass_00626E0A0B0C=new2", File.ReadAllText(Path.Combine(prog.Folder, "Config", "hspi_HSTouch.ini")))
            Finally
                prog.Http("/setup.html", "action=save_settings&gFoscamDiscover=False")
                cam.Stop()
            End Try
        End Using
    End Sub

    ' Speech to a panel's speaker reaches the panel as PLAYWAV, from the file a speaker client speaks it to
    <Fact>
    Public Sub SpeechReachesTouchPanel()
        Using sc = ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(New ScsTcpEndPoint("127.0.0.1", 10401), New ScriptTests.SpeakerClient()), t As New LineClient(10200)
            sc.Connect()
            sc.ServiceProxy.Connect("TTS", "1", "127.0.0.1", "speaker", "none")
            t.Frame("CONNECT|1|x|speech:panel:2:3.0:1")
            Using c = Connect(Of IHSApplication)()
                c.ServiceProxy.Speak("hello panel", False, "*:panel")
            End Using
            Dim got As String = ""
            Do
                got &= t.ReadTo(ChrW(2))
            Loop Until got.Contains("PLAYWAV|")
            Assert.Contains("PLAYWAV|" & Convert.ToBase64String(Encoding.UTF8.GetBytes("hello panel")) & ChrW(2), got)
            sc.Disconnect()
        End Using
    End Sub

    ''' <summary>A legacy music plug-in with one player, playing at a volume.</summary>
    Public Class MusicPlugin
        Inherits PluginApiTests.LegacyPlugin
        Private ReadOnly plugName As String
        Public ReadOnly Property Volume As Integer
        Public ReadOnly Property State As player_state_values = player_state_values.playing
        Public Sub New(name As String, vol As Integer)
            plugName = name
            Volume = vol
        End Sub
        Public Overrides ReadOnly Property Name As String
            Get
                Return plugName
            End Get
        End Property
        Public Function Capabilities() As Integer
            Return Scheduler.HSPI_HSTOUCH.Util.CA_MUSIC
        End Function
    End Class

    ' A touch client lists two music plug-ins and reads the second one's player
    <Fact>
    Public Sub TouchClientReadsMusicPlayers()
        Dim a As New MusicPlugin("P3 Music A", 10), b As New MusicPlugin("P3 Music B", 20)
        Using ca = Connect(Of IHSApplication)(a), cb = Connect(Of IHSApplication)(b), t As New LineClient(10200)
            ca.ServiceProxy.Connect(a.Name, "")
            cb.ServiceProxy.Connect(b.Name, "")
            RunningProgram.WaitFor(Function() a.Calls.Any() AndAlso b.Calls.Any(), 30)
            t.Frame("CONNECT|1|x|music:panel")
            If Not t.Frame("COMMAND|2|authenticate|default::default").Contains("TIMECHANGE|") Then t.ReadTo(ChrW(2))
            Dim got As String = ""
            ' the reply to a frame; the frames pushed before it are kept in got
            Dim ask = Function(f As String) As String
                          t.Send(f & ChrW(2))
                          Dim id As String = f.Split("|"c)(1) & "|"
                          Do Until got.Split(ChrW(2)).Any(Function(x) x.StartsWith(id))
                              got &= t.ReadTo(ChrW(2))
                          Loop
                          Return got.Split(ChrW(2)).First(Function(x) x.StartsWith(id))
                      End Function
            Assert.Equal("3|2|2|P3 Music A/1/1/P3 Music A|P3 Music B/2/1/P3 Music B", ask("COMMAND|3|musiccount"))
            Assert.StartsWith("4|1|20|", ask("COMMAND|4|playerstatus|2|1"))
            ' the plug-ins leave one after the other
            cb.Disconnect()
            Threading.Thread.Sleep(1000)
        End Using
        ' the players' polls see them gone and tell the panels; let that pass before the next test's panel
        Threading.Thread.Sleep(3000)
    End Sub

    ' The port and the ASCII box saved on setup.html take effect at once
    <Fact>
    Public Sub AsciiPortFollowsSetup()
        Dim port As Integer = FreePort()
        prog.Http("/setup.html", "action=change_tab&id=network")
        Dim save = Sub(p As Integer, enabled As String) prog.Http("/setup.html", Regex.Replace(Regex.Replace(WebPageTests.FormPost(
            prog.Http("/setup.html?tab=network"), "gEnableASCIIPort"), "gASCIIPort=\d*", "gASCIIPort=" & p), "gEnableASCIIPort=\w+", "gEnableASCIIPort=" & enabled))
        Try
            save(port, "False")
            RunningProgram.WaitFor(Function() Not RunningProgram.PortOpen(11000), 10)
            save(port, "True")
            RunningProgram.WaitFor(Function() RunningProgram.PortOpen(port), 10)
            Using a As New LineClient(port)
                Assert.Equal("ok", a.Cmd("AU,default,default"))
            End Using
        Finally
            save(11000, "False")
            save(11000, "True")
        End Try
    End Sub

    ' With camera discovery off in the touch server's settings no camera search goes out
    <Fact>
    Public Sub CameraDiscoveryOffSendsNoSearch()
        Assert.Equal(0, PortsProgram.Discovery.Available)
    End Sub
End Class
