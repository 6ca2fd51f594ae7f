' Handles posted actions from the devices page and the pages around it. The query string is parsed
' into a name/value collection, a bulk-edit pass may run first, and then the "action" value picks
' one branch. Most branches change filter, sort or view state kept on the functions module or on
' this session's entry in functions.SessionsList, then re-render fragments through
' UpdateDevicesFilters and UpdateDevicesMain or queue client commands such as "newpage" or
' "REFRESH" in pageCommands. Other branches create dashboards or virtual devices, start or stop
' the background poll thread, or drain a session's queue of changed device refs into status
' updates.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.IO.Compression
Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeer.Web.Shared.Models
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices
Imports System.Web
Imports System.Text

Namespace SyvoNia
    Partial Public Class Web_UI_BootstrapDefault
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

        ''' <summary>
        ''' Nothing is returned; every outcome is left in pageCommands, pageCommandsPre or
        ''' divToUpdate. The "sessionlocal" header value is the key used for every per-session
        ''' lookup below.
        ''' </summary>
        Private Sub DevicesPost(ByRef state As StateObject, ByVal querystring As String)

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            Dim refr As Integer


            ' If the header read throws, user stays empty. Branches that index SessionsList(user)
            ' directly sit in their own Try blocks, so a missing session is swallowed there.
            Dim user As String = ""
            Try
                user = gWebServer.GetHeaderByName(state, "sessionlocal")
            Catch ex As Exception

            End Try

            ' ParseQueryString URL-decodes the values, and a key that is absent reads back as
            ' Nothing, hence the Nothing checks throughout.
            parts = HttpUtility.ParseQueryString(querystring)
            If (parts("ref") IsNot Nothing) Then
                ' refr stays 0 when no ref is posted, and only the "control" branch uses it.
                refr = Convert.ToInt32(parts("ref"))
            End If

            Try
                ' Bulk edit is applied before the action switch, so checked-device changes in the
                ' same post are stored before any fragment below is re-rendered. Its errors are
                ' ignored so the action still runs.
                If functions.SessionsList.ContainsKey(user) Then
                    If functions.SessionsList(user).BulkEditEnabled Then
                        BulkEditPost(state, parts)
                    End If
                End If
            Catch ex As Exception

            End Try

            ' An action that matches no case leaves only the effect of the bulk-edit pass above.
            Select Case parts("action")
                Case "add_dashboard"
                    Dim new_dashboard As String = ""
                    Dim logMsg As String
                    Dim dashboardCreated As Boolean = False

                    ' An empty name skips creation, and dashboardCreated stays False, so no
                    ' navigation is queued.
                    If Not StringIsNullOrEmpty(parts("new_dashboard")) Then
                        Try
                            ' Exit Select inside the Try leaves the whole action, so a duplicate
                            ' name also skips the navigation at the end of this branch.
                            If gDashboardManager.GetUserDashboards(GetUserID(functions.user)).DashboardNameExists(parts("new_dashboard")) Then
                                pageCommands.Add("popwarningmessage", "Unable to create dashboard as a dashboard with the choosen name already exists")
                                Exit Select
                            End If
                            ' NewDashboard reports failure through its returned text: an empty
                            ' string means success, and any other text is shown as a warning and
                            ' stops the action.
                            logMsg = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).NewDashboard(parts("new_dashboard"), GetUserID(functions.user))
                            If logMsg <> "" Then
                                pageCommands.Add("popwarningmessage", logMsg)
                                Exit Select
                            End If
                            new_dashboard = parts("new_dashboard")
                            dashboardCreated = True
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                        End Try
                    End If

                    If Not dashboardCreated Then
                        Exit Select
                    End If
                    ' The name is URL-encoded so spaces and ampersands survive as a query value;
                    ' for example "My Home" becomes "My+Home".
                    pageCommands.Add("newpage", "/dashboard.html?dashboard=" & HttpUtility.UrlEncode(new_dashboard, System.Text.Encoding.UTF8))
                ' Stops the poll thread and returns to the named dashboard. Abort errors are
                ' ignored, for example when no poll has been started.
                Case "pollbackdb"
                    Try
                        pollth.Abort()
                    Catch ex As Exception

                    End Try
                    Dim dashboard_name As String
                    dashboard_name = parts("dashboard_name")
                    pageCommands.Add("newpage", "/dashboard.html?dashboard=" & HttpUtility.UrlEncode(dashboard_name, System.Text.Encoding.UTF8))
                Case "update_notification_bell"
                    Try
                        ' Called with the two notification visibility settings before the bell
                        ' templates are rendered; its return value is not used.
                        gNotificationManager.NumUnread(NotificationsHidePromo, NotificationsHideNews)
                        Dim html As String = ""
                        ' The top-bar and side-nav bell fragments are each rendered from a
                        ' template file under the executable's html\includes folder and pushed
                        ' into the div with the matching id.
                        html = gWebServer.TemplateFile(state, System.IO.File.ReadAllText(FixPath(gExePath & "\html\includes\notification_bell.html")), "", "")
                        divToUpdate.Add("notification_bell", html)
                        html = gWebServer.TemplateFile(state, System.IO.File.ReadAllText(FixPath(gExePath & "\html\includes\notification_bell_side_nav.html")), "", "")
                        divToUpdate.Add("notification_bell_side_nav", html)
                    Catch ex As Exception

                    End Try
                ' A new dashboard name takes precedence over select_dashboard. If neither is
                ' posted, new_dashboard stays empty and the device add below receives an empty
                ' name.
                Case "add_device_to_dashboard"
                    Dim new_dashboard As String = ""
                    Dim dashboardCreated As Boolean = False

                    If Not StringIsNullOrEmpty(parts("new_dashboard")) Then
                        Try
                            If gDashboardManager.GetUserDashboards(GetUserID(functions.user)).DashboardNameExists(parts("new_dashboard")) Then
                                pageCommands.Add("popwarningmessage", "Unable to create dashboard as a dashboard with the choosen name already exists")
                                Exit Select
                            End If
                            Dim logMsg As String
                            logMsg = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).NewDashboard(parts("new_dashboard"), GetUserID(functions.user))
                            If logMsg <> "" Then
                                pageCommands.Add("popwarningmessage", logMsg)
                                Exit Select
                            End If
                            new_dashboard = parts("new_dashboard")
                            dashboardCreated = True
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                        End Try
                    ElseIf Not StringIsNullOrEmpty(parts("select_dashboard")) Then
                        new_dashboard = parts("select_dashboard")
                    End If

                    ' This is reached only when creation succeeded or was not requested, because
                    ' every failure above exits the Select.
                    If Not StringIsNullOrEmpty(parts("add_to_dash_device_ref")) Then
                        Dim selected_device As String = parts("add_to_dash_device_ref")
                        Try
                            AddDeviceToDashboardHelper(selected_device, new_dashboard)
                            pageCommands.Add("popsuccessmessage", "Device added to dashboard " & new_dashboard & " successfully.")
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to add device to dashboard: " & ex.Message)
                        End Try
                    End If
                    ' Only a newly created dashboard causes navigation back to devices.html.
                    ' Adding to an existing dashboard leaves the page as it is, with just the
                    ' success message.
                    If Not dashboardCreated Then
                        Exit Select
                    End If
                    pageCommands.Add("newpage", "/devices.html")
                ' Live filtering: when keydown is posted, the key is a delete or backspace;
                ' otherwise "key" carries the code of a typed character.
                Case "filter_key"
                    Try

                        Dim keydown As String
                        Dim newfilter As String = ""
                        Dim dorefresh As Boolean = False
                        keydown = parts("keydown")
                        If (keydown IsNot Nothing) Then
                            ' process delete or backspace
                            If keydown = 46 Then
                                ' delete 

                                pageCommands.Add("newpage", "/devices.html")
                            End If
                            ' Backspace drops the last character of the stored live filter, so
                            ' "lamp" becomes "lam". An empty filter is left alone and nothing is
                            ' re-rendered.
                            If keydown = "8" Then
                                ' backspace
                                newfilter = functions.get_live_filter()
                                ' remove last character
                                If (newfilter <> "") Then
                                    newfilter = newfilter.Remove(newfilter.Length - 1)
                                    functions.set_live_filter(newfilter)
                                    dorefresh = True
                                End If
                            End If
                        Else
                            ' process alphanumeric key
                            Dim new_char As String

                            ' The new filter is the posted input text plus the character for the
                            ' key code. For example, input "lam" with key 112 gives "lamp".
                            Dim input As String = parts("input")
                            new_char = CStr(Convert.ToChar(Convert.ToInt32(parts("key"))))
                            functions.set_live_filter(input & new_char)
                            dorefresh = True

                        End If

                        If (dorefresh = True) Then
                            ' A device list still being built for this session is cancelled first,
                            ' so the re-render starts from the new filter.
                            If functions.SessionsList(user).DevicesBuilding Then
                                functions.cancel_devices()
                            End If
                            UpdateDevicesMain(state, querystring)
                        End If
                    Catch ex As Exception

                    End Try

                ' Filters are rendered before the main list, and tooltip setup is queued only
                ' after both fragments exist.
                Case "devices_main_html"
                    Try
                        UpdateDevicesFilters(state, querystring)
                        UpdateDevicesMain(state, querystring)

                        pageCommands.Add("inittooltips", "")
                    Catch ex As Exception

                    End Try

                Case "devices_filters_html"
                    Try
                        UpdateDevicesFilters(state, querystring)
                    Catch ex As Exception

                    End Try

                ' Same as pollbackdb, but it returns to the device list instead of a dashboard.
                Case "pollback"
                    Try
                        pollth.Abort()
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("newpage", "/devices.html")

                ' Pushes whatever PollHTML holds right now into poll_result. The poll page can
                ' repeat this while the thread started by "poll" runs.
                Case "pollupdate"
                    Try
                        divToUpdate.Add("poll_result", PollHTML)
                    Catch ex As Exception

                    End Try

                ' Any earlier poll thread is aborted before a new one is started, so pollth refers
                ' to a single running poll.
                Case "poll"
                    If Not pollth Is Nothing Then

                        Try
                            pollth.Abort()
                        Catch ex As Exception

                        End Try
                    End If

                    pollth = New Threading.Thread(AddressOf PollThread)
                    pollth.Start()
                    pageCommands.Add("newpage", "/poll.html")

                ' The sort mode is stored on functions, not on the session entry. A missing or
                ' empty value changes nothing and skips the re-render.
                Case "select_sort"
                    Try
                        If Not StringIsNullOrEmpty(parts("value")) Then

                            functions.sort_mode_current = Convert.ToInt32(parts("value"))
                            UpdateDevicesMain(state, querystring)
                        End If
                    Catch ex As Exception

                    End Try

                ' Drops every active filter, then reloads the page so it is rebuilt unfiltered.
                Case "clear_filter"
                    Try
                        ClearAllFilters()
                        pageCommands.Add("newpage", "/devices.html")
                    Catch ex As Exception

                    End Try

                Case "enable_bulk_edit"
                    Try
                        ' A session with no device list yet gets one first, as the device
                        ' properties tabs do.
                        If Not functions.SessionsList.ContainsKey(user) Then
                            functions.current_session = user
                            functions.devices(functions.sort_mode_current, False)
                        End If
                        ' Every later DevicesPost reads this flag at its start and routes the post
                        ' through BulkEditPost while it is set.
                        functions.SessionsList(user).BulkEditEnabled = True
                    Catch ex As Exception

                    End Try

                    ' REFRESH is queued even if enabling failed, so the page always reloads.
                    pageCommands.Add("REFRESH", "True")

                Case "disable_bulk_edit"
                    Try
                        functions.SessionsList(user).BulkEditEnabled = False
                        ' Clearing the checked set means a later enable starts with no devices
                        ' selected.
                        functions.SessionsList(user).checkedDevices.Clear()
                    Catch ex As Exception

                    End Try

                    pageCommands.Add("REFRESH", "True")

                Case "hide_marked"
                    ' The hide setting is stored first, then both fragments are rebuilt so the
                    ' list reflects it at once.
                    SettingsManager.setVar("Settings", "gHideDevices", True, True, "")
                    UpdateDevicesFilters(state, querystring)
                    UpdateDevicesMain(state, querystring)
                Case "show_marked"
                    SettingsManager.setVar("Settings", "gHideDevices", False, True, "")
                    UpdateDevicesFilters(state, querystring)
                    UpdateDevicesMain(state, querystring)
                Case "reset_devprop_tabs"

                ' "virtual" builds a device with one On/Off control feature, and "plugin" hands
                ' the user to the inclusion page that the chosen plugin registered.
                Case "new_device"
                    ' create a new device of the selected type and ref it to the new device
                    Dim pluginid As String = parts("pluginid")
                    Dim device_type As String = parts("device_type")

                    Select Case device_type
                        Case "virtual"
                            ' create new virtual device
                            Dim name As String = parts("virtual_device_name")
                            ' The plugin SDK builders collect the device and its feature first;
                            ' nothing is created until PrepareForHs and CreateDevice run below.
                            Dim factory = DeviceFactory.CreateDevice("")

                            ' default the Location and Location 2 member, so they are not null
                            factory.WithName(name)
                            factory.WithLocation("Unknown")
                            factory.WithLocation2("Unknown")

                            ' Create an onOff Feature
                            Dim onOffFeatureFactory = FeatureFactory.CreateFeature("")
                            onOffFeatureFactory.WithName("Control")
                            onOffFeatureFactory.WithLocation("Unknown")
                            onOffFeatureFactory.WithLocation2("Unknown")


                            ' One constant per state ties each button to its status graphic:
                            ' pressing On sets the value 100, and the value 100 shows on.gif.
                            Const ValOn As Double = 100
                            Const ValOff As Double = 0

                            ' On goes in column 2 and Off in column 1 of row 1, so Off appears to
                            ' the left of On.
                            Dim onLocation = New ControlLocation With {.Row = 1, .Column = 2}
                            onOffFeatureFactory.AddButton(ValOn, "On", onLocation, EControlUse.On)
                            onOffFeatureFactory.AddGraphicForValue("images/HomeSeer/status/on.gif", ValOn, "")

                            Dim offLocation = New ControlLocation With {.Row = 1, .Column = 1}
                            onOffFeatureFactory.AddButton(ValOff, "Off", offLocation, EControlUse.Off)
                            onOffFeatureFactory.AddGraphicForValue("images/HomeSeer/status/off.gif", ValOff, "")

                            factory.WithFeature(onOffFeatureFactory)

                            Dim newDeviceData = factory.PrepareForHs()
                            ' CreateDevice returns the new device's ref, which is used to open
                            ' that device's settings tab straight away.
                            Dim newRefId = hsiface.CreateDevice(newDeviceData)

                            gTimeLastDeviceAdded = System.DateTime.Now

                            ' For example, ref 42 gives
                            ' "/devices.html?ref=42&subpage=devprop&newdev=true&tab=settings".
                            pageCommands.Add("newpage", "/devices.html?ref=" & newRefId.ToString() & "&subpage=devprop&newdev=true&tab=settings")

                        Case "plugin"
                            ' Looks up the page registered under the posted plugin id. Return is
                            ' used when there is none, leaving no command queued for this action.
                            Dim DeviceIncLinks As WebPageDesc = Web_Server.gRegDeviceIncLinks(pluginid)
                            If DeviceIncLinks Is Nothing Then
                                Return
                            End If

                            pageCommands.Add("newpage", DeviceIncLinks.link)


                    End Select

                ' The client posts the device count it is showing. If the count differs from the
                ' current unfiltered count, the whole page refreshes; otherwise only devices
                ' queued as changed for this session are redrawn.
                Case "update_status"
                    Try
                        Dim dc As Integer = CInt(parts("device_count"))
                        If dc <> functions.device_count_unfiltered() Then
                            pageCommands.Add("REFRESH", "True")
                        Else
                            If functions.SessionsList.ContainsKey(user) Then
                                Dim ChangeQueue = functions.SessionsList(user).ChangeQueue
                                If Not ChangeQueue Is Nothing Then
                                    If ChangeQueue.Count > 0 Then
                                        ' process everything in the user change queue
                                        Dim chgref As Integer
                                        ' The queue is drained until IsEmpty, so refs added while
                                        ' this loop runs are handled in the same pass. A failed
                                        ' TryDequeue just repeats the check.
                                        Do
                                            If ChangeQueue.TryDequeue(chgref) Then
                                                Try

                                                    Dim dv As Classes.DeviceClass

                                                    Dim dr As Integer
                                                    Dim ref As Integer
                                                    dv = Scheduler.Global_Utils.GetDeviceByRef(chgref)

                                                    If Not dv Is Nothing Then
                                                        ' A child feature is redrawn inside its parent's
                                                        ' block: dr is the first associated device and ref
                                                        ' is the child. For example, child 57 under parent
                                                        ' 55 gives dr 55 and ref 57. For any other device,
                                                        ' both are the changed ref.
                                                        If dv.HSRelationship = Enums.eRelationship.Child Then
                                                            ref = chgref
                                                            dr = dv.HSAssociatedDevices(0)

                                                        Else
                                                            dr = chgref
                                                            ref = chgref
                                                        End If

                                                        ' Goes into pageCommandsPre so tooltips on the
                                                        ' parent's control are hidden before its div is
                                                        ' replaced.
                                                        pageCommandsPre.Add("hidetooltips", "#controldevice_" & dr.ToString)

                                                        ' A failure for one device is caught inside the
                                                        ' loop, so the remaining queued refs are still
                                                        ' processed.
                                                        UpdateStatusDivs(state, dr, ref, functions.device_view_format(user).ToString, CInt(parts("childcontrolref")))

                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        Loop Until ChangeQueue.IsEmpty
                                        ' Tooltip setup is queued once, after the whole queue has
                                        ' been drained.
                                        pageCommands.Add("inittooltips", "")

                                    End If
                                End If

                            End If
                        End If
                    Catch ex As Exception

                    End Try
                ' The format is set globally, persisted, and applied to this session. The session
                ' write is in its own Try so a missing session does not stop the re-render.
                Case "set_listview"
                    ' save the new format setting to web settings and make it the active setting
                    gDeviceViewFormat = DeviceViewFormatValues.List
                    SettingsManager.setVar("Settings", "gDeviceViewFormat", DeviceViewFormatValues.List, True, "")
                    Try
                        functions.SessionsList(user).device_view_format = DeviceViewFormatValues.List
                    Catch ex As Exception

                    End Try
                    UpdateDevicesFilters(state, querystring)
                    UpdateDevicesMain(state, querystring)

                Case "set_gridview"
                    ' save the new format setting to web settings and make it the active setting
                    gDeviceViewFormat = DeviceViewFormatValues.Grid
                    SettingsManager.setVar("Settings", "gDeviceViewFormat", DeviceViewFormatValues.Grid, True, "")
                    Try
                        functions.SessionsList(user).device_view_format = DeviceViewFormatValues.Grid
                    Catch ex As Exception

                    End Try
                    UpdateDevicesFilters(state, querystring)
                    UpdateDevicesMain(state, querystring)

                ' chips is a JSON list that replaces all current filters. For example, a chip with
                ' id "location" and tag "Kitchen" adds "Kitchen" to selected_location. Chips with
                ' other ids are ignored.
                Case "update_filter"
                    Try
                        Dim chips As String
                        chips = parts("chips")

                        If Not StringIsNullOrEmpty(chips) Then

                            Dim chiplist = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of chip))(chips)
                            ' If deserializing yields Nothing, the existing filters are left
                            ' untouched and no reload is queued.
                            If Not chiplist Is Nothing Then
                                ' clear the search filters
                                ClearAllFilters()
                                ' set the filters
                                For Each z In chiplist
                                    If z.id = "location" Then
                                        functions.selected_location.Add(z.tag)
                                    ElseIf z.id = "location2" Then
                                        functions.selected_location2.Add(z.tag)
                                    ElseIf z.id = "category" Then
                                        functions.selected_category.Add(z.tag)
                                    ElseIf z.id = "search" Then
                                        functions.selected_filter(False).Add(z.tag)
                                    End If
                                Next
                                pageCommands.Add("NEWPAGE", "devices.html")
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                ' Each type removes the posted value from its own list. The list is re-rendered
                ' whenever the type is non-empty, even if the type is not recognised.
                Case "remove_filter"
                    If Not parts("type") Is Nothing Then
                        If parts("type") <> "" Then
                            Select Case parts("type")

                                Case "search"
                                    Dim filter = parts("filter")
                                    ' select_filter stores free text with an "any=" prefix, so
                                    ' when the exact value is not found, the prefixed form is
                                    ' removed instead.
                                    If functions.selected_filter(False).Contains(filter) Then
                                        functions.selected_filter(False).Remove(filter)
                                    Else
                                        functions.selected_filter(False).Remove("any=" & filter)
                                    End If


                                Case "location"
                                    ' remove the area filter
                                    Dim filter As String
                                    filter = parts("filter")

                                    If Not filter Is Nothing Then
                                        If filter <> "" Then
                                            Dim s As List(Of String) = functions.selected_location()
                                            If s.Contains(filter) Then
                                                s.Remove(filter)
                                            End If
                                        End If
                                    End If

                                Case "location2"
                                    ' remove the location filter
                                    Dim filter As String
                                    filter = parts("filter")

                                    If Not filter Is Nothing Then
                                        If filter <> "" Then
                                            Dim l2 As List(Of String) = functions.selected_location2()
                                            If l2.Contains(filter) Then
                                                l2.Remove(filter)
                                            End If
                                        End If
                                    End If

                                Case "category"
                                    ' remove the category filter
                                    Dim filter As String
                                    filter = parts("filter")

                                    If Not filter Is Nothing Then
                                        If functions.selected_category.Contains(filter) Then functions.selected_category.Remove(filter)
                                    End If

                            End Select

                            UpdateDevicesMain(state, querystring)
                        End If
                    End If


                ' Classifies the typed filter. A refnum list is split into one entry per ref, a
                ' recognised field prefix (matched case-insensitively, including the configurable
                ' location labels) is kept as typed, and anything else becomes "any=" plus the
                ' text; for example "lamp" becomes "any=lamp".
                Case "select_filter"
                    Dim filter As String
                    filter = parts("filter")

                    If Not filter Is Nothing Then
                        If filter <> "" Then
                            If filter.ToLower.StartsWith("refnum=") Then

                                ' Takes the text after the first "=". For example, "refnum=12, 15"
                                ' yields "12" and " 15", which are stored as "refnum=12" and
                                ' "refnum=15" after trimming.
                                Dim refnumlist As String = filter.Substring(filter.IndexOf("=") + 1)
                                If refnumlist.Contains(",") Then
                                    ' get the list of refnums
                                    Dim refnums As String() = refnumlist.Split(New Char() {","c})
                                    For Each refnum In refnums
                                        If refnum <> "" Then
                                            functions.selected_filter(False).Add("refnum=" & refnum.Trim)
                                        End If
                                    Next
                                Else
                                    functions.selected_filter(False).Add(filter)
                                End If

                            ElseIf filter.ToLower.StartsWith("name=") Or filter.ToLower.StartsWith("category=") Or filter.ToLower.StartsWith("status=") Or filter.ToLower.StartsWith("address=") Or filter.ToLower.StartsWith(gLocLabel.ToLower & "=") Or filter.ToLower.StartsWith(gLocLabel2.ToLower & "=") Then
                                functions.selected_filter(False).Add(filter)
                            Else
                                functions.selected_filter(False).Add("any=" & filter)
                            End If
                        End If
                    End If
                    ' The typed live text is cleared because it has now become a committed filter.
                    functions.clear_live_filter()
                    UpdateDevicesFilters(state, querystring)
                    UpdateDevicesMain(state, querystring)

                ' The posted keys look like "location2_<index>", and the index selects from
                ' functions.locations2; for example, location2_3 adds locations2(3). Substring(10)
                ' skips the "location2_" prefix, and keys with empty values are skipped.
                Case "select_location2"
                    functions.selected_location2.Clear()

                    For i = 0 To parts.Count - 1
                        Dim key As String
                        Try
                            ' A non-numeric or out-of-range index throws and is caught per key, so
                            ' the other posted keys are still applied.
                            key = parts.GetKey(i)
                            If (key IsNot Nothing) Then
                                If Not StringIsNullOrEmpty(parts(key)) Then
                                    Dim value As String

                                    value = parts(key)
                                    value = value.Trim
                                    If (key.StartsWith("location2_")) Then
                                        Dim k As String = key.Substring(10)
                                        ' Choosing a location removes any refnum filter, and this
                                        ' runs once for each matching key.
                                        ClearRefnumFilter()
                                        functions.selected_location2.Add(functions.locations2(Convert.ToInt32(k)))
                                    End If

                                End If
                            End If

                        Catch ex As Exception

                        End Try
                    Next
                    pageCommands.Add("NEWPAGE", "devices.html")

                ' Unlike location2, no empty-value check is made here, so any posted
                ' "location_<index>" key selects that entry. Substring(9) skips the "location_"
                ' prefix.
                Case "select_location"
                    functions.selected_location.Clear()

                    For i = 0 To parts.Count - 1
                        Dim key As String
                        Try

                            key = parts.GetKey(i)
                            If (key IsNot Nothing) Then

                                If (key.StartsWith("location_")) Then
                                    Dim k As String = key.Substring(9)
                                    ClearRefnumFilter()
                                    functions.selected_location.Add(functions.locations(Convert.ToInt32(k)))
                                End If

                            End If
                        Catch ex As Exception

                        End Try

                    Next

                    pageCommands.Add("NEWPAGE", "devices.html")

                ' Same pattern as the location branches, but indexed into
                ' functions.allcategories(). Substring(9) skips the "category_" prefix.
                Case "select_category"
                    functions.selected_category.Clear()

                    For i = 0 To parts.Count - 1
                        Dim key As String
                        Try

                            key = parts.GetKey(i)
                            If (key IsNot Nothing) Then
                                Dim value As String

                                value = parts(key)
                                value = value.Trim
                                If (key.StartsWith("category_")) Then
                                    Dim k As String = key.Substring(9)
                                    ClearRefnumFilter()
                                    functions.selected_category.Add(functions.allcategories()(Convert.ToInt32(k)))
                                End If

                            End If

                        Catch ex As Exception

                        End Try
                    Next
                    pageCommands.Add("NEWPAGE", "devices.html")

                ' Device control is delegated with the ref parsed at the top, the full parsed
                ' collection and the session key.
                Case "control"
                    ControlDeviceLocal(state, refr, parts, user)
            End Select
        End Sub


    End Class

End Namespace
