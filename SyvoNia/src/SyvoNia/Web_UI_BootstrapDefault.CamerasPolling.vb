Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Data.SQLite
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports HomeSeerAPI
Imports ZenmeTo
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Dim PollHTML As String

    Private Sub SetupCameras(ByRef state As StateObject, querystring As String)
        Dim parts As NameValueCollection = Nothing

        parts = System.Web.HttpUtility.ParseQueryString(querystring)
        Try
            Select Case parts("action")
                Case "cancel"
                    pageCommands.Add("REFRESH", "True")
                Case "add_manual_camera"
                    Dim cname As String = parts("camera_name")
                    If cname = "" Then Exit Try
                    Dim exists As String = Scheduler.Global_Utils.GetSettingWithFile("", "Manual Cameras", "url_" & cname, "", "hspi_HSTouch.ini")
                    If exists <> "" Then
                        pageCommands.Add("popwarningmessage", "Cannot add a New camera, a camera named" & cname & " already exists")
                        Exit Try
                    End If

                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "url_" & cname, "http//", "hspi_HSTouch.ini")
                    Dim NG As Guid = Guid.NewGuid
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "guid_" & cname, NG.ToString, "hspi_HSTouch.ini")

                    Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.LoadCameras()

                    pageCommands.Add("REFRESH", "True")
                Case "delete_auto_camera"
                    If parts("namemac") Is Nothing Then Exit Try
                    Dim name = parts("namemac")
                    Try
                        Scheduler.Global_Vars2.HST_Server.FoscamAccess.RemoveCamera(name)
                    Catch ex As Exception
                    End Try

                    pageCommands.Add("REFRESH", "True")
                Case "delete_manual_camera"
                    If parts("namehex") Is Nothing Then Exit Try
                    Dim namebin As String
                    namebin = Global_Utils.DecodeHex(parts("namehex"))
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "url_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlstream_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "guid_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & namebin, "", "hspi_HSTouch.ini")
                    Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.LoadCameras()

                    pageCommands.Add("REFRESH", "True")
                Case "save_settings"
                    Dim MyCamCount As Integer = 0
                    Dim MyCamLimit As Integer

                    If Global_Vars2.myhs?.MyHSConnection?.SubscriptionReturn Is Nothing Then
                        MyCamLimit = 0
                    Else
                        MyCamLimit = Global_Vars2.myhs.MyHSConnection.SubscriptionReturn.Cameras
                    End If

                    Dim skey As String
                    Dim svalue As String

                    For i = 0 To parts.Count - 1
                        skey = parts.GetKey(i)
                        svalue = parts(skey).Trim
                        If skey.StartsWith("user") Or skey.StartsWith("pass") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Cameras", skey, svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("myhscam") Then
                            If svalue.ToLower = "on" Then
                                svalue = "True"
                            End If
                            If svalue.ToLower = "true" Then
                                MyCamCount += 1
                                If MyCamCount <= MyCamLimit Then
                                    Scheduler.Global_Utils.SaveSettingWithFile("Cameras", skey, svalue, "hspi_HSTouch.ini")
                                Else
                                    Scheduler.Global_Utils.SaveSettingWithFile("Cameras", skey, "False", "hspi_HSTouch.ini")
                                End If

                            Else
                                Scheduler.Global_Utils.SaveSettingWithFile("Cameras", skey, "False", "hspi_HSTouch.ini")
                            End If

                        ElseIf skey.StartsWith("url_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "url_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlstream_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlstream_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpanrightstart_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpanrightstop_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpanleftstart_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpanleftstop_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpanupstart_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpanupstop_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpandownstart_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("urlpandownstop_") Then
                            Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                        ElseIf skey.StartsWith("manualmyhscam_") Then
                            If svalue.ToLower = "on" Then
                                svalue = "true"
                            End If
                            If svalue.ToLower = "true" Then
                                MyCamCount += 1
                                If MyCamCount <= MyCamLimit Then
                                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), svalue, "hspi_HSTouch.ini")
                                Else
                                    Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), "False", "hspi_HSTouch.ini")
                                End If

                            Else
                                Scheduler.Global_Utils.SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & Global_Utils.DecodeHex(skey.Split("-"c)(1)), "False", "hspi_HSTouch.ini")
                            End If

                        Else
                            If svalue.ToLower = "on" Then
                                svalue = "True"
                            End If
                            If skey = "gFoscamDiscover" Then
                                SettingsManager.setVar("Settings", skey, svalue, True, "hspi_HSTouch.ini")
                                If Global_Vars.gFoscamDiscover And Not Scheduler.Global_Vars2.HST_Server.FoscamAccess.Running Then
                                    Scheduler.Global_Vars2.HST_Server.FoscamAccess.init()
                                End If
                                If Not Global_Vars.gFoscamDiscover And Scheduler.Global_Vars2.HST_Server.FoscamAccess.Running Then
                                    Scheduler.Global_Vars2.HST_Server.FoscamAccess.Shutdown()
                                End If
                            ElseIf skey = "hres" OrElse skey = "vres" OrElse skey = "gFrameRate" OrElse skey = "gKeepRecordings" OrElse skey = "gUploadRecordings" Then
                                SettingsManager.setVar("Settings", skey, svalue, True, "hspi_HSTouch.ini")
                            Else
                                SettingsManager.setVar("Settings", skey, svalue, True, "")
                            End If

                        End If

                    Next
                    If MyCamCount > MyCamLimit Then
                        pageCommands.Add("popwarningmessage", "You have selected too many cameras For cloud access, your subscription supports up To " & MyCamLimit.ToString & " cameras. Cameras Not marked For cloud may be viewed locally")
                    End If
                    Scheduler.Global_Vars2.HST_Server.ManualCameraAccess.LoadCameras()
                    pageCommands.Add("REFRESH", "True")

            End Select
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Result of checkboxes
    ''' </summary>
    Private Sub SaveCheckedDevices(parts As NameValueCollection, session_storage As String)
        'Add the checked attrib to the session saved result
        Try
            For Each key As String In parts.Keys
                If key = "checked" Then
                    functions.SessionsList(session_storage).checkedDevices.Clear()

                    For Each chk_ref As String In parts("checked").Split(","c)
                        Try
                            functions.SessionsList(session_storage).checkedDevices.Add(Convert.ToInt32(chk_ref))
                        Catch ex As Exception
                        End Try
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Set the divToUpdate for a specific device's status div
    ''' </summary>
    Private Sub UpdateStatusDivs(
        state As StateObject,
        rootref As Integer,
        childref As Integer,
        viewmode As String, childcontrolref As Integer)
        Try
            Dim html As String = ""
            If rootref = childcontrolref Then
                html = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\includes\devices_list.html")), String.Format("ref={0}&hideroot=true", rootref), "")
                divToUpdate.Add("childcontrol_update", html)
            ElseIf viewmode = "List" Then
                html = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\includes\devices_list.html")), "ref=" & rootref.ToString, "")
                divToUpdate.Add("card_update_" & rootref.ToString, html)
            Else
                Select Case ZenmeTo.PluginLegacyTypeUtil.ToModernType(Scheduler.Global_Utils.GetDeviceByRef(rootref).HSDeviceType).Type
                    Case 8
                        html = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\includes\devices_grid_thermostat.html")), "ref=" & rootref.ToString, "")
                        divToUpdate.Add("card_update_" & rootref.ToString, html)
                    Case 10
                        html = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\includes\devices_grid_media.html")), "ref=" & rootref.ToString, "")
                        divToUpdate.Add("card_update_" & rootref.ToString, html)
                    Case Else
                        html = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Scheduler.Global_Vars2.gExePath & "\html\includes\devices_grid_default.html")), "ref=" & rootref.ToString, "")
                        divToUpdate.Add("card_update_" & rootref.ToString, html)
                End Select
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PollThread()
        Try
            PollHTML = "<div class='row grey lighten-3'><div class='col poll-text'><b>Device/Feature</b></div><div class='col poll-text'><b>Response</b></div><div class='col poll-text'><b>Time MS</b></div></div>"

            'iterate devices in list mode
            Dim devices = functions.devices(functions.sort_mode_current, True)
            Dim stpw As New Stopwatch

            For Each d In devices
                If d.filter_match_root Then
                    PollHTML &= "<div class=poll-text><b>" & Scheduler.Global_Utils.DeviceName(d.ref) & "</b></div>"

                    If d.version < 4.0 Then
                        Dim dv4 = Scheduler.Global_Utils.GetDeviceByRef(d.ref)
                        If dv4 IsNot Nothing Then
                            stpw.Reset()
                            stpw.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" &
                            Scheduler.Global_Utils.DeviceName(d.ref) &
                            "</div><div class='col poll-text'>" &
                            Global_Vars2.gHSPI.PollPluginDevice(dv4) &
                            "</div><div class='col poll-text'>" &
                            stpw.ElapsedMilliseconds.ToString &
    "</div></div>"
                        End If
                    End If

                    'iterate children if any
                    For Each c In d.children
                        Dim dv = Scheduler.Global_Utils.GetDeviceByRef(c.ref)
                        If dv IsNot Nothing Then
                            stpw.Reset()
                            stpw.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" &
                            Scheduler.Global_Utils.DeviceName(c.ref) &
                            "</div><div class='col poll-text'>" &
                            Global_Vars2.gHSPI.PollPluginDevice(dv) &
                            "</div><div class='col poll-text'>" &
                            stpw.ElapsedMilliseconds.ToString &
    "</div></div>"

                        End If
                    Next
                End If
            Next
            PollHTML &= "<div class='poll-text'><b>Done</b></div>"
        Catch ex As Exception

        End Try
    End Sub

    Private Sub PollThreadDB(dashboard_name As String)
        Try
            PollHTML = "<button type='button' class='btn btn-default' id='pollbackdb'  action='pollbackdb&dashboard_name=" & System.Web.HttpUtility.HtmlAttributeEncode(dashboard_name) & "'>Back</button> Polling Dashboard: " & System.Web.HttpUtility.HtmlEncode(dashboard_name)
            PollHTML &= "<div class='row grey lighten-3'><div class='col poll-text'><b>Device/Feature</b></div><div class='col poll-text'><b>Response</b></div><div class='col poll-text'><b>Time MS</b></div></div>"

            Dim userDashboards = Global_Vars.gDashboardManager.GetUserDashboards(GetUserID(functions.user))
            Dim dashboard = userDashboards.GetDashboardByName(dashboard_name)
            Dim widgets = userDashboards.WidgetsForDashboard(dashboard.Id)
            Dim stpw As New Stopwatch

            For Each w In widgets
                Try
                    Dim d As DeviceClass = Nothing
                    Select Case w.Type
                        Case ObbeRio.Model.Dashboards.Widgets.EWidgetType.Device
                            d = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(CType(w, ObbeRio.Model.Dashboards.Widgets.DeviceWidget).DeviceRef))
                        Case ObbeRio.Model.Dashboards.Widgets.EWidgetType.Thermostat
                            d = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(CType(w, ObbeRio.Model.Dashboards.Widgets.ThermostatWidget).DeviceRef))
                        Case ObbeRio.Model.Dashboards.Widgets.EWidgetType.Camera
                            d = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(CType(w, ObbeRio.Model.Dashboards.Widgets.MediaWidget).DeviceRef))
                    End Select

                    If d IsNot Nothing Then
                        If d.Version < 4.0 Then
                            stpw.Reset()
                            stpw.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" &
                            Scheduler.Global_Utils.DeviceName(d.HSRef) &
                                    "</div><div class='col poll-text'>" &
                                    Global_Vars2.gHSPI.PollPluginDevice(d) &
                                    "</div><div class='col poll-text'>" &
                                    stpw.ElapsedMilliseconds.ToString &
            "</div></div>"

                        End If

                        'iterate children if any
                        For Each c As Integer In d.HSAssociatedDevices
                            Dim dv = Scheduler.Global_Utils.GetDeviceByRef(c)
                            If dv IsNot Nothing Then
                                stpw.Reset()
                                stpw.Start()
                                PollHTML &= "<div class='row'><div class='col poll-text'>" &
                            Scheduler.Global_Utils.DeviceName(c) &
                            "</div><div class='col poll-text'>" &
                            Global_Vars2.gHSPI.PollPluginDevice(dv) &
                            "</div><div class='col poll-text'>" &
                            stpw.ElapsedMilliseconds.ToString &
            "</div></div>"

                            End If
                        Next
                    End If

                Catch ex As Exception

                End Try
            Next
            PollHTML &= "<div class='poll-text'><b>Done</b></div>"
        Catch ex As Exception

        End Try

    End Sub
    Private Sub ClearRefnumFilter()
        Try
            Dim done As Boolean
            Do
                done = True
                For Each f In functions.selected_filter(False)
                    If f.ToLower.Contains("refnum") Then
                        done = False
                        functions.selected_filter(False).Remove(f)
                        Exit For
                    End If
                Next
            Loop Until (done)

        Catch ex As Exception
        End Try
    End Sub
    Private Sub ClearAllFilters()
        functions.selected_filter(False).Clear()
        functions.selected_location.Clear()
        functions.selected_location2.Clear()
        functions.selected_category.Clear()
    End Sub

End Class
End Namespace
