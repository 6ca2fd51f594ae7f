Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program as its users do: TalteLix's service under mono-service (or VALBEDEX's desktop start under mono), in a
''' fresh folder made from the build output, with Config\settings.ini holding the given settings. Tests talk to it
''' over its ports.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Public ReadOnly Folder As String
    Public ReadOnly WebPort As Integer
    Private ReadOnly asDesktop As Boolean
    Private proc As Process

    Public Sub New(ParamArray settings() As String)
        Me.New(False, settings)
    End Sub

    ''' <summary>The desktop start, VALBEDEX.exe under mono (needs DISPLAY), in place of the service.</summary>
    Public Shared Function Desktop(ParamArray settings() As String) As RunningProgram
        Return New RunningProgram(True, settings)
    End Function

    Private Sub New(desktop As Boolean, settings() As String)
        Folder = Path.Combine(Path.GetTempPath(), "syvonia-test-" & Guid.NewGuid().ToString("N"))
        CopyFolder(AppDomain.CurrentDomain.BaseDirectory, Folder)
        WebPort = FreePort()
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        File.WriteAllLines(Path.Combine(Folder, "Config", "settings.ini"),
                           {"[Settings]", "gWebSvrPort=" & WebPort}.Concat(settings))
        ' the touch server's settings (camera discovery among them) are read from its own ini
        File.WriteAllLines(Path.Combine(Folder, "Config", "hspi_HSTouch.ini"),
                           {"[Settings]", "CameraDiscoveryAddress=127.0.0.1"}.Concat(settings))
        asDesktop = desktop
        Start()
    End Sub

    ''' <summary>Starts the program in Folder (again after a Stop: the same folder and lock file, reading what the last
    ''' start saved) and waits for its web port (WebPort unless given) and the plug-in port.</summary>
    Public Sub Start(Optional port As Integer = 0)
        If port = 0 Then port = WebPort
        Dim psi As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(Folder, "service.lock") & " -d:" & Folder & "/ TalteLix.exe")
        If asDesktop Then psi = New ProcessStartInfo("mono", "VALBEDEX.exe")
        psi.UseShellExecute = False
        psi.WorkingDirectory = Folder
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("PATH") = Folder & ":" & Environment.GetEnvironmentVariable("PATH")
        proc = Process.Start(psi)
        WaitFor(Function() PortOpen(port) AndAlso PortOpen(10400), 120)
    End Sub

    ''' <summary>Stops the service (SIGTERM, as the service manager does) and waits for the process to end.</summary>
    Public Function [Stop]() As Boolean
        If proc.HasExited Then Return True
        Dim kill As Process = Process.Start("kill", "-TERM " & proc.Id)
        kill.WaitForExit()
        Return proc.WaitForExit(150000)
    End Function

    Public Function Http(pathAndQuery As String, Optional post As String = Nothing) As String
        Using wc As New WebClient()
            Dim url As String = "http://127.0.0.1:" & WebPort & pathAndQuery
            If post Is Nothing Then Return wc.DownloadString(url)
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return wc.UploadString(url, post)
        End Using
    End Function

    Public Shared Function PortOpen(port As Integer) As Boolean
        Try
            Using c As New TcpClient()
                c.Connect("127.0.0.1", port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Shared Sub WaitFor(cond As Func(Of Boolean), seconds As Integer)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Not cond()
            If sw.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("program did not get there in " & seconds & " s")
            Threading.Thread.Sleep(250)
        End While
    End Sub


    Private Shared Sub CopyFolder(src As String, dst As String)
        For Each d As String In Directory.GetDirectories(src, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(d.Replace(src, dst & Path.DirectorySeparatorChar))
        Next
        Directory.CreateDirectory(dst)
        For Each f As String In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            File.Copy(f, f.Replace(src, dst & Path.DirectorySeparatorChar), True)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            [Stop]()
        Catch
        End Try
        If Not proc.HasExited Then proc.Kill()
    End Sub
End Class

''' <summary>What the tests share to reach the program: a free port, and a connection to the plug-in port as a plug-in makes it.</summary>
Public Module ProgramPorts
    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>An HTTP server on 127.0.0.1 at a free port (its one prefix, ending in "/", is its URL): each request is
    ''' answered with the body respond gives, or 404 when it gives Nothing. Stop it when done.</summary>
    Public Function ServeHttp(respond As Func(Of HttpListenerContext, Byte())) As HttpListener
        Dim http As New HttpListener()
        http.Prefixes.Add("http://127.0.0.1:" & FreePort() & "/")
        http.Start()
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Do
                                                  Dim ctx As HttpListenerContext = http.GetContext()
                                                  Dim body As Byte() = respond(ctx)
                                                  If body Is Nothing Then ctx.Response.StatusCode = 404 Else ctx.Response.OutputStream.Write(body, 0, body.Length)
                                                  ctx.Response.Close()
                                              Loop
                                          Catch
                                          End Try
                                      End Sub) With {.IsBackground = True}
        t.Start()
        Return http
    End Function

    Public Function Connect(Of T As Class)(Optional plugin As Object = Nothing) As HSCF.Communication.ScsServices.Client.IScsServiceClient(Of T)
        Dim client = HSCF.Communication.ScsServices.Client.ScsServiceClientBuilder.CreateClient(Of T)(New HSCF.Communication.Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint("127.0.0.1", 10400), plugin)
        client.Connect()
        Return client
    End Function
End Module

''' <summary>One running program shared by the tests of the collection "program".</summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of SharedProgram)
End Class

Public Class SharedProgram
    Inherits RunningProgram
    Public Sub New()
        ' The licence server: a port on this machine where nothing answers.
        MyBase.New("regserver=127.0.0.1:" & FreePort())
    End Sub
End Class
