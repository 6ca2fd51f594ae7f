Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices.Controls
Imports Xunit

''' <summary>
''' A plug-in on 127.0.0.1 calls the application API over the plug-in port (TCP 10400, HSCF) for
''' events, categories, mail and the network helpers.
''' </summary>
<Collection("program")>
Public Class ApiGroupTests

    Private ReadOnly prog As SharedProgram

    Public Sub New(prog As SharedProgram)
        Me.prog = prog
    End Sub

    ''' <summary>An event made by a plug-in is found by name, runs its device action when triggered, and while
    ''' disabled its time trigger does not run it; it reads back with its action and is deleted; bad actions and unknown events are refused.</summary>
    <Fact>
    Public Sub EventsAreMadeFoundTriggeredAndDisabled()
        Dim lamp As Integer = AutomationTests.NewWebDevice(prog, "H2Lamp")
        Using sdkClient = Connect(Of IHsController)(), legacyClient = Connect(Of IHSApplication)()
            Dim hs As IHsController = sdkClient.ServiceProxy
            Dim legacy As IHSApplication = legacyClient.ServiceProxy
            Dim ev As Integer = hs.CreateEventWithNameInGroup("H2Run", "H2")
            Assert.True(ev > 0)
            Assert.True(legacy.EventExists("H2Run"))
            Assert.False(legacy.EventExists("H2Missing"))
            Assert.Equal(ev, hs.GetEventRefByName("H2Run"))
            Assert.Equal(ev, hs.GetEventRefByNameAndGroup("H2Run", "H2"))

            Assert.Equal("", hs.AddDeviceActionToEvent(ev, New ControlEvent(lamp) With {.ControlValue = 100, .Label = "On"}))
            Assert.NotEqual("", hs.AddDeviceActionToEvent(ev, New ControlEvent(0)))
            Assert.NotEqual("", hs.AddDeviceActionToEvent(ev + 100000, New ControlEvent(lamp)))
            Assert.True(hs.TriggerEventByRef(ev))
            RunningProgram.WaitFor(Function() legacy.DeviceValueEx(lamp) = 100, 10)
            Assert.False(hs.TriggerEventByRef(ev + 100000))
            Assert.Equal(0, legacy.TriggerEvent("H2Missing"))

            prog.Http("/JSON?request=controldevicebyvalue&ref=" & lamp & "&value=0")
            legacy.DisableEvent("H2Run")
            Assert.False(hs.EventEnabled(ev))
            Assert.True(hs.EventSetTimeTrigger(ev, Now.AddSeconds(2)))
            Threading.Thread.Sleep(4000)
            Assert.Equal(0.0, legacy.DeviceValueEx(lamp))
            hs.EnableEventByRef(ev)
            Assert.True(hs.EventEnabled(ev))
            Assert.True(hs.EventSetTimeTrigger(ev, Now.AddSeconds(2)))
            RunningProgram.WaitFor(Function() legacy.DeviceValueEx(lamp) = 100, 10)
            Dim previous As String = ""
            Dim previousTime As Date = Date.MinValue
            legacy.GetPreviousEventRan(previous, previousTime)
            Assert.Equal("H2 H2Run", previous)
            Assert.True(previousTime > Date.MinValue)

            Dim data As Events.EventData = hs.GetEventByRef(ev)
            Assert.Equal({"H2Run", "H2", "1"}, {data.Event_Name, data.GroupName, data.Action_Count.ToString()})
            Assert.Contains(hs.GetEventsByGroup(data.GroupID), Function(e) e.Event_Ref = ev)
            hs.DeleteEventByRef(ev)
            Assert.False(hs.EventExistsByRef(ev))
            Assert.False(legacy.EventExists("H2Run"))
        End Using
    End Sub

    ''' <summary>A category is made once per name (also on renaming), holds the device refs added to it, renamed and deleted.</summary>
    <Fact>
    Public Sub CategoriesHoldDeviceRefs()
        Dim a As Integer = AutomationTests.NewWebDevice(prog, "H7A")
        Dim b As Integer = AutomationTests.NewWebDevice(prog, "H7B")
        Using client = Connect(Of IHsController)()
            Dim hs As IHsController = client.ServiceProxy
            Dim id As String = hs.CreateCategory("H7 Lights", "")
            Assert.NotEqual("", id)
            Assert.Equal("", hs.CreateCategory("h7 lights", ""))
            Assert.Equal("H7 Lights", hs.GetAllCategories()(id))
            ' a name given with a trailing space is kept, and found, without it
            Dim porch As String = hs.CreateCategory("H7 Porch ", "")
            Assert.Equal({"H7 Porch", ""}, {hs.GetCategoryNameById(porch), hs.CreateCategory("h7 porch", "")})
            hs.DeleteCategoryById(porch)
            ' renaming on setup.html to a name another category holds is refused; both stay
            Dim fans As String = hs.CreateCategory("H7 Fans", "")
            prog.Http("/setup.html", "action=change_tab&id=categories")
            prog.Http("/setup.html", "action=save_category_name&guid=" & fans & "&category_name=h7+lights")
            prog.Http("/setup.html", "action=change_tab&id=general")
            Assert.Equal({"H7 Fans", "H7 Lights"}, {hs.GetCategoryNameById(fans), hs.GetCategoryNameById(id)})
            hs.SetNameForCategoryById(fans, "h7 lights")
            Assert.Equal({"H7 Fans", "H7 Lights"}, {hs.GetCategoryNameById(fans), hs.GetCategoryNameById(id)})
            hs.DeleteCategoryById(fans)

            Assert.Equal({a}, hs.AddRefToCategory(id, a).ToArray())
            Assert.Equal({a, b}, hs.AddRefsToCategory(id, New List(Of Integer)({b})).OrderBy(Function(r) r).ToArray())
            Assert.Equal({b}, hs.RemoveRefFromCategory(id, a).ToArray())
            Assert.Equal({b}, hs.GetRefsByCategoryId(id).ToArray())
            ' the device utility page, still listing two categories deleted meanwhile, makes them again, each with its own id
            For Each n As String In {"H7 New A", "H7 New B"} : hs.DeleteCategoryById(hs.CreateCategory(n, "")) : Next
            prog.Http("/deviceutility", "ref=" & a & "&action=edit_device&categoryselect=H7+New+A%7CH7+New+B&categoryselect.close=H7+New+A%7CH7+New+B")
            Dim made = hs.GetAllCategories().Where(Function(c) c.Value.StartsWith("H7 New")).ToList()
            Assert.Equal({"H7 New A", "H7 New B"}, made.Select(Function(c) c.Value).OrderBy(Function(n) n).ToArray())
            Assert.All(made, Sub(c) Assert.Equal({a}, hs.GetRefsByCategoryId(c.Key).ToArray()))
            made.ForEach(Sub(c) hs.DeleteCategoryById(c.Key))

            hs.SetNameForCategoryById(id, "H7 Lamps")
            Assert.Equal("H7 Lamps", hs.GetCategoryNameById(id))
            Assert.Equal("", hs.CreateCategory("h7 lamps", ""))
            hs.DeleteCategoryById(id)
            Assert.False(hs.GetAllCategories().ContainsKey(id))
        End Using
    End Sub

    ''' <summary>With the SMTP server set on the setup page, a plug-in's mail reaches it, sent from the
    ''' configured sender when the plug-in gives none.</summary>
    <Fact>
    Public Sub SendEmailReachesTheSmtpServer()
        Dim messages As New Concurrent.ConcurrentQueue(Of String)
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Do
                                                  Using c As TcpClient = l.AcceptTcpClient(), r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                                                      w.WriteLine("220 localhost SMTP")
                                                      Dim sb As New Text.StringBuilder()
                                                      Do
                                                          Dim line As String = r.ReadLine()
                                                          If line Is Nothing Then Exit Do
                                                          sb.AppendLine(line)
                                                          If line.ToUpper() = "DATA" Then
                                                              w.WriteLine("354 go ahead")
                                                              Do
                                                                  line = r.ReadLine()
                                                                  If line Is Nothing OrElse line = "." Then Exit Do
                                                                  sb.AppendLine(line)
                                                              Loop
                                                              messages.Enqueue(sb.ToString())
                                                              w.WriteLine("250 queued")
                                                          ElseIf line.ToUpper() = "QUIT" Then
                                                              w.WriteLine("221 bye")
                                                              Exit Do
                                                          Else
                                                              w.WriteLine("250 ok")
                                                          End If
                                                      Loop
                                                  End Using
                                              Loop
                                          Catch
                                          End Try
                                      End Sub) With {.IsBackground = True}
        t.Start()
        Try
            prog.Http("/setup.html", "action=save_settings&gSMTPServer=127.0.0.1&gSMTPPortNumber=" & port & "&gSMTPFrom=house%40example.com")
            Using client = Connect(Of IHSApplication)()
                client.ServiceProxy.SendEmail("carol@example.com", "", "dave@example.com", "", "H13 subject", "H13 body", "")
            End Using
            RunningProgram.WaitFor(Function() messages.Count > 0, 10)
            Dim msg As String = messages.Single()
            Assert.Contains("MAIL FROM:<house@example.com>", msg)
            Assert.Contains("RCPT TO:<carol@example.com>", msg)
            Assert.Contains("RCPT TO:<dave@example.com>", msg)
            Assert.Contains("Subject: H13 subject", msg)
            Assert.Contains("H13 body", msg)
        Finally
            l.Stop()
        End Try
    End Sub

    ''' <summary>GetURL fetches a page from a server on this machine (tags stripped when asked, an error text
    ''' when nothing answers); ping reaches 127.0.0.1 and not an unknown host; the program names an IPv4 address.</summary>
    <Fact>
    Public Sub NetworkHelpersReachThisMachine()
        Dim http As HttpListener = ServeHttp(Function(ctx) Text.Encoding.UTF8.GetBytes("<html><body><b>H14</b> page " & ctx.Request.Url.AbsolutePath & "</body></html>"))
        Dim port As Integer = New Uri(http.Prefixes.First()).Port
        Try
            Using client = Connect(Of IHSApplication)()
                Dim hs As IHSApplication = client.ServiceProxy
                Assert.Equal("H14 page /h14.html", hs.GetURL("http://127.0.0.1", "/h14.html", True, port).Trim())
                Assert.Contains("<b>H14</b>", hs.GetURL("http://127.0.0.1", "/h14.html", False, port))
                Dim elapsed As String = ""
                Assert.Contains("<b>H14</b>", CStr(hs.GetURLEx("http://127.0.0.1", "/h14.html", elapsed, port)))
                Assert.Contains("Milliseconds", elapsed)
                http.Stop()
                Assert.StartsWith("ERROR", hs.GetURL("http://127.0.0.1", "/h14.html", True, port))

                Assert.Equal(0, hs.ping("127.0.0.1"))
                Assert.Equal(26118, hs.ping("h14-no-such-host.invalid"))
                Dim ip As IPAddress = Nothing
                Assert.True(IPAddress.TryParse(hs.GetIPAddress(), ip))
                Assert.Equal(AddressFamily.InterNetwork, ip.AddressFamily)
            End Using
        Finally
            If http.IsListening Then http.Stop()
        End Try
    End Sub

End Class
