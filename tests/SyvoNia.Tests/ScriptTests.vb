Imports System.IO
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Xunit

''' <summary>
''' Scripts, voice commands, speaker clients, and the user scripts of VBscripts/CSscripts through examples/ScriptHost:
''' driven as plug-ins, speaker clients and web clients do, on the shared running program.
''' </summary>
<Collection("program")>
Public Class ScriptTests

    Private ReadOnly prog As SharedProgram

    ' Makes a device (Location2|Location|Name[|parent ref|wanted ref|On value]) with Off=0 / On (255) controls, shown and
    ' voice-controlled. A wanted ref (one a script names) is reached by taking and letting go of the refs below it.
    Friend Const MakeDeviceScript As String =
"Function Make(parm As Object) As Object
  Dim p() As String = parm.ToString.Split(""|""c)
  Dim r As Integer = hs.NewDeviceRef(p(2))
  Do While p.Length > 4 AndAlso r < CInt(p(4))
    hs.DeleteDevice(r)
    r = hs.NewDeviceRef(p(2))
  Loop
  Dim dv As Object = hs.GetDeviceByRef(r)
  dv.Location2(hs) = p(0)
  dv.Location(hs) = p(1)
  dv.MISC_Set(hs, Enums.dvMISC.SHOW_CONTROL)
  dv.MISC_Set(hs, Enums.dvMISC.VOICE_CONTROL)
  For Each v As Integer In {0, If(p.Length > 5, CInt(p(5)), 255)}
    Dim vs As New VSVGPairs.VSPair(ePairStatusControl.Both)
    vs.PairType = VSVGPairs.VSVGPairType.SingleValue
    vs.Value = v
    vs.Status = If(v = 0, ""Off"", ""On"")
    vs.ControlUse = If(v = 0, ePairControlUse._Off, ePairControlUse._On)
    vs.Render = Enums.CAPIControlType.Button
    hs.DeviceVSP_AddPair(r, vs)
  Next
  If p.Length > 3 AndAlso p(3) <> """" Then
    Dim parent As Object = hs.GetDeviceByRef(CInt(p(3)))
    dv.Relationship(hs) = Enums.eRelationship.Child
    dv.AssociatedDevice_Add(hs, parent.Ref(hs))
    parent.Relationship(hs) = Enums.eRelationship.Parent_Root
    parent.AssociatedDevice_Add(hs, r)
  End If
  Return r
End Function"

    Public Sub New(p As SharedProgram)
        prog = p
        File.WriteAllText(Path.Combine(prog.Folder, "scripts", "MakeDevice.vb"), MakeDeviceScript)
    End Sub

    Friend Shared Function Plugin() As IScsServiceClient(Of IHSApplication)
        Return Connect(Of IHSApplication)()
    End Function

    Friend Shared Function MakeDevice(spec As String) As Integer
        Using c = Plugin()
            Return CInt(c.ServiceProxy.RunScriptFunc("MakeDevice.vb", "Make", spec, True, False))
        End Using
    End Function

    Friend Shared Sub WaitForLog(text As String)
        Using c = Plugin()
            RunningProgram.WaitFor(Function() c.ServiceProxy.LogGet().Contains(text), 30)
        End Using
    End Sub

    Friend Shared Function Runs(args As String) As String
        Dim psi As New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScriptHost.exe") & " " & args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Dim errors As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, args & ": " & output & errors.Result)
            Return output
        End Using
    End Function

    ' A .vb (also one with #INCLUDE) and a .cs script in scripts\ run from the plug-in API with a parameter (named function, its result
    ' back) and from an event's run-script action.
    <Fact>
    Public Sub VbAndCsScriptsRunFromApiAndEvent()
        Dim scripts As String = Path.Combine(prog.Folder, "scripts")
        File.WriteAllText(Path.Combine(scripts, "Twice.vb"),
            "Function Twice(parm As Object) As Object" & vbLf & "  hs.WriteLog(""VbScript"", ""twice "" & parm)" & vbLf & "  Return CInt(parm) * 2" & vbLf & "End Function")
        File.WriteAllText(Path.Combine(scripts, "Echo.cs"),
            "public object Echo(object parm)" & vbLf & "{" & vbLf & "  hs.WriteLog(""CsScript"", ""echo "" + parm);" & vbLf & "  return ""cs:"" + parm;" & vbLf & "}")
        File.WriteAllText(Path.Combine(scripts, "Thrice.vb"), "#INCLUDE TimesThree.vb" & vbLf & "Function Thrice(parm As Object) As Object" & vbLf & "  Return TimesThree(CInt(parm))" & vbLf & "End Function")
        File.WriteAllText(Path.Combine(scripts, "TimesThree.vb"), "Function TimesThree(n As Integer) As Integer" & vbLf & "  Return n * 3" & vbLf & "End Function")
        ' a line that holds the word "imports" stays in its function
        File.WriteAllText(Path.Combine(scripts, "Exports.vb"), "Function Exports(parm As Object) As Object" & vbLf & "  Return ""imports "" & parm" & vbLf & "End Function")
        Using c = Plugin()
            Dim hs As IHSApplication = c.ServiceProxy
            Assert.Equal("42", Convert.ToString(hs.RunScriptFunc("Twice.vb", "Twice", "21", True, False)))
            Assert.Equal("63", Convert.ToString(hs.RunScriptFunc("Thrice.vb", "Thrice", "21", True, False)))
            Assert.Equal("cs:abc", Convert.ToString(hs.RunScriptFunc("Echo.cs", "Echo", "abc", True, False)))
            Assert.Equal("imports 7", Convert.ToString(hs.RunScriptFunc("Exports.vb", "Exports", "7", True, False)))
            Dim ev As Integer = hs.NewEventGetRef("ScriptTests run script", "ScriptTests", "")
            hs.AddActionRunScript(ev, "Echo.cs", "Echo", "from event")
            Assert.Equal(1, hs.TriggerEvent("ScriptTests run script"))
        End Using
        WaitForLog("twice 21")
        WaitForLog("echo from event")
    End Sub

    ' Error path: a script that doesn't compile logs the compiler's message (VB through vbnc, C# through CS-Script).
    <Fact>
    Public Sub CompileErrorsAreLogged()
        Dim scripts As String = Path.Combine(prog.Folder, "scripts")
        File.WriteAllText(Path.Combine(scripts, "BadVb.vb"), "Sub Main(p As Object)" & vbLf & "  If p Then" & vbLf & "End Sub")
        File.WriteAllText(Path.Combine(scripts, "BadCs.cs"), "public object Main(object p)" & vbLf & "{" & vbLf & "  int x = ;" & vbLf & "}")
        Using c = Plugin()
            c.ServiceProxy.RunScriptFunc("BadVb.vb", "Main", "1", True, False)
            c.ServiceProxy.RunScriptFunc("BadCs.cs", "Main", "1", True, False)
        End Using
        WaitForLog("BadVb.vb: 'If' must end with a matching 'End If'")
        WaitForLog("BadCs.cs: ")
        Using c = Plugin()
            Assert.Matches("BadCs\.cs: .*error CS\d+", c.ServiceProxy.LogGet())
        End Using
    End Sub

    ''' <summary>The calls a speaker client answers (the program calls them over the speaker connection).</summary>
    Public Class SpeakerClient
        Public ReadOnly Heard As New Concurrent.ConcurrentQueue(Of String)
        Private volume As Integer = 50
        Public Sub SpeakText(speaktxt As String, wait As Boolean)
            Heard.Enqueue("speak:" & speaktxt)
        End Sub
        Public Sub SpeakToFile(txt As String, fname As String, voice As String)
            Heard.Enqueue("file:" & txt)
            File.WriteAllText(fname.Replace("\"c, "/"c), txt)
        End Sub
        Public Sub SetVolume(vol As Integer)
            volume = vol
        End Sub
        Public Function GetVolume() As Integer
            Return volume
        End Function
        Public Function IsBusy() As Boolean
            Return False
        End Function
    End Class

    ' A speaker client connects on 10401 and gets speak, speak-to-file and volume; it is not busy. A second
    ' one hears the same speech.
    <Fact>
    Public Sub SpeakerClientReceivesSpeech()
        Dim speaker As New SpeakerClient
        Dim second As New SpeakerClient
        Using sc = ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(New ScsTcpEndPoint("127.0.0.1", 10401), speaker),
              sc2 = ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(New ScsTcpEndPoint("127.0.0.1", 10401), second)
            sc.Connect()
            Assert.Equal("", sc.ServiceProxy.Connect("TESTSPEAKER", "1", "127.0.0.1", "speaker", "none"))
            sc2.Connect()
            Assert.Equal("", sc2.ServiceProxy.Connect("TESTSPEAKER", "2", "127.0.0.1", "speaker", "none"))
            Using c = Plugin()
                c.ServiceProxy.Speak("the garage door is open", True, "")
                c.ServiceProxy.SpeakToFile("saved words", "", Path.Combine(prog.Folder, "words.wav"))
                c.ServiceProxy.SetVolume(33, "TESTSPEAKER:1")
                Assert.Equal(33, c.ServiceProxy.GetVolume("TESTSPEAKER:1"))
                Assert.False(c.ServiceProxy.IsSpeakerBusy("TESTSPEAKER:1"))
            End Using
            RunningProgram.WaitFor(Function() speaker.Heard.Count >= 2, 30)
            Assert.Contains("speak:the garage door is open", speaker.Heard)
            Assert.Contains("file:saved words", speaker.Heard)
            RunningProgram.WaitFor(Function() second.Heard.Contains("speak:the garage door is open"), 30)
            sc2.Disconnect()
            sc.Disconnect()
        End Using
    End Sub

    ' Spoken phrases (JSON voicecommand) find the device by location(s) and name, send its control and say its
    ' status; an unknown device and a missing control are answered.
    <Fact>
    Public Sub SpokenPhrasesMatchDeviceCommands()
        Dim lamp As Integer = MakeDevice("Upstairs|Scriptville|Lamp")
        Dim say = Function(phrase As String) prog.Http("/JSON?request=voicecommand&phrase=" & Uri.EscapeDataString(phrase))
        Dim value = Function() prog.Http("/JSON?request=getstatus&ref=" & lamp)
        Assert.Contains("OK, I will turn on scriptville lamp", say("turn on scriptville lamp"))
        Assert.Contains("""value"":255", value())
        Assert.Matches("The status of [^""]*Lamp is On""", say("get the status of scriptville lamp"))
        Assert.Contains("OK, I will turn off upstairs scriptville lamp", say("turn off upstairs scriptville lamp"))
        Assert.Contains("""value"":0", value())
        Assert.Contains("That device was not found.", say("turn on scriptville toaster"))
        Assert.Contains("That command was not found on the device.", say("set scriptville lamp to 50 percent"))
        Assert.Contains("""value"":0", value())
        Assert.Matches("The status of [^""]*Lamp is Off""", say("what is the status of scriptville lamp"))
        Dim hall As Integer = MakeDevice("Downstairs|Hallway|Ceiling Light")
        say("turn on all the lights in the hallway")
        say("yes")
        Assert.Contains("""value"":255", prog.Http("/JSON?request=getstatus&ref=" & hall))
        Dim nextMonth As Date = Now.AddMonths(1)
        Dim monthWord As String = nextMonth.ToString("MMMM", Globalization.CultureInfo.InvariantCulture).ToLower
        say("on " & monthWord & " twenty fifth turn on scriptville lamp")
        say("yes")
        Dim lampAction As Integer = CInt(Text.RegularExpressions.Regex.Match(prog.Http("/JSON?request=getevents"), "Lamp \(Delayed Action\)"",""id"":(\d+)").Groups(1).Value)
        Using c = Plugin()
            Assert.Equal(New Date(nextMonth.Year, nextMonth.Month, 25), c.ServiceProxy.GetEventTriggerTime(lampAction).Date)
            c.ServiceProxy.NewEventGetRef("Garden Sprinkler", "ScriptTests", "")
            Dim tomorrow As Date = Now.Date.AddDays(1)
            say(tomorrow.ToString("MMMM", Globalization.CultureInfo.InvariantCulture).ToLower & " " & tomorrow.Day & "th at 7 p.m. run the garden sprinkler event")
            say("yes")
            Assert.Equal(tomorrow.AddHours(19), c.ServiceProxy.GetEventTriggerTime(c.ServiceProxy.GetEventRefByName("Run Event (Delayed Action)")))
            say("at 7 p.m. remind me to water the plants")
            say("yes")
            Assert.Equal(19, c.ServiceProxy.GetEventTriggerTime(c.ServiceProxy.GetEventRefByName("Reminder (Delayed Action)")).Hour)
            say("tomorrow remind me that I am out of milk at 8 p.m.")
            say("yes")
            Assert.Equal(20, c.ServiceProxy.GetEventTriggerTime(c.ServiceProxy.GetEventRefByName("Reminder (Delayed Action) - 1")).Hour)
            say("at 9 p.m. remind me that I am out of bread")
            say("yes")
            Assert.Equal(21, c.ServiceProxy.GetEventTriggerTime(c.ServiceProxy.GetEventRefByName("Reminder (Delayed Action) - 2")).Hour)
            say("at 9 a.m. remind me to call the PM")
            say("yes")
            Assert.Equal(9, c.ServiceProxy.GetEventTriggerTime(c.ServiceProxy.GetEventRefByName("Reminder (Delayed Action) - 3")).Hour)
        End Using
    End Sub

    ' The VB scripts in VBscripts run through the example with hs/valbedex from the program: speech and log, SDK controls,
    ' tenGlobalMethods' feature lookup by full names (Xmas), device name lookups (HouseStatus, FindDuplicateNames).
    <Fact>
    Public Sub VbScriptsRunThroughExample()
        Dim ids As New Dictionary(Of String, Integer)
        For Each dev As String In {"Rout Foyer", "Plug03", "Plug04"}
            ids(dev) = MakeDevice("JowiHue|JowiHue|" & dev)
            ids(dev & " feature") = MakeDevice("JowiHue|JowiHue|" & dev & If(dev = "Rout Foyer", " On/Off", " Plug") & "|" & ids(dev))
        Next
        MakeDevice("JowiHue|JowiHue|Plug03")
        Assert.Contains("Parm:vb words", Runs("vb SpeakAndLogOneParm Main ""vb words"""))
        WaitForLog("SampleScript~!~vb words")
        Dim controls As String = Runs("vb GetOnOffControl Main " & ids("Plug03 feature"))
        Assert.Contains("GetControl ON returned Value: 255", controls)
        Assert.Contains("GetControl OFF returned Value: 0", controls)
        Runs("vb Xmas IndoorON")
        For Each dev As String In {"Rout Foyer", "Plug03", "Plug04"}
            Assert.Contains("""value"":255", prog.Http("/JSON?request=getstatus&ref=" & ids(dev & " feature")))
        Next
        Assert.Contains("Result: the house alarm is set to", Runs("vb HouseStatus AlexaRequest x"))
        ' the script writes its list to the user's desktop folder, which a fresh machine may not have yet
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Assert.Contains("Duplicate Refs for Device Name""JowiHue JowiHue Plug03"": " & ids("Plug03") & ",", Runs("vb FindDuplicateNames"))
    End Sub

    ' The C# scripts in CSscripts through the example: speech and log, and a toggle through CAPI control by use.
    <Fact>
    Public Sub CsScriptsRunThroughExample()
        Dim porch As Integer = MakeDevice("Outside|Front|Porch")
        Assert.Contains("parm:cs words", Runs("cs csSpeakAndLogOneParm Main ""cs words"""))
        WaitForLog("SampleScript~!~cs words")
        Runs("cs csToggleDeviceSample Main ""Outside Front Porch""")
        Assert.Contains("""value"":255", prog.Http("/JSON?request=getstatus&ref=" & porch))
        Runs("cs csToggleDeviceSample Main ""Outside Front Porch""")
        Assert.Contains("""value"":0", prog.Http("/JSON?request=getstatus&ref=" & porch))
    End Sub

    ' A .cs script with the Main the program writes for a new script (object[] parm) runs from hs.RunScript; a
    ' statement typed on runscript.html runs whole.
    <Fact>
    Public Sub CsArrayMainAndTypedStatementRun()
        File.WriteAllText(Path.Combine(prog.Folder, "scripts", "ArrayMain.cs"),
            "public object Main(object[] parm)" & vbLf & "{" & vbLf & "  hs.WriteLog(""CsArray"", ""array main ran"");" & vbLf & "  return null;" & vbLf & "}")
        Using c = Plugin()
            c.ServiceProxy.RunScript("ArrayMain.cs", True, False)
        End Using
        prog.Http("/runscript.html", "action=run_script_command&scriptcommand=" & Uri.EscapeDataString("hs.WriteLog(""Typed"", ""typed statement ran"");"))
        WaitForLog("array main ran")
        WaitForLog("typed statement ran")
    End Sub

End Class
