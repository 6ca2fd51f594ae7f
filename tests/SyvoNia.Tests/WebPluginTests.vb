Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HomeSeer.PluginSdk
Imports Xunit

''' <summary>A plug-in connected over the plug-in port shows its pages through the web server and gets their posts.</summary>
<Collection("program")>
Public Class WebPluginTests
    Private ReadOnly prog As SharedProgram

    Public Sub New(p As SharedProgram)
        prog = p
    End Sub

    ''' <summary>An SDK plug-in with a settings page (Jui JSON) and a feature page; it records what the server sends it.</summary>
    Public Class PagePlugin
        Public ReadOnly Calls As New ConcurrentQueue(Of String)

        Public ReadOnly Property Id As String = "W3Pages"
        Public ReadOnly Property Name As String = "W3 Pages"
        Public ReadOnly Property AccessLevel As Integer = 1
        Public ReadOnly Property HasSettings As Boolean = True

        Public Function InitIO() As Boolean
            Return True
        End Function

        Public Sub ShutdownIO()
        End Sub

        Public Function GetJuiSettingsPages() As String
            Return "{""pages"":[{""id"":""w3main"",""name"":""W3 Main"",""type"":0,""views"":[{""id"":""w3colour"",""name"":""Colour"",""type"":1,""value"":""red""}]}]}"
        End Function

        Public Function SaveJuiSettingsPages(json As String) As Boolean
            Calls.Enqueue("Save " & json)
            Return True
        End Function

        Public Function PostBackProc(page As String, data As String, user As String, userRights As Integer) As String
            Calls.Enqueue("Post " & page & " " & data)
            Return "posted-" & page
        End Function
    End Class

    <Fact>
    Public Sub SettingsAndFeaturePageShownAndPostedBack()
        Dim plugin As New PagePlugin()
        Dim client As IScsServiceClient(Of IHsController) = ScsServiceClientBuilder.CreateClient(Of IHsController)(New ScsTcpEndPoint("127.0.0.1", 10400), plugin)
        client.Connect()
        Using client
            Dim hs As IHsController = client.ServiceProxy
            hs.RegisterPlugin(plugin.Id, "")
            ' Settings page: the link is the plug-in's id; its Jui views are shown inside plugwrapper.html.
            Dim page As String = ""
            RunningProgram.WaitFor(Function()
                                       Try
                                           page = prog.Http("/" & plugin.Id)
                                       Catch ex As WebException
                                       End Try
                                       Return page.Contains("w3colour")
                                   End Function, 30)
            Assert.Contains("value='red'", page)
            Assert.Contains("plugin_save", page)
            prog.Http("/plugwrapper.html", "{""buttonId"":""save_plugin_settings"",""plugid"":""W3Pages"",""devRef"":0,""changes"":[{""Id"":""w3colour"",""Value"":""blue"",""PageId"":""w3main""}]}")
            Dim saved As String = plugin.Calls.Single(Function(c) c.StartsWith("Save "))
            Assert.Contains("""id"":""w3colour""", saved)
            Assert.Contains("""value"":""blue""", saved)

            ' Feature page: the plug-in's template under html\<id>\ is rendered; a post goes to its PostBackProc.
            hs.RegisterFeaturePage(plugin.Id, "w3page.html", "W3 page")
            Directory.CreateDirectory(Path.Combine(prog.Folder, "html", plugin.Id))
            File.WriteAllText(Path.Combine(prog.Folder, "html", plugin.Id, "w3page.html"), "<p>W3 {{ queries.x }}</p>")
            Assert.Contains("<p>W3 7</p>", prog.Http("/" & plugin.Id & "/w3page.html?x=7"))
            Assert.Equal("posted-w3page.html", prog.Http("/" & plugin.Id & "/w3page.html", "colour=green"))
            Assert.Contains("Post w3page.html colour=green", plugin.Calls)
        End Using
    End Sub

End Class

''' <summary>With IP blocking on, an address that failed to log in too often is refused (own program).</summary>
Public Class WebIPBlockTests

    ''' <summary>GET /devices.html with Basic "user:pass", sent to 127.0.0.1 from the loopback address
    ''' <paramref name="from"/> (the host's own address is never blocked); returns the status line, "" when refused.</summary>
    Private Shared Function GetFrom(p As RunningProgram, from As String, auth As String) As String
        Using c As New Sockets.TcpClient(New IPEndPoint(IPAddress.Parse(from), 0))
            c.Connect("127.0.0.1", p.WebPort)
            Dim s As Sockets.NetworkStream = c.GetStream()
            Dim req As Byte() = Text.Encoding.ASCII.GetBytes("GET /devices.html HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf &
                "Authorization: Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(auth)) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            s.Write(req, 0, req.Length)
            Try
                Return If(New StreamReader(s).ReadLine(), "")
            Catch ex As IOException
                Return ""
            End Try
        End Using
    End Function

    <Fact>
    Public Sub AddressRefusedAfterFailedLogins()
        ' [IPBlock] is its own section of settings.ini: the lines after it land there.
        Using p As New RunningProgram("gNoPW192=False", "[IPBlock]", "IPBlock_Enabled=True", "IPBlock_Failures=2")
            Assert.Contains(" 200", GetFrom(p, "127.0.0.2", "default:default"))
            ' The check first runs on failure IPBlock_Failures + 2, so the fourth refused login blocks the address.
            For i As Integer = 1 To 4
                Assert.Contains(" 401", GetFrom(p, "127.0.0.2", "default:wrong"))
            Next
            Assert.Equal("", GetFrom(p, "127.0.0.2", "default:default"))
            Assert.Contains(" 200", GetFrom(p, "127.0.0.3", "default:default"))
            Assert.True(p.Stop()) ' the block list's timer thread doesn't hold the process after a stop
        End Using
    End Sub

End Class
