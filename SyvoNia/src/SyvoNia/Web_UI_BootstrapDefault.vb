Imports HomeSeerAPI
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Classes.DeviceClass
Imports Scheduler.PageBuilderAndMenu
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Scriban
Imports HomeSeer.PluginSdk.Devices
Imports SyvoNia.Global_UtilsVALBEDEX.functions

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder


    Private Sub DoGlobalSearch(phrase As String)

        Dim eg As List(Of EventGroup)
        Dim ev As List(Of EventClass)
        Dim search_device As Classes.PluginReferencedDevices
        Try

            eg = New List(Of EventGroup)(EventManager.DBGetGroups())
            ev = EventManager.GetEvents("All Groups", "All Types")
            search_device = New Classes.PluginReferencedDevices

            phrase = phrase.ToLower
            search_results.Clear()

            For Each kvp As DictionaryEntry In DeviceListSL
                Dim dv As DeviceClass = kvp.Value
                If dv Is Nothing Then Continue For

                Dim sr As search_result_type = 0
                If dv.HSRef.ToString = phrase Then
                    sr = search_result_type.device_ref
                ElseIf If(dv.HSName, "").ToLower.Contains(phrase) Then
                    sr = search_result_type.device_name
                ElseIf If(dv.HSLocation, "").ToLower.Contains(phrase) Then
                    sr = search_result_type.device_location
                ElseIf If(dv.HSLocation2, "").ToLower.Contains(phrase) Then
                    sr = search_result_type.device_location2
                ElseIf gCategories.CategoryMatch(dv.HSRef, phrase, True) Then
                    sr = search_result_type.device_category
                ElseIf phrase = "alexa" And dv.dvMISC_Check(CType(enumMisc.Alexa_Yes, HomeSeerAPI.Enums.dvMISC)) Then
                    sr = search_result_type.device_name
                ElseIf phrase = "google" And dv.dvMISC_Check(CType(enumMisc.Google_Yes, HomeSeerAPI.Enums.dvMISC)) Then
                    sr = search_result_type.device_name
                ElseIf phrase = "voice" And (dv.dvMISC_Check(CType(enumMisc.Alexa_Yes, HomeSeerAPI.Enums.dvMISC)) Or dv.dvMISC_Check(CType(enumMisc.Google_Yes, HomeSeerAPI.Enums.dvMISC)) Or dv.dvMISC_Check(CType(enumMisc.Can_Dim, HomeSeerAPI.Enums.dvMISC))) Then
                    sr = search_result_type.device_name
                End If

                If sr <> 0 Then
                    Dim sri As New search_result_item
                    sri.result_type = sr
                    sri.location = dv.HSLocation
                    sri.location2 = dv.HSLocation2
                    sri.ref = dv.HSRef
                    sri.phrase = phrase

                    If dv.HSRelationship = 2 Or dv.HSRelationship = 3 Or dv.HSRelationship = 0 Then
                        sri.is_root = True
                        sri.root_ref = dv.HSRef
                    ElseIf Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                        'there is a parent
                        sri.root_ref = dv.HSAssociatedDevices(0)

                        Dim de As DeviceClass = GetDeviceByRef(sri.root_ref)
                        If Not de Is Nothing Then
                            sri.display_name = de.HSName & " "
                        End If
                    End If

                    sri.display_name &= dv.HSName

                    search_results.Add(sri)

                    'events
                    For Each E As EventClass In ev
                        Dim triggers() As EvTrig_BASE = E.Triggers.GetAll
                        If Not triggers Is Nothing Then
                            For Each Tr As EvTrig_BASE In triggers
                                If EventManager.CheckTriggerForDevice(Tr, dv.HSRef, search_device) Then
                                    sri = New search_result_item
                                    sri.result_type = search_result_type.events
                                    sri.result_sub_type = search_result_sub_type.event_reference_trigger
                                    sri.display_name = E.Name
                                    sri.ref = E.evRef
                                    sri.event_group_id = E.EvGroup.Ref
                                    sri.phrase = phrase
                                    search_results.Add(sri)
                                    Exit For
                                End If
                            Next
                            For Each Ac As EvAct_BASE In E.GetEventActions
                                If EventManager.CheckActionForDevice(Ac, dv.HSRef, search_device) Then
                                    sri = New search_result_item
                                    sri.result_type = search_result_type.events
                                    sri.result_sub_type = search_result_sub_type.event_reference_action
                                    sri.display_name = E.Name
                                    sri.ref = E.evRef
                                    sri.phrase = phrase
                                    search_results.Add(sri)
                                    Exit For
                                ElseIf Ac.Action_Type = ACTION_TYPE.Speak Then
                                    If CType(Ac, EvACT_SPEAK).speak_string.ToLower.Contains(phrase.ToLower) Then
                                        sri = New search_result_item
                                        sri.result_type = search_result_type.events
                                        sri.result_sub_type = search_result_sub_type.event_reference_action
                                        sri.display_name = E.Name
                                        sri.ref = E.evRef
                                        sri.phrase = phrase
                                        search_results.Add(sri)
                                    End If
                                End If
                            Next
                            For Each T As EvTrig_BASE In E.GetAllActionConditions
                                If EventManager.CheckTriggerForDevice(T, dv.HSRef, search_device) Then
                                    sri = New search_result_item
                                    sri.result_type = search_result_type.events
                                    sri.result_sub_type = search_result_sub_type.event_reference_action
                                    sri.display_name = E.Name
                                    sri.ref = E.evRef
                                    sri.phrase = phrase
                                    search_results.Add(sri)
                                    Exit For
                                End If
                            Next
                        End If
                    Next


                    'global conditions
                    If Not eg Is Nothing Then
                        For Each e As EventGroup In eg
                            If EventManager.CheckGroupGlobalConditionsForDevice(e, dv.HSRef, search_device) Then
                                sri = New search_result_item
                                sri.result_type = search_result_type.event_group_global_conditions
                                sri.display_name = e.Group
                                sri.ref = e.Ref
                                sri.phrase = phrase
                                search_results.Add(sri)
                            ElseIf dv.HSRelationship = 2 Then
                                If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then

                                    For Each d As Integer In dv.HSAssociatedDevices
                                        If EventManager.CheckGroupGlobalConditionsForDevice(e, d, search_device) Then
                                            sri = New search_result_item
                                            sri.result_type = search_result_type.event_group_global_conditions
                                            sri.display_name = e.Group
                                            sri.ref = e.Ref
                                            sri.phrase = phrase
                                            search_results.Add(sri)
                                        End If
                                    Next
                                End If

                            End If

                            'global actions
                            If EventManager.CheckGroupGlobalActionsForDevice(e, dv.HSRef, search_device) Then
                                sri = New search_result_item
                                sri.result_type = search_result_type.event_group_global_actions
                                sri.display_name = e.Group
                                sri.ref = e.Ref
                                sri.phrase = phrase
                                search_results.Add(sri)
                            ElseIf dv.HSRelationship = 2 Then
                                If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then
                                    For Each d As Integer In dv.HSAssociatedDevices
                                        If EventManager.CheckGroupGlobalActionsForDevice(e, d, search_device) Then
                                            sri = New search_result_item
                                            sri.result_type = search_result_type.event_group_global_actions
                                            sri.display_name = e.Group
                                            sri.ref = e.Ref
                                            sri.phrase = phrase
                                            search_results.Add(sri)
                                        End If
                                    Next
                                End If

                            End If

                        Next
                    End If

                End If

            Next


            'full group name
            If Not eg Is Nothing Then
                For Each e As EventGroup In eg
                    If If(e.Group, "").ToLower.Contains(phrase) Then
                        Dim sri As New search_result_item
                        sri.result_type = search_result_type.event_group
                        sri.display_name = e.Group
                        sri.ref = e.Ref
                        sri.phrase = phrase
                        search_results.Add(sri)
                    End If

                Next
            End If


            'full name
            If Not ev Is Nothing Then
                For Each e As EventClass In ev
                    If If(e.Name, "").ToLower.Contains(phrase) Then
                        Dim sri As New search_result_item
                        sri.result_type = search_result_type.events
                        sri.display_name = e.Name
                        sri.ref = e.evRef
                        sri.phrase = phrase
                        search_results.Add(sri)
                    End If
                Next
            End If

            'counters
            Dim counters() As Classes.clsCOUNTER
            counters = EventManager.GetCounters

            If Not counters Is Nothing Then
                If Not counters Is Nothing Then
                    For Each c As Classes.clsCOUNTER In counters
                        If If(c.CounterName, "").ToLower.Contains(phrase) Then
                            Dim sri As New search_result_item
                            sri.result_type = search_result_type.counter
                            sri.display_name = c.CounterName
                            sri.phrase = phrase
                            search_results.Add(sri)
                        End If
                    Next
                End If
            End If


            'timers
            Dim timers() As Classes.clsTIMER
            timers = EventManager.GetTimers

            If Not timers Is Nothing Then
                If Not timers Is Nothing Then
                    For Each t As Classes.clsTIMER In timers
                        If If(t.TimerName, "").ToLower.Contains(phrase) Then
                            Dim sri As New search_result_item
                            sri.result_type = search_result_type.timer
                            sri.display_name = t.TimerName
                            sri.phrase = phrase
                            search_results.Add(sri)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal QueryString As String) As String
        user = state.UserName


        Dim result As String = ""
        Dim page As String = state.htmlpage

        Dim done As Boolean = True

        If page.Contains("/") Then
            done = (page.LastIndexOf("/") = 0)
            page = page.Substring(page.LastIndexOf("/") + 1)
        End If

        If done Then

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            parts = HttpUtility.ParseQueryString(QueryString)

            If Not Global_Utils.StringIsNullOrEmpty(parts("id")) Then
                Select Case parts("id")
                    Case "recordings-tab-md"
                        pageCommands.Add("newpage", "cameras.html?tab=recordings")
                        Return MyBase.postBackProc(state, QueryString)
                    Case "live-tab-md"
                        pageCommands.Add("newpage", "cameras.html?tab=live")
                        Return MyBase.postBackProc(state, QueryString)
                End Select
            End If


            Select Case page.ToLower

                Case "newpass.html"
                    NewPassPost(state, QueryString)

                Case "backup.html"
                    BackupPost(state, QueryString)
                Case "system.html"
                    SystemPost(state, QueryString)
                Case "editscript.html"
                    EditScriptPost(state, QueryString)
                Case "register.html"
                    RegisterPost(state, QueryString)
                Case "wizard_settings.html"
                    WizardSettingsPost(state, QueryString)
                Case "events.html"
                    EventsPost(state, QueryString)
                Case "event.html", "group_conditions.html"
                    Try
                        EventPost(state, QueryString)
                    Catch ex As Exception
                        Return ex.Message
                    End Try
                Case "plugins.html"
                    PluginsPost(state, QueryString)
                Case "shop.html"
                    ShopPost(state, QueryString)
                Case "cameras.html"
                    CamerasPost(state, QueryString)
                Case "recordings.html"
                    RecordingsPost(state, QueryString)
                Case "historydata.html"
                    Return HistoryDataPost(state, parts)
                Case "log.html"
                    LogPost(state, QueryString)
                Case "timerscounters.html"
                    TimersCountersPost(state, QueryString)
                Case "energy.html"
                    EnergyPost(state, QueryString)
                Case "runscript.html"
                    RunscriptPost(state, QueryString)
                Case "plugwrapper.html"
                    Try
                        PluginPost(state, QueryString)
                    Catch ex As Exception
                        Return ex.Message
                    End Try
                Case "devices.html", "search.html"
                    DevicesPost(state, QueryString)

                Case "devprop.html"
                    DevpropPost(state, QueryString)

                Case "setup.html"
                    Select Case parts("action")
                        Case "change_tab"
                            If Not parts("id") Is Nothing Then
                                setup_tab_selected_id = parts("id")
                            End If
                        Case "refresh"
                            'for wizards - refresh the main page
                            pageCommands.Add("REFRESH", "TRUE")
                    End Select

                    Select Case setup_tab_selected_id
                        Case "categories"
                            SetupCategories(state, QueryString)
                        Case "cameras"
                            SetupCameras(state, QueryString)
                        Case "users"
                            SetupUsers(state, QueryString)
                        Case "general"
                            SetupGeneral(state, QueryString)
                        Case "network", "email", "voice", "labs", "labsform", "custom"
                            SetupJustSettings(state, QueryString)
                    End Select

                Case "dashboard.html"
                    DashboardPost(state, QueryString)

                Case "notifications.html"
                    NotificationPost(state, QueryString)
            End Select
        Else

            Dim page_name As String = state.htmlpage
            page_name = state.htmlpage.Split("/")(0)

            'Check for plugin pages started or registered to start with
            Dim plug As HomeSeer.PluginSdk.IPlugin = Nothing
            Try
                plug = gHSPI.GetV2PluginByID(page_name).GetInterface
            Catch ex As Exception

            End Try

            If Not plug Is Nothing Then

                Try
                    If gWebServer.CheckPluginPageRegistered(plug.Id, page) Then
                        'Call the subpage or tab handler 
                        Dim p = QueryString.Length
                        Return plug.PostBackProc(page, QueryString, state.UserName, state.UserRights)
                    Else
                        state.returnErrorCode = "404"
                    End If
                Catch ex As Exception
                    Return gWebServer.PluginPostBackError(page_name, page, ex)
                End Try
            End If


            If page <> "" Then
                postback_data = state.post_data.ToString
                _postback_name_values = state.tPair

                result = GetPage(state, QueryString)
                postback_data = ""
                Return result
            End If
        End If

        Return MyBase.postBackProc(state, QueryString)

    End Function

#Region "Basic page posts"

    Private Sub NewPassPost(ByRef state As StateObject, querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim sAction As String = parts("action")

        Select Case sAction
            Case "shutdown_hs"
                gPISC_Ref.ShutDown(False, False)
            Case "restart_system"
                pageCommands.Add("newpage", "countdown.html?timeout=140&hidesearch=true&targeturl=devices.html&restart_only=true")
            Case Else

        End Select

    End Sub

    Private Sub LinuxToolsPost(ByRef state As StateObject, querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim sAction As String = parts("action")

    End Sub
#End Region

#Region "Page Builder functions"
#End Region

End Class
End Namespace
