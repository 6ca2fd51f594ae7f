Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports Xunit

''' <summary>
''' Devices made on devices.html and controlled through the JSON API, events run by the engine (time, manual,
''' device value, conditions), counters on timerscounters.html, webhooks from setup.html, the configuration kept
''' across a restart.
''' </summary>
<Collection("program")>
Public Class AutomationTests

    Private ReadOnly prog As SharedProgram

    Public Sub New(prog As SharedProgram)
        Me.prog = prog
    End Sub

    ''' <summary>A virtual device as the devices page makes it: returns the ref of its "Control" feature (On 100 / Off 0).</summary>
    Friend Shared Function NewWebDevice(p As RunningProgram, name As String) As Integer
        Dim reply As String = p.Http("/devices.html", "action=new_device&device_type=virtual&virtual_device_name=" & name)
        Dim parent As String = Regex.Match(reply, "ref=(\d+)").Groups(1).Value
        Return CInt(Regex.Match(p.Http("/JSON?request=getstatus&ref=" & parent), """associated_devices"":\[(\d+)\]").Groups(1).Value)
    End Function

    Friend Shared Function Status(p As RunningProgram, ref As Integer) As String
        Return p.Http("/JSON?request=getstatus&ref=" & ref)
    End Function

    Private Function Plugin() As IScsServiceClient(Of IHSApplication)
        Return Connect(Of IHSApplication)()
    End Function

    <Fact>
    Public Sub DeviceMadeOnTheWebIsControlledThroughCapi()
        Dim reply As String = prog.Http("/devices.html", "action=new_device&device_type=virtual&virtual_device_name=A1Lamp")
        Dim parent As Integer = CInt(Regex.Match(reply, "ref=(\d+)").Groups(1).Value)
        Dim feature As Integer = CInt(Regex.Match(Status(prog, parent), """associated_devices"":\[(\d+)\]").Groups(1).Value)
        Assert.Contains("""relationship"":2", Status(prog, parent))
        Assert.Contains("""associated_devices"":[" & parent & "]", Status(prog, feature))
        Assert.Contains("""Label"":""On""", prog.Http("/JSON?request=getcontrol&ref=" & feature))

        Assert.Contains("""value"":100.0,""status"":""On""", prog.Http("/JSON?request=controldevicebyvalue&ref=" & feature & "&value=100"))
        Assert.Contains("""value"":100.0,""status"":""On""", Status(prog, feature))
        Assert.Contains("not found", prog.Http("/JSON?request=controldevicebyvalue&ref=" & feature & "&value=55"))
        prog.Http("/JSON?request=setdevicestatus&ref=" & feature & "&value=0&string=closed")
        Assert.Contains("""value"":0.0,""status"":""closed""", Status(prog, feature))
    End Sub

    <Fact>
    Public Sub TimedAndManualEventsRunTheirDeviceAction()
        Dim lamp As Integer = NewWebDevice(prog, "A2Lamp")
        Using c = Plugin()
            Dim hs As IHSApplication = c.ServiceProxy
            Dim ev As Integer = hs.NewEventEx("A2Timed", "A2", "")
            hs.AddDeviceActionToEvent(ev, hs.CAPIGetControl(lamp).Single(Function(cc) cc.Label = "On"))
            Assert.True(hs.EventSetTimeTrigger(ev, Now.AddSeconds(3)))
            RunningProgram.WaitFor(Function() hs.DeviceValueEx(lamp) = 100, 15)

            prog.Http("/JSON?request=controldevicebyvalue&ref=" & lamp & "&value=0")
            Assert.Contains("ok", prog.Http("/JSON?request=runevent&group=A2&name=A2Timed"))
            RunningProgram.WaitFor(Function() hs.DeviceValueEx(lamp) = 100, 15)
        End Using
    End Sub

    ''' <summary>
    ''' An event built with only what event.html posts (its buttons' and selects' data-post, its forms' fields): a device
    ''' value trigger, an AND IF on another device, then "Control a Device", a wait and a counter action. It runs once
    ''' the trigger fires while the condition holds.
    ''' </summary>
    <Fact>
    Public Sub EventBuiltOnTheEventPageRuns()
        Dim sensor As Integer = NewWebDevice(prog, "A2PageSensor"), guard As Integer = NewWebDevice(prog, "A2PageGuard")
        Dim lamp As Integer = NewWebDevice(prog, "A2PageLamp")
        prog.Http("/Counters", "action=new_counter&countername=A2PageRuns")
        Dim ev As String = Regex.Match(prog.Http("/events.html", "action=new_event&groupid=-1&eventname=A2Page"), "ref=(\d+)").Groups(1).Value
        Dim at = Function(i As Integer) "&ref=" & ev & "&index=" & i & "&"
        For Each row As Integer() In {New Integer() {0, 1, sensor}, New Integer() {1, 4, guard}}
            If row(0) = 1 Then PageClick(ev, "action=add_trigger" & at(0))
            PageClick(ev, "action=select_trigger" & at(row(0)), "6")
            PageClick(ev, "action=select_sub_trigger" & at(row(0)), CStr(row(1)))
            Dim values As String = Regex.Unescape(PageClick(ev, "action=select_device" & at(row(0)), CStr(row(2))))
            Assert.Contains("value='100'>On</option><option  value='0'>Off</option>", values)
            PageSubmit(ev, "edit_if", row(0), "value_start=100")
        Next
        PageClick(ev, "action=add_action&ref=" & ev & "&")
        PageClick(ev, "action=select_device_action" & at(0), CStr(lamp))
        PageClick(ev, "action=select_device_control" & at(0), "100")
        PageSubmit(ev, "edit_then", 0)
        Dim acts As String()() = {New String() {"8", "seconds=1"}, New String() {"3", "counter_name=A2PageRuns", "counter_action=1"}}
        For i As Integer = 1 To 2
            PageClick(ev, "action=add_action&ref=" & ev & "&")
            PageClick(ev, "action=select_action" & at(i), acts(i - 1)(0))
            PageSubmit(ev, "edit_then", i, acts(i - 1).Skip(1).ToArray())
        Next

        prog.Http("/JSON?request=controldevicebyvalue&ref=" & sensor & "&value=100")
        Threading.Thread.Sleep(3000)
        Assert.Equal(0.0, CDbl(Regex.Match(Status(prog, lamp), """value"":([\d.]+)").Groups(1).Value))
        prog.Http("/JSON?request=controldevicebyvalue&ref=" & sensor & "&value=0")
        prog.Http("/JSON?request=controldevicebyvalue&ref=" & guard & "&value=100")
        prog.Http("/JSON?request=controldevicebyvalue&ref=" & sensor & "&value=100")
        RunningProgram.WaitFor(Function() prog.Http("/JSON?request=getcounter&counter=A2PageRuns").Contains("""value"":1}"), 15)
        Assert.Contains("""value"":100.0", Status(prog, lamp))
    End Sub

    ''' <summary>Posts what the element of event.html (of event ev, or the page ev names) whose data-post begins with start posts, with the value a select or input adds.</summary>
    Private Function PageClick(ev As String, start As String, Optional value As String = Nothing) As String
        Dim page As String = prog.Http(If(ev.StartsWith("/"), ev, "/events.html?ref=" & ev & "&subpage=event.html"))
        Dim post As String = Web.HttpUtility.HtmlDecode(Regex.Match(page, "data-post=""(" & Regex.Escape(start) & "[^""]*)""").Groups(1).Value)
        Assert.NotEqual("", post)
        Return prog.Http("/event.html", post & If(value Is Nothing, "", "&value=" & value))
    End Function

    ''' <summary>Posts event.html's (or ev's page's) form for action and index: each of its inputs, with the values typed as name=value.</summary>
    Private Sub PageSubmit(ev As String, action As String, index As Integer, ParamArray typed() As String)
        Dim page As String = prog.Http(If(ev.StartsWith("/"), ev, "/events.html?ref=" & ev & "&subpage=event.html"))
        Dim form As String = page.Split({"<form"}, StringSplitOptions.None).First(Function(f) f.Contains("value=""" & action & """") AndAlso f.Contains("name=""index"" value=""" & index & """"))
        Dim fields As New List(Of String)
        For Each m As Match In Regex.Matches(form.Substring(0, form.IndexOf("</form>")), "<input([^>]*)>")
            Dim name As String = Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value
            Dim v As String = If(typed.FirstOrDefault(Function(t) t.StartsWith(name & "=")), name & "=" & Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
            fields.Add(v)
        Next
        prog.Http("/event.html", String.Join("&", fields))
    End Sub

    <Fact>
    Public Sub CounterAndTimerMadeOnThePageRunAndAreReported()
        Dim hex As String = BitConverter.ToString(Text.Encoding.ASCII.GetBytes("A3Visits")).Replace("-", "")
        prog.Http("/Counters", "action=new_counter&countername=A3Visits")
        ' the event engine takes a counter's new value after it has looked at the counter's triggers; a second change
        ' before that is dropped (clsCOUNTER), so each increment waits for the one before
        For Each v As Integer In {1, 2}
            prog.Http("/Counters", "action=increment_counter&cid=" & hex)
            RunningProgram.WaitFor(Function() prog.Http("/JSON?request=getcounter&counter=A3Visits").Contains("""name"":""A3Visits"",""value"":" & v & "}"), 10)
        Next
        prog.Http("/Timers", "action=new_timer&timername=A3Run")
        prog.Http("/Timers", "action=restart&tid=" & BitConverter.ToString(Text.Encoding.ASCII.GetBytes("A3Run")).Replace("-", ""))
        Using c = Plugin()
            Assert.Equal(2.0, c.ServiceProxy.CounterValue("A3Visits"))
            RunningProgram.WaitFor(Function() c.ServiceProxy.TimerValue("A3Run").TotalSeconds >= 1, 10)
        End Using
    End Sub

    <Fact>
    Public Sub WebhookFromSetupPostsDeviceChanges()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Try
            prog.Http("/setup.html", "action=change_tab&id=network")
            prog.Http("/setup.html", "action=save_settings&webhook=" & Uri.EscapeDataString("http://127.0.0.1:" & port & "/hook"))
            Dim lamp As Integer = NewWebDevice(prog, "A3Hooked")
            Dim bodies As New Concurrent.ConcurrentQueue(Of String)
            Dim server As New Threading.Thread(
                Sub()
                    Try
                        Do
                            Using cl As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = cl.GetStream()
                                Dim buf(65535) As Byte, got As String = "", n As Integer
                                Do
                                    n = s.Read(buf, 0, buf.Length)
                                    got &= Text.Encoding.UTF8.GetString(buf, 0, n)
                                    Dim m As Match = Regex.Match(got, "Content-Length: *(\d+)", RegexOptions.IgnoreCase)
                                    Dim head As Integer = got.IndexOf(vbCrLf & vbCrLf)
                                    If n = 0 OrElse (m.Success AndAlso head >= 0 AndAlso got.Length >= head + 4 + CInt(m.Groups(1).Value)) Then Exit Do
                                Loop
                                bodies.Enqueue(got)
                                Dim ok() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                                s.Write(ok, 0, ok.Length)
                            End Using
                        Loop
                    Catch
                    End Try
                End Sub)
            server.IsBackground = True
            server.Start()
            prog.Http("/JSON?request=controldevicebyvalue&ref=" & lamp & "&value=100")
            RunningProgram.WaitFor(Function() bodies.Any(Function(b) b.StartsWith("POST /hook") AndAlso
                                                             b.Contains("""type"":""devicechange"",""data"":{""ref"":" & lamp & ",") AndAlso b.Contains("""value"":100.0,""status"":""On""")), 15)
        Finally
            listener.Stop()
        End Try
    End Sub

    ' A time trigger one second ahead fires, and its "run event" action, delayed by one second, runs the other event.
    <Fact>
    Public Sub TriggerAtTheNextSecondAndOneSecondDelayFire()
        Dim lamp As Integer = NewWebDevice(prog, "A2Late")
        Using c = Plugin()
            Dim hs As IHSApplication = c.ServiceProxy
            Dim delayed As Integer = hs.NewEventEx("A2Delayed", "A2", "")
            hs.AddDeviceActionToEvent(delayed, hs.CAPIGetControl(lamp).Single(Function(cc) cc.Label = "On"))
            Dim ev As Integer = hs.NewEventEx("A2Soon", "A2", "")
            Dim f As String = "&ref=" & ev & "&index=0&groupindex=0"
            prog.Http("/event.html", "action=select_action&value=9" & f)
            prog.Http("/event.html", "action=edit_then&run_event_ref=" & delayed & "&hours=0&minutes=0&seconds=1" & f)
            Assert.True(hs.EventSetTimeTrigger(ev, Now.AddSeconds(1)))
            RunningProgram.WaitFor(Function() hs.DeviceValueEx(lamp) = 100, 10)
        End Using
    End Sub

    ''' <summary>A legacy plug-in with one action and one trigger, each edited in a clsJQuery text box; it keeps what the box posts.</summary>
    Public Class WidgetPlugin
        Inherits PluginApiTests.LegacyPlugin
        Public ReadOnly Posts As New Concurrent.ConcurrentQueue(Of String)
        Public Overrides ReadOnly Property Name As String
            Get
                Return "A2 Widgets"
            End Get
        End Property
        Public ReadOnly Property HasTriggers As Boolean = True
        Public ReadOnly Property TriggerCount As Integer = 1
        Public ReadOnly Property TriggerName(n As Integer) As String
            Get
                Return "Colour seen"
            End Get
        End Property
        Public ReadOnly Property ActionName(n As Integer) As String
            Get
                Return "Colour"
            End Get
        End Property
        Public Function ActionCount() As Integer
            Return 1
        End Function
        Public Function ActionBuildUI(unique As String, info As IPlugInAPI.strTrigActInfo) As String
            Return New Scheduler.clsJQuery.jqTextBox("Colour" & unique, "text", "", "Events", 8, True).Build()
        End Function
        Public Function TriggerBuildUI(unique As String, info As IPlugInAPI.strTrigActInfo) As String
            Return ActionBuildUI(unique, info)
        End Function
        Public Function ActionProcessPostUI(post As Specialized.NameValueCollection, info As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
            Posts.Enqueue(String.Join("&", post.AllKeys.Select(Function(k) k & "=" & post(k))))
            Return New IPlugInAPI.strMultiReturn With {.TrigActInfo = info, .DataOut = Text.Encoding.UTF8.GetBytes(post(0))}
        End Function
        Public Function TriggerProcessPostUI(post As Specialized.NameValueCollection, info As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
            Return ActionProcessPostUI(post, info)
        End Function
        Public Function ActionFormatUI(info As IPlugInAPI.strTrigActInfo) As String
            Return "colour " & If(info.DataIn Is Nothing, "", Text.Encoding.UTF8.GetString(info.DataIn))
        End Function
        Public Function TriggerFormatUI(info As IPlugInAPI.strTrigActInfo) As String
            Return ActionFormatUI(info)
        End Function
    End Class

    ''' <summary>
    ''' A plug-in's action and trigger chosen on event.html: the text box each one builds sits in a form of the page,
    ''' and its Submit posts that form with the typed value, as page.js sends a widget's "Events" post.
    ''' </summary>
    <Fact>
    Public Sub PluginWidgetsPostFromTheEventPage()
        Dim plugin As New WidgetPlugin()
        Using client = Connect(Of IHSApplication)(plugin)
            client.ServiceProxy.Connect(plugin.Name, "")
            Dim ev As String = Regex.Match(prog.Http("/events.html", "action=new_event&groupid=-1&eventname=A2Widgets"), "ref=(\d+)").Groups(1).Value
            PageClick(ev, "action=add_action&ref=" & ev & "&")
            RunningProgram.WaitFor(Function() prog.Http("/events.html?ref=" & ev & "&subpage=event.html").Contains("<option value=""A2 Widgets:_1"">Colour</option>"), 30)
            PageClick(ev, "action=select_action&ref=" & ev & "&index=0&", Uri.EscapeDataString("A2 Widgets:_1"))
            PageClick(ev, "action=select_trigger&ref=" & ev & "&index=0&", Uri.EscapeDataString("A2 Widgets:_1"))
            Dim page As String = prog.Http("/events.html?ref=" & ev & "&subpage=event.html")
            Assert.Contains("=== 'events' ? '/event.html'", prog.Http("/js/page.js"))
            prog.Http("/event.html", Serialize(page, "actui_" & ev & "_0_0", "Colour_" & ev & "_G0_A0=blue"))
            prog.Http("/event.html", Serialize(page, "trigui_" & ev & "_0_0", "Colour_" & ev & "_G0_T0=green"))
            Assert.Equal({"Colour_" & ev & "_G0_A0=blue", "Colour_" & ev & "_G0_T0=green"}, plugin.Posts.ToArray())
            page = prog.Http("/events.html?ref=" & ev & "&subpage=event.html")
            Assert.Contains("colour blue", page)
            Assert.Contains("colour green", page)
        End Using
    End Sub

    ''' <summary>What jQuery's serialize() gives for the form with this id on the page (named inputs but image buttons, selected options), with the values typed as name=value.</summary>
    Private Shared Function Serialize(page As String, formId As String, ParamArray typed() As String) As String
        Dim form As String = Regex.Match(page, "<form id=['""]" & formId & "['""].*?</form>", RegexOptions.Singleline).Value
        Assert.NotEqual("", form)
        Dim fields As New List(Of String)
        For Each m As Match In Regex.Matches(form, "<input(?![^>]*type=""image"")[^>]*\bname=['""]([^'""]+)['""][^>]*>|<select[^>]*\bname=['""]([^'""]+)['""].*?</select>", RegexOptions.Singleline)
            Dim name As String = m.Groups(1).Value & m.Groups(2).Value
            Dim v As String = Regex.Match(m.Value, If(m.Value.StartsWith("<input"), "\bvalue=['""]([^'""]*)", "<option(?=[^>]*selected)[^>]*value=['""]([^'""]*)")).Groups(1).Value
            fields.Add(If(typed.FirstOrDefault(Function(t) t.StartsWith(name & "=")), name & "=" & Uri.EscapeDataString(Web.HttpUtility.HtmlDecode(v))))
        Next
        Return String.Join("&", fields)
    End Function

    ''' <summary>
    ''' The old events page at /events, posted to as its controls post (their form's serialize() with the id of the
    ''' control): New Event, its name box (an empty name is refused), "(Enter New Group Name)" and the name typed in the
    ''' box it turns into, the IF row's "(Choose Another)" and a type from the trigger list, then Delete and its confirmation.
    ''' </summary>
    <Fact>
    Public Sub OldEventsPageMakesRenamesRegroupsAndDeletesAnEvent()
        ' a group's tab, opened, holds its New Event button and its events' tab; a control posts its form's fields and,
        ' but for a text box, its id
        Dim grp As String = Regex.Match(prog.Http("/events"), "id='EventTabGroup_(\d+)'").Groups(1).Value
        Dim add As String = Regex.Match(prog.Http("/events?EventTabGroup_" & grp & "=tab_open"), "id='(AddEventTo_\d+)_ID598385'").Groups(1).Value
        Dim ev As String = Regex.Match(prog.Http("/Events", "&id=" & add & "_ID598385&" & add & "=Submit"), """PAGE_slidingtabopen"",""EventTab_(\d+)""").Groups(1).Value
        Dim evForm As String = "EventSelect_" & ev, trig As String = "_" & ev & "_G0_T0"
        Dim tab = Function() prog.Http("/events?EventsFor_" & grp & "=tab_open")
        Dim post = Function(form As String, typed As String, id As String) prog.Http("/Events", Serialize(tab(), form, typed) & id)
        post(evForm, "EventName_" & ev & "=W5Porch", "")
        post(evForm, "EventName_" & ev & "=", "")
        Assert.Contains("""Name"":""W5Porch"",""id"":" & ev, prog.Http("/JSON?request=getevents"))
        post(evForm, "EventGroupName_" & ev & "=-1-1", "&id=EventGroupName_" & ev & "_ID598385")
        post(evForm, "EventGroupNameText_" & ev & "=W5Garden", "")
        Assert.Contains("""Group"":""W5Garden"",""Name"":""W5Porch""", prog.Http("/JSON?request=getevents"))
        Assert.Contains("<h3>W5Garden</h3>", prog.Http("/events.html"))
        grp = Regex.Match(prog.Http("/events"), "id='GroupName_(\d+)_ID598385'\s+name='\w+'\s+value='W5Garden'").Groups(1).Value
        Assert.Contains("<option selected='selected' value='W5Garden'>", tab())
        post("EventTrigForm" & trig, "SubTrig" & trig & "=-1", "&id=ID_SubTrig" & trig)
        post("EventTrigForm" & trig, "Trig" & trig & "=8", "&id=ID_Trig" & trig)
        Assert.Contains("<option value=""8"" selected>A Recurring Trigger Happens", prog.Http("/events.html?ref=" & ev & "&subpage=event.html"))
        Dim dialog As String = Regex.Unescape(post(evForm, "", "&id=Delete_" & ev & "_ID598385&Delete_" & ev & "=Submit"))
        Assert.Contains("""Name"":""W5Porch""", prog.Http("/JSON?request=getevents"))
        prog.Http("/Events", Serialize(dialog, "eventdelate"))
        Assert.DoesNotContain("""Name"":""W5Porch""", prog.Http("/JSON?request=getevents"))
        Assert.DoesNotContain(">W5Porch<", prog.Http("/events.html"))
    End Sub

    ''' <summary>A group's action set on group_actions.html (its device and control, then Save) runs when an event of the group runs "Run The Event Group Actions".</summary>
    <Fact>
    Public Sub GroupActionSetOnItsPageRuns()
        Dim lamp As Integer = NewWebDevice(prog, "A2GroupLamp")
        prog.Http("/events.html", "action=new_group&groupname=A2Group")
        Dim grp As String = Regex.Match(prog.Http("/events.html"), "A2Group</h3>.*?group_actions\.html\?ref=(\d+)", RegexOptions.Singleline).Groups(1).Value
        Dim ev As String = Regex.Match(prog.Http("/events.html", "action=new_event&groupid=" & grp & "&eventname=A2GroupRun"), "ref=(\d+)").Groups(1).Value
        Dim page As String = "/group_actions.html?ref=" & grp
        PageClick(page, "action=add_action&ref=" & grp & "&")
        PageClick(page, "action=select_device_action&ref=" & grp & "&index=0&", CStr(lamp))
        PageClick(page, "action=select_device_control&ref=" & grp & "&index=0&", "100")
        PageSubmit(page, "edit_then", 0)
        PageClick(ev, "action=add_action&ref=" & ev & "&")
        PageClick(ev, "action=select_action&ref=" & ev & "&index=0&", "13")
        PageClick(ev, "action=run_event&ref=" & ev)
        RunningProgram.WaitFor(Function() Status(prog, lamp).Contains("""value"":100.0"), 15)
    End Sub

End Class

''' <summary>Devices, their parent/child links, counters and events are saved to the JSON configuration and loaded at the next start.</summary>
Public Class AutomationRestartTests

    <Fact>
    Public Sub ConfigurationIsKeptAcrossARestart()
        Using prog As New RunningProgram()
            Dim lamp As Integer = AutomationTests.NewWebDevice(prog, "KeptLamp")
            prog.Http("/JSON?request=controldevicebyvalue&ref=" & lamp & "&value=100")
            prog.Http("/Counters", "action=new_counter&countername=KeptCount")
            prog.Http("/Counters", "action=increment_counter&cid=" & BitConverter.ToString(Text.Encoding.ASCII.GetBytes("KeptCount")).Replace("-", ""))
            prog.Http("/events.html", "action=new_event&groupid=-1&eventname=KeptEvent")
            Dim before As String = AutomationTests.Status(prog, lamp)
            Assert.True(prog.Stop())
            ' an event saved without a trigger list still loads
            Dim events As String = Directory.GetFiles(Path.Combine(prog.Folder, "Data"), "events.json", SearchOption.AllDirectories).Single()
            Dim saved As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(File.ReadAllText(events))
            saved(0)("Triggers") = Nothing
            File.WriteAllText(events, saved.ToString())

            prog.Start()
            Dim after As String = AutomationTests.Status(prog, lamp)
            Assert.Contains("""name"":""Control""", after)
            Assert.Contains("""value"":100.0,""status"":""On""", after)
            Dim parent As String = Regex.Match(before, """associated_devices"":\[(\d+)\]").Groups(1).Value
            Assert.Contains("""associated_devices"":[" & parent & "]", after)
            Assert.Contains("""associated_devices"":[" & lamp & "]", AutomationTests.Status(prog, CInt(parent)))
            Assert.Contains("""name"":""KeptCount"",""value"":1}", prog.Http("/JSON?request=getcounter&counter=KeptCount"))
            Assert.Contains("""Name"":""KeptEvent""", prog.Http("/JSON?request=getevents"))
        End Using
    End Sub

End Class
