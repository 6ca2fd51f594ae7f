Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text.RegularExpressions
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports Xunit

''' <summary>Pages used as a browser uses them, each posting what its own form or script posts.</summary>
<Collection("program")>
Public Class WebPageTests
    Private ReadOnly prog As SharedProgram

    Public Sub New(p As SharedProgram)
        prog = p
    End Sub

    ''' <summary>What the browser posts for the first form of <paramref name="html"/> that holds <paramref name="marker"/>:
    ''' its inputs (check boxes when checked, plus <paramref name="tick"/>ed ones), text areas and selects, url-encoded.</summary>
    Friend Shared Function FormPost(html As String, marker As String, ParamArray tick() As String) As String
        Dim form As String = Regex.Matches(html, "<form[^>]*>.*?</form>", RegexOptions.Singleline).Cast(Of Match)().First(Function(m) m.Value.Contains(marker)).Value
        Dim fields As New List(Of String)
        For Each m As Match In Regex.Matches(form, "<(input|textarea|select)\b([^>]*)>(.*?</\1>)?", RegexOptions.Singleline)
            Dim attr = Function(a As String) Regex.Match(m.Groups(2).Value, "\b" & a & "=""([^""]*)""").Groups(1).Value
            Dim name As String = attr("name")
            If name = "" Then Continue For
            Dim value As String = attr("value")
            If m.Groups(1).Value = "textarea" Then value = Regex.Replace(m.Groups(3).Value, "</textarea>$", "")
            If m.Groups(1).Value = "select" Then value = Regex.Match(m.Groups(3).Value, "<option value=""([^""]*)""[^>]*selected").Groups(1).Value
            If attr("type") = "checkbox" Then
                If Not m.Groups(2).Value.Contains("checked") AndAlso Not tick.Contains(name) Then Continue For
                If value = "" Then value = "on"
            End If
            fields.Add(name & "=" & Uri.EscapeDataString(WebUtility.HtmlDecode(value)))
        Next
        Return String.Join("&", fields)
    End Function

    ' Saving a feature's History tab, then its Settings tab as shown, keeps its controls and its category;
    ' unticking the category on the Settings tab removes it.
    <Fact>
    Public Sub DeviceTabsKeepControlsAndCategories()
        Dim f As Integer = AutomationTests.NewWebDevice(prog, "PageLampA")
        Dim settings As String = prog.Http("/devprop.html?ref=" & f)
        Dim lights As String = Regex.Match(settings, "name=""(category_\d+)"" value=""Lights""").Groups(1).Value
        prog.Http("/devprop.html", FormPost(settings, "name=""usernote""", lights))
        prog.Http("/devprop.html", FormPost(prog.Http("/devprop.html?ref=" & f & "&tab=history"), "history_mode"))
        prog.Http("/devprop.html", FormPost(prog.Http("/devprop.html?ref=" & f), "name=""usernote"""))
        Assert.Contains("""Label"":""On""", prog.Http("/JSON?request=getcontrol&ref=" & f))
        settings = prog.Http("/devprop.html?ref=" & f)
        Assert.Contains("value=""Lights"" checked", settings)

        prog.Http("/devprop.html", FormPost(settings, "name=""usernote""").Replace("&" & lights & "=Lights", ""))
        Assert.DoesNotContain("value=""Lights"" checked", prog.Http("/devprop.html?ref=" & f))
        Assert.Contains("""Label"":""On""", prog.Http("/JSON?request=getcontrol&ref=" & f))
    End Sub

    ' A root device's location, set on its Settings tab, goes to its feature; saving the root's History tab (which has
    ' no location fields) leaves it there.
    <Fact>
    Public Sub RootHistoryTabKeepsFeatureLocation()
        Dim f As Integer = AutomationTests.NewWebDevice(prog, "PageLampH")
        Dim root As Integer = CInt(Regex.Match(AutomationTests.Status(prog, f), """associated_devices"":\[(\d+)\]").Groups(1).Value)
        prog.Http("/devprop.html", Regex.Replace(FormPost(prog.Http("/devprop.html?ref=" & root), "name=""usernote"""), "(^|&)location=[^&]*", "$1location=HistRoom"))
        Assert.Contains("""location"":""HistRoom""", AutomationTests.Status(prog, f))
        prog.Http("/devprop.html", FormPost(prog.Http("/devprop.html?ref=" & root & "&tab=history"), "history_mode"))
        Assert.Contains("""location"":""HistRoom""", AutomationTests.Status(prog, f))
    End Sub

    ' "Add New Range Value" on the device utility page adds a range pair beside the Off (0) and On (100) pairs.
    <Fact>
    Public Sub DeviceUtilityAddsARangePair()
        Dim f As Integer = AutomationTests.NewWebDevice(prog, "PageLampR")
        Assert.Contains("setrangestart_", prog.Http("/deviceutility", "ref=" & f & "&id=addvsprange"))
        ' the "New" category dialog makes the category and puts the device in it
        prog.Http("/deviceutility", "action=newcategory&ref=" & f & "&category=PageNewCat")
        Using client = Connect(Of IHsController)()
            Dim id As String = client.ServiceProxy.GetAllCategories().Single(Function(c) c.Value = "PageNewCat").Key
            Assert.Equal({f}, client.ServiceProxy.GetRefsByCategoryId(id).ToArray())
        End Using
    End Sub

    ' A status range and a control range over the same values (as a dimmer has) are both listed on the status tab.
    <Fact>
    Public Sub StatusTabListsStatusAndControlRange()
        Dim f As Integer = AutomationTests.NewWebDevice(prog, "PageDimmer")
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            For Each role As ePairStatusControl In {ePairStatusControl.Status, ePairStatusControl.Control}
                hs.DeviceVSP_AddPair(f, New VSVGPairs.VSPair(role) With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 1, .RangeEnd = 99, .RangeStatusPrefix = "Dim ", .Render = HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider})
            Next
            Assert.Equal(hs.DeviceVSP_CountAll(f), Regex.Matches(prog.Http("/devprop.html?ref=" & f & "&tab=status"), "action=edit_pair&").Count)
        End Using
    End Sub

    ' A colour picker added to a lamp shows beside its On and Off buttons.
    <Fact>
    Public Sub ColourPickerShowsBesideOnAndOff()
        Dim f As Integer = AutomationTests.NewWebDevice(prog, "PageColourLamp")
        Dim parent As String = Regex.Match(AutomationTests.Status(prog, f), """associated_devices"":\[(\d+)\]").Groups(1).Value
        Using client = Connect(Of IHSApplication)()
            client.ServiceProxy.DeviceVSP_AddPair(f, New VSVGPairs.VSPair(ePairStatusControl.Control) With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 200, .RangeEnd = 16777215, .Render = HomeSeerAPI.Enums.CAPIControlType.Color_Picker})
        End Using
        Dim page As String = prog.Http("/devprop.html?ref=" & parent & "&tab=features")
        Assert.Contains("ShowColorPicker(" & f & ",", page)
        Assert.Matches("ref='" & f & "'[^>]*value='100'>On</button>", page)
        Assert.Matches("ref='" & f & "'[^>]*value='0'>Off</button>", page)
    End Sub

    ' An event that controls both a device and its feature is listed once on the device's Events tab.
    <Fact>
    Public Sub EventsTabListsAnEventOnce()
        Dim f As Integer = AutomationTests.NewWebDevice(prog, "PageEventLamp")
        Dim parent As Integer = CInt(Regex.Match(AutomationTests.Status(prog, f), """associated_devices"":\[(\d+)\]").Groups(1).Value)
        Dim ev As Integer
        Using client = Connect(Of IHSApplication)()
            Dim hs As IHSApplication = client.ServiceProxy
            hs.DeviceVSP_AddPair(parent, New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 1, .Status = "Go", .Render = HomeSeerAPI.Enums.CAPIControlType.Button})
            ev = hs.NewEventEx("PageEventBoth", "PageEvents", "")
            For Each r As Integer In {parent, f}
                hs.AddDeviceActionToEvent(ev, hs.CAPIGetControl(r).First())
            Next
        End Using
        Dim links = Function() Regex.Matches(prog.Http("/devprop.html?ref=" & parent & "&tab=events"), "events\.html\?ref=" & ev & "&").Count
        RunningProgram.WaitFor(Function() links() > 0, 30)
        Threading.Thread.Sleep(2000)
        Assert.Equal(1, links())
    End Sub

    ' The events page opened with a viewkey (as a device's "view" link does) is the whole page.
    <Fact>
    Public Sub EventsPageWithViewKeyIsBuilt()
        Assert.Contains("EventPageContent", prog.Http("/events?viewkey=1"))
    End Sub

    ' Bulk edit on the devices page: turned on, two devices ticked, both moved to another room in one post.
    <Fact>
    Public Sub BulkEditMovesTwoDevices()
        Dim a As Integer = WebTests.NewDevice(prog, "BulkLampA"), b As Integer = WebTests.NewDevice(prog, "BulkLampB")
        WebTests.Send(prog, "/devices.html", "action=enable_bulk_edit")
        Try
            Dim page As String = WebTests.Send(prog, "/devices.html")
            For Each r As Integer In {a, b}
                ' page.js posts a check box's data-post with value=true|false added
                Dim post As String = Regex.Match(page, "data-post=""(action=checkroot&Name=" & r & ")""").Groups(1).Value
                Assert.NotEqual("", post)
                WebTests.Send(prog, "/devices.html", post & "&value=true")
            Next
            WebTests.Send(prog, "/devices.html", FormPost(WebTests.Send(prog, "/devices.html"), "bulk_change_loc1").Replace("newloc1=", "newloc1=BulkRoom"))
            For Each r As Integer In {a, b}
                Assert.Contains("""location"":""BulkRoom""", AutomationTests.Status(prog, r))
            Next
        Finally
            WebTests.Send(prog, "/devices.html", "action=disable_bulk_edit")
        End Try
    End Sub

    ' What the navbar's search box asks for (GET /search.html?phrase=) lists a device by its name; status images load,
    ' as files and through the JSON getimage; a missing file answers 404.
    <Fact>
    Public Sub SearchFindsDeviceAndImagesLoad()
        Dim a As Integer = WebTests.NewDevice(prog, "FindMeLamp")
        Assert.Contains("href=""/devprop.html?ref=" & a & """>FindMeLamp<", prog.Http("/search.html?phrase=findme"))

        Dim f As Integer = AutomationTests.NewWebDevice(prog, "ImageLamp")
        Dim image As String = Regex.Match(AutomationTests.Status(prog, f), """status_image"":""([^""]+)""").Groups(1).Value
        Using wc As New WebClient()
            Assert.Equal("GIF89a", Text.Encoding.ASCII.GetString(wc.DownloadData("http://127.0.0.1:" & prog.WebPort & "/" & image), 0, 6))
        End Using
        Assert.Contains("""Response"":""ok""", prog.Http("/JSON?request=getimage&path=" & image))
        Dim ex As WebException = Assert.Throws(Of WebException)(Sub() prog.Http("/images/HomeSeer/status/nosuch.gif"))
        Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
    End Sub

    ' Play on the cameras page's recordings tab shows the recording by its file name, as the tab does for the day's newest.
    <Fact>
    Public Sub CamerasPlayShowsTheRecording()
        Assert.Contains("/captures/Porch &amp; Yard.mp4'", Regex.Unescape(prog.Http("/cameras.html", "action=play&file=" & Uri.EscapeDataString("Porch & Yard.mp4"))))
        Dim rec As String = IO.Path.Combine(prog.Folder, "html", "captures", "Porch_&_Yard")
        IO.File.WriteAllText(rec & ".mp4", "")
        IO.File.WriteAllText(rec & ".json", "{""Filename"":""Porch_&_Yard.mp4"",""StartTime"":""" & Now.ToString("s") & """}")
        Assert.Contains("/captures/Porch_&amp;_Yard.mp4""", prog.Http("/cameras.html?tab=recordings"))
    End Sub

    ' A global variable made over the plug-in API shows on /GlobalVariables.
    <Fact>
    Public Sub GlobalVariableShowsOnItsPage()
        Using client = Connect(Of HomeSeerAPI.IHSApplication)()
            client.ServiceProxy.CreateVar("PageVar")
            client.ServiceProxy.SaveVar("PageVar", "value 4711")
        End Using
        Assert.Contains("<td>pagevar</td><td>value 4711</td>", prog.Http("/GlobalVariables"))
    End Sub

    ' The log page counts the entries it shows; a Type filter narrows them and its "any" option clears it.
    <Fact>
    Public Sub LogTypeFilterSetAndCleared()
        Dim entries = Function() Regex.Match(prog.Http("/log.html"), "Entries (\d+) - (\d+) of (\d+)").Groups.Cast(Of Group)().Skip(1).Select(Function(g) CInt(g.Value)).ToArray()
        Dim all As Integer() = {}
        RunningProgram.WaitFor(Function()
                                   all = entries()
                                   Return all(2) > 0
                               End Function, 30)
        Assert.Contains("<option value=""any"" selected>any</option>", prog.Http("/log.html"))
        prog.Http("/log.html", "action=select_type&value=Startup")
        Try
            Dim some As Integer() = entries()
            Assert.InRange(some(2), 1, all(2) - 1)
            Assert.Equal({0, some(2)}, some.Take(2).ToArray())
        Finally
            prog.Http("/log.html", "action=select_type&value=any")
        End Try
        Assert.True(entries()(2) >= all(2))
    End Sub

    ''' <summary>An SDK plug-in that owns devices with a device-config page (Jui JSON) and adds devices through its own page.</summary>
    Public Class ConfigPlugin
        Public ReadOnly Saved As New ConcurrentQueue(Of String)
        Public ReadOnly Property Id As String = "W3Config"
        Public ReadOnly Property Name As String = "W3 Config"
        Public ReadOnly Property AccessLevel As Integer = 1
        Public ReadOnly Property HasSettings As Boolean = False
        Public ReadOnly Property SupportsConfigDevice As Boolean = True

        Public Function InitIO() As Boolean
            Return True
        End Function

        Public Sub ShutdownIO()
        End Sub

        Public Function HasJuiDeviceConfigPage(devRef As Integer) As Boolean
            Return True
        End Function

        Public Function GetJuiDeviceConfigPage(devRef As Integer) As String
            Return "{""id"":""w3cfg"",""name"":""W3 device"",""type"":1,""views"":[{""id"":""w3speed"",""name"":""Speed"",""type"":1,""value"":""5""}]}"
        End Function

        Public Function SaveJuiDeviceConfigPage(json As String, devRef As Integer) As Boolean
            Saved.Enqueue(devRef & " " & json)
            Return True
        End Function
    End Class

    ' A plug-in's device-config tab opens on the device page and its Save reaches the plug-in; its device
    ' inclusion page shows "Add plug-in device".
    <Fact>
    Public Sub PluginDeviceConfigTabSaves()
        Dim plugin As New ConfigPlugin()
        Using client = Connect(Of IHsController)(plugin)
            Dim hs As IHsController = client.ServiceProxy
            hs.RegisterPlugin(plugin.Id, "")
            Dim dev As Integer = hs.CreateDevice(DeviceFactory.CreateDevice(plugin.Id).WithName("W3 dev").PrepareForHs())
            Dim page As String = "", tab As String = ""
            RunningProgram.WaitFor(Function()
                                       page = prog.Http("/devprop.html?ref=" & dev)
                                       tab = Regex.Match(page, "data-post=""(action=devprop_tab_html&tab=W3Config[^""]*)""").Groups(1).Value
                                       Return tab <> ""
                                   End Function, 30)
            Assert.Contains("/js/page.js", page)
            Assert.Contains("closest('.jui-button-save')", prog.Http("/js/page.js"))
            Dim reply As String = prog.Http("/devprop.html", tab)
            Assert.Contains("plugintabhtml_W3Config", reply)
            Assert.Contains("jui-button-save", reply)
            Assert.Contains("w3speed", reply)
            ' what page.js posts for the tab's Save button (id, plugin, devref) and its views
            prog.Http("/plugwrapper.html", "{""buttonId"":""save_device_config"",""plugid"":""W3Config"",""devRef"":" & dev & ",""changes"":[{""Id"":""w3speed"",""Value"":""9"",""PageId"":""w3cfg""}]}")
            Dim saved As String = plugin.Saved.Single()
            Assert.StartsWith(dev & " ", saved)
            Assert.Contains("""value"":""9""", saved)

            hs.RegisterDeviceIncPage(plugin.Id, "w3add.html", "W3 add")
            Assert.Contains("Add plug-in device", prog.Http("/devices.html"))
        End Using
    End Sub

End Class
