Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
#Region "Event Page Functions"

    Private Sub EventPost(ByRef state As StateObject, querystring As String)

        Dim nvc As Collections.Specialized.NameValueCollection = Nothing

        nvc = System.Web.HttpUtility.ParseQueryString(querystring)

        Dim action As String = nvc("action")
        Dim key, val As String
        Dim ev_ref As Integer
        Try
            ev_ref = Convert.ToInt32(nvc("ref"))
        Catch ex As Exception

        End Try

        Dim update_events As Boolean = False

        Dim postback As Boolean = False
        Dim ci As eventsPageBuilder.EventWebControlInfo = Nothing
        If action Is Nothing Then
            For k As Integer = 0 To nvc.Count - 1
                key = nvc.GetKey(k)
                val = nvc(key).Trim
                If Not StringIsNullOrEmpty(key) AndAlso key = "hs3post" AndAlso val = "true" Then
                    postback = True
                End If
            Next

            If postback Then
                For k As Integer = 0 To nvc.Count - 1
                    key = nvc.GetKey(k)
                    val = nvc(key).Trim
                    If Not StringIsNullOrEmpty(key) Then

                        If key = "hs3post" AndAlso val = "true" Then postback = True
                        If key.Trim <> "id" Then
                            ci = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                            If ci.Decoded Then
                                If ci.Name_or_ID = "Trig" Then
                                    action = "select_plugin_trigger"
                                    Exit For
                                ElseIf ci.Name_or_ID = "Act" Then
                                    action = "select_plugin_action"
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        Select Case action
            Case "copy_event"
                Try
                    Dim eve1 As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                    Dim eve2 As New EventClass
                    CopyEventClass(eve2, eve1)
                    Scheduler.Global_Vars2.EventManager.AddEvent(eve2, True)
                    pageCommands.Add("newpage", "events.html?ref=" & eve2.evRef.ToString & "&subpage=event.html&editname_from_copy=true&source=event&sourceref=" & eve1.evRef.ToString)
                Catch ex As Exception
                End Try
            Case "delete_event"
                Try
                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                    Scheduler.Global_Vars2.EventManager.RemoveEvent(ev_ref)
                Catch ex As Exception
                End Try
                pageCommands.Add("newpage", "events.html")
            Case "cancel_options"
                Try
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception
                End Try
            Case "save_options"
                Try
                    Dim eve As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                    If Not eve Is Nothing Then
                        If StringIsNullOrEmpty(nvc("advanced")) Then
                            eve.Misc_Clear(evMISC.AllowWhileRunning)
                        Else
                            If nvc("advanced") = "on" Then eve.Misc_Set(evMISC.AllowWhileRunning)
                        End If

                        If StringIsNullOrEmpty(nvc("no_log")) Then
                            eve.Misc_Clear(evMISC.NoLog)
                        Else
                            If nvc("no_log") = "on" Then eve.Misc_Set(evMISC.NoLog)
                        End If

                        If StringIsNullOrEmpty(nvc("voice_command")) Then
                            eve.Misc_Clear(evMISC.VoiceCmdEnabled)
                        Else
                            If nvc("voice_command") = "on" Then eve.Misc_Set(evMISC.VoiceCmdEnabled)
                        End If

                        If StringIsNullOrEmpty(nvc("cloud_amazon")) Then
                            eve.Misc_Clear(evMISC.Cloud_Amazon_Enabled)
                        Else
                            If nvc("cloud_amazon") = "on" Then eve.Misc_Set(evMISC.Cloud_Amazon_Enabled)
                        End If

                        If StringIsNullOrEmpty(nvc("cloud_google")) Then
                            eve.Misc_Clear(evMISC.Cloud_Google_Enabled)
                        Else
                            If nvc("cloud_google") = "on" Then eve.Misc_Set(evMISC.Cloud_Google_Enabled)
                        End If

                        If StringIsNullOrEmpty(nvc("delete_after_run")) Then
                            eve.Misc_Clear(evMISC.DeleteAfterRun)
                        Else
                            If nvc("delete_after_run") = "on" Then eve.Misc_Set(evMISC.DeleteAfterRun)
                        End If
                        If StringIsNullOrEmpty(nvc("powerfail")) Then
                            eve.Misc_Clear(evMISC.IgnorePF)
                        Else
                            If nvc("powerfail") = "on" Then eve.Misc_Set(evMISC.IgnorePF)
                        End If
                        If StringIsNullOrEmpty(nvc("security")) Then
                            eve.Misc_Clear(evMISC.IgnoreSecurity)
                        Else
                            If nvc("security") = "on" Then eve.Misc_Set(evMISC.IgnoreSecurity)
                        End If
                        If StringIsNullOrEmpty(nvc("priority_event")) Then
                            eve.Misc_Clear(evMISC.Priority)
                        Else
                            If nvc("priority_event") = "on" Then eve.Misc_Set(evMISC.Priority)
                        End If

                        Dim rerun_days As String = nvc("rerun_days").TrimStart("-"c)
                        Dim rerun_hours As String = nvc("rerun_hours").TrimStart("-"c)
                        Dim rerun_minutes As String = nvc("rerun_minutes").TrimStart("-"c)
                        Dim rerun_seconds As String = nvc("rerun_seconds").TrimStart("-"c)

                        Dim rerun_span As TimeSpan = New TimeSpan(CInt(rerun_days), CInt(rerun_hours), CInt(rerun_minutes), CInt(rerun_seconds))
                        eve.Retrigger_Delay = Convert.ToInt32(rerun_span.TotalSeconds)
                        update_events = True

                    End If
                Catch ex As Exception
                    pageCommands.Add("popwarningmessage", "Error saving options, check input.")
                End Try
                pageCommands.Add("REFRESH", "TRUE")
            Case "enable_event"
                Try
                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Misc_Clear(evMISC.Disabled)
                    update_events = True
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception
                End Try
            Case "disable_event"
                Try
                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Misc_Set(evMISC.Disabled)
                    update_events = True
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception
                End Try

            Case "action_playaudio_set_file"
                Try
                    Dim file_name As String = nvc("qqfile")
                    Dim temp_file_name As String = nvc("PlayFileUpload_Temp_File")
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim x_act As EvACT_PLAYAUDIOFILE
                    If grpact Then
                        x_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        x_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If


                    If x_act Is Nothing Then Exit Try
                    If Not StringIsNullOrEmpty(file_name) Then
                        Try
                            Dim dest_path As String = FixPath(gExePath & "\Media\" & file_name)
                            If Not PathIsUnderFolder(FixPath(gExePath & "\Media\"), dest_path) OrElse Not PathIsUnderFolder(FixPath(gExePath & "\Temp\"), temp_file_name) Then
                                Throw New ArgumentException("Invalid file name.")
                            End If
                            System.IO.File.Copy(temp_file_name, dest_path)
                            x_act.file_to_play = FixPath("Media\" & file_name)
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Error uploading file:  " & ex.Message)
                        End Try
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try

            Case "select_timer_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim x_act As EvACT_TIMER
                    If grpact Then
                        x_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        x_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    Dim timer_action As String = nvc("timer_action")
                    Dim timer_name As String = nvc("timer_name")


                    If x_act Is Nothing Then Exit Try
                    If Not StringIsNullOrEmpty(timer_name) Then
                        x_act.TimerName = timer_name
                        x_act.TimerAction = CInt(timer_action)
                        UpdateActionDIV(state, ev_ref, grpact)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "select_counter_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim x_act As EvACT_COUNTER
                    If grpact Then
                        x_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        x_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    Dim counter_action As String = nvc("counter_action")
                    Dim counter_name As String = nvc("counter_name")


                    If x_act Is Nothing Then Exit Try
                    If Not StringIsNullOrEmpty(counter_name) Then
                        x_act.CounterName = counter_name
                        x_act.CounterAction = CInt(counter_action)
                        UpdateActionDIV(state, ev_ref, grpact)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "trigger_value_change_specific"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If ev_trig Is Nothing Then Exit Try
                    val = nvc("checked")
                    If StringIsNullOrEmpty(val) Then Exit Try
                    Dim is_checked As Boolean
                    If val = "true" Then
                        is_checked = True
                    Else
                        is_checked = False
                    End If
                    ev_trig.SetSpecificUserForced(is_checked)
                    If trig_actioncond Then
                        UpdateActionDIV(state, ev_ref, trig_grpaction)
                    Else
                        UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_trigger_specific_value"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If ev_trig Is Nothing Then Exit Try
                    ev_trig.ProcessPostDeviceValue(nvc("value"))
                    If trig_actioncond Then
                        UpdateActionDIV(state, ev_ref, trig_grpaction)
                    Else
                        UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_trigger_value"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If ev_trig Is Nothing Then Exit Try
                    ev_trig.ProcessPostDeviceValue(nvc("value"))
                    If trig_actioncond Then
                        UpdateActionDIV(state, ev_ref, trig_grpaction)
                    Else
                        UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "trigger_select_day"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    Dim day As String = nvc("day")
                    Dim is_checked As String = nvc("checked")
                    If ev_trig Is Nothing Then Exit Try
                    If StringIsNullOrEmpty(nvc("day")) Then Exit Try ' only process setting or clearing all the checkboxes
                    Dim suffix As String = "_12_G" & group_index.ToString & "_T" & trig_index.ToString
                    Dim send_str As String = day & suffix & "=" & is_checked
                    ev_trig.ProcessPostUI(send_str, trig_index)

                    If trig_actioncond Then
                        UpdateActionDIV(state, ev_ref, trig_grpaction)
                    Else
                        UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "trigger_add_date"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If ev_trig Is Nothing Then Exit Try

                    If StringIsNullOrEmpty(nvc("date")) Then Exit Try
                    ev_trig.AddDateToList(Convert.ToDateTime(nvc("date")))
                    If trig_actioncond Then
                        UpdateActionDIV(state, ev_ref, trig_grpaction)
                    Else
                        UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "trigger_delete_date"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If ev_trig Is Nothing Then Exit Try
                    If StringIsNullOrEmpty(nvc("date")) Then Exit Try
                    ev_trig.DeleteDateFromList(nvc("date"))
                    If trig_actioncond Then
                        UpdateActionDIV(state, ev_ref, trig_grpaction)
                    Else
                        UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    End If

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_device_control"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim dv_value As Integer = Convert.ToInt32(nvc("dvref"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim dv_act As EvACT_DEVICE
                    If grpact Then
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    If dv_act Is Nothing Then Exit Try
                    Dim val_str As String = nvc("value")
                    If dv_act.devices.Contains("K" & dv_value.ToString) Then
                        Dim dva As EvACT_DEVICE.clsDevAction = dv_act.devices.Item("K" & dv_value.ToString)
                        dva.ControlValue = CDbl(val_str)
                        dva.SetControlLabelFromControlValue()
                    End If

                    UpdateActionDIV(state, ev_ref, grpact)
                    update_events = True
                Catch ex As Exception
                End Try
            Case "delete_device_from_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim dv_value As Integer = Convert.ToInt32(nvc("dvref"))

                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim dv_act As EvACT_DEVICE
                    If grpact Then
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    If Not dv_act Is Nothing AndAlso dv_act.devices.Contains("K" & dv_value.ToString) Then
                        dv_act.devices.Remove("K" & dv_value.ToString)
                        UpdateActionDIV(state, ev_ref, grpact)
                    End If
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "delete_delayed_device_ref"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim rem_del_act As EvACT_REM_DEL_DEVICE
                    If grpact Then
                        rem_del_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        rem_del_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If


                    If rem_del_act Is Nothing Then Exit Try


                    Dim dv_ref As Integer = Convert.ToInt32(nvc("dvref"))
                    rem_del_act.selected_devices.Remove(dv_ref)
                    UpdateActionDIV(state, ev_ref, grpact)
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "select_remove_delayed_device_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim rem_del_act As EvACT_REM_DEL_DEVICE
                    If grpact Then
                        rem_del_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        rem_del_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If


                    If rem_del_act Is Nothing Then Exit Try


                    Dim value As Integer = Convert.ToInt32(nvc("value"))
                    If GetDeviceByRef(value) Is Nothing Then
                        Exit Try
                    End If
                    Dim send_str As String = "ActionDeviceList_12_A" & act_index.ToString & "_xxx1_dvRef" & value.ToString & "=" & value.ToString
                    rem_del_act.ProcessPostUI(send_str, act_index)
                    UpdateActionDIV(state, ev_ref, grpact)
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_device_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim dv_index As Integer = Convert.ToInt32(nvc("device_index"))

                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim dv_act As EvACT_DEVICE
                    If grpact Then
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    If Not dv_act Is Nothing Then
                        Dim value As Integer = Convert.ToInt32(nvc("value"))
                        If Not GetDeviceByRef(value) Is Nothing Then
                            Dim dva As New EvACT_DEVICE.clsDevAction
                            dva.dvRef = value

                            If dv_index = -1 Then
                                dv_act.DVAdd(dva)
                            Else
                                dv_act.DVInsert(dv_index, dva)
                            End If
                        End If
                    End If
                    UpdateActionDIV(state, ev_ref, grpact)
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_device"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If ev_trig Is Nothing Then Exit Try
                    ev_trig.ProcessPostSelectDevice(nvc("value"))
                    If trig_actioncond Then
                        UpdateActionDIV(state, ev_ref, trig_grpaction)
                    Else
                        UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    End If

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "script_immediate_change"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim dv_act As EvACT_SCRIPT
                    If grpact Then
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        dv_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    If dv_act Is Nothing Then Exit Try
                    val = nvc("checked")
                    If StringIsNullOrEmpty(val) Then Exit Try
                    If val = "true" Then
                        If dv_act.mvarScript.StartsWith("&") = False Then
                            If dv_act.mvarScript = "" Or dv_act.mvarScript = "-1" Then
                                dv_act.mvarScript = "some_command"
                            End If
                            dv_act.mvarScript = "&" & dv_act.mvarScript
                        End If
                        dv_act.mvarParams = ""
                        dv_act.mvarMethod = ""
                    Else
                        If dv_act.mvarScript.StartsWith("&") Then
                            dv_act.mvarScript = ""
                        End If
                    End If
                    UpdateActionDIV(state, ev_ref, grpact)
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "edit_notes"
                Try
                    Dim n_note As String = nvc("event_note")
                    If Not n_note Is Nothing Then
                        Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                        If Not ev Is Nothing Then
                            ev.UserNote = n_note
                            update_events = True
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If
                    If Not update_events Then
                        pageCommands.Add("popwarningmessage", "Error saving note, reselect the event and try again.")
                    End If
                Catch ex As Exception

                End Try

            Case "edit_name"
                Try
                    Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                    If Not StringIsNullOrEmpty(nvc("group_reassign")) Then
                        Dim new_grp_str As String = nvc("group_reassign")

                        If Not ev Is Nothing Then
                            Dim old_group As String = ev.EvGroup.Group.Trim
                            If old_group <> new_grp_str Then
                                Dim old_grp_ref As Integer = ev.EvGroup.Ref
                                Dim new_event_group As EventGroup = Nothing
                                Try
                                    new_event_group = Scheduler.Global_Vars2.EventManager.GetEvGroup(new_grp_str)
                                Catch ex As Exception
                                    new_event_group = Nothing
                                End Try
                                If Not new_event_group Is Nothing Then
                                    ev.SetEvGroup = new_event_group.Ref
                                    Scheduler.Global_Vars2.EventManager.EvGroupChangeCheck(ev, old_group)
                                Else
                                    new_event_group = New EventGroup
                                    new_event_group.Group = new_grp_str.Trim
                                    Scheduler.Global_Vars2.EventManager.AddGroup(new_event_group)
                                    ev.SetEvGroup = new_event_group.Ref
                                    If Not Scheduler.Global_Vars2.EventManager Is Nothing Then
                                        Scheduler.Global_Vars2.EventManager.EvGroupChangeCheck(ev, old_group) 'since this checks config and removes from serialized list if necassary
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If Not ev Is Nothing Then ev.VoiceCommand = nvc("voice_command")

                    Dim new_name As String = nvc("neweventname")
                    If Not ev Is Nothing AndAlso ev.Name <> new_name Then 'it's a rename
                        Dim new_ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(new_name)
                        If Not new_ev Is Nothing Then
                            'Rename error message
                            pageCommands.Add("popwarningmessage", "Event name is in use, please choose a different name.")
                            pageCommands.Add("newpage", "events.html?ref=" & ev.evRef.ToString & "&subpage=event.html&editname=true")
                            Exit Sub
                        Else
                            Scheduler.Global_Vars2.EventManager.RenameName(ev_ref, ev.Name, new_name)
                        End If
                    End If
                    pageCommands.Add("newpage", "events.html?ref=" & ev.evRef.ToString & "&subpage=event.html")
                Catch ex As Exception
                End Try
                update_events = True
            Case "cancel_edit_name"
                Try
                    Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                    pageCommands.Add("newpage", "events.html?ref=" & ev.evRef.ToString & "&subpage=event.html")
                Catch ex As Exception
                End Try
            Case "cancel_edit_name_from_copy"
                Try
                    Dim cur_event_group_ref As Integer = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).EvGroup.Ref
                    Dim source As String = nvc("source")
                    Dim sourceref As String = nvc("sourceref")
                    Scheduler.Global_Vars2.EventManager.RemoveEvent(ev_ref)

                    Select Case source
                        Case "event"
                            pageCommands.Add("newpage", "events.html?ref=" & sourceref & "&subpage=event.html")
                        Case "events"
                            pageCommands.Add("newpage", "events.html?grpref=" & cur_event_group_ref.ToString)
                    End Select
                Catch ex As Exception
                End Try
            Case "select_and_or"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    val = nvc("value")
                    Select Case val
                        Case "or if"
                            Dim ev_trig As EvTrig_BASE = Nothing
                            If group_index = 0 And trig_index = 0 Then
                                If trig_grpaction Then
                                    Dim ev_grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                                    If ev_grp.GlobalConditions.CountInGroup(0) > 1 Then
                                        ev_trig = ev_grp.GlobalConditions.GetOne(0, 0)
                                        If ev_trig IsNot Nothing Then
                                            ev_grp.GlobalConditions.RemoveAt(0, 0)
                                            ev_trig.TriggerGroupID = ev_grp.GlobalConditions.GetNextEmptyGroup()
                                            ev_grp.GlobalConditions.Add(ev_trig, 0)
                                        End If
                                    End If
                                Else
                                    Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                                    If ev.Triggers.CountInGroup(0) > 1 Then
                                        ev_trig = ev.Triggers.GetOne(0, 0)
                                        If ev_trig IsNot Nothing Then
                                            ev.Triggers.RemoveAt(0, 0)
                                            ev_trig.TriggerGroupID = ev.Triggers.GetNextEmptyGroup()
                                            ev.Triggers.Add(ev_trig, 0)
                                        End If
                                    End If
                                End If
                            ElseIf group_index = 0 And trig_index <> 0 Then
                                If trig_grpaction Then
                                    Dim ev_grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                                    ev_trig = ev_grp.GlobalConditions.GetOne(trig_index, 0)
                                    If ev_trig IsNot Nothing Then
                                        ev_grp.GlobalConditions.RemoveAt(trig_index, 0)
                                        ev_trig.TriggerGroupID = ev_grp.GlobalConditions.GetNextEmptyGroup()
                                        ev_grp.GlobalConditions.Add(ev_trig, 0)
                                    End If
                                Else
                                    ev_trig = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.GetOne(trig_index, 0)
                                    If ev_trig IsNot Nothing Then
                                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.RemoveAt(trig_index, 0)
                                        ev_trig.TriggerGroupID = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.GetNextEmptyGroup()
                                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.Add(ev_trig, 0)
                                    End If
                                End If
                            ElseIf group_index <> 0 And trig_index = 0 Then
                                'nothing to do
                            ElseIf group_index <> 0 And trig_index <> 0 Then
                                If trig_grpaction Then
                                    Dim ev_grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                                    ev_trig = If(ev_grp IsNot Nothing, ev_grp.GlobalConditions.GetOne(trig_index, CShort(group_index)), Nothing)
                                    If ev_trig IsNot Nothing Then
                                        ev_grp.GlobalConditions.RemoveAt(trig_index, CShort(group_index))
                                        ev_trig.TriggerGroupID = ev_grp.GlobalConditions.GetNextEmptyGroup()
                                        ev_grp.GlobalConditions.Add(ev_trig, 0)
                                    End If
                                Else
                                    Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                                    ev_trig = If(ev IsNot Nothing, ev.Triggers.GetOne(trig_index, CShort(group_index)), Nothing)
                                    If ev_trig IsNot Nothing Then
                                        ev.Triggers.RemoveAt(trig_index, CShort(group_index))
                                        ev_trig.TriggerGroupID = ev.Triggers.GetNextEmptyGroup()
                                        ev.Triggers.Add(ev_trig, 0)
                                    End If
                                End If
                            End If
                        Case "and if"
                            Dim ev_trig2 As EvTrig_BASE = Nothing
                            If group_index = 0 And trig_index = 0 Then
                                If trig_grpaction Then
                                    Dim ev_grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                                    If ev_grp.GlobalConditions.CountInGroup(0) > 1 Then
                                        ev_trig2 = ev_grp.GlobalConditions.GetOne(0, 0)
                                        If ev_trig2 IsNot Nothing Then
                                            ev_grp.GlobalConditions.RemoveAt(0, 0)
                                            ev_grp.GlobalConditions.Add(ev_trig2, 1)
                                        End If
                                    End If
                                Else
                                    If Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.CountInGroup(0) > 1 Then
                                        ev_trig2 = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.GetOne(0, 0)
                                        If ev_trig2 IsNot Nothing Then
                                            Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.RemoveAt(0, 0)
                                            Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).Triggers.Add(ev_trig2, 1)
                                        End If
                                    End If
                                End If
                            ElseIf group_index = 0 And trig_index <> 0 Then
                                'nothing to do
                            ElseIf group_index <> 0 And trig_index = 0 Then
                                If trig_grpaction Then
                                    Dim ev_grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                                    If ev_grp.GlobalConditions.CountInGroup(CShort(group_index)) > 1 Then
                                        ev_trig2 = ev_grp.GlobalConditions.GetOne(0, CShort(group_index))
                                        If ev_trig2 IsNot Nothing Then
                                            ev_grp.GlobalConditions.RemoveAt(0, CShort(group_index))
                                            ev_grp.GlobalConditions.Add(ev_trig2, 1)
                                        End If
                                    Else
                                        ev_trig2 = ev_grp.GlobalConditions.GetOne(0, CShort(group_index))
                                        If ev_trig2 Is Nothing Then
                                            ' should not happen but catch error
                                        ElseIf ev_trig2 IsNot Nothing Then
                                            Dim new_group As Integer
                                            ev_grp.GlobalConditions.RemoveAt(0, CShort(group_index))
                                            new_group = group_index - 1
                                            Do Until ev_grp.GlobalConditions.CountInGroup(CShort(new_group)) > 0 Or new_group = 0
                                                new_group = new_group - 1
                                            Loop
                                            If new_group < 0 Then new_group = 0
                                            ev_trig2.TriggerGroupID = CShort(new_group)
                                            ev_grp.GlobalConditions.Add(ev_trig2, -1)
                                        End If
                                    End If
                                Else
                                    Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                                    ev_trig2 = If(ev IsNot Nothing, ev.Triggers.GetOne(0, CShort(group_index)), Nothing)
                                    If ev_trig2 Is Nothing Then
                                    Else
                                        ev.Triggers.RemoveAt(0, CShort(group_index))
                                        Dim new_group As Integer = group_index - 1
                                        Do Until ev.Triggers.CountInGroup(CShort(new_group)) > 0 Or new_group = 0
                                            new_group = new_group - 1
                                        Loop
                                        If new_group < 0 Then new_group = 0
                                        ev_trig2.TriggerGroupID = CShort(new_group)
                                        ev.Triggers.Add(ev_trig2, -1)
                                    End If
                                End If
                            ElseIf group_index <> 0 And trig_index <> 0 Then
                                'nothing to do
                            End If
                    End Select
                    UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                    update_events = True
                Catch ex As Exception
                End Try
            Case "run_event"
                Dim eve As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                If eve Is Nothing Then Exit Select

                WriteMon("Event", "Event " & EventName(eve.evRef) & " triggered by the event page 'Run' button.", "", 0, "HomeSeer", 0, True, 0, 0)
                Dim tmr As clsEventTriggerEval_MANUAL = New clsEventTriggerEval_MANUAL()
                tmr.evRef = eve.evRef
                tmr.TimeVal = Now
                TriggerEvalEnqueue(tmr, False)

            Case "select_sub_trigger"
                Dim sub_trig_index As Integer = Convert.ToInt32(nvc("value"))
                Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))

                Dim trig_grpaction As Boolean = False
                Try
                    trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                Catch ex As Exception

                End Try
                Dim trig_actioncond As Boolean = False
                Try
                    trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                Catch ex As Exception

                End Try
                Dim ev_trig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                If Not ev_trig Is Nothing Then
                    If ev_trig.GetType Is GetType(EvTrig_DEVICE_VALUE) And sub_trig_index = 2 And ev_trig.Condition = False Then
                        pageCommands.Add("popwarningmessage", "This trigger is no longer supported, use ""has been/for exactly""")
                    Else
                        ev_trig.TriggerSubType = sub_trig_index
                        If ev_trig.TriggerType = TRIGGER_TYPE.PLUGIN_TRIGGER Then
                            Try
                                CType(ev_trig, EvTrig_PLUGIN).mvarTI.DataIn = Nothing ' reset all variant data
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
                If trig_actioncond Then
                    UpdateActionDIV(state, ev_ref, trig_grpaction)
                Else
                    UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                End If

            Case "add_trigger"
                Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                Dim trig_grpaction As Boolean = False
                Try
                    trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                Catch ex As Exception

                End Try
                Dim trig_actioncond As Boolean = False
                Try
                    trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                Catch ex As Exception

                End Try

                If trig_grpaction Then
                    Dim eg As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                    If Not eg Is Nothing Then
                        If group_index < 0 Then group_index = 0 'catch for error
                        If trig_index < 0 Then trig_index = 0
                        'New trigger
                        Dim tnew As New EvTrig_TIME
                        tnew.TriggerGroupID = CShort(group_index)
                        eg.GlobalConditions.Add(tnew, trig_index)
                    End If
                Else
                    Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                    If Not ev Is Nothing Then
                        Dim tn2 As New EvTrig_TIME
                        tn2.Misc_Set(evTrigMISC.Configuring)
                        If trig_actioncond Then
                            ev.ConditionalActions(group_index).AddCondition(tn2, -1)
                        Else
                            tn2.TriggerGroupID = CShort(group_index)
                            ev.Triggers.Add(tn2, -1)
                        End If
                    End If
                End If

                If trig_actioncond Then
                    UpdateActionDIV(state, ev_ref, trig_grpaction)
                Else
                    UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                End If

            Case "delete_trigger"
                Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                Dim trig_grpaction As Boolean = False
                Try
                    trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                Catch ex As Exception

                End Try
                Dim trig_actioncond As Boolean = False
                Try
                    trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                Catch ex As Exception

                End Try

                Try
                    If trig_grpaction Then
                        Dim tmp_trigger As EvTrig_BASE = Nothing
                        Dim ev_grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                        Try
                            tmp_trigger = ev_grp.GlobalConditions.GetOne(trig_index, CShort(group_index))
                        Catch ex As Exception
                            tmp_trigger = Nothing
                        End Try
                        If Not tmp_trigger Is Nothing Then ev_grp.GlobalConditions.RemoveAt(trig_index, CShort(group_index))
                    Else
                        Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                        If Not ev Is Nothing Then
                            If trig_actioncond Then
                                ev.ConditionalActions(group_index).RemoveConditionAt(trig_index)
                            Else
                                Dim tmp_trigger As EvTrig_BASE = Nothing
                                Try
                                    tmp_trigger = ev.Triggers.GetOne(trig_index, CShort(group_index))
                                Catch ex As Exception
                                    tmp_trigger = Nothing
                                End Try
                                If Not tmp_trigger Is Nothing Then
                                    If tmp_trigger.Condition = True Then
                                        ev.Triggers.RemoveAt(trig_index, CShort(group_index))
                                    Else
                                        ' If this trigger has an 'XOR' clause then remove ALL groups
                                        Dim hc_count As Integer = ev.Triggers.GetAllButMain(CShort(group_index)).Count
                                        If hc_count > 0 Then
                                            For i As Integer = hc_count To 0 Step -1
                                                ev.Triggers.RemoveAt(i, CShort(group_index))
                                            Next
                                        Else
                                            ev.Triggers.RemoveAt(trig_index, CShort(group_index))
                                        End If

                                    End If
                                End If
                            End If

                        End If
                    End If
                Catch ex As Exception
                End Try
                If trig_actioncond Then
                    UpdateActionDIV(state, ev_ref, trig_grpaction)
                Else
                    UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                End If

                update_events = True
            Case "select_plugin_trigger"
                Try
                    If postback Then
                        If ci.Decoded Then
                            Dim ev_trig As EvTrig_PLUGIN = Nothing
                            Dim trig_grpaction As Boolean = False
                            Dim trig_actioncond As Boolean = False

                            Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ci.EvRef)
                            If Not ev Is Nothing Then
                                If ci.TrigActGroup = eventsPageBuilder.enumTAG.ActionCondition Then
                                    ev_trig = ev.ConditionalActions(ci.EventTriggerGroupID).GetOneCondition(ci.TriggerORActionID)
                                    trig_actioncond = True
                                Else
                                    ev_trig = ev.Triggers.GetOne(ci.TriggerORActionID, CShort(ci.EventTriggerGroupID))
                                End If
                            Else
                                Dim evGrp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ci.EvRef)
                                If Not evGrp Is Nothing Then
                                    ev_trig = evGrp.GlobalConditions.GetOne(ci.TriggerORActionID, CShort(ci.EventTriggerGroupID))
                                    trig_grpaction = True
                                End If
                            End If
                            If Not ev_trig Is Nothing Then
                                ev_trig.ProcessPostUI(querystring, ci.TriggerORActionID)
                            End If
                            If trig_actioncond Then
                                UpdateActionDIV(state, ci.EvRef, trig_grpaction)
                            Else
                                UpdateTriggerDIV(state, ci.EvRef, trig_grpaction)
                            End If
                        Else
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_trigger"
                Dim ev As EventClass = Nothing
                Dim ev_grp As EventGroup = Nothing
                Dim trig_val As Integer
                Dim trig_sub_index As Integer = 1
                Dim PI_name As String = ""
                Dim PI_Instance As String = ""
                val = nvc("value")
                Dim trig_index As Integer
                Dim group_index As Integer

                If val.Contains("_") Then
                    Dim loc As Integer = val.LastIndexOf("_")
                    Dim trig_str As String = val.Substring(0, loc)
                    If trig_str.Contains(":") Then
                        PI_name = MidString(trig_str, 1, ":").Trim ' get the piName
                        PI_Instance = MidString(trig_str, 2, ":").Trim ' get the instance
                    Else
                        PI_name = trig_str.Trim
                    End If
                    trig_sub_index = Convert.ToInt32(val.Substring(loc + 1))
                    trig_val = Convert.ToInt32(TRIGGER_TYPE.PLUGIN_TRIGGER)
                Else
                    trig_val = Convert.ToInt32(nvc("value"))
                End If
                Dim trig_grpaction As Boolean = False
                Try
                    trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                Catch ex As Exception

                End Try
                Dim trig_actioncond As Boolean = False
                Try
                    trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                Catch ex As Exception

                End Try
                If StringIsNullOrEmpty(nvc("index")) Then
                    trig_index = 0
                Else
                    trig_index = Convert.ToInt32(nvc("index"))
                End If
                If StringIsNullOrEmpty(nvc("groupindex")) Then
                    group_index = 0
                Else
                    group_index = Convert.ToInt32(nvc("groupindex"))
                End If
                Dim clear_new As Boolean = False
                Dim copy_old As Boolean = False

                Dim e_trig As EvTrig_BASE
                If trig_grpaction Then
                    ev_grp = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                    e_trig = ev_grp.GlobalConditions.GetOne(trig_index, CShort(group_index))
                Else
                    ev = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                    If trig_actioncond Then
                        e_trig = ev.ConditionalActions(group_index).GetOneCondition(trig_index)
                    Else
                        e_trig = ev.Triggers.GetOne(trig_index, CShort(group_index))
                    End If

                End If

                If Not e_trig Is Nothing Then
                    If trig_val = TRIGGER_TYPE.PLUGIN_TRIGGER Or Not e_trig.TriggerType = trig_val Or Not trig_sub_index = e_trig.TriggerSubType Then
                        clear_new = True
                    End If
                Else
                    copy_old = True
                End If
                If clear_new Or copy_old Then
                    If clear_new Then
                        If trig_grpaction Then
                            ev_grp.GlobalConditions.RemoveAt(trig_index, CShort(group_index))
                        Else
                            If trig_actioncond Then
                                ev.ConditionalActions(group_index).RemoveConditionAt(trig_index)
                            Else
                                ev.Triggers.RemoveAt(trig_index, CShort(group_index))
                            End If
                        End If
                    End If
                    'New trigger
                    e_trig = Scheduler.Global_Vars2.EventManager.CreateTrigger(trig_val)
                    If e_trig.TriggerType = TRIGGER_TYPE.RECURRING_TRIG AndAlso ev IsNot Nothing Then ev.Misc_Set(evMISC.NoLog)
                    e_trig.Misc_Set(evTrigMISC.Configuring)
                    e_trig.Misc_Clear(evTrigMISC.CloneMainGroup)
                    e_trig.TriggerGroupID = CShort(group_index)
                    e_trig.TriggerSubType = -1
                    If Not trig_grpaction Then e_trig.evRef = ev.evRef

                    If trig_val = TRIGGER_TYPE.PLUGIN_TRIGGER Then
                        Dim e_plugin As EvTrig_PLUGIN = Nothing
                        e_plugin = CType(e_trig, EvTrig_PLUGIN)
                        If Not trig_grpaction Then e_plugin.mvarTI.evRef = ev.evRef
                        e_plugin.mvarTI.TANumber = trig_sub_index
                        e_plugin.mvarPIName = PI_name
                        e_plugin.mvarPIInstance = PI_Instance
                    End If
                    If trig_grpaction Then
                        e_trig.Condition = True
                        If clear_new Then
                            ev_grp.GlobalConditions.Add(e_trig, trig_index)
                        Else
                            ev_grp.GlobalConditions.Add(e_trig, 0)
                        End If
                    Else
                        If trig_actioncond Then
                            e_trig.Condition = True
                            If clear_new Then
                                ev.ConditionalActions(group_index).AddCondition(e_trig, trig_index)
                            Else
                                ev.ConditionalActions(group_index).AddCondition(e_trig, 0)
                            End If
                        Else
                            If clear_new Then
                                ev.Triggers.Add(e_trig, trig_index)
                            Else
                                ev.Triggers.Add(e_trig, 0)
                            End If
                        End If
                    End If

                End If

                If trig_actioncond Then
                    UpdateActionDIV(state, ev_ref, trig_grpaction)
                Else
                    UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                End If

            Case "enable_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim act As EvAct_BASE
                    If grpact Then
                        act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    act.Misc_Clear(evActMISC.Disabled)
                    UpdateActionDIV(state, ev_ref, grpact)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "disable_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim act As EvAct_BASE
                    If grpact Then
                        act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    act.Misc_Set(evActMISC.Disabled)
                    UpdateActionDIV(state, ev_ref, grpact)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "move_up"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try


                    If grpact Then
                        Dim ev_grp As EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Remove(act_index)
                        ev_grp.Action_Order = act_index - 1
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Add(ev_grp)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        Dim ev_grp As EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Remove(act_index)
                        ev_grp.Action_Order = act_index - 1
                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Add(ev_grp)
                    End If
                    UpdateActionDIV(state, ev_ref, grpact)
                    update_events = True
                Catch ex As Exception

                End Try
            Case "move_down"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    If grpact Then
                        Dim ev_grp As EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Remove(act_index)
                        ev_grp.Action_Order = act_index + 1
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Add(ev_grp)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        Dim ev_grp As EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Remove(act_index)
                        ev_grp.Action_Order = act_index + 1
                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Add(ev_grp)
                    End If
                    UpdateActionDIV(state, ev_ref, grpact)
                    update_events = True
                Catch ex As Exception
                End Try
            Case "add_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim act_new As EvAct_BASE = New EvACT_DEVICE
                    act_new.Action_Order = act_index + 1
                    act_new.Misc_Set(evActMISC.Configuring)

                    If grpact Then
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Add(act_new)
                        Dim evg As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                        If Not evg Is Nothing Then evg.GlobalActions.RenumberActions(-1)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Add(act_new)
                        Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                        If Not ev Is Nothing Then ev.ConditionalActions(grp_index).RenumberActions(-1)
                    End If

                    UpdateActionDIV(state, ev_ref, grpact)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "delete_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try


                    Dim act_del As EvAct_BASE = Nothing
                    If grpact Then
                        act_del = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                        Dim count As Integer = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Count
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        act_del = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                        Dim count As Integer = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Count
                    End If

                    If Not act_del Is Nothing Then
                        If grpact Then
                            Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Remove(act_index)
                            Dim evg As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref)
                            If Not evg Is Nothing Then evg.GlobalActions.RenumberActions(-1)
                        Else
                            Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                            Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Remove(act_index)
                            Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref)
                            If Not ev Is Nothing Then ev.ConditionalActions(grp_index).RenumberActions(-1)
                        End If
                    End If

                    UpdateActionDIV(state, ev_ref, grpact)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "add_action_group"
                Try
                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).AddConditionalActionGroup(grp_index + 1)
                    UpdateActionDIV(state, ev_ref, False)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "delete_action_group"
                Try
                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).RemoveConditionalActionGroup(grp_index)
                    UpdateActionDIV(state, ev_ref, False)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "move_action_group_up", "move_action_group_down"
                Try
                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).MoveConditionalActionGroup(grp_index, action = "move_action_group_up")
                    UpdateActionDIV(state, ev_ref, False)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "disable_action_group", "enable_action_group"
                Try
                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Disabled = (action = "disable_action_group")
                    UpdateActionDIV(state, ev_ref, False)
                    update_events = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_action"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try


                    Dim val_in As Integer
                    Dim trig_sub_index As Integer
                    Dim pi_name As String = ""
                    Dim pi_instance As String = ""
                    val = nvc("value")

                    If val.Contains("_") Then
                        Dim loc As Integer = val.LastIndexOf("_")
                        Dim trig_str As String = val.Substring(0, loc)
                        If trig_str.Contains(":") Then
                            pi_name = MidString(trig_str, 1, ":").Trim ' get the piName
                            pi_instance = MidString(trig_str, 2, ":").Trim ' get the instance
                        Else
                            pi_name = trig_str.Trim
                        End If
                        trig_sub_index = Convert.ToInt32(val.Substring(loc + 1))
                        val_in = Convert.ToInt32(ACTION_TYPE.PLUGIN_ACTION)
                    Else
                        val_in = Convert.ToInt32(val)
                    End If

                    If val_in >= 0 Then 'Add one action to the list
                        Dim act As EvAct_BASE
                        Dim act_type As ACTION_TYPE
                        If grpact Then
                            act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                        Else
                            Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                            act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                        End If

                        act_type = val_in

                        Dim clear_it As Boolean = False

                        ' it's new
                        If act Is Nothing Then
                            act = Scheduler.Global_Vars2.EventManager.CreateAction(act_type)
                            If Not act Is Nothing Then
                                act.Action_Order = 0
                                If act_type <> ACTION_TYPE.CONTROL_MEDIA_DEVICE Then
                                    act.Misc_Set(evActMISC.DataOUT)
                                    act.Misc_Clear(evActMISC.DataIN)
                                Else
                                    act.Misc_Clear(evActMISC.DataOUT)
                                    act.Misc_Set(evActMISC.DataIN)
                                End If
                                act.Misc_Set(evActMISC.Configuring)
                                If act.Action_Type = ACTION_TYPE.PLUGIN_ACTION Then
                                    Dim x_act As EvACT_PLUGIN = CType(act, EvACT_PLUGIN)
                                    x_act.mvarAI.TANumber = trig_sub_index
                                    x_act.mvarPlugName = pi_name
                                    x_act.mvarInstance = pi_instance

                                    x_act.mvarAI.evRef = ev_ref
                                End If
                                If grpact Then
                                    Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Add(act)
                                Else
                                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Add(act)
                                End If
                            End If
                            UpdateActionDIV(state, ev_ref, grpact)
                        Else
                            Dim x_act As EvACT_PLUGIN = Nothing
                            If act.Action_Type <> act_type Then
                                clear_it = True
                            End If
                            If act.Action_Type = ACTION_TYPE.PLUGIN_ACTION Then
                                x_act = CType(act, EvACT_PLUGIN)
                                If x_act.mvarAI.TANumber <> trig_sub_index Then
                                    clear_it = True
                                End If
                                If x_act.mvarPlugName <> pi_name Then
                                    clear_it = True
                                End If

                                If x_act.pi_Instance <> pi_instance Then
                                    clear_it = True
                                End If
                            End If

                            If clear_it = True Then
                                Dim act_order As Integer = act.Action_Order
                                If grpact Then
                                    Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Remove(act_index)
                                Else
                                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                                    Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Remove(act_index)
                                End If
                                'New action
                                act = Scheduler.Global_Vars2.EventManager.CreateAction(act_type)

                                If Not act Is Nothing Then
                                    act.Action_Order = act_order
                                    If act_type <> ACTION_TYPE.CONTROL_MEDIA_DEVICE Then
                                        act.Misc_Set(evActMISC.DataOUT)
                                        act.Misc_Clear(evActMISC.DataIN)
                                    Else
                                        act.Misc_Clear(evActMISC.DataOUT)
                                        act.Misc_Set(evActMISC.DataIN)
                                    End If
                                    If act.Action_Type = ACTION_TYPE.PLUGIN_ACTION Then
                                        x_act = CType(act, EvACT_PLUGIN)
                                        x_act.mvarAI.TANumber = trig_sub_index
                                        x_act.mvarPlugName = pi_name
                                        x_act.mvarInstance = pi_instance

                                        x_act.mvarAI.evRef = ev_ref
                                    End If
                                    act.Misc_Set(evActMISC.Configuring)
                                    If grpact Then
                                        Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.Add(act)
                                    Else
                                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                                        Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).Add(act)
                                    End If
                                End If

                            Else
                                act.Misc_Clear(evActMISC.DataOUT) 'clear out current output of the web page if on
                                Dim post_result As String = ""
                                post_result = act.ProcessPostUI(querystring, act_index) 'post data
                                If StringIsNullOrEmpty(post_result) Then
                                    post_result = ""
                                End If
                                act.UIMessage = post_result
                            End If
                            UpdateActionDIV(state, ev_ref, grpact)
                        End If

                        update_events = True
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "select_plugin_action"
                Dim eve As EventClass = Nothing
                Dim processed As Boolean = False

                If postback Then
                    Try
                        If ci.Decoded Then
                            eve = Scheduler.Global_Vars2.EventManager.GetEvent(ci.EvRef)
                            If eve Is Nothing Then
                                Dim evGrp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ci.EvRef)
                                If Not evGrp Is Nothing Then
                                    Dim plugAct As EvACT_PLUGIN = evGrp.GlobalActions.GetOne(ci.TriggerORActionID)
                                    If Not plugAct Is Nothing Then
                                        processed = True
                                        plugAct.ProcessPostUI(querystring, ci.TriggerORActionID)
                                    End If
                                End If
                            Else
                                Dim plugAct As EvACT_PLUGIN = eve.ConditionalActions(ci.EventTriggerGroupID).GetOne(ci.TriggerORActionID)
                                If Not plugAct Is Nothing Then
                                    plugAct.ProcessPostUI(querystring, ci.TriggerORActionID)
                                End If
                            End If
                            UpdateActionDIV(state, ci.EvRef, processed)
                        End If
                    Catch ex As Exception
                        pageCommands.Add("REFRESH", "TRUE")
                    End Try
                End If
                update_events = True
            Case "edit_if"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If Not ev_trig Is Nothing Then
                        If ev_trig.Misc(evTrigMISC.Configuring) = True Then
                            If ev_trig.TriggerType = TRIGGER_TYPE.TIME_TRIG Then
                                Dim ev_t As EvTrig_TIME = CType(ev_trig, EvTrig_TIME)
                                Select Case ev_trig.TriggerSubType
                                    Case 1, 2, 3, 12, 13, 14, 15
                                        Dim clockstr As String = nvc("time")
                                        If Not StringIsNullOrEmpty(clockstr) Then
                                            ev_t.ev_time = Convert.ToDateTime(clockstr)
                                        End If
                                    Case 5, 6, 8, 9
                                        Dim htmp As Integer = Convert.ToInt32(nvc("hours"))
                                        Dim mtmp As Integer = Convert.ToInt32(nvc("minutes"))
                                        Dim ev_span As TimeSpan = New TimeSpan(htmp, mtmp, 0)
                                        ev_t.ev_offset = ev_span
                                    Case 16
                                        ev_t.ev_between_time_from = Convert.ToDateTime(nvc("BetweenFrom"))
                                        ev_t.ev_between_time_to = Convert.ToDateTime(nvc("BetweenTo"))
                                End Select
                            ElseIf ev_trig.TriggerType = TRIGGER_TYPE.DATE_TRIG Then
                                Dim dtrig As EvTrig_DATE_DAY = CType(ev_trig, EvTrig_DATE_DAY)
                                If ev_trig.TriggerSubType = 3 Or ev_trig.TriggerSubType = 2 Or ev_trig.TriggerSubType = 1 Then
                                    Dim date_wildcards As New Dictionary(Of Integer, DateWildcards)
                                    For k As Integer = 0 To nvc.Count - 1
                                        key = nvc.GetKey(k)
                                        val = nvc(key).Trim
                                        If Not StringIsNullOrEmpty(key) AndAlso key.StartsWith("HSDateAny") Then 'Wildcard
                                            Dim dateAnyId As String() = key.Split("_"c)
                                            Dim dateEntry As Integer = Convert.ToInt32(dateAnyId(1))

                                            Try
                                                Select Case dateAnyId(0)
                                                    Case "HSDateAnyMonth"
                                                        If Not date_wildcards.ContainsKey(dateEntry) Then
                                                            date_wildcards.Add(dateEntry, New DateWildcards)
                                                        End If
                                                        date_wildcards(dateEntry).AnyMonth = True
                                                    Case "HSDateAnyDay"
                                                        If Not date_wildcards.ContainsKey(dateEntry) Then
                                                            date_wildcards.Add(dateEntry, New DateWildcards)
                                                        End If
                                                        date_wildcards(dateEntry).AnyDay = True
                                                    Case "HSDateAnyYear"
                                                        If Not date_wildcards.ContainsKey(dateEntry) Then
                                                            date_wildcards.Add(dateEntry, New DateWildcards)
                                                        End If
                                                        date_wildcards(dateEntry).AnyYear = True
                                                    Case "HSDateAnyWildcard"
                                                        If Not date_wildcards.ContainsKey(dateEntry) Then
                                                            date_wildcards.Add(dateEntry, New DateWildcards)
                                                        End If
                                                End Select
                                            Catch ex As Exception
                                                Console.WriteLine("error with HSDateAny...: " & ex.Message)
                                            End Try
                                        End If
                                    Next

                                    Dim dateAllWildcard As Boolean = False
                                    For Each Wildcard As KeyValuePair(Of Integer, DateWildcards) In date_wildcards
                                        Try
                                            If Wildcard.Value.AnyDay AndAlso Wildcard.Value.AnyMonth AndAlso Wildcard.Value.AnyYear Then
                                                dateAllWildcard = True
                                            Else
                                                Dim curDate As String = dtrig.mvarDates(Wildcard.Key)
                                                dtrig.mvarDates(Wildcard.Key) = DateStringReplaceWithWildcards(curDate, Wildcard.Value)
                                            End If
                                        Catch ex As Exception
                                            Console.WriteLine("error with dates wildcard: " & ex.Message)
                                        End Try
                                    Next
                                    If dateAllWildcard = True Then
                                        pageCommands.Add("popwarningmessage", "Cannot wildcard month, day, and year")
                                    End If
                                ElseIf ev_trig.TriggerSubType = 5 Then 'SunAt
                                    Dim sDayType As String = nvc("DayType")
                                    Dim sSingleHSDay As String = nvc("SingleHSDay")
                                    Dim sMonthName As String = nvc("MonthName")
                                    Dim sDayTypeKey As String = "12" & "_" & "G" & group_index.ToString & "_" & "T" & trig_index.ToString & "="
                                    Dim sPostBack As String = "DayType" & "_" & sDayTypeKey & sDayType & "&" & "SingleHSDay" & "_" & sDayTypeKey & sSingleHSDay & "&" & "MonthName" & "_" & sDayTypeKey & sMonthName
                                    dtrig.ProcessPostUI(sPostBack, trig_index)
                                ElseIf ev_trig.TriggerSubType = 10 Then 'Next N days
                                    Dim sNumberLeftType As String = nvc("NumberLeftType")
                                    Dim sDateCompareType2 As String = nvc("DateCompareType2")
                                    Dim sAmountLeft As String = nvc("AmountLeft")
                                    Dim sTypeKey As String = "12" & "_" & "G" & group_index.ToString & "_" & "T" & trig_index.ToString & "="
                                    Dim sPostBack As String = "NumberLeftType" & "_" & sTypeKey & sNumberLeftType & "&" &
                                                    "DateCompareType2" & "_" & sTypeKey & sDateCompareType2 & "&" &
                                                    "AmountLeft" & "_" & sTypeKey & sAmountLeft
                                    dtrig.ProcessPostUI(sPostBack, trig_index)
                                ElseIf ev_trig.TriggerSubType = 11 Then 'Every N'th day' of
                                    Dim sNumberOfType As String = nvc("NumberOfType")
                                    Dim sDateCompareType2 As String = nvc("DateCompareType2")
                                    Dim sAmountOf As String = nvc("AmountOf")
                                    Dim sTypeKey As String = "12" & "_" & "G" & group_index.ToString & "_" & "T" & trig_index.ToString & "="
                                    Dim sPostBack As String = "NumberOfType" & "_" & sTypeKey & sNumberOfType & "&" &
                                                    "DateCompareType2" & "_" & sTypeKey & sDateCompareType2 & "&" &
                                                    "AmountOf" & "_" & sTypeKey & sAmountOf
                                    dtrig.ProcessPostUI(sPostBack, trig_index)
                                ElseIf ev_trig.TriggerSubType = 12 Then 'Days in
                                    Dim sDaysBetweenType As String = nvc("DaysBetweenType")
                                    Dim sDateCompareType2 As String = nvc("DateCompareType2")
                                    Dim sDatePairStart As String = nvc("DatePairStart")
                                    Dim sDatePairEnd As String = nvc("DatePairEnd")
                                    Dim sAmountBetween As String = nvc("AmountBetween")
                                    Dim sTypeKey As String = "12" & "_" & "G" & group_index.ToString & "_" & "T" & trig_index.ToString & "="
                                    Dim sPostBack As String = "DaysBetweenType" & "_" & sTypeKey & sDaysBetweenType & "&" &
                                                    "DateCompareType2" & "_" & sTypeKey & sDateCompareType2 & "&" &
                                                    "AmountBetween" & "_" & sTypeKey & sAmountBetween & "&" &
                                                    "DatePairStart" & "_" & sTypeKey & sDatePairStart & "&" &
                                                    "DatePairEnd" & "_" & sTypeKey & sDatePairEnd
                                    dtrig.ProcessPostUI(sPostBack, trig_index)
                                End If
                            ElseIf ev_trig.TriggerType = TRIGGER_TYPE.DEVICE_VALUE_TRIG Then
                                Dim dval_trig As EvTrig_DEVICE_VALUE = CType(ev_trig, EvTrig_DEVICE_VALUE)
                                Dim val_start As String = nvc("value_start")
                                Dim val_finish As String = nvc("value_end")
                                If StringIsNullOrEmpty(val_start) Then
                                Else
                                    dval_trig.ValStart = Convert.ToDouble(val_start)
                                End If
                                If StringIsNullOrEmpty(val_finish) Then
                                Else
                                    dval_trig.ValEnd_Spec = Convert.ToDouble(val_finish)
                                End If
                                If Not StringIsNullOrEmpty(nvc("days")) Then
                                    Dim days As Integer = Convert.ToInt32(nvc("days"))
                                    Dim hours As Integer = Convert.ToInt32(nvc("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(nvc("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(nvc("seconds"))
                                    Dim new_ts As New TimeSpan(days, hours, minutes, seconds)
                                    dval_trig.SetDeviceTimeSpan(new_ts)
                                End If
                            ElseIf ev_trig.TriggerType = TRIGGER_TYPE.RECURRING_TRIG Then
                                Dim rtrig As EvTrig_RECURRING = CType(ev_trig, EvTrig_RECURRING)
                                If Not StringIsNullOrEmpty(nvc("hours")) And Not StringIsNullOrEmpty(nvc("minutes")) And Not StringIsNullOrEmpty(nvc("seconds")) Then
                                    Dim hours As Integer = Convert.ToInt32(nvc("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(nvc("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(nvc("seconds"))
                                    Dim new_ts As New TimeSpan(hours, minutes, seconds)
                                    rtrig.RecurringInterval = new_ts
                                End If
                            ElseIf ev_trig.TriggerType = TRIGGER_TYPE.COUNTER_TRIG Then
                                Dim ctrig As EvTrig_COUNTER = CType(ev_trig, EvTrig_COUNTER)
                                If Not StringIsNullOrEmpty(nvc("counter_value")) Then
                                    Dim cval As Double = Convert.ToDouble(nvc("counter_value"))
                                    ctrig.Value_Trigger = cval
                                End If
                                If Not StringIsNullOrEmpty(nvc("counter_name")) Then
                                    Dim cname As String = nvc("counter_name")
                                    ctrig.mvarCounterName = cname
                                End If
                            ElseIf ev_trig.TriggerType = TRIGGER_TYPE.TIMER_TRIG Then
                                Dim ttrig As EvTrig_TIMER = CType(ev_trig, EvTrig_TIMER)
                                If Not StringIsNullOrEmpty(nvc("days")) Then
                                    Dim days As Integer = Convert.ToInt32(nvc("days"))
                                    Dim hours As Integer = Convert.ToInt32(nvc("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(nvc("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(nvc("seconds"))
                                    Dim new_ts As New TimeSpan(days, hours, minutes, seconds)
                                    ttrig.SetTimerTimespan(new_ts)
                                End If
                                If Not StringIsNullOrEmpty(nvc("timer_name")) Then
                                    Dim timer_name As String = nvc("timer_name")
                                    ttrig.SetTimerName(timer_name)
                                End If
                            ElseIf ev_trig.TriggerType = TRIGGER_TYPE.VOICE_RECOG_TRIG Then
                                Dim vtrig As EvTrig_VOICE_REC = CType(ev_trig, EvTrig_VOICE_REC)
                                Dim confirmVR As String = nvc("check_vr_confirm")
                                If StringIsNullOrEmpty(confirmVR) Then
                                    vtrig.SetVRConfirm(False)
                                Else
                                    vtrig.SetVRConfirm(True)
                                End If

                                If Not StringIsNullOrEmpty(nvc("phrase")) Then
                                    vtrig.VoiceCommand = nvc("phrase")
                                End If

                                If vtrig.TriggerSubType = 4 Then ' checked client list
                                    Dim speaker_clients As Generic.List(Of clsSpeakerClientInfo)
                                    vtrig.ClearClientList() ' clear out list everytime we pass through post data
                                    speaker_clients = GetSpeakerClientList()
                                    For k As Integer = 0 To nvc.Count - 1
                                        key = nvc.GetKey(k)
                                        Try
                                            val = nvc(key).Trim
                                        Catch ex As Exception
                                            val = ""
                                        End Try

                                        If Not StringIsNullOrEmpty(key) AndAlso key.Contains(":") Then
                                            For Each spclient As clsSpeakerClientInfo In speaker_clients
                                                If spclient.Host & ":" & spclient.Instance = key Then
                                                    vtrig.AddClient(spclient)
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            ElseIf ev_trig.TriggerType = TRIGGER_TYPE.EMAIL_TRIG Then
                                Dim eml_trig As EvTrig_EMAIL = CType(ev_trig, EvTrig_EMAIL)
                                Dim email_from As String = nvc("email_from")
                                If Not StringIsNullOrEmpty(email_from) Then
                                    eml_trig.EmailFrom = email_from
                                End If

                                Dim email_subject As String = nvc("email_subject")
                                If Not StringIsNullOrEmpty(email_subject) Then
                                    eml_trig.EmailSubject = email_subject
                                End If

                                Dim email_body As String = nvc("email_body")
                                If Not StringIsNullOrEmpty(email_body) Then
                                    eml_trig.EmailBody = email_body
                                End If

                                eml_trig.EmailFrom_Anybody = False
                                eml_trig.EmailFrom_RegEx = False
                                eml_trig.EmailSubject_CaseSensitive = False
                                eml_trig.EmailSubject_RegEx = False
                                eml_trig.EmailBody_CaseSensitive = False
                                eml_trig.EmailBody_RegEx = False

                                If Not StringIsNullOrEmpty(nvc("from_check_anybody")) Then
                                    eml_trig.EmailFrom_Anybody = True
                                End If

                                If Not StringIsNullOrEmpty(nvc("from_check_regex")) Then
                                    eml_trig.EmailFrom_RegEx = True
                                End If

                                If Not StringIsNullOrEmpty(nvc("subject_check_case_sensitive")) Then
                                    eml_trig.EmailSubject_CaseSensitive = True
                                End If

                                If Not StringIsNullOrEmpty(nvc("subject_check_regex")) Then
                                    eml_trig.EmailSubject_RegEx = True
                                End If

                                If Not StringIsNullOrEmpty(nvc("body_check_case_sensitive")) Then
                                    eml_trig.EmailBody_CaseSensitive = True
                                End If

                                If Not StringIsNullOrEmpty(nvc("body_check_regex")) Then
                                    eml_trig.EmailBody_RegEx = True
                                End If
                            End If
                            If ev_trig.TriggerConfigured Then
                                ev_trig.Misc_Clear(evTrigMISC.Configuring) 'do not unconfigure it if error was encountered
                            End If
                        Else
                            ev_trig.Misc_Set(evTrigMISC.Configuring)
                        End If
                        If trig_actioncond Then
                            UpdateActionDIV(state, ev_ref, trig_grpaction)
                        Else
                            UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                        End If

                        update_events = True
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "edit_then"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try
                    Dim act As EvAct_BASE
                    If grpact Then
                        act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                        act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If

                    If Not act Is Nothing Then
                        If act.MiscCheck(evActMISC.Configuring) Then
                            Select Case act.Action_Type
                                Case ACTION_TYPE.WAIT_ACTION
                                    Dim htmp As Integer = Convert.ToInt32(nvc("hours"))
                                    Dim mtmp As Integer = Convert.ToInt32(nvc("minutes"))
                                    Dim stmp As Integer = Convert.ToInt32(nvc("seconds"))
                                    CType(act, EvACT_WAIT).WaitPeriod = New TimeSpan(htmp, mtmp, stmp)

                                Case ACTION_TYPE.SPEAK_ACTION
                                    Dim speak_str As String = nvc("phrase")
                                    If speak_str Is Nothing OrElse speak_str = "" Then
                                        pageCommands.Add("popwarningmessage", "A phrase must be entered.")
                                        Exit Sub
                                    End If
                                    Dim client_name As String = nvc("manual_client_name")
                                    Dim speak As EvACT_SPEAK = CType(act, EvACT_SPEAK)
                                    speak.speak_string = speak_str
                                    speak.audio_wait = False
                                    If StringIsNullOrEmpty(nvc("check_speak_wait")) Then
                                    Else
                                        speak.audio_wait = True
                                    End If
                                    speak.SCListReset()
                                    Dim speaker_clients As Generic.List(Of clsSpeakerClientInfo)
                                    speaker_clients = GetSpeakerClientList()

                                    For k As Integer = 0 To nvc.Count - 1
                                        key = nvc.GetKey(k)
                                        Try
                                            val = nvc(key).Trim
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        If Not StringIsNullOrEmpty(key) AndAlso (key.Contains(":") And val.ToLower = "on") Then
                                            Dim newSC As New clsSpeakerClientInfo
                                            newSC.Host = key.Substring(0, key.IndexOf(":")).Trim
                                            newSC.Instance = key.Substring(key.IndexOf(":") + 1).Trim
                                            speak.AddDestination(newSC)
                                        End If
                                    Next

                                    If Not client_name Is Nothing AndAlso client_name <> "" Then
                                        If Not client_name.Contains(":") Then
                                            pageCommands.Add("popwarningmessage", "Speaker Client name must be in the format HOST:INSTANCE.")
                                        Else
                                            Dim newSC As New clsSpeakerClientInfo
                                            newSC.Host = client_name.Substring(0, client_name.IndexOf(":"))
                                            newSC.Instance = client_name.Substring(client_name.IndexOf(":") + 1)
                                            speak.AddDestination(newSC)
                                        End If
                                    End If


                                Case ACTION_TYPE.DEVICE_ACTION
                                    Dim dv As EvACT_DEVICE = CType(act, EvACT_DEVICE)
                                    Dim days As Integer = Convert.ToInt32(nvc("days"))
                                    Dim hours As Integer = Convert.ToInt32(nvc("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(nvc("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(nvc("seconds"))
                                    dv.delay = New TimeSpan(days, hours, minutes, seconds)

                                    Dim devStatus_str As String = nvc("device_status")
                                    For k As Integer = 0 To nvc.Count - 1
                                        key = nvc.GetKey(k)
                                        Try
                                            val = nvc(key).Trim
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        If Not StringIsNullOrEmpty(key) Then
                                            Try
                                                If key.Contains("select_color") Then
                                                    Dim c_key As Integer = Convert.ToInt32(key.Substring(13))
                                                    Dim dva As EvACT_DEVICE.clsDevAction = CType(dv.devices.Item(c_key), EvACT_DEVICE.clsDevAction)
                                                    If Not dva Is Nothing Then
                                                        dva.ControlLabel = "Custom Color"
                                                        dva.ControlValue = HexToDec(val.Substring(1))
                                                    End If
                                                End If
                                            Catch ex As Exception

                                            End Try
                                            Try
                                                If key.Contains("device_status") Then
                                                    Dim c_key As Integer = Convert.ToInt32(key.Substring(14))
                                                    Dim dva As EvACT_DEVICE.clsDevAction = CType(dv.devices.Item(c_key), EvACT_DEVICE.clsDevAction)
                                                    If Not dva Is Nothing Then
                                                        dva.dvString = val
                                                    End If
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Next

                                    If Not StringIsNullOrEmpty(devStatus_str) Then
                                        Dim dv_a As EvACT_DEVICE = CType(dv, EvACT_DEVICE)
                                        Dim deviceRef As Integer = Convert.ToInt32(nvc("dvref"))
                                        If Not deviceRef = 0 Then
                                            Dim dva As EvACT_DEVICE.clsDevAction = CType(dv_a.devices.Item("K" & deviceRef.ToString), EvACT_DEVICE.clsDevAction)
                                            If Not dva Is Nothing Then
                                                dva.dvString = devStatus_str
                                            End If
                                        End If
                                    End If
                                Case ACTION_TYPE.TIMER_ACTION
                                    Dim evtimer_act As EvACT_TIMER = CType(act, EvACT_TIMER)
                                    Dim days As Integer = Convert.ToInt32(nvc("days"))
                                    Dim hours As Integer = Convert.ToInt32(nvc("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(nvc("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(nvc("seconds"))

                                    Dim timer_action As String = nvc("timer_action")
                                    Dim timer_name As String = nvc("timer_name")
                                    If Not evtimer_act Is Nothing Then
                                        If Not StringIsNullOrEmpty(timer_name) Then evtimer_act.TimerName = timer_name
                                        If Not StringIsNullOrEmpty(timer_action) Then evtimer_act.TimerAction = CInt(timer_action)
                                        If Not StringIsNullOrEmpty(nvc("days")) AndAlso timer_action = "1" Then
                                            evtimer_act.TimerActionResetTo = New TimeSpan(days, hours, minutes, seconds)
                                        End If
                                    End If
                                Case ACTION_TYPE.COUNTER_ACTION
                                    Dim evCounter_act As EvACT_COUNTER = CType(act, EvACT_COUNTER)
                                    Dim counter_action As String = nvc("counter_action")
                                    Dim counter_name As String = nvc("counter_name")
                                    Dim counter_value As Double = Convert.ToDouble(nvc("counter_value"))
                                    If Not evCounter_act Is Nothing Then
                                        If Not StringIsNullOrEmpty(counter_name) Then evCounter_act.CounterName = counter_name
                                        If Not StringIsNullOrEmpty(counter_action) Then evCounter_act.CounterAction = CInt(counter_action)
                                        evCounter_act.CounterActionValue = counter_value
                                    End If
                                Case ACTION_TYPE.SEND_EMAIL
                                    Dim eml_act As EvACT_SEND_EMAIL = CType(act, EvACT_SEND_EMAIL)
                                    eml_act.email_to = nvc("email_to")
                                    eml_act.email_cc = nvc("email_cc")
                                    eml_act.email_bcc = nvc("email_bcc")
                                    eml_act.email_subject = nvc("email_subject")
                                    eml_act.email_body = nvc("email_body")
                                    eml_act.email_attachment = nvc("email_attachment")
                                Case ACTION_TYPE.RECORD_VIDEO
                                    If Not StringIsNullOrEmpty(nvc("camera_mac")) Then
                                        Dim CameraMac As String = nvc("camera_mac")
                                        Dim RecordDurationSeconds As Integer = 10
                                        If Not StringIsNullOrEmpty(nvc("record_duration")) Then
                                            RecordDurationSeconds = Convert.ToInt32(nvc("record_duration"))
                                        End If
                                        Dim vid_act As EvACT_RECORD_VIDEO = CType(act, EvACT_RECORD_VIDEO)
                                        vid_act.CameraMac = CameraMac
                                        vid_act.RecordDurationSeconds = RecordDurationSeconds
                                    End If
                                Case ACTION_TYPE.PLAY_AUDIO_FILE
                                    Try
                                        Dim audio_act As EvACT_PLAYAUDIOFILE = CType(act, EvACT_PLAYAUDIOFILE)
                                        audio_act.file_to_play = FixPath(nvc("file_to_play"))
                                        Dim client_name As String = nvc("manual_client_name")
                                        audio_act.audio_wait = False
                                        If StringIsNullOrEmpty(nvc("check_audio_wait")) Then
                                        Else
                                            audio_act.audio_wait = True
                                        End If
                                        audio_act.SCListReset()
                                        Dim speaker_clients As Generic.List(Of clsSpeakerClientInfo)
                                        speaker_clients = GetSpeakerClientList()

                                        For k As Integer = 0 To nvc.Count - 1
                                            key = nvc.GetKey(k)
                                            Try
                                                val = nvc(key).Trim
                                            Catch ex As Exception
                                                Continue For
                                            End Try

                                            If Not StringIsNullOrEmpty(key) AndAlso key.Contains(":") Then
                                                Dim newSC As New clsSpeakerClientInfo
                                                newSC.Host = key.Substring(0, key.IndexOf(":")).Trim
                                                newSC.Instance = key.Substring(key.IndexOf(":") + 1).Trim
                                                audio_act.AddDestination(newSC)
                                            End If
                                        Next

                                        If Not client_name Is Nothing AndAlso client_name <> "" Then
                                            If Not client_name.Contains(":") Then
                                                pageCommands.Add("popwarningmessage", "Speaker Client name must be in the format HOST:INSTANCE.")
                                            Else
                                                Dim newSC As New clsSpeakerClientInfo
                                                newSC.Host = client_name.Substring(0, client_name.IndexOf(":"))
                                                newSC.Instance = client_name.Substring(client_name.IndexOf(":") + 1)
                                                audio_act.AddDestination(newSC)
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Case ACTION_TYPE.RUN_EVENT
                                    Try
                                        Dim run_act As EvACT_RUN_EVENT = CType(act, EvACT_RUN_EVENT)
                                        run_act.run_event_ref = Convert.ToInt32(nvc("run_event_ref"))
                                        run_act.Delay_Time = New TimeSpan(CInt(nvc("hours")), CInt(nvc("minutes")), CInt(nvc("seconds")))
                                        run_act.Check_Conditions = False
                                        If StringIsNullOrEmpty(nvc("check_conditions")) Then
                                        Else
                                            run_act.Check_Conditions = True
                                        End If
                                        run_act.RunInSequence = False
                                        If StringIsNullOrEmpty(nvc("run_in_sequence")) Then
                                        Else
                                            run_act.RunInSequence = True
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Case ACTION_TYPE.REMOTE_CONTROL
                                    Try
                                        Dim rem_act As EvACT_eMail_COMMAND = CType(act, EvACT_eMail_COMMAND)
                                        rem_act.Enabled = False
                                        If StringIsNullOrEmpty(nvc("email_enabled")) Then
                                        Else
                                            rem_act.Enabled = True
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Case ACTION_TYPE.LAUNCH_APP
                                    Try
                                        Dim app_act As EvACT_LAUNCH = CType(act, EvACT_LAUNCH)
                                        app_act.launch_application = nvc("command")
                                        app_act.launch_application_params = nvc("parameters")
                                    Catch ex As Exception
                                    End Try

                                Case ACTION_TYPE.CANCEL_EVENT
                                    Try
                                        Dim cancel_act As EvACT_CANCEL_EVENT = CType(act, EvACT_CANCEL_EVENT)
                                        Dim evref As Integer = Convert.ToInt32(nvc("evref"))
                                        If evref = -2 Then 'cancel my event is run again, prevents loops
                                            cancel_act.Cancel_ANY_Event = True ' set special flag and event ref = -2
                                            cancel_act.Cancel_evRef = -2
                                        Else
                                            cancel_act.Cancel_ANY_Event = False ' turn off special flag and set the evref = the selected event
                                            cancel_act.Cancel_evRef = evref
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Case ACTION_TYPE.REMOVE_EVENT
                                    Try
                                        Dim del_act As EvACT_REM_DEL_EVENT = CType(act, EvACT_REM_DEL_EVENT)
                                        Dim evref As Integer = Convert.ToInt32(nvc("evref"))
                                        del_act.evRef_Remove = evref

                                    Catch ex As Exception
                                    End Try
                                Case ACTION_TYPE.CHANGE_AUDIO_SETTING
                                    Try
                                        Dim audio_act As EvACT_CHANGE_AUDIO = CType(act, EvACT_CHANGE_AUDIO)
                                        audio_act.audio_value = Convert.ToInt32(nvc("audio_action"))

                                        audio_act.SCListReset()
                                        Dim speaker_clients As Generic.List(Of clsSpeakerClientInfo)
                                        speaker_clients = GetSpeakerClientList()

                                        For k As Integer = 0 To nvc.Count - 1
                                            key = nvc.GetKey(k)
                                            Try
                                                val = nvc(key).Trim
                                            Catch ex As Exception
                                                Continue For
                                            End Try

                                            If Not StringIsNullOrEmpty(key) AndAlso key.Contains(":") Then
                                                For Each spclient As clsSpeakerClientInfo In speaker_clients
                                                    If spclient.Host & ":" & spclient.Instance = key Then
                                                        audio_act.AddDestination(spclient)
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Catch ex As Exception

                                    End Try
                                Case ACTION_TYPE.PLUGIN_ACTION
                                    Try
                                        Dim plugin_act As EvACT_PLUGIN = CType(act, EvACT_PLUGIN)
                                        act.ProcessPostUI(querystring, act_index)
                                    Catch ex As Exception

                                    End Try
                                Case ACTION_TYPE.RUN_SCRIPT
                                    Try
                                        Dim script_act As EvACT_SCRIPT = CType(act, EvACT_SCRIPT)
                                        Dim script_file As String = nvc("script_file")
                                        If Not StringIsNullOrEmpty(nvc("new_script")) Then
                                            Dim new_script As String = nvc("new_script")
                                            If new_script <> "" Then
                                                If Not PathIsUnderFolder(FixPath(gExePath & "\scripts\"), FixPath(gExePath & "\scripts\" & new_script)) Then
                                                    pageCommands.Add("popwarningmessage", "Invalid script name, pick a different name.")
                                                    Exit Sub
                                                ElseIf IO.File.Exists(gExePath & "\scripts\" & new_script) Then
                                                    pageCommands.Add("popwarningmessage", "Script exists, pick a different name.")
                                                    Exit Sub
                                                Else
                                                    script_file = new_script
                                                    Dim fP As String = FixPath(gExePath & "\scripts\" & script_file)
                                                    If script_file.EndsWith(".txt") Then
                                                        IO.File.WriteAllText(fP, "sub main" & vbCrLf &
                                                                            "End Sub" & vbCrLf)
                                                    ElseIf script_file.EndsWith(".vb") Then
                                                        IO.File.WriteAllText(fP, "Sub Main(parm as object)" & vbCrLf &
                                                                                "End Sub" & vbCrLf)
                                                    ElseIf script_file.EndsWith(".cs") Then
                                                        IO.File.WriteAllText(fP, "public Object Main(Object[] parm) {" & vbCrLf &
                                                                                "return null;" & vbCrLf &
                                                                                "}" & vbCrLf)
                                                    ElseIf script_file.EndsWith(".js") Then
                                                        IO.File.WriteAllText(fP, "function Main(parm)" & vbCrLf &
                                                                                "{" & vbCrLf &
                                                                                "}" & vbCrLf)
                                                    End If

                                                End If
                                            End If
                                        End If


                                        If Not StringIsNullOrEmpty(nvc("script_method")) Then
                                            script_act.ScriptMethod = nvc("script_method")
                                        End If
                                        If Not StringIsNullOrEmpty(nvc("script_parms")) Then
                                            script_act.ScriptParms = nvc("script_parms")
                                        End If
                                        script_act.script_wait = False
                                        If StringIsNullOrEmpty(nvc("script_wait")) Then
                                        Else
                                            script_act.script_wait = True
                                        End If
                                        script_act.script_single_instance = False
                                        If StringIsNullOrEmpty(nvc("script_single_instance")) Then
                                        Else
                                            script_act.script_single_instance = True
                                        End If
                                        If Not StringIsNullOrEmpty(script_file) Then
                                            script_act.mvarScript = script_file
                                        End If

                                        ' This should come last- it allows the user
                                        ' to override the generated script filename above,
                                        ' with their own command funciton.
                                        If Not StringIsNullOrEmpty(nvc("script_command")) Then
                                            script_act.mvarScript = nvc("script_command")
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Case ACTION_TYPE.SEND_NOTIFICATION
                                    Dim hc_act As EvACT_NOTIFICATION = CType(act, EvACT_NOTIFICATION)
                                    hc_act.mvarNotificationTitle = nvc("n_title")
                                    hc_act.mvarNotificationMessage = nvc("n_message")
                                Case ACTION_TYPE.ADVANCED_REPEAT
                                Case ACTION_TYPE.CONTROL_MEDIA_DEVICE
                                Case ACTION_TYPE.DEVICE_LASTCHANGE_DURATION
                                Case ACTION_TYPE.SET_INSTEON_SCENE
                                Case ACTION_TYPE.BROADCAST
                                Case ACTION_TYPE.ENABLE_EVENT
                                Case ACTION_TYPE.DISABLE_EVENT
                                Case ACTION_TYPE.RUN_EVENT_ACTIONS_ONLY
                                Case ACTION_TYPE.RUN_EVENT_TRIGGERS_ONLY
                                Case ACTION_TYPE.TRIGGER
                                Case ACTION_TYPE.REMOTE_REPLY
                                Case ACTION_TYPE.PHONE_CALL
                                Case ACTION_TYPE.TILE_CONTROL
                            End Select
                            If act.ActionConfigured Then
                                act.Misc_Clear(evActMISC.Configuring)  'do not unconfigure it if error was encountered
                            End If
                            update_events = True
                        Else
                            act.Misc_Set(evActMISC.Configuring)
                        End If
                        UpdateActionDIV(state, ev_ref, grpact)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "update_jui_trig"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_PLUGIN = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If Not ev_trig Is Nothing Then
                        Dim sResult As String = ev_trig.ProcessPostUI(querystring, trig_index)
                        If Not sResult = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI trigger update: {sResult}")
                        Else
                            If trig_actioncond Then
                                UpdateActionDIV(state, ev_ref, trig_grpaction)
                            Else
                                UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "save_jui_trig"
                Try
                    Dim trig_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim group_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim trig_grpaction As Boolean = False
                    Try
                        trig_grpaction = Convert.ToBoolean(nvc("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim trig_actioncond As Boolean = False
                    Try
                        trig_actioncond = Convert.ToBoolean(nvc("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim ev_trig As EvTrig_PLUGIN = Scheduler.Global_Vars2.EventManager.GetTrigger(ev_ref, trig_index, group_index, trig_grpaction, trig_actioncond)
                    If Not ev_trig Is Nothing Then
                        Dim sResult As String = ev_trig.ProcessPostUI(querystring, trig_index)
                        If Not sResult = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI trigger save: {sResult}")
                        Else
                            If ev_trig.TriggerConfigured Then
                                ev_trig.Misc_Clear(evTrigMISC.Configuring)  'do not unconfigure it if error was encountered
                            End If
                            update_events = True
                            If trig_actioncond Then
                                UpdateActionDIV(state, ev_ref, trig_grpaction)
                            Else
                                UpdateTriggerDIV(state, ev_ref, trig_grpaction)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "update_jui_act"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try
                    Dim ev_act As EvACT_PLUGIN = Nothing
                    If grpact Then
                        ev_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        ev_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If
                    If Not ev_act Is Nothing Then
                        Dim sResult As String = ev_act.ProcessPostUI(querystring, act_index)
                        If Not sResult = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI action update: {sResult}")
                        Else
                            UpdateActionDIV(state, ev_ref, grpact)
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            Case "save_jui_act"
                Try
                    Dim act_index As Integer = Convert.ToInt32(nvc("index"))
                    Dim grp_index As Integer = Convert.ToInt32(nvc("groupindex"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(nvc("grpact"))
                    Catch ex As Exception

                    End Try
                    Dim ev_act As EvACT_PLUGIN = Nothing
                    If grpact Then
                        ev_act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev_ref).GlobalActions.GetOne(act_index)
                    Else
                        ev_act = Scheduler.Global_Vars2.EventManager.GetEvent(ev_ref).ConditionalActions(grp_index).GetOne(act_index)
                    End If
                    If Not ev_act Is Nothing Then
                        Dim sResult As String = ev_act.ProcessPostUI(querystring, act_index)
                        If Not sResult = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI action save: {sResult}")
                        Else
                            If ev_act.ActionConfigured Then
                                ev_act.Misc_Clear(evActMISC.Configuring)  'do not unconfigure it if error was encountered
                            End If
                            update_events = True
                            UpdateActionDIV(state, ev_ref, grpact)
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
        End Select

        If update_events Then Global_Vars2.HSDB.QueueEventSave(DBDoWhat.Update, ev_ref)
    End Sub

    Friend Shared Function PathIsUnderFolder(baseFolder As String, candidate As String) As Boolean
        Dim root As String = IO.Path.GetFullPath(baseFolder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim target As String = IO.Path.GetFullPath(candidate)
        Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

End Class
End Namespace
