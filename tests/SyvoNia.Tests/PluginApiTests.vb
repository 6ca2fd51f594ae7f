Imports System.Collections.Concurrent
Imports System.IO
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports Xunit

''' <summary>
''' A plug-in process on 127.0.0.1 talks to the running program over the plug-in port (TCP 10400, HSCF)
''' as plug-ins do: it connects, registers, calls the application API and is called back.
''' </summary>
<Collection("program")>
Public Class PluginApiTests

    Private ReadOnly prog As SharedProgram

    Public Sub New(prog As SharedProgram)
        Me.prog = prog
    End Sub

    ''' <summary>The plug-in's side of the connection: the members the core calls on it, found by name.</summary>
    Public Class TestPlugin
        Public ReadOnly Calls As New ConcurrentQueue(Of String)
        Private ReadOnly plugName As String

        Public Sub New(name As String)
            plugName = name
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return plugName.Replace(" ", "")
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return plugName
            End Get
        End Property

        ' 1 = a free plug-in: the core starts it without a licence lookup.
        Public ReadOnly Property AccessLevel As Integer
            Get
                Return 1
            End Get
        End Property

        Public Function InitIO() As Boolean
            Calls.Enqueue("InitIO")
            Return True
        End Function

        Public ReadOnly Property HasSettings As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub HsEvent(eventType As Constants.HSEvent, parms() As Object)
            Calls.Enqueue("HsEvent " & CInt(eventType) & " " & String.Join("|", parms))
        End Sub

        Public Sub ShutdownIO()
        End Sub
    End Class

    ''' <summary>A legacy plug-in's side: its API names AccessLevel as a method and InitIO takes the port.</summary>
    Public Class LegacyPlugin
        Public ReadOnly Calls As New ConcurrentQueue(Of String)

        Public Overridable ReadOnly Property Name As String
            Get
                Return "P1 Legacy"
            End Get
        End Property

        Public Function AccessLevel() As Integer
            Return 1
        End Function

        Public Function InitIO(port As String) As String
            Calls.Enqueue("InitIO " & port)
            Return ""
        End Function

        Public Function SupportsMultipleInstances() As Boolean
            Return False
        End Function

        Public Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))
            For Each cc As CAPI.CAPIControl In colSend
                Calls.Enqueue("SetIOMulti " & cc.Ref & "=" & cc.ControlValue)
            Next
        End Sub
    End Class

    Private Shared Sub WaitForCall(calls As ConcurrentQueue(Of String), prefix As String)
        RunningProgram.WaitFor(Function() calls.Any(Function(c) c.StartsWith(prefix)), 30)
    End Sub

    ''' <summary>SDK and legacy plug-ins register and are started; the SDK one makes a device, sets and
    ''' reads its feature's value, is called back on the value change, and gets the core's exceptions; the legacy one
    ''' gets the controls of the device whose interface it set.</summary>
    <Fact>
    Public Sub PluginRegistersMakesDeviceAndIsCalledBack()
        Dim plugin As New TestPlugin("P1 Test")
        Using client = Connect(Of IHsController)(plugin)
            Dim hs As IHsController = client.ServiceProxy
            Assert.True(hs.RegisterPlugin(plugin.Id, ""))
            WaitForCall(plugin.Calls, "InitIO")
            hs.RegisterEventCB(Constants.HSEvent.VALUE_CHANGE, plugin.Id)

            Dim data As NewDeviceData = DeviceFactory.CreateDevice(plugin.Id).WithName("P1 device") _
                .WithFeature(FeatureFactory.CreateFeature(plugin.Id).WithName("P1 level")).PrepareForHs()
            Dim devRef As Integer = hs.CreateDevice(data)
            Dim featRef As Integer = hs.GetDeviceByRef(devRef).AssociatedDevices.Single()
            Assert.Equal("P1 level", hs.GetFeatureByRef(featRef).Name)
            Assert.True(hs.UpdateFeatureValueByRef(featRef, 42))
            Assert.Equal(42.0, hs.GetFeatureByRef(featRef).Value)
            WaitForCall(plugin.Calls, "HsEvent 1024 ")
            Dim cb As String() = plugin.Calls.First(Function(c) c.StartsWith("HsEvent 1024 ")).Split("|"c)
            Assert.Equal({"42", "0", featRef.ToString()}, cb.Skip(2).ToArray())

            ' A status-change script that unregisters itself as it runs: later value changes still reach the plug-in.
            File.WriteAllText(Path.Combine(prog.Folder, "scripts", "P1Once.vb"), "Sub Main(parm As Object)" & vbLf & "  hs.UnRegisterStatusChangeCB(""P1Once.vb"")" & vbLf & "End Sub")
            Using legacyClient = Connect(Of IHSApplication)()
                Assert.True(legacyClient.ServiceProxy.RegisterStatusChangeCB("P1Once.vb", "Main"))
            End Using
            Dim v As Integer = 1000
            RunningProgram.WaitFor(Function()
                                       v += 1
                                       hs.UpdateFeatureValueByRef(featRef, v)
                                       Return plugin.Calls.Any(Function(c) c.StartsWith("HsEvent 1024 ") AndAlso CDbl(c.Split("|"c)(2)) > 1000)
                                   End Function, 60)

            ' A feature may have only one parent: the core's exception reaches the plug-in.
            Dim twoParents As New NewFeatureData()
            twoParents.Feature(EProperty.AssociatedDevices_New) = New HashSet(Of Integer)({devRef, featRef})
            twoParents.Feature(EProperty.InterfaceInstance) = ""
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() hs.CreateFeatureForDevice(twoParents))
            Assert.Contains("only be associated with one device", ex.Message)

            ' The first feature placed at 1 and a second one not yet placed: the device reads back with both.
            Dim mode As New NewFeatureData With {.Feature = FeatureFactory.CreateFeature(plugin.Id).WithName("P1 mode").PrepareForHs()}
            mode.Feature(EProperty.AssociatedDevices_New) = New HashSet(Of Integer)({devRef})
            Dim modeRef As Integer = hs.CreateFeatureForDevice(mode)
            hs.UpdateFeatureByRef(featRef, New Dictionary(Of EProperty, Object) From {{EProperty.DisplayIndex, 1}})
            Assert.Equal({featRef, modeRef}, hs.GetDeviceWithFeaturesByRef(devRef).FeatureDisplayPriority)
        End Using

        ' The legacy plug-in makes a device, sets its interface to itself, and gets the device's controls.
        Dim legacy As New LegacyPlugin()
        Using client = Connect(Of IHSApplication)(legacy)
            Dim lhs As IHSApplication = client.ServiceProxy
            Assert.True(lhs.Connect(legacy.Name, ""))
            WaitForCall(legacy.Calls, "InitIO ")
            Dim ref As Integer = lhs.NewDeviceRef("P1 legacy device")
            Dim dv As Scheduler.Classes.DeviceClass = CType(lhs.GetDeviceByRef(ref), Scheduler.Classes.DeviceClass)
            dv.Interface(lhs) = legacy.Name
            lhs.DeviceVSP_AddPair(ref, New VSVGPairs.VSPair(ePairStatusControl.Both) With {
                .PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 1, .Status = "Open", .Render = Enums.CAPIControlType.Button})
            prog.Http("/JSON?request=controldevicebyvalue&ref=" & ref & "&value=1")
            WaitForCall(legacy.Calls, "SetIOMulti " & ref & "=1")

            ' The interface name set as a string property moves the device to another interface and leaves its code.
            lhs.DeviceProperty_String(ref, Enums.eDeviceProperty.InterfaceName, "P1 Other")
            Dim moved As Scheduler.Classes.DeviceClass = CType(lhs.GetDeviceByRef(ref), Scheduler.Classes.DeviceClass)
            Assert.Equal({"P1 Other", ""}, {moved.Interface(Nothing), moved.Code(Nothing)})
        End Using
    End Sub

    ''' <summary>A global variable keeps its value and type (counters: AutomationTests.CounterAndTimerMadeOnThePageRunAndAreReported).</summary>
    <Fact>
    Public Sub Variables()
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            hs.CreateVar("P1Var")
            hs.SaveVar("P1Var", 2.5)
            Assert.Equal(2.5, hs.GetVar("P1Var"))
        End Using
    End Sub

    ''' <summary>An ini setting saved by a plug-in lands in the program's Config folder and reads back;
    ''' a file name leading out of Config reads nothing.</summary>
    <Fact>
    Public Sub IniSettingsRoundTrip()
        Using legacyClient = Connect(Of IHSApplication)(), sdkClient = Connect(Of IHsController)()
            legacyClient.ServiceProxy.SaveINISetting("P1", "Colour", "green", "p1plugin.ini")
            Assert.Equal("green", legacyClient.ServiceProxy.GetINISetting("P1", "Colour", "none", "p1plugin.ini"))
            Assert.Equal("none", legacyClient.ServiceProxy.GetINISetting("P1", "Other", "none", "p1plugin.ini"))
            Assert.Contains("Colour=green", File.ReadAllText(Path.Combine(prog.Folder, "Config", "p1plugin.ini")))
            Assert.Equal("green", sdkClient.ServiceProxy.GetIniSection("P1", "p1plugin.ini")("Colour"))
            File.WriteAllLines(Path.Combine(prog.Folder, "p1outside.ini"), {"[P1]", "Colour=red"})
            Assert.Empty(sdkClient.ServiceProxy.GetIniSection("P1", "../p1outside.ini"))
        End Using
    End Sub

    ''' <summary>A log line written by the plug-in is found again by type; sunrise comes before
    ''' sunset today; a month's last Monday is found; a folder's files are listed (its own before its subfolders'), and zipped unzip to the same files.</summary>
    <Fact>
    Public Sub LogSunAndZip()
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            hs.WriteLog("P1Plugin", "plug-in log line 7")
            ' While nothing matches, the program answers with an error (its log query returns Nothing), so wait it out.
            RunningProgram.WaitFor(Function()
                                       Try
                                           Return hs.GetLog_Date_Text(Now.AddHours(-1), Now.AddHours(1), "P1Plugin", "", False).Length > 0
                                       Catch ex As NullReferenceException
                                           Return False
                                       End Try
                                   End Function, 20)
            Assert.Equal("plug-in log line 7", hs.GetLog_Date_Text(Now.AddHours(-1), Now.AddHours(1), "P1Plugin", "", False)(0).LogText)

            Assert.True(hs.SunriseDt < hs.SunsetDt)
            Assert.Equal(Today, hs.SunriseDt.Date)
            Assert.Equal(New Date(2099, 1, 26), hs.GetSpecialDay(DayOfWeek.Monday, CD_DAY_IS_TYPE.Last, New Date(2099, 1, 1), True))

            Dim src As String = Path.Combine(prog.Folder, "p1zip", "src")
            Directory.CreateDirectory(Path.Combine(src, "sub"))
            File.WriteAllText(Path.Combine(src, "a.txt"), "alpha")
            File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "beta")
            Dim zipFile As String = Path.Combine(prog.Folder, "p1zip", "p1.zip")
            Assert.Equal({"a.txt", "b.txt"}, hs.RecurseFilesEx(src).Select(Function(f) Path.GetFileName(f)).ToArray())
            hs.Zip(src, zipFile)
            Assert.True(File.Exists(zipFile))
            Dim dest As String = Path.Combine(prog.Folder, "p1zip", "out")
            hs.UnZipDest(zipFile, dest)
            Assert.Equal("beta", File.ReadAllText(Directory.GetFiles(dest, "b.txt", SearchOption.AllDirectories).Single()))
            Assert.Equal("alpha", File.ReadAllText(Directory.GetFiles(dest, "a.txt", SearchOption.AllDirectories).Single()))
        End Using
    End Sub

    ''' <summary>A page link a plug-in registers is among the plug-in links until it is unregistered.</summary>
    <Fact>
    Public Sub RegisteredLinksAreListed()
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            Dim link As New WebPageDesc With {.link = "H5Plug/page", .linktext = "H5 Page", .plugInName = "H5Plug", .plugInInstance = "2"}
            hs.RegisterLinkEx(link)
            Assert.Contains("<a href=""H5Plug/page?instance=2"">H5 Page</a>", hs.GetPlugLinks())
            hs.UnRegisterLinkEx(link)
            Assert.DoesNotContain("H5Plug", hs.GetPlugLinks())
        End Using
    End Sub

End Class
