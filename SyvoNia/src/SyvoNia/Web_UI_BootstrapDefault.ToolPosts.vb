Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia.Global_UtilsVALBEDEX.functions

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "POST"
    Private Sub LogPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Specialized.NameValueCollection = Nothing

        parts = HttpUtility.ParseQueryString(querystring)

        Dim action2 As String = parts("action")

        If action2 Is Nothing Then
            Exit Sub
        End If

        Try
            Select Case action2

                Case "clear_search"
                    Try
                        Log_Entry_Text = ""
                        StartIndex = 0
                        pageCommands.Add("newpage", "log.html")
                    Catch ex As Exception

                    End Try
                Case "export"
                    '' Dump entire log to html/export/log.txt with HTML tags replaced by space and newlines denoting rows
                    Try
                        If Not IO.Directory.Exists(Global_Utils.FixPath(gExePath & "\html\export")) Then IO.Directory.CreateDirectory(Global_Utils.FixPath(gExePath & "\html\export"))
                        Dim exportfilepath As String = Global_Utils.FixPath(gExePath & "\html\export\log.txt")
                        If System.IO.File.Exists(exportfilepath) Then
                            Try
                                System.IO.File.Delete(exportfilepath)
                            Catch ex As Exception
                            End Try
                        End If

                        Dim log_entries As List(Of functions.lentry) = functions.log_page(Nothing, True)
                        Using file As IO.StreamWriter = New IO.StreamWriter(exportfilepath)
                            For Each entry As functions.lentry In log_entries
                                Dim entrystring As String = entry.ltime & vbTab & entry.lfrom & vbTab & entry.ltype & vbTab & entry.ltext
                                file.WriteLine(entrystring)
                            Next
                        End Using
                        pageCommands.Add("newpage", "log.html?show_download=true")

                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Log export failed: " & ex.Message)
                    End Try
                Case "set_autolog"
                    If Global_Utils.StringIsNullOrEmpty(parts("autolog")) Then
                        SettingsManager.setVar("Settings", "gLogAutoUpdate", False, True)
                    Else
                        SettingsManager.setVar("Settings", "gLogAutoUpdate", True, True)
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "next_page"
                    If StartIndex = -1 Then
                        StartIndex = 1000
                    Else
                        StartIndex += 1000
                    End If

                    If StartIndex > functions.total_log_entries Then
                        StartIndex = functions.total_log_entries - 1000
                        If StartIndex < 0 Then StartIndex = 0
                    End If

                    pageCommands.Add("REFRESH", "TRUE")
                Case "previous_page"
                    StartIndex -= 1000
                    If StartIndex < 0 Then StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "to_page"
                    If (parts("page") Is Nothing) Then Exit Select
                    StartIndex = Convert.ToInt32(parts("page")) * 1000
                    pageCommands.Add("REFRESH", "TRUE")

                Case "select_type"
                    Log_Type = parts("value")
                    If Log_Type.ToLower = "any" Then Log_Type = ""
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")

                Case "select_from"
                    Log_From = parts("value")
                    If Log_From.ToLower = "any" Then Log_From = ""
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")

                Case "filter_to_now"
                    Log_Date_Start = DateTime.Now()
                    Log_Date_End = DateTime.MaxValue
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")

                Case "reset_time_filter"

                    Try
                        'Reset time filter back to last restart
                        Log_Date_Start = SC_Main.AppStartDateTime
                        Log_Date_End = DateTime.MaxValue
                        Log_Time_Start_HR = SC_Main.AppStartDateTime.Hour
                        Log_Time_End_HR = 23
                        Log_Time_Start_MN = SC_Main.AppStartDateTime.Minute
                        Log_Time_End_MN = 59
                        Log_Priority = 0
                        Log_Show_NoPri = True
                        Log_Type = ""
                        Log_ErrorCode = 0
                        Log_ErrorCode_ShowAll = False
                        Log_From = ""
                        Log_Entry_Text = ""
                        Log_Entry_Regex = False
                        Log_Page_Filtered_Start_Index = 0
                        GetLogHTML_LastID = 0
                        Log_Page_Index = 0
                        Log_Page_Start_Col = New SortedList
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("REFRESH", "TRUE")

                Case "apply_filter"
                    'Read in parts of Start and End datetimes, because current date-time picker misbehaves with different themes
                    Dim t As String = parts("start_date")
                    Dim n_date As Date
                    If t <> "" Then
                        Date.TryParse(Log_Date_Start, n_date)
                        Date.TryParse(t, Log_Date_Start)
                        Log_Date_Start = New Date(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, n_date.Hour, _
                                                  n_date.Minute, n_date.Second)
                    End If

                    t = parts("end_date")
                    If t <> "" Then
                        Date.TryParse(Log_Date_End, n_date)
                        Date.TryParse(t, Log_Date_End)
                        Log_Date_End = New Date(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, n_date.Hour, _
                                                n_date.Minute, n_date.Second)
                    End If

                    t = parts("start_time")
                    If t <> "" Then
                        Dim n_time As DateTime
                        DateTime.TryParse(t, n_time)
                        Log_Date_Start = New Date(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, n_time.Hour, _
                                                  n_time.Minute, n_time.Second)
                    End If

                    t = parts("end_time")
                    If t <> "" Then
                        Dim n_time As DateTime
                        DateTime.TryParse(t, n_time)
                        Log_Date_End = New Date(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, n_time.Hour, _
                                                n_time.Minute, n_time.Second)
                    End If

                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "search_log"

                    Log_Entry_Text = parts("search_log_phrase")
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "search"

            End Select
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Log action failed: " & ex.Message)
        End Try
    End Sub

    Private Sub TimersCountersPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Specialized.NameValueCollection = Nothing
        Dim PostIsValid As Boolean

        parts = HttpUtility.ParseQueryString(querystring)

        Dim action2 As String = parts("action")
        Dim strTID As String = parts("tid")
        Dim strCID As String = parts("cid")
        Dim timer As Classes.clsTIMER = Nothing
        Dim counter As Classes.clsCOUNTER = Nothing
        Dim timers As Classes.clsTIMER() = EventManager.GetTimers()
        If Not strTID Is Nothing Then
            strTID = DecodeHex(strTID)
            For Each timer In timers
                If timer.TimerName = strTID Then
                    PostIsValid = True : Exit For
                End If
            Next
        ElseIf Not strCID Is Nothing Then
            strCID = DecodeHex(strCID)
            Dim counters As Classes.clsCOUNTER() = EventManager.GetCounters()
            For Each counter In counters
                If counter IsNot Nothing Then
                    If counter.CounterName = strCID Then
                        PostIsValid = True : Exit For
                    End If
                End If
            Next
        End If

        Try
            Select Case action2
                Case "delete_timer"
                    If PostIsValid Then
                        If Not EventManager.TimerRemove(strTID) Then
                            pageCommands.Add("popwarningmessage", "Timer is used in an event, cannot delete, remove from event first.")
                        End If
                    End If
                Case "delete_counter"
                    If PostIsValid Then
                        If Not EventManager.CounterRemove(strCID) Then
                            pageCommands.Add("popwarningmessage", "Counter is used in an event, cannot delete, remove from event first.")
                        End If
                    End If
                Case "change_tab"
                    timers_counters_selected_tab = parts("id")
                Case "increment_counter"
                    If Not PostIsValid Then Exit Sub
                    counter.Increment()

                    SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter)

                    TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER() With {.CounterName = strCID, .TimeVal = Now()}) '' Trigger event by COUNTER triggers 'true'
                Case "decrement_counter"
                    If Not PostIsValid Then Exit Sub
                    counter.Decrement()

                    SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter)

                    TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER() With {.CounterName = strCID, .TimeVal = Now()}) '' Trigger event by COUNTER triggers 'true'
                Case "reset_counter"
                    If Not PostIsValid Then Exit Sub
                    counter.Reset()
                    SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter)
                    TriggerEvalEnqueue(New clsEventTriggerEval_COUNTER() With {.CounterName = strCID, .TimeVal = Now()}) '' Trigger event by COUNTER triggers 'true'
                Case "set_elapsed"
                    Dim days As Integer = Convert.ToInt32(parts("days"))
                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                    If Not PostIsValid Then Exit Sub
                    Dim elapsed As TimeSpan = New System.TimeSpan(days, hours, minutes, seconds)

                    timer.T_ResetTo(elapsed, Now())
                    Dim strName As String = parts("timername")
                    If Not Global_Utils.StringIsNullOrEmpty(strName) Then
                        timer.TimerName = strName
                    End If
                    SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer)
                Case "rename_counter"
                    If Not PostIsValid Then Exit Sub
                    Dim strName As String = parts("countername")
                    If Not Global_Utils.StringIsNullOrEmpty(strName) Then
                        counter.CounterName = strName
                    End If
                    SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveCounter)

                Case "new_counter"
                    Dim strName As String = parts("countername")
                    If EventManager.CounterExists(strName) Then
                        pageCommands.Add("popwarningmessage", "Counter exists, cannot add duplicate.")
                    Else
                        If EventManager.AddCounter(New Classes.clsCOUNTER(strName)) Then
                            DeviceInEventsCacheNeedsRebuild = True
                        Else
                            pageCommands.Add("popwarningmessage", "Failed to add counter.")
                        End If
                    End If
                Case "new_timer"
                    Dim strName As String = parts("timername")
                    If EventManager.TimerExists(strName) Then
                        pageCommands.Add("popwarningmessage", "Timer exists, cannot add duplicate.")
                    Else
                        If EventManager.AddTimer(New Classes.clsTIMER(strName)) Then
                            DeviceInEventsCacheNeedsRebuild = True
                        Else
                            pageCommands.Add("popwarningmessage", "Failed to add timer.")
                        End If
                    End If
                Case "update"
                    For Each timer In timers
                        If timer.Running Then
                            divToUpdate.Add(EncodeHex(timer.TimerName), FormatTimeSpanNoMS(timer.T_Elapsed(Now)))
                        End If
                    Next
                Case "resume"
                    If PostIsValid Then
                        timer.T_Resume(DateTime.Now)
                        SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer)
                    End If
                Case "restart"
                    If PostIsValid Then
                        timer.T_Start_Restart(Now())
                        SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer)
                    End If
                Case "reset"
                    If PostIsValid Then
                        timer.T_ResetTo(New System.TimeSpan(0, 0, 0), DateTime.Now)
                        SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer)
                    End If
                Case "set"

                Case "stop"
                    If PostIsValid Then
                        timer.T_Stop(DateTime.Now)
                        SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveTimer)
                    End If
                Case Else
            End Select
            pageCommands.Add("REFRESH", "TRUE")
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Timer/counter action failed: " & ex.Message)
        End Try

    End Sub

    Private Sub EnergyPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Specialized.NameValueCollection = Nothing

        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")
        Try
            Select Case action
                Case "select_energy_devices"
                    Dim energyDeviceRefs As New List(Of String)
                    For i As Integer = 0 To parts.Count - 1
                        Try
                            Dim partname As String = parts.GetKey(i)
                            If (partname Is Nothing) Then Continue For

                            If Not StringIsNullOrEmpty(parts(partname)) Then
                                parts(partname).Trim()
                                If partname.StartsWith("edevice_") Then
                                    Dim e_ref As String = partname.Substring(8)
                                    energyDeviceRefs.Add(e_ref)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                    WebUIEnergyPage.SelectDeviceRefs(energyDeviceRefs)
                    pageCommands.Add("REFRESH", "TRUE")
                Case "set_usage_cost"
                    If parts("name") = "energy_y_usage" Then
                        If parts("value") = "True" Then
                            WebUIEnergyPage.Graph.YAxis = 0
                            WebUIEnergyPage.DisplayYAxis = "0"
                        Else
                            WebUIEnergyPage.Graph.YAxis = 1
                            WebUIEnergyPage.DisplayYAxis = "1"
                        End If
                        WebUIEnergyPage.YAxisChanged = True
                    End If
                    pageCommands.Add("REFRESH", "TRUE")

                Case "select_graph"
                    Dim strGRef As String = parts("graph")
                    WebUIEnergyPage.Graph = HSDBEnergy.GetGraph(Convert.ToInt32(strGRef))
                    pageCommands.Add("REFRESH", "TRUE")
            End Select
        Catch ex As Exception

        End Try


    End Sub

    Private Sub RunscriptPost(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As Specialized.NameValueCollection = Nothing
        Dim responds As String

        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")
        Try
            If action = "run_script_command" Then
                Dim strScr As String = parts("scriptcommand")
                strScr = strScr.Trim
                If strScr <> "" Then
                    If Not strScr.StartsWith("&") Then strScr = "&" & strScr
                    gLastCPScript = strScr
                    WriteMon("System", "Control Panel Immediate Script: " & gLastCPScript)

                    responds = TriggerRunScript(gLastCPScript, False, Enums.eTriggerType.OtherTrigger, "", False, _
                                                "Manual Script Command", state.UserName, state.UserRights)
                    divToUpdate.Add("response", responds)

                End If
            End If

        Catch ex As Exception

        End Try


    End Sub
#End Region

End Class
End Namespace
