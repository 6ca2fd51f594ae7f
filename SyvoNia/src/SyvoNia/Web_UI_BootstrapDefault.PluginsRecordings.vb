Imports System.Collections.Specialized
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Linq.Expressions
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Events
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports HomeSeerAPI.Constants
Imports HomeSeerAPI.Enums
Imports HomeSeerAPI.ScriptParser
Imports ZenmeTo
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.CollectionsUtil
Imports Scheduler.Enums
Imports Scheduler.EventsTriggers
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.PluginSdkExtensions
Imports Scheduler.PluginUtil
Imports Scheduler.clsRegister
Imports Scheduler.Scripting
Imports Scriban
Imports Scriban.Functions
Imports Scriban.Parsing
Imports Scriban.Runtime
Imports Scriban.Syntax
Imports SyvoNia.Utils
Imports SyvoNia.CodeParser
Imports SyvoNia.Web.Lib
Imports SyvoNia.Helper

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder

    Private Function AddDeviceToDashboardHelper(sref As String, dashboard_name As String) As String
        Dim Result As String = ""

        If Global_Utils.StringIsNullOrEmpty(dashboard_name) Then
            Return ""
        End If


        Try
            Dim d = Global_UtilsVALBEDEX.functions.dashboard_by_name(dashboard_name)
            Dim dv = GetDeviceByRef(Convert.ToInt32(sref))
            Dim TypeInfo As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = ZenmeTo.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)

            If TypeInfo.Type = 8 And (TypeInfo.ApiType = 512 Or TypeInfo.ApiType = 0) Then
                Result = gDashboardManager.GetUserDashboards(d.UserID).AddThermostatToDashboard(sref, dashboard_name, dv.HSAssociatedDevices)
            ElseIf TypeInfo.Type = 10 And (TypeInfo.ApiType = 512 Or TypeInfo.ApiType = 0) Then
                Result = gDashboardManager.GetUserDashboards(d.UserID).AddMediaToDashboard(sref, dashboard_name, dv.HSAssociatedDevices)
            Else
                Result = gDashboardManager.GetUserDashboards(d.UserID).AddDeviceToDashboard(sref, dashboard_name, dv.HSAssociatedDevices)
            End If

        Catch ex As Exception

        End Try

        Return Result

    End Function

    Private Sub PluginsPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing

        parts = System.Web.HttpUtility.ParseQueryString(querystring)

        Dim action = parts("action")

        Select Case action
            Case "update_plugin_status"
                Try
                    For Each p In Global_UtilsVALBEDEX.functions.plugins_installed()
                        If StringIsNullOrEmpty(p.hs3ulinekey) Then
                            divToUpdate.Add($"plugin-status-{p.id}", p.Status)
                        Else
                            divToUpdate.Add($"plugin-status-{p.hs3ulinekey}", p.Status)
                        End If
                    Next
                Catch ex As Exception

                End Try
            Case "download_updates"
                If Global_UtilsVALBEDEX.functions.updates_needed() Then
                    If Global_UtilsVALBEDEX.functions.download_updates() Then
                        pageCommands.Add("refresh", "true")
                    Else
                        divToUpdate.Add("updates_warning", "<div class='alert alert-warning text-center mb-0' role='alert'>The latest updates are not available at this time. Showing previously downloaded data, if any.</div>")
                    End If
                End If
            Case "sync_packages"
                Dim d = DateTime.Now
                Global_UtilsVALBEDEX.functions.last_updater_download_time = d.Subtract(New TimeSpan(0, 1, 0, 0))
                pageCommands.Add("refresh", "true")
            Case "select_plugin_port"
                Try
                    Dim raw_index = parts("index")
                    If Not StringIsNullOrEmpty(raw_index) Then
                        Dim raw_value = parts("value")
                        If Not StringIsNullOrEmpty(raw_value) Then
                            Dim pi As clsPlugInfo = gHSPI.TifList.GetByIndex(raw_index)
                            pi.PortName = raw_value
                            Scheduler.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", $"COMPort_{pi.PluginName}:{pi.InstanceName}", raw_value)
                            pageCommands.Add("popmessage", "Port saved. Please restart the plugin to use the new port")
                        End If
                    End If

                    pageCommands.Add("refresh", "true")
                Catch ex As Exception
                    pageCommands.Add("popwarningmessage", ex.Message)
                End Try
            Case "plug_add_instance"
                Try
                    Dim raw_index = parts("hs3index")
                    If Not StringIsNullOrEmpty(raw_index) Then
                        Dim pi As clsPlugInfo = gHSPI.TifList.GetByIndex(Convert.ToInt32(raw_index))
                        If pi IsNot Nothing Then
                            Dim instance_name = parts("instance_name")
                            If Not StringIsNullOrEmpty(instance_name) Then
                                If instance_name.Contains(":") Then
                                    pageCommands.Add("popwarningmessage", "Instance name cannot contain "":""")
                                Else
                                    Try
                                        pluginSettingInstances.AddPlugin(pi.PluginName, instance_name)

                                        Dim m As Integer = gHSPI.gIFCount
                                        gHSPI.FindInterfacesCount()
                                        If gHSPI.gIFCount <> m Then
                                            gHSPI.FindInterfaces(True)
                                        End If

                                    Catch ex As Exception
                                        pageCommands.Add("popwarningmessage", ex.Message)
                                    End Try
                                    pageCommands.Add("refresh", "true")
                                End If
                            Else
                                pageCommands.Add("popwarningmessage", "Instance name cannot be blank.")
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Case "plug_install"
                ShopPost(state, querystring)
            Case "plug_remove"
                Dim plugin_id = parts("plugid")
                Dim plugin_version = parts("version")
                Dim hs3index = parts("hs3index")
                Dim pi As clsPlugInfo = Nothing
                If plugin_id <> "" Then
                    pi = gHSPI.GetCLSPlugin(plugin_id, plugin_version, "", False)
                ElseIf Not StringIsNullOrEmpty(parts("hs3index")) Then
                    pi = gHSPI.TifList.GetByIndex(Convert.ToInt32(parts("hs3index")))
                End If
                If pi IsNot Nothing Then
                    WriteMon(Logging.ELogType.Debug, "HomeSeer", "Removing Plug-In " & pi.PluginName)
                    If pi.ID <> "" Then
                        'call store.SetPluginState to turn plugin off remotely before turning it off locally with gHSPI call below
                        UpdaterV2.SetPluginState(pi.ID, False)
                    End If
                    gHSPI.ShutdownPluginAndDisable(pi.PluginName, pi.InstanceName)
                    If pi.InstanceName <> "" Then
                        pluginSettingInstances.RemovePlugin(pi.PluginName, pi.InstanceName)
                        pageCommands.Add("popsuccessmessage", "Plugin instance removed successfully")
                    Else
                        gHSPI.UninstallPlugin(pi)
                        pageCommands.Add("popsuccessmessage", "Plugin uninstalled successfully")
                    End If
                    pageCommands.Add("refresh", "true")
                End If

                Exit Sub
            Case "register_plugin"
                pageCommands.Add("newpage", "register.html?" + "plugid=" + parts("plugid") + "&plugname=" + parts("plugname"))
            Case "enable_plugin"
                Dim error_val As String = ""
                error_val = UpdaterV2.SetPluginState(parts("plugid"), True)
                If error_val <> "" Then
                    pageCommands.Add("popwarningmessage", error_val)
                End If
                pageCommands.Add("refresh", "true")
            Case "disable_plugin"
                Dim error_val As String = ""
                error_val = UpdaterV2.SetPluginState(parts("plugid"), False)
                If error_val <> "" Then
                    pageCommands.Add("popwarningmessage", error_val)
                End If
                pageCommands.Add("refresh", "true")
            Case "change_plugin_state"
                Dim error_val As String = ""
                Dim plugin_id = parts("plugid")
                Dim hs3index = parts("hs3index")
                Dim pi As clsPlugInfo = Nothing
                If StringIsNullOrEmpty(plugin_id) Then
                    If StringIsNullOrEmpty(hs3index) Then
                        pageCommands.Add("popwarningmessage", "Cannot find selected plugin, try a page refresh")
                        Exit Sub
                    Else
                        pi = gHSPI.TifList.GetByIndex(Convert.ToInt32(hs3index))
                    End If
                Else
                    For cnt = 0 To gHSPI.TifList.Count - 1
                        Dim candidate As clsPlugInfo = gHSPI.TifList.GetByIndex(cnt)
                        If candidate.ID = plugin_id Then
                            pi = candidate
                            Exit For
                        End If
                    Next
                End If

                If pi Is Nothing And Not StringIsNullOrEmpty(parts("hs3index")) Then
                    pi = gHSPI.TifList.GetByIndex(Convert.ToInt32(parts("hs3index")))
                End If
                If pi IsNot Nothing OrElse Not StringIsNullOrEmpty(plugin_id) Then
                    If pi IsNot Nothing AndAlso PluginSetting.PluginIsLoadedRemotely(pi) Then
                        Dim PluginHolder = GetPluginHolderByID(pi.ID)
                        Try
                            PluginHolder.ShutdownIO()
                        Catch ex2 As Exception
                            WriteMon("Warning", "Problem shutting down plugin Msg-A:" & pi.PluginName & ":" & ex2.Message)
                        End Try

                        Try
                            PluginHolder.client.Disconnect()
                        Catch ex As Exception

                        End Try
                    ElseIf StringIsNullOrEmpty(plugin_id) Then
                        If PluginSetting.PluginSetToLoad(pi.PluginName, pi.InstanceName) Then
                            'we're disabling a plugin
                            PluginSetting.RemovePlugin(pi.PluginName, pi.InstanceName)
                        ElseIf pi.AccessLevel = 1 Then
                            'we're enabling a free plugin
                            Try
                                PluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                            Catch ex As Exception
                                pageCommands.Add("popwarningmessage", ex.Message)
                            End Try
                        ElseIf pi.AccessLevel > 1 And GetRegistrationStatus(pi.PluginName, , , pi.HSOwned, pi.ID) = REGISTRATION_MODES.DISABLED_NOLICENSE Then
                            'licensed plugin without a license yet
                            Dim result As String = clsRegister.CreatePluginLicense(pi.PluginName)
                            If result = "" Then
                                Try
                                    PluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                                Catch ex As Exception
                                    pageCommands.Add("popwarningmessage", ex.Message)
                                End Try
                            Else
                                pageCommands.Add("popwarningmessage", "There was a problem obtaining a license for this plugin: " & result)
                            End If
                        Else
                            'plugin isAlready licensed
                            Try   'Try again anyway
                                PluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                            Catch ex As Exception
                                pageCommands.Add("popwarningmessage", ex.Message)
                            End Try
                        End If
                        'This will also load v2 plugins but not remotely hosted plugins
                        gHSPI.InitIOPlugins(True, True)
                        gWebServer.UpdateASPHostAssemblies()
                    Else
                        'the remote plugin case
                        If gHSPI.GetV2PluginByID(plugin_id) IsNot Nothing OrElse (pi IsNot Nothing AndAlso PluginSetting.PluginSetToLoad(pi.PluginName, pi.InstanceName)) Then
                            error_val = UpdaterV2.SetPluginState(plugin_id, False)
                        Else
                            error_val = UpdaterV2.SetPluginState(plugin_id, True)
                        End If
                        If error_val <> "" Then
                            pageCommands.Add("popmessage", error_val)
                        End If
                    End If
                End If
                pageCommands.Add("refresh", "true")

        End Select

    End Sub

    Private Sub RecordingsPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing

        parts = System.Web.HttpUtility.ParseQueryString(querystring)

        Dim action = parts("action")

        Select Case action
            Case "delete_video"
                Try
                    File.Delete(CapturePath(parts("file")))
                Catch ex As Exception

                End Try
                Try
                    File.Delete(CapturePath(parts("file").Replace(".mp4", ".json")))
                Catch ex As Exception

                End Try
                Try
                    File.Delete(CapturePath(parts("file").Replace(".mp4", ".jpg")))
                Catch ex As Exception

                End Try
                Global_UtilsVALBEDEX.functions._video_to_play = ""

                pageCommands.Add("newpage", "recordings.html?viewdate=" & parts("date"))
            Case "apply_date"
                Try
                    Dim d = parts("date")
                    If Not StringIsNullOrEmpty(d) Then
                        pageCommands.Add("newpage", "recordings.html?viewdate=" & d)
                    End If

                Catch ex As Exception

                End Try
            Case "play"
                Dim filename = parts("file")
                Dim d = parts("date")
                Global_UtilsVALBEDEX.functions._video_to_play = filename
                divToUpdate.Add("video_to_play", "<iframe class='embed-responsive' src='/captures/" & System.Web.HttpUtility.HtmlAttributeEncode(filename) & "'></iframe>")
        End Select

    End Sub

    Private Function CapturePath(fileName As String) As String
        Dim baseDir As String = Path.GetFullPath(FixPath(gExePath & "\html\captures\"))
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseDir &= Path.DirectorySeparatorChar
        End If
        Dim fullPath As String = Path.GetFullPath(FixPath(gExePath & "\html\captures\" & fileName))
        Dim comparison As StringComparison = If(Path.DirectorySeparatorChar = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        If fullPath.Length > baseDir.Length AndAlso fullPath.StartsWith(baseDir, comparison) Then
            Return fullPath
        End If
        Return Nothing
    End Function



End Class


End Namespace
