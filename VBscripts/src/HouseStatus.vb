' Builds one spoken status sentence for the house. The sentence starts with the text of the alarm
' area's arming status. It then reads many devices by name and appends a short phrase for each
' group that is in a notable state. Each group adds at most one phrase however many of its devices
' match, and phrases appear in the fixed order of the checks below. VB's Or evaluates every
' operand, so each device in a group is looked up and read on every run, even after one has
' already matched. Main makes the same call with a fixed argument and discards the text, and
' AlexaRequest ignores its argument.
Imports System.Text
Imports Scheduler
Imports HSCF.Scheduler

Class HouseStatus

    Public Sub Main(Parms As Object)
        ' The returned sentence is dropped here. Only a caller that invokes AlexaRequest itself
        ' gets the text.
        Dim rc As String = AlexaRequest("dummy")

    End Sub

    Public Function AlexaRequest(Parms As String) As String

        ' Every phrase below begins with its own commas, so each one continues the sentence that
        ' the alarm status starts. The number of commas differs between groups and is kept exactly
        ' as written.
        Dim sb As New StringBuilder
        hs.WriteLog("HouseStatus", "script started")

        '' Check Alarm
        sb.Append("the house alarm is set to " & hs.CAPIGetStatus(hs.GetDeviceRefByName("Elk M1 Area Status UltraM1G3 Plugin AreaStatus 01 [Area 1 Arming Status]")).Status)

        '' Check vents
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main NCNTR (On/Off/Dim)")) > 5 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main SWEST (On/Off/Dim)")) > 5 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main NWEST (On/Off/Dim)")) > 5 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main NEAST (On/Off/Dim)")) > 5 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Main SEAST (On/Off/Dim)")) > 5 Then
            ' A vent counts as open only above 5. For example, one main vent at 6 and the rest at
            ' 0 adds this phrase once. A vent at exactly 5 is treated as closed.
            sb.Append(",, , a basement main ceiling vent is open")
        End If

        ' The three bedroom vents use the same above-5 threshold as the main vents.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Bdrm EAST (On/Off/Dim)")) > 5 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Bdrm WEST (On/Off/Dim)")) > 5 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Bdrm BATH (On/Off/Dim)")) > 5 Then
            sb.Append(",, , a basement bedroom ceiling vent is open")
        End If

        ' Only the two sewing room vents are checked here. Their names must match the device names
        ' exactly, spacing included.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Sewing WEST  (On/Off/Dim)")) > 5 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Vent Sewing EAST (On/Off/Dim)")) > 5 Then
            sb.Append(",, , a basement sewing room ceiling vent is open")
        End If

        '' Check Doors
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Door Stor East Open/Close")) <> 0 Then
            ' For the door sensors, any nonzero value is reported as open.
            sb.Append(",, , basement storage door east is open")
        End If

        ' Each door is looked up under its own device name, so the west door gets its own phrase,
        ' separate from the east door.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Door Stor West")) <> 0 Then
            sb.Append(",, , basement storage door west is open")
        End If

        ' The cedar closet door is checked and reported separately from the two storage doors.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("JowiHue JowiHue Door Cedar Closet Open/Close")) <> 0 Then
            sb.Append(",, , basement cedar closet door is open")
        End If

        '' Check lights
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom West Lamp")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom N Bed Lamp")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom S Bed Lamp")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Bath Shower")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Closet")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Bdrm Ceiling Wes")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Bsmt Bedroom Bdrm Bed South")) <> 0 Then
            ' For lights, any nonzero value counts as on, dim levels included. For example, a lamp
            ' dimmed to 30 is still reported.
            sb.Append(", , a basement bedroom light is on")
        End If

        ' The three storage ceiling lights share one phrase.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stor W Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stor Ctr Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stor SE Ceiling")) <> 0 Then
            sb.Append(", a basement storage area light is on")
        End If

        ' Either the desk light or the ceiling light alone is enough to add the office phrase.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Office Desk")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Office Ceiling")) <> 0 Then
            sb.Append(", an office light is on")
        End If

        ' All ten kitchen loads are reported as a single "kitchen light" phrase. The sentence does
        ' not say which one is on.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Kitchen Table")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Passthrough")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen East Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Island Pendants")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Passthrough Cab")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Counter Pucks")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Top Pucks")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Cooking Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Sink Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Kitchen Stove Ceiling")) <> 0 Then
            sb.Append(", a kitchen light is on")
        End If

        ' The main basement room group is separate from the basement bedroom and storage groups.
        ' Any one of them can add a phrase without the others.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Main Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement South Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Stairs")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Game Table")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Bar Lights")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Hallway Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement Closet Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Basement East Ceiling")) <> 0 Then
            sb.Append(", a basement main room light is on")
        End If

        ' Any of the three lower deck lights adds the phrase once.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Outside Lower Deck Cntr")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Outside Lower Deck West")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Outside Lower Deck East")) <> 0 Then
            sb.Append(", a lower deck light is On")
        End If

        ' Both channels of the left deck switch are reported as heaters, not lights.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Left Switch - Ch 1")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Left Switch - Ch 2")) <> 0 Then
            sb.Append(", a deck heater is on")
        End If

        ' Only channel 1 of the right switch means the fans. Its channel 2 is checked with the
        ' lights below.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Right Switch - Ch 1")) <> 0 Then
            sb.Append(", the deck fans are on")
        End If

        ' Deck lights are the two middle-switch channels plus channel 2 of the right switch. So
        ' the right switch can add both a fan phrase and a light phrase.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Middle Switch - Ch 1")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Middle Switch - Ch 2")) <> 0 Or
                hs.DeviceValueEx(hs.GetDeviceRefByName("Deck Right Switch - Ch 2")) <> 0 Then
            sb.Append(", a deck light is on")
        End If

        ' The night light is reported apart from the vanity and ceiling lights, so it never
        ' triggers the "a jack and jill bathroom light" phrase.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Night Light")) <> 0 Then
            sb.Append(", jack and jill bathroom night light is on")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Vanity Light")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Ceiling Light")) <> 0 Then
            sb.Append(", a jack and jill bathroom light is on")
        End If

        ' Ceiling heat and the ceiling fan below each get their own phrase, independent of the
        ' lights.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Ceiling Heat")) <> 0 Then
            sb.Append(", jack and jill bathroom ceiling heat is on")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("J and J Bath Ceiling Fan")) <> 0 Then
            sb.Append(", jack and jill bathroom ceiling fan is on")
        End If

        ' The middle bedroom lamps and ceiling light share one phrase. The fan is reported
        ' separately below.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Middle Bedroom Lamps")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Middle Bedroom Ceiling Light")) <> 0 Then
            sb.Append(", a middle bedroom light is on")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Middle Bedroom Ceiling Fan")) <> 0 Then
            sb.Append(", the middle bedroom fan is on")
        End If

        ' All nine master bath light devices share one phrase. The fan and floor heat are reported
        ' separately.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath MRT Counter")) <> 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Ceiling")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Tub")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Outside Shower")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Shower")) <> 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Toilet Light")) <> 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath MRT Vanity")) <> 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Accent Light")) <> 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath NORVORO Vanity")) <> 0 Then
            sb.Append(", a master bath light is on")
        End If


        If hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Fan")) <> 0 Then
            sb.Append(", master bath ceiling fan is on")
        End If

        ' The two ceiling fans and the fireplace are counted together with the lamps here. Any one
        ' of them is reported as "a great room light".
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room East Ceiling Fan")) <> 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room West Ceiling Fan")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room Lamps")) <> 0 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Great Room Fire Place")) <> 0 Then
            sb.Append(", a great room light is on")
        End If

        ' Only the single garage ceiling device is checked for the garage light.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Garage Garage Ceiling")) <> 0 Then
            sb.Append(", ' the garage light is on")
        End If

        '' Check Garage Door
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Zone UltraM1G3 Plugin Zone 066 [Garage Door SO]")) <> 1 Or
            hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Zone UltraM1G3 Plugin Zone 067 [Garage Door NO]")) <> 1 Then
            ' For the garage door zones, 1 is the only value that is not reported. For example,
            ' one zone at 1 and the other at 0 still adds "a garage door is open".
            sb.Append(", , a garage door is open")
        End If

        ' The guests flag must equal 1 exactly. The Christmas flag below counts any positive
        ' value.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual Guests")) = 1 Then
            sb.Append(", we have house guests")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Virtual Virtual IsXmas")) > 0 Then
            sb.Append(", house is set for christmas")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Master Bath Floor")) <> 0 Then
            sb.Append(", master bath floor heat is on")
        End If

        ' For each Sonos state device, only a value of exactly 1 counts as playing. Any other
        ' value adds nothing.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Office State")) = 1 Then
            sb.Append(", office sonos is playing")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Kitchen State")) = 1 Then
            sb.Append(", kitchen sonos is playing")
        End If

        ' The east and west deck players share one phrase.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Deck East State")) = 1 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Deck West State")) = 1 Then
            sb.Append(", deck sonos is playing")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Sewing Room State")) = 1 Then
            sb.Append(", sewing room sonos is playing")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Master Bedroom State")) = 1 Then
            sb.Append(", master bedroom sonos is playing")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Basement State")) = 1 Then
            sb.Append(", basement sonos is playing")
        End If

        If hs.DeviceValueEx(hs.GetDeviceRefByName("Sonos Great Room State")) = 1 Then
            sb.Append(", great room sonos is playing")
        End If

        ' For the sprinkler valves, any positive value counts as running. All six zones together
        ' add at most one phrase.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Valve West Front")) > 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Valve East Side")) > 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Valve East Back")) > 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Valve West Back")) > 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Valve West Driveway")) > 0 Or
        hs.DeviceValueEx(hs.GetDeviceRefByName("Valve East Front")) > 0 Then
            sb.Append(", lawn sprinklers are running")
        End If

        If sb.Length < 1 Then
            sb.Append("nothing to report")
        End If

        ' The result is the alarm text followed by every phrase that matched, joined into one
        ' string.
        Return sb.ToString

    End Function

End Class
