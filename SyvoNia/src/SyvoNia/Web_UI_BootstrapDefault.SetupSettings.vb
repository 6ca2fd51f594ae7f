Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Imports System
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Web
Imports System.IO
Imports Scheduler.clsDeviceEnumeration
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder

    Private Sub SetupJustSettings(ByRef state As StateObject, querystring As String)
        Dim needs_restart As Boolean
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim request As String = parts.Item("action")
        Try
            Select Case request
                Case "cancel"
                    pageCommands.Add("REFRESH", "True")
                Case "default_dashboard"
                    Try
                        SettingsManager.setVar("Settings", "gDefaultDashboard", parts("dashboard"), True, "")

                    Catch ex As Exception

                    End Try

                    pageCommands.Add("REFRESH", "True")
                Case "switch_stylesheet"
                    ' handle drop down to select style sheet
                    Try
                        Dim sNewStyle As String = parts("file")
                        If File.Exists(FixPath(gExePath & "\html\" & sNewStyle)) Then
                            gStyleSheetFile = sNewStyle
                            SettingsManager.setVar("Settings", "gStyleSheetFile", sNewStyle, True, "")
                        Else
                            WriteMon("Error", "Stylesheet " & sNewStyle & " does not exist, not changing style.", "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                    Catch ex As Exception

                    End Try

                    pageCommands.Add("REFRESH", "TRUE")
                Case "delete_webhook"
                    ' delete a webhook
                    Try
                        If Not StringIsNullOrEmpty(parts("index")) Then
                            Dim ind As Int32 = Convert.ToInt32(parts("index"))

                            WebHookList.Remove(WebHookList(ind))
                            WebHookSave()
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    Catch ex As Exception

                    End Try
                Case "import_events"
                    ' import events from HS3 format into DB
                    Try
                        Dim groupsJsonFile As String = FixPath(gExePath & "\html\event_groups.json")

                        If Not File.Exists(groupsJsonFile) Then
                            pageCommands.Add("popwarningmessage", "Missing event_groups.json file!")
                            Exit Sub
                        End If


                        Dim groupsJSONstr As String = File.ReadAllText(groupsJsonFile)
                        groupsJsonFile = FixPath(gExePath & "\html\events.json")
                        If Not File.Exists(groupsJsonFile) Then
                            pageCommands.Add("popwarningmessage", "Missing events.json file!")
                            Exit Sub
                        End If

                        Dim eventsJSONstr As String = File.ReadAllText(groupsJsonFile)

                        If groupsJSONstr = "" Or eventsJSONstr = "" Then
                            pageCommands.Add("popwarningmessage", "JSON files are empty!")
                            Exit Sub
                        End If

                        ' First load the groups
                        Dim event_groups As List(Of EventGroup) = HSDB.ImportEventGroupsFromHS3(groupsJSONstr)
                        If event_groups Is Nothing Then
                            pageCommands.Add("popwarningmessage", "Failed to load groups!")
                            Exit Sub
                        End If

                        ' Now load the events
                        Dim events As List(Of EventClass) = HSDB.ImportEventsFromHS3File(eventsJSONstr)
                        If events Is Nothing Then
                            pageCommands.Add("popwarningmessage", "Failed to load events!")
                            Exit Sub
                        End If

                        ' Remove all events and groups before adding any events
                        EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()

                        EventManager.DBSetGroups(event_groups.ToArray())

                        For Each item As EventClass In events
                            EventManager.AddEvent(item, True)
                        Next

                        pageCommands.Add("popwarningmessage", "Events have been imported.")
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Error importing events: " & ex.Message)
                    End Try
                Case "fix_parent_child"
                    Labs.FixParentChild()
                    pageCommands.Add("popmessage", "Devices have been repaired, restart system and check startup log for warnings")
                Case "save_settings"
                    Dim sname, sValue As String

                    For s As Integer = 0 To parts.Count - 1
                        sname = parts.GetKey(s)
                        sValue = parts(sname).Trim

                        If sname = "select_tts_voice" Then
                            ' handle user setting TTS Voice
                            If sValue.Trim() <> "" And sValue.Trim.ToLower <> "select voice" Then
                                SettingsManager.setVar("Settings", "gHSTouchTTSVoice", sValue, True, "")

                                If HST_Server.last_speech_file <> "" Then
                                    Try
                                        File.Delete(HST_Server.last_speech_file)
                                    Catch
                                    End Try
                                End If
                            End If
                        ElseIf sname = "webhook" Then
                            If sValue.Trim() = "" Then Continue For
                            Dim r As New WebHook
                            r.HookType = WebHookType.DeviceStatusValue
                            r.url = sValue
                            WebHookList.Add(r)
                            WebHookSave()
                            Continue For
                        End If

                        If SettingsManager.checkIsVar(sname) Then
                            If sValue.ToLower = "on" Then sValue = "True"
                            Dim t As Object = SettingsManager.getVar(sname)
                            Dim different As Boolean = False

                            If t <> sValue Then different = True

                            If different Then
                                Select Case sname
                                    Case "speakeruser", "speakerpass"
                                        SettingsManager.setVar("Settings", sname, sValue, True, "")
                                    Case "weatherapikey", "screenpasscode", "gHSTouchEnabled", "gHSTouchShowAllDevices"
                                        SettingsManager.setVar("Settings", sname, sValue, True, "hspi_HSTouch.ini")
                                    Case "IPBlock_Enabled", "IPBlock_BlockTimeMinutes", "IPBlock_Failures", "IPBlock_Fail_IntervalSeconds"
                                        SettingsManager.setVar("IPBlock", sname, sValue, True, "")
                                    Case Else
                                        SettingsManager.setVar("Settings", sname, sValue, True, "")
                                        If sname = "gMyHomeSeerEnabled" OrElse sname = "gWebPageTitle" Then
                                            If gMyHomeSeerEnabled Then
                                                gPISC_Ref.MyHSStartStop(True, False)
                                            Else
                                                gPISC_Ref.MyHSStartStop(False, False)
                                            End If
                                        ElseIf sname = "gDisableFindService" Then
                                            If sValue.ToLower = "true" Then
                                                gMyHomeSeerEnabled = False
                                                SettingsManager.setVar("Settings", "gMyHomeSeerEnabled", "False", True, "")
                                                gPISC_Ref.MyHSStartStop(False, False)
                                            Else
                                                gMyHomeSeerEnabled = True
                                                SettingsManager.setVar("Settings", "gMyHomeSeerEnabled", "True", True, "")
                                                gPISC_Ref.MyHSStartStop(True, False)
                                            End If
                                        ElseIf sname = "gEnableASCIIPort" Then
                                            gPISC_Ref.StartASCII()
                                        ElseIf sname = "gDisableWindowsUpdates" Then
                                            If sValue.ToLower = "true" Then
                                                SetWindowsUpdates(False)
                                            Else
                                                SetWindowsUpdates(True)
                                            End If
                                        End If
                                End Select

                                ' If changing the SSL status, we will need a restart/cycle
                                If sname = "gWebSvrSSLEnabled" Then
                                    needs_restart = True
                                End If

                            End If
                        Else
                            Console.WriteLine("Cannot find setting " & sname)
                        End If
                    Next
                    If needs_restart Then pageCommands.Add("popmessage", "The system may need to be restarted before any settings will take effect.")

                    ' Restart POP3 Processing if email settings have changed
                    If parts("form") = "emailform" Then
                        gPOPMail.InitPOPClient()
                    End If

                    pageCommands.Add("REFRESH", "True")
            End Select
        Catch ex As Exception
            Console.WriteLine("Error in SetupJustSettings: " & ex.Message)
        End Try

    End Sub

End Class
End Namespace
