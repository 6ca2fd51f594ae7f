' Applies control commands posted from the device page and resets the per-session display-priority
' edit list. ResetDevicePriorityTemp finds the device in the session's list and rebuilds its
' temporary priority list from the saved one. ControlDeviceLocal checks user access first. It then
' tries these paths in order: a thermostat setpoint step, a CAPI control picked by index whose
' value comes from the posted fields according to control type, and a plain posted value sent to
' the device. Control-handler failures are written to the monitor, and any other exception asks
' the page to refresh.
Imports System.Web
Imports Scheduler
Imports System.Web.UI
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports System.Web.UI.HtmlControls
Imports Scheduler.clsJQuery
Imports Scheduler.clsJQuery.jqButton
Imports Scheduler.clsJQuery.jqDateTimePicker
Imports Scheduler.clsJQuery.jqTextBox
Imports Scheduler.clsJQuery.jqCheckBox
Imports Scheduler.clsJQuery.jqRadioButton
Imports Scheduler.clsJQuery.jqSlider
Imports Scheduler.clsJQuery.jqDropList
Imports Scheduler.PageBuilder
Imports <xmlns:ns="uuid:D14B0533-B828-49e7-9F11-ADC72172F663">
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports Scheduler.Classes
Imports Scheduler.Users
Imports Scheduler.Classes.Model.Devices
Imports Scheduler.Classes.View.Devices
Imports Scheduler.Extensions.ModelExtensions
Imports HomeSeer.Source
Imports Scheduler.Extensions
Imports Scheduler.JqueryExtensions
Imports Scheduler.Util

