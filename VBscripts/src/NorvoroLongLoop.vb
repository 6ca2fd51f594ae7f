Imports HomeSeer
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports Scheduler
Imports tenGlobalMethods


Friend Class NorvoroLongLoop


    Public Sub Main(ByVal Parms As Object)
        Dim DarkLoc As Boolean
        ' Only the time-of-day parts are compared, so dark means before today's sunrise time or
        ' after today's sunset time.
        DarkLoc = (Now.TimeOfDay < CDate(hs.Sunrise).TimeOfDay) Or (Now.TimeOfDay > CDate(hs.Sunset).TimeOfDay)
        Dim BasementPlants As Integer = ten.GetFeatureRefByFullname(hs, "Basement Plants")
        Dim CapiRequest As CAPI.CAPIControl
        Dim CapiResponse As CAPI.CAPIControlResponse
        ' Every run while dark sends Off to the Basement Plants feature again; this code never
        ' turns them on.
        If DarkLoc Then
            CapiRequest = hs.CAPIGetSingleControl(BasementPlants, True, "Off") 'DarkLoc
            CapiResponse = hs.CAPIControlHandler(CapiRequest)
        End If


        ' Each check below acts only when the value is above 0 and DeviceTimeByName exceeds that
        ' device's own limit, e.g. 15 here and 45 for the next fan; ControlDevice resolves the
        ' name and sends the control.
        If hs.DeviceValueByName("Master Bath Fan") > 0 Then
            If hs.DeviceTimeByName("Master Bath Fan") > 15 Then ' Fan On to long
                ControlDevice("Master Bath Fan", "Off")
            End If
        End If

        If hs.DeviceValueByName("J and J Bath Ceiling Fan") > 0 Then
            If hs.DeviceTimeByName("J and J Bath Ceiling Fan") > 45 Then ' Fan On to long
                ControlDevice("J and J Bath Ceiling Fan", "Off")
            End If
        End If

        If hs.DeviceValueByName("J and J Bath Ceiling Heat") > 0 Then
            If hs.DeviceTimeByName("J and J Bath Ceiling Heat") > 15 Then ' Fan On to long
                ControlDevice("J and J Bath Ceiling Heat", "Off")
            End If
        End If

        If hs.DeviceValueByName("Bsmt Bath Ceiling Fan") > 0 Then
            If hs.DeviceTimeByName("Bsmt Bath Ceiling Fan") > 15 Then ' Fan On to long
                ControlDevice("Bsmt Bath Ceiling Fan", "Off")
            End If
        End If

        If hs.DeviceValueByName("Bsmt Bath Ceiling Heat") > 0 Then
            If hs.DeviceTimeByName("Bsmt Bath Ceiling Heat") > 15 Then ' Fan On to long
                ControlDevice("Bsmt Bath Ceiling Heat", "Off")
            End If
        End If

        If hs.DeviceValueByName("Guest Bathroom Fan") > 0 Then
            If hs.DeviceTimeByName("Guest Bathroom Fan") > 15 Then ' Fan On to long
                ControlDevice("Guest Bathroom Fan", "Off")
            End If
        End If

        If hs.DeviceValueByName("Guest Bathroom Ceiling Light") > 0 Then
            If hs.DeviceTimeByName("Guest Bathroom Ceiling Light") > 10 Then ' Light On too long
                ControlDevice("Guest Bathroom Ceiling Light", "Off")
            End If
        End If

        If hs.DeviceValueByName("Bsmt Bedroom Bath Center SW") > 0 Then
            If hs.DeviceTimeByName("Bsmt Bedroom Bath Center SW") > 20 Then ' Light On too long
                ControlDevice("Bsmt Bedroom Bath Center SW", "Off")
            End If
        End If

        ' The same fan is checked again by feature ref: only a value of exactly 100 counts, the
        ' limit is 20, and Off is sent as value 0 rather than as a named control.
        Dim JJfanref As Integer = ten.GetFeatureRefByFullname(hs, "J and J Bath Ceiling Fan")
        If (hs.DeviceValue(JJfanref)) = 100 Then
            If hs.DeviceTime(JJfanref) > 20 Then
                valbedex.SendControlForFeatureByValue(JJfanref, 0)
            End If
        End If

        ' This ref is the bathroom temperature feature found by root and feature name; both
        ' TempBathroom and LightLastChanged are read from it.
        Dim MasterBathFanFeatureRef As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Motion Mstr Bath", "JowiHue JowiHue Motion Mstr Bath Temperature")
        Dim TempFeatureRef As Integer = ten.GetFeatureRefByFullname(hs, "tenPlugin tenWeatherflowUDP RootDevice", "tenPlugin tenWeatherflowUDP Temperature")

        ' Master Bath Floor Heating ---------------------------------------
        Dim BathFloorFeatureRef As Integer = ten.GetFeatureRefByFullname(hs, "Master Bath Floor")
        Dim BathFloorOverrideRef As Integer = ten.GetFeatureRefByFullname(hs, "Virtual Virtual VirtualDevicesRoot", "Virtual Virtual BathFloorOverride")
        Dim ForceFlag As Boolean = False

        Dim TempOutside As Double = CDbl(valbedex.GetPropertyByRef(TempFeatureRef, Devices.EProperty.Value))
        Dim TempBathroom As Double = CDbl(valbedex.GetPropertyByRef(MasterBathFanFeatureRef, Devices.EProperty.Value))
        Dim LightsOn As Boolean = False
        Dim LightLastChanged As Integer = hs.DeviceTime(MasterBathFanFeatureRef)
        Dim ManualOverrideLastChanged As Integer = hs.DeviceTime(BathFloorOverrideRef)
        Dim WebForceFlag As Boolean = False
        Dim BathFloorStatus As String = hs.DeviceVSP_GetStatus(BathFloorFeatureRef, hs.DeviceValue(BathFloorFeatureRef), ePairStatusControl.Status)
        Dim ManualOverrideStatus As String = hs.CAPIGetStatus(BathFloorOverrideRef).Status.ToString
        Dim DehumLockout As Boolean = False

        Dim OwnerOccupied As Boolean
        ' OwnerOccupied is true only when the HouseOccupied value is exactly 1; any other value
        ' counts as unoccupied.
        If ((hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual HouseOccupied"))) = 1) Then
            OwnerOccupied = True
        Else
            OwnerOccupied = False
        End If
        ' An override changed less than 240 ago by DeviceTime wins: the floor gets On only for
        ' status "ForceON" and Off for any other status, and the method exits so the temperature
        ' rules are skipped.
        If ManualOverrideLastChanged < 240 Then
            valbedex.WriteLog(Logging.ELogType.Info, "Wall Switch Override Active", "NorvoroLongLoop")
            If ManualOverrideStatus = "ForceON" Then
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "On"))
            Else
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "Off"))
            End If
            Exit Sub
        End If
        ' If the temperature feature has not changed for over 60 (the log calls these minutes) the
        ' reading is treated as stale and the floor follows outside temperature: e.g. 35 sends On,
        ' 40 or more sends Off.
        If LightLastChanged > 60 Then ' Does not report temp if bathroom vents off
            hs.WriteLogEx("LongLoop", "Master Bath Temperature last updated " & LightLastChanged.ToString & " minutes ago", "#FF0000")
            If TempOutside < 40 Then
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "On"))
            Else
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "Off"))
            End If
        Else
            ' With a fresh reading there is a dead band: below 70 turns On only when occupied,
            ' above 75 turns Off, and 70 to 75 sends nothing, so the floor keeps its state; 68
            ' while unoccupied also sends nothing.
            If TempBathroom < 70 Then ' Under normal operations
                If OwnerOccupied Then
                    hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "On"))
                End If
            End If ' Turn on is OwnerOccupied and under 70
            If TempBathroom > 75 Then
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Master Bath Floor"), True, "Off"))
            End If
        End If
    End Sub


    ''' <summary>
    ''' A negative ref or an action with no matching control is logged and nothing is sent; the
    ''' handler's response is not examined.
    ''' </summary>
    Private Sub ControlDevice(ByVal DeviceName As String, ByVal DeviceAction As String)
        Dim Ref As Integer = hs.GetDeviceRefByName(DeviceName)
        Dim CapiRequest As CAPI.CAPIControl
        Dim CapiResponse As CAPI.CAPIControlResponse

        If Ref < 0 Then
            hs.WriteLog("ControlDevice", "Error, Could Not Get Device Reference for: " & DeviceName)
            Exit Sub
        End If

        CapiRequest = hs.CAPIGetSingleControl(Ref, True, DeviceAction)
        If IsNothing(CapiRequest) Then
            hs.WriteLog("ControlDevice", "Error, Could Not Find Action: " & DeviceAction & "     for Device: " & DeviceName)
            Exit Sub
        End If

        CapiResponse = hs.CAPIControlHandler(CapiRequest)

    End Sub

End Class
