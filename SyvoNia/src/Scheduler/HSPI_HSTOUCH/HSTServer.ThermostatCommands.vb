' Thermostat support for the HSTouch server. One function reads a thermostat's live values into a
' ThermostatInfo, caches it in ThermostatDataAr and pushes a THERMOSTATCHANGE message to clients
' for each matching entry in ThermostatSubscriptions. A command handler applies a client's
' pipe-delimited request to the thermostat's child features through CAPI control. Both start from
' a root device found with GetDeviceByRefLocal. The handler stops at the first failed step, logs
' it and answers the sender with its request id; ReplySuccess runs only when no step failed.
Option Strict Off
Option Explicit On
Imports System.Data.SQLite
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Web
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports SyvoNia
Imports Scheduler.Classes

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer


    ''' <summary>
    ''' Returns the refreshed ThermostatInfo, or Nothing when the device can't be found or any of
    ''' the six core readings throws. The result is also written into the shared cache and broadcast
    ''' to subscribers, so calling it has side effects beyond the return value.
    ''' </summary>
    Function ThermCommand_RefreshThermostatInfo(ByVal PlugInName As String, ByVal ThermostatNumber As Integer, ByVal SensorNumber As Integer) As ThermostatInfo
        Try
            WriteDebug("Refreshing thermostat info")
            Dim T_D As DeviceClass = Nothing
            Try
                ' PlugInName is a string handed to a reference lookup (Option Strict Off allows
                ' the implicit conversion). A lookup exception is swallowed, so a failed lookup
                ' and a missing device both end in the Nothing return below.
                T_D = GetDeviceByRefLocal(PlugInName)
            Catch ex As Exception
            End Try
            If T_D Is Nothing Then
                Return Nothing
            End If

            Dim TStatData As New ThermostatInfo
            TStatData.PluginName = PlugInName
            TStatData.ThermostatNumber = ThermostatNumber
            TStatData.SensorNumber = SensorNumber
            ' Each reading is preset to a sentinel before its call. For the core readings, a
            ' throwing call returns Nothing for the whole refresh, so the sentinel never leaves
            ' this function for those fields.
            TStatData.CurrentTemp = -999.999
            Try
                TStatData.CurrentTemp = GetTemp(T_D)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetTemp" & PlugInName)
                Return Nothing
            End Try
            TStatData.HeatSet = -999.999
            Try
                TStatData.HeatSet = GetHeatSet(T_D)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetHeatSet" & PlugInName)
                Return Nothing
            End Try

            TStatData.CoolSet = -999.999
            Try
                TStatData.CoolSet = GetCoolSet(T_D)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetCoolSet " & PlugInName)
                Return Nothing
            End Try
            TStatData.ModeSet = -999
            Try
                TStatData.ModeSet = GetModeSet(T_D)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetModeSet " & PlugInName)
                Return Nothing
            End Try

            TStatData.FanMode = -999
            Try
                TStatData.FanMode = GetFanMode(T_D)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetFanMode " & PlugInName)
                Return Nothing
            End Try

            TStatData.HoldMode = -999
            Try
                TStatData.HoldMode = GetHoldMode(T_D)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetHoldMode " & PlugInName)
                Return Nothing
            End Try

            TStatData.CurrentMode = -999
            Try
                TStatData.CurrentMode = GetCurrentMode(T_D)
            Catch ex As Exception
                WriteDebug("Error accessing thermostat plugin GetCurrentMode " & PlugInName)
                Return Nothing
            End Try

            ' CurrentFan and IsOperating are the only readings allowed to fail. On failure they
            ' keep -999 and False, and the refresh continues.
            TStatData.CurrentFan = -999
            Try
                TStatData.CurrentFan = GetCurrentFan(T_D)
            Catch ex As Exception
                WriteDebug("WARNING accessing thermostat plugin CurrentFan, may not be supported " & PlugInName)
            End Try

            TStatData.IsOperating = False
            Try
                TStatData.IsOperating = GetOperating(T_D)
            Catch ex As Exception
                WriteDebug("WARNING accessing thermostat plugin IsOperating, may not be supported " & PlugInName)
            End Try

            ' The cache key joins plug-in name, thermostat number and sensor number with "~". For
            ' example, "123~1~2" is plug-in "123", thermostat 1, sensor 2.
            TStatData.KeyValue = TStatData.PluginName & "~" & TStatData.ThermostatNumber & "~" & TStatData.SensorNumber
            Dim blnFound As Boolean = False
            ' Linear search of the cache. A matching key has its entry replaced in place, so the
            ' cache holds at most one entry per key that this method adds.
            For I = 0 To ThermostatDataAr.Count - 1
                Dim ts1 As ThermostatInfo = ThermostatDataAr(I)
                If ts1.KeyValue = TStatData.KeyValue Then
                    ThermostatDataAr(I) = TStatData
                    blnFound = True
                    Exit For
                End If
            Next
            ' A key seen for the first time is appended.
            If blnFound = False Then ThermostatDataAr.Add(TStatData)

            WriteDebug("THERMOSTAT Change detected")
            ' Subscriptions are matched on the same three fields as the cache key, compared field
            ' by field rather than through KeyValue. SendToClients is called once for each
            ' matching entry.
            For Each KV As System.Collections.DictionaryEntry In ThermostatSubscriptions
                Dim TSI As ThermostatSubscriptionItem = KV.Value
                If TSI.PluginName = TStatData.PluginName AndAlso TSI.ThermostatNumber = TStatData.ThermostatNumber AndAlso TSI.SensorNumber = TStatData.SensorNumber Then
                    ' Message layout: "THERMOSTATCHANGE|" followed by twelve fields separated by
                    ' Chr(3), in the order name, thermostat, sensor, temperature, heat set, cool
                    ' set, mode set, fan mode, hold mode, current mode, current fan, operating.
                    Dim sData As String = "THERMOSTATCHANGE|"
                    sData = sData & TStatData.PluginName & Chr(3)
                    sData = sData & TStatData.ThermostatNumber & Chr(3)
                    sData = sData & TStatData.SensorNumber & Chr(3)
                    sData = sData & TStatData.CurrentTemp.ToString & Chr(3)
                    sData = sData & TStatData.HeatSet.ToString & Chr(3)
                    sData = sData & TStatData.CoolSet.ToString & Chr(3)
                    sData = sData & TStatData.ModeSet.ToString & Chr(3)
                    sData = sData & TStatData.FanMode.ToString & Chr(3)
                    sData = sData & TStatData.HoldMode.ToString & Chr(3)
                    sData = sData & TStatData.CurrentMode.ToString & Chr(3)
                    sData = sData & TStatData.CurrentFan.ToString & Chr(3)
                    ' IsOperating is sent as the Boolean's text, "True" or "False", and ends the
                    ' field list without a trailing Chr(3).
                    sData = sData & TStatData.IsOperating.ToString
                    ' Chr(2) terminates the message, matching the terminator on the command
                    ' replies below.
                    HST_Server.SendToClients(sData & Chr(2))
                End If
            Next

            Return TStatData
        Catch ex As Exception
            ' Any other exception is logged to the monitor under the name GetThermostatInfo and
            ' yields Nothing, the same result as a failed reading.
            WriteMon("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Command_args.parms must carry at least eight "|" fields: root device reference, thermostat
    ''' id, sensor id, two setpoint values, mode, fan mode and hold mode. A negative value in fields
    ''' 3 to 7 leaves that feature unchanged.
    ''' </summary>
    Protected Sub ThermCommand_ThermostatCommand(ByVal Command_args As Command_Data)
        Try
            ' On a split failure dataArray becomes Nothing, and the client then gets the bare
            ' NOSTAT reply.
            Command_args.dataArray = Split(Command_args.parms, "|")
        Catch ex As Exception
            Command_args.dataArray = Nothing
        End Try
        Try
            If Command_args.dataArray Is Nothing Then
                Command_args.sender.SendData(Command_args.id & "|NOSTAT" & Chr(2))
                Exit Sub
            End If
            ' Extra fields beyond the eighth are ignored; fewer than eight rejects the whole
            ' command before any device is touched.
            If Command_args.dataArray.Length < 8 Then
                WriteMon("HSTouch Server Error", "(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
            Command_args.sRet = ""

            Dim tID As Integer = -1
            Dim sID As Integer = -1
            ' CInt throws on non-numeric text. That is caught by the outer handler and reported as
            ' error (12), not by the checks below.
            Dim PlugName As Integer = CInt(Command_args.dataArray(0))
            If PlugName <= 0 Then
                WriteMon("HSTouch Server Error", "(11-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(11-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device." & Chr(2))
                Exit Sub
            End If
            ' T_Dev1 is the root device. Every change below finds its target feature among this
            ' device's children.
            Dim T_Dev1 As DeviceClass = GetDeviceByRefLocal(PlugName)
            If T_Dev1 Is Nothing Then
                WriteMon("HSTouch Server Error", "(2-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(2-PlugName) ThermostatCommand was provided with a bad reference number for thermostat root device." & Chr(2))
                Exit Sub
            End If

            ' Both ids must be at least 1 or the command is rejected. Beyond that check, this
            ' method does not use them.
            tID = GetStringNumber(Command_args.dataArray(1))
            sID = GetStringNumber(Command_args.dataArray(2))

            If tID < 1 Or sID < 1 Then
                WriteMon("HSTouch Server Error", "(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
                Command_args.sender.SendData(Command_args.id & "|(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
            ' RetErr is tested as a Boolean, so any nonzero value counts as failure. Each failing
            ' step exits at once, so RetErr is still 0 when each later step begins.
            Dim RetErr As Integer = 0
            Dim T_Dev As DeviceClass

            ' Field 3 is stored in CoolSetpoint but is sent to the HeatingSetpoint child feature,
            ' and its failure is reported as the heat setpoint. A parse exception becomes -1,
            ' which skips the step.
            Dim CoolSetpoint As Double
            Try
                CoolSetpoint = GetStringDouble(Command_args.dataArray(3))
            Catch
                CoolSetpoint = -1
            End Try
            If CoolSetpoint >= 0 Then
                Try
                    ' If the root has no such child, nothing is sent and no error is raised, so
                    ' the command moves on silently to the next field.
                    T_Dev = GetThermChildDevice(T_Dev1, EFeatureType.Thermostat, EThermostatControlFeatureSubType.HeatingSetpoint, CType(-1, EThermostatStatusFeatureSubType))
                    If T_Dev IsNot Nothing Then
                        Dim tCC As New CAPIControl(T_Dev.Ref(Nothing))
                        Dim VP As VSVGPairs.VSPair
                        ' The control pair for value 20 is looked up first, then the pair for
                        ' value 50 if that one is absent. Its range bounds the setpoint.
                        VP = hsiface.DeviceVSP_Get(CInt(T_Dev.Ref(Nothing)), 20, ePairStatusControl.Control)
                        If VP Is Nothing Then VP = hsiface.DeviceVSP_Get(CInt(T_Dev.Ref(Nothing)), 50, ePairStatusControl.Control)
                        If VP IsNot Nothing Then
                            ' The requested value is clamped into the pair's range. For example,
                            ' with a range of 40 to 90, a request of 95 becomes 90 and a request
                            ' of 30 becomes 40. Without a pair, the value is sent unclamped.
                            If CoolSetpoint < VP.RangeStart Then CoolSetpoint = VP.RangeStart
                            If CoolSetpoint > VP.RangeEnd Then CoolSetpoint = VP.RangeEnd
                        End If
                        tCC.ControlValue = CoolSetpoint
                        ' Anything other than All_Success from the CAPI handler counts as failure,
                        ' including a partial success.
                        If hsiface.CAPIControlHandler(tCC) <> CAPIControlResponse.All_Success Then
                            RetErr = -1
                        End If
                    End If
                Catch ex As Exception
                    RetErr = -1
                End Try
                ' Changes already applied are not rolled back. A failure here leaves nothing
                ' changed, but a failure in a later step keeps the earlier changes.
                If RetErr Then
                    WriteMon("HSTouch Server Error", "(7) ThermostatCommand setting the heat setpoint failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(7) ThermostatCommand setting the heat setpoint failed." & Chr(2))
                    Exit Sub
                End If
            End If
            ' Field 4 is stored in HeatSetpoint but is sent to the CoolingSetpoint child feature,
            ' with the same lookup, clamping and failure handling as the step above.
            Dim HeatSetpoint As Double
            Try
                HeatSetpoint = GetStringDouble(Command_args.dataArray(4))
            Catch
                HeatSetpoint = -1
            End Try
            If HeatSetpoint >= 0 Then
                Try
                    T_Dev = GetThermChildDevice(T_Dev1, EFeatureType.Thermostat, EThermostatControlFeatureSubType.CoolingSetpoint, CType(-1, EThermostatStatusFeatureSubType))
                    If T_Dev IsNot Nothing Then
                        Dim tCC As New CAPIControl(T_Dev.Ref(Nothing))
                        Dim VP As VSVGPairs.VSPair
                        VP = hsiface.DeviceVSP_Get(CInt(T_Dev.Ref(Nothing)), 20, ePairStatusControl.Control)
                        If VP Is Nothing Then VP = hsiface.DeviceVSP_Get(CInt(T_Dev.Ref(Nothing)), 50, ePairStatusControl.Control)
                        If VP IsNot Nothing Then
                            If HeatSetpoint < VP.RangeStart Then HeatSetpoint = VP.RangeStart
                            If HeatSetpoint > VP.RangeEnd Then HeatSetpoint = VP.RangeEnd
                        End If
                        tCC.ControlValue = HeatSetpoint
                        If hsiface.CAPIControlHandler(tCC) <> CAPIControlResponse.All_Success Then
                            RetErr = -1
                        End If
                    End If
                Catch ex As Exception
                    RetErr = -1
                End Try
                If RetErr Then
                    WriteMon("HSTouch Server Error", "(8) ThermostatCommand setting the cool setpoint failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(8) ThermostatCommand setting the cool setpoint failed." & Chr(2))
                    Exit Sub
                End If
            End If
            ' Mode, fan mode and hold mode are whole numbers sent as the raw control value. Unlike
            ' the setpoints, they are not checked against any control pair's range.
            Dim Mode As Integer
            Try
                Mode = GetStringNumber(Command_args.dataArray(5))
            Catch
                Mode = -1
            End Try
            ' Zero is a valid mode and is sent; only negative values or parse failures skip the
            ' step.
            If Mode >= 0 Then
                Try
                    T_Dev = GetThermChildDevice(T_Dev1, EFeatureType.Thermostat, EThermostatControlFeatureSubType.Mode, CType(-1, EThermostatStatusFeatureSubType))
                    If T_Dev IsNot Nothing Then
                        Dim tCC As New CAPIControl(T_Dev.Ref(Nothing))
                        tCC.ControlValue = Mode
                        If hsiface.CAPIControlHandler(tCC) <> CAPIControlResponse.All_Success Then
                            RetErr = -1
                        End If
                    End If
                Catch ex As Exception
                    RetErr = -1
                End Try
                If RetErr Then
                    WriteMon("HSTouch Server Error", "(9) ThermostatCommand setting the mode failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(9) ThermostatCommand setting the mode failed." & Chr(2))
                    Exit Sub
                End If
            End If
            Dim FanMode As Integer
            Try
                FanMode = GetStringNumber(Command_args.dataArray(6))
            Catch
                FanMode = -1
            End Try
            ' Same pattern for fan mode (field 6); a failure reports error (10) and stops before
            ' hold mode is tried.
            If FanMode >= 0 Then
                Try
                    T_Dev = GetThermChildDevice(T_Dev1, EFeatureType.Thermostat, EThermostatControlFeatureSubType.FanMode, CType(-1, EThermostatStatusFeatureSubType))
                    If T_Dev IsNot Nothing Then
                        Dim tCC As New CAPIControl(T_Dev.Ref(Nothing))
                        tCC.ControlValue = FanMode
                        If hsiface.CAPIControlHandler(tCC) <> CAPIControlResponse.All_Success Then
                            RetErr = -1
                        End If
                    End If
                Catch ex As Exception
                    RetErr = -1
                End Try
                If RetErr Then
                    WriteMon("HSTouch Server Error", "(10) ThermostatCommand setting the fan mode failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(10) ThermostatCommand setting the fan mode failed." & Chr(2))
                    Exit Sub
                End If
            End If
            Dim HoldMode As Integer
            Try
                HoldMode = GetStringNumber(Command_args.dataArray(7))
            Catch
                HoldMode = -1
            End Try
            ' Hold mode (field 7) is the last step, so its failure leaves both setpoints, the mode
            ' and the fan mode already applied if they were requested.
            If HoldMode >= 0 Then
                Try
                    T_Dev = GetThermChildDevice(T_Dev1, EFeatureType.Thermostat, EThermostatControlFeatureSubType.HoldMode, CType(-1, EThermostatStatusFeatureSubType))
                    If T_Dev IsNot Nothing Then
                        Dim tCC As New CAPIControl(T_Dev.Ref(Nothing))
                        tCC.ControlValue = HoldMode
                        If hsiface.CAPIControlHandler(tCC) <> CAPIControlResponse.All_Success Then
                            RetErr = -1
                        End If
                    End If
                Catch ex As Exception
                    RetErr = -1
                End Try
                If RetErr Then
                    WriteMon("HSTouch Server Error", "(11) ThermostatCommand setting the hold mode failed.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Command_args.sender.SendData(Command_args.id & "|(11) ThermostatCommand setting the hold mode failed." & Chr(2))
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            ' Unexpected exceptions, such as a non-numeric root reference, are logged with their
            ' message. The client only gets a generic (12) reply pointing to the HomeSeer log.
            WriteMon("HSTouch Server Error", "(12) ThermostatCommand failed - unhandled exception: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Command_args.sender.SendData(Command_args.id & "|(12) ThermostatCommand failed - see the HomeSeer log for more information." & Chr(2))
            Exit Sub
        End Try
        ' Reached only when no step exited early. That includes the case where no fields were
        ' applied because all were negative or their child features were missing.
        ReplySuccess(Command_args)
    End Sub

End Class
End Namespace