Namespace SyvoNia
    Partial Public Class Web_UI_BootstrapDefault
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

        ' UI STUFF
        ''' <summary>
        ''' Rebuilds DisplayPriorityTemp for the device with this ref as a fresh copy of
        ''' DisplayPriority, keeping only Ref and DisplayType, so later edits to the temp list leave
        ''' the saved cards untouched.
        ''' </summary>
        Private Sub ResetDevicePriorityTemp(ref As Integer, session_storage As String)
            'have to reset this so the list is clean when we got back to the device page
            'otherwise when we call add_controls_html it blows up
            Try
                ' Scans the session's devices and stops at the first one whose Ref matches. If no
                ' device matches, nothing changes. Any exception, such as an unknown session key,
                ' is caught and ignored.
                For Each device In Functions.SessionsList(session_storage).Devices
                    If device.Ref = ref Then
                        ' The temp list is replaced before the null check. A device with no saved
                        ' priorities therefore ends up with an empty temp list rather than
                        ' Nothing.
                        device.DisplayPriorityTemp = New List(Of FeatureDisplayPriorityCard)
                        If device.DisplayPriority Is Nothing Then
                            Exit For
                        End If
                        For Each dp In device.DisplayPriority
                            ' Only Ref and DisplayType are copied into each new card. Every other
                            ' field of the card keeps its default value.
                            Dim tmp As New FeatureDisplayPriorityCard
                            tmp.Ref = dp.Ref
                            tmp.DisplayType = dp.DisplayType
                            device.DisplayPriorityTemp.Add(tmp)
                        Next
                        Exit For
                    End If
                Next
            Catch ex As Exception
            End Try
        End Sub


        ''' <summary>
        ''' Only state.UserName is read from state. The posted parts decide which of the three
        ''' control paths runs, and at most one of them sends a command.
        ''' </summary>
        Private Sub ControlDeviceLocal(ByRef state As StateObject, ByVal ref As Integer, ByVal parts As System.Collections.Specialized.NameValueCollection, session_storage As String)
            'this is an ultra-specific control routine originally designed for spoken speaning commands
            'for the current device on the page to control it
            Try
                Dim newvalue As Double
                ' Administrators and users with CONTROL page access get through. Anyone else gets
                ' a warning popup and nothing is controlled.
                If Not CheckUserAccess(USER_ADMIN, state.UserName) AndAlso Not CheckUserPageAccess(state.UserName, ePAGE_ACCESS.CONTROL) Then
                    pageCommands.Add("popwarningmessage", "User does Not have control access, enable it In setup, users tab.")
                    Exit Sub
                End If
                If parts("action_thermostat") IsNot Nothing Then
                    Dim retval As CAPI.CAPIControlResponse
                    Dim tempcapi As CAPI.CAPIControl = Nothing
                    Dim thermchilddevice As DeviceClass = Nothing
                    ' Each action pair maps to one setpoint subtype of the thermostat. An
                    ' unrecognised action leaves thermchilddevice and tempcapi as Nothing, so
                    ' control falls through to the ccindex path.
                    Select Case parts("action_thermostat")
                        Case "heatup", "heatdown"
                            thermchilddevice = HST_Server.GetThermChildDevice(GetDeviceByRef(ref), EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.SetpointHeat, -1)
                        Case "coolup", "cooldown"
                            thermchilddevice = HST_Server.GetThermChildDevice(GetDeviceByRef(ref), EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.SetpointCool, -1)
                        Case "autochangeup", "autochangedown"
                            thermchilddevice = HST_Server.GetThermChildDevice(GetDeviceByRef(ref), EFeatureType.ThermostatControl, EThermostatControlFeatureSubType.SetpointAuto, -1)
                    End Select
                    If IsNothing(thermchilddevice) = False Then
                        Dim hsFeature As HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(thermchilddevice)
                        Dim cCapiControls As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(thermchilddevice, True)
                        Dim feature_control As StatusControl = Nothing
                        ' The child's first CAPI control carries the command, and its ControlValue
                        ' is overwritten below. If the child has no controls, this throws and the
                        ' outer catch requests a refresh.
                        tempcapi = cCapiControls.Item(0)
                        If parts("action_thermostat").EndsWith("up") Then
                            ' Any action not starting with "heat", including the autochange
                            ' actions, looks up the cool-setpoint control use.
                            Dim upUse As EControlUse = If(parts("action_thermostat").StartsWith("heat"), EControlUse.ThermostatHeatSetpointUp, EControlUse.ThermostatCoolSetpointUp)
                            If Not hsFeature Is Nothing AndAlso hsFeature.HasControlForUse(upUse) Then feature_control = hsFeature.GetFirstControlForUse(upUse)
                            If Not feature_control Is Nothing Then
                                tempcapi.ControlValue = feature_control.TargetValue
                            Else
                                ' With no matching up control, the setpoint is stepped by one from
                                ' its current value, for example 70 becomes 71.
                                tempcapi.ControlValue = thermchilddevice.HSdevValue + 1
                            End If
                        Else
                            Dim downUse As EControlUse = If(parts("action_thermostat").StartsWith("heat"), EControlUse.ThermostatHeatSetpointDown, EControlUse.ThermostatCoolSetpointDown)
                            If Not hsFeature Is Nothing AndAlso hsFeature.HasControlForUse(downUse) Then feature_control = hsFeature.GetFirstControlForUse(downUse)
                            If Not feature_control Is Nothing Then
                                tempcapi.ControlValue = feature_control.TargetValue
                            Else
                                tempcapi.ControlValue = thermchilddevice.HSdevValue - 1
                            End If
                        End If
                    End If
                    ' Returning here stops a thermostat request from also running the ccindex or
                    ' plain-value paths below.
                    If Not tempcapi Is Nothing Then
                        retval = CAPICode.CAPIControlHandler(tempcapi)
                        If retval <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                            WriteMon("Error", "CAPIControlHandler reports a failure To carry out a control command(aa) - see the log For more information.", "", 0, "HomeSeer", 0, True, 0, 0)
                        End If
                        Exit Sub
                    End If
                End If
                Dim ccindex As String = parts("ccindex")
                ' Handle the newer CAPI control values
                If (ccindex IsNot Nothing) Then
                    ' A non-numeric ccindex throws here and is handled by the outer catch, which
                    ' requests a page refresh.
                    Dim index As Integer = Convert.ToInt32(ccindex)
                    Dim capiControl As CAPI.CAPIControl = Nothing
                    Dim errFlag As Boolean = False
                    Try
                        ' A failed lookup is swallowed and leaves capiControl as Nothing, so
                        ' nothing is sent.
                        capiControl = CAPICode.CAPIGetControlByRefAndIndex(ref, index)
                    Catch ex As Exception
                    End Try
                    If capiControl IsNot Nothing Then
                        ' Assign a value to the control object
                        If (capiControl.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker) Then
                            Dim control_string As String = parts("color")
                            ' The colour value is trimmed to its first comma-separated part with
                            ' any leading "#" removed. For example, "#A1B2C3,extra" becomes
                            ' "A1B2C3".
                            If control_string.Contains(",") Then
                                control_string = control_string.Split(","c)(0)
                            End If
                            If control_string.StartsWith("#") Then
                                control_string = control_string.Substring(1)
                            End If
                            capiControl.ControlString = control_string
                        ElseIf (capiControl.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_Number) Then
                            Try
                                capiControl.ControlValue = Convert.ToDouble(parts("textvalue"))
                            Catch ex As Exception
                                'target was a double but user entered something that couldn't be converted
                                errFlag = True
                                ' The bad entry is not sent. errFlag skips the control handler
                                ' call below.
                                capiControl.ControlValue = 0
                            End Try
                        ElseIf (capiControl.ControlType = HomeSeerAPI.Enums.CAPIControlType.TextBox_String) Then 'text area and texbox string
                            capiControl.ControlString = parts("textvalue")
                        Else
                            ' Range inputs post their value as new_value, and other inputs post it
                            ' as value. If value is absent, ControlValue keeps whatever the lookup
                            ' returned.
                            If parts("type") IsNot Nothing AndAlso parts("type") = "range" Then
                                Dim tmpint As Double = Convert.ToDouble(parts("new_value"))
                                capiControl.ControlValue = tmpint
                            Else
                                If parts("value") IsNot Nothing Then
                                    capiControl.ControlValue = Convert.ToDouble(parts("value"))
                                End If
                            End If
                        End If
                        If errFlag = False Then
                            Dim cc_response As CAPI.CAPIControlResponse = CAPICode.CAPIControlHandler(capiControl)
                            If cc_response <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                WriteMon("Error", "CAPIControlHandler reports a failure To carry out a control command(aa) - see the log For more information.", "", 0, "HomeSeer", 0, True, 0, 0)
                            End If
                        End If
                    End If
                Else
                    ' This fallback runs only when no ccindex was posted. It needs a non-empty
                    ' value and a non-zero ref, and GetDeviceCAPIControlMatch picks the device
                    ' control that matches the number.
                    If Not StringIsNullOrEmpty(parts("value")) Then
                        newvalue = Convert.ToDouble(parts("value"))
                        If ref <> 0 Then
                            Exec.ControlDevice(GetDeviceCAPIControlMatch(GetDeviceByRef(ref), newvalue), True)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any uncaught error, such as a failed numeric conversion, asks the page to
                ' refresh and logs the message to the console.
                pageCommands.Add("REFRESH", "True")
                Console.WriteLine("Error In postBackProc For Default page: " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
