' Fills in default value/status and value/graphic pairs for a HomeSeer device, but only when the
' device has no interface name set. Default_VSVG_Pairs builds each pair in turn and passes it to
' one of the two AddUpdate helpers. Those helpers look up any pair already stored at the same
' value and replace or split it rather than adding a duplicate. The defaults are Off at 0 and On
' at 100; dimmable devices also get a 1–99 "Dim n%" range and a graphic band for every ten points.
' Both helpers report failure as False instead of throwing.
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Module Device_Code
    ''' <summary>
    ''' The device is changed in place through its VSPairs and VGPairs collections, and a Nothing
    ''' device is ignored.
    ''' </summary>
    Friend Sub Default_VSVG_Pairs(ByRef dv As DeviceClass)
        If (dv Is Nothing) Then Exit Sub

        ' A Nothing interface becomes an empty string so the Trim below cannot fail; any non-blank
        ' interface leaves the device untouched.
        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If Not String.IsNullOrEmpty(dv.HSInterface.Trim) Then
            Exit Sub
        End If

        'Default in the status graphics if this is appropriate
        Dim LVSPair As VSVGPairs.VSPair = Nothing
        Dim LVGPair As VGPair = Nothing

        ' When bit value 16 of Misc is set, each of the three value/status pairs built here is
        ' status-only; otherwise each serves both status and control. The same test is repeated
        ' before each pair.
        If ((dv.Misc And 16) > 0) Then
            LVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
        Else
            LVSPair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        End If
        LVSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
        LVSPair.Value = 0
        LVSPair.Status = "Off"
        LVSPair.ControlUse = ePairControlUse._Off
        LVSPair.Render = Enums.CAPIControlType.Button
        Call Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, LVSPair)

        If (dv.HSCan_Dim = True) Then
            ' Set dim status ranges
            If ((dv.Misc And 16) > 0) Then
                LVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
            Else
                LVSPair = New VSVGPairs.VSPair(ePairStatusControl.Both)
            End If
            ' A single range pair covers 1 through 99, so a value of 42 is shown with the "Dim "
            ' prefix and "%" suffix and is set through a values-range control.
            LVSPair.PairType = VSVGPairs.VSVGPairType.Range
            LVSPair.RangeStart = 1
            LVSPair.RangeEnd = 99
            LVSPair.RangeStatusPrefix = "Dim "
            LVSPair.RangeStatusSuffix = "%"
            LVSPair.Render = Enums.CAPIControlType.ValuesRange
            LVSPair.ControlUse = ePairControlUse._Dim

            Call Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, LVSPair)
        End If


        If ((dv.Misc And 16) > 0) Then
            LVSPair = New VSVGPairs.VSPair(ePairStatusControl.Status)
        Else
            LVSPair = New VSVGPairs.VSPair(ePairStatusControl.Both)
        End If
        LVSPair.PairType = VSVGPairs.VSVGPairType.SingleValue
        LVSPair.Value = 100
        LVSPair.Status = "On"
        LVSPair.ControlUse = ePairControlUse._On
        LVSPair.Render = Enums.CAPIControlType.Button
        Call Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, LVSPair)

        'Default in the status graphics if this is appropriate
        LVGPair = New VGPair
        ' Graphic pairs map 100 to on.gif and 0 to off.gif for every device that gets defaults.
        LVGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
        LVGPair.Set_Value = 100
        LVGPair.Graphic = "/images/HomeSeer/status/on.gif"
        Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

        LVGPair = New VGPair
        LVGPair.PairType = VSVGPairs.VSVGPairType.SingleValue
        LVGPair.Set_Value = 0
        LVGPair.Graphic = "/images/HomeSeer/status/off.gif"
        Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

        If (dv.HSCan_Dim = True) Then
            ' Set dim status ranges
            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 1
            LVGPair.RangeEnd = 5.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-00.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 6
            LVGPair.RangeEnd = 15.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-10.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 16
            LVGPair.RangeEnd = 25.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-20.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 26
            LVGPair.RangeEnd = 35.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-30.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 36
            LVGPair.RangeEnd = 45.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-40.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 46
            LVGPair.RangeEnd = 55.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-50.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 56
            LVGPair.RangeEnd = 65.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-60.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 66
            LVGPair.RangeEnd = 75.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-70.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 76
            LVGPair.RangeEnd = 85.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-80.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            LVGPair.RangeStart = 86
            LVGPair.RangeEnd = 95.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/dim-90.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

            LVGPair = New VGPair
            LVGPair.PairType = VSVGPairs.VSVGPairType.Range
            ' The top band, 96–99.99999999, reuses on.gif, so near-full levels look the same as
            ' the single value 100.
            LVGPair.RangeStart = 96
            LVGPair.RangeEnd = 99.99999999
            LVGPair.Graphic = "/images/HomeSeer/status/on.gif"
            Call Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, LVGPair)

        End If

    End Sub
    ''' <summary>
    ''' Adds or replaces one value/status pair. The lookup key is RangeStart for a range pair and
    ''' Value for a single pair, so the dim range above is matched at 1. GetPairByValue is asked for
    ''' a pair at that key with the new pair's ControlStatus. The result is SetValue's result, or
    ''' False for Nothing arguments, a failed role change or any exception.
    ''' </summary>
    Friend Function Default_VS_Pairs_AddUpdateUtil(ByRef VSPairs As clsVSPairs, ByRef Pair As VSVGPairs.VSPair) As Boolean
        If (Pair Is Nothing) Then Return False
        If (VSPairs Is Nothing) Then Return False
        Dim LPair As VSVGPairs.VSPair = Nothing
        Try
            Dim PairKey As Double = If(Pair.PairType = VSVGPairs.VSVGPairType.Range, Pair.RangeStart, Pair.Value)
            LPair = VSPairs.GetPairByValue(PairKey, Pair.ControlStatus)
            If (LPair IsNot Nothing) Then
                'Update the Pair which is already defined
                If (LPair.ControlStatus = ePairStatusControl.Both And (Pair.ControlStatus <> ePairStatusControl.Both)) Then
                    If (Pair.ControlStatus = ePairStatusControl.Status) Then
                        If (VSPairs.ChangePairStatusControl(LPair, ePairStatusControl.Control) = False) Then
                            Return False
                        End If
                        Return VSPairs.SetValue(Pair)

                    Else    'Must be to CONTROL ONLY
                        If (VSPairs.ChangePairStatusControl(LPair, ePairStatusControl.Status) = False) Then
                            Return False
                        End If
                        Return VSPairs.SetValue(Pair)

                    End If
                ElseIf (LPair.ControlStatus = ePairStatusControl.Control) Then
                    VSPairs.ClearControlOnlyValue(PairKey)
                    Return VSPairs.SetValue(Pair)
                ElseIf (LPair.ControlStatus = ePairStatusControl.Status) Then
                    VSPairs.ClearStatusOnlyValue(PairKey)
                    Return VSPairs.SetValue(Pair)
                End If
            Else
                'Add a Pair
                Return VSPairs.SetValue(Pair)
            End If

        Catch ex As Exception
            Return False
        End Try
        ' Reached when an existing Both pair meets a new Both pair: no branch matches, the
        ' collection is left unchanged and False is returned.
        Return False
    End Function
    ''' <summary>
    ''' Adds or replaces one value/graphic pair. Any pair found at the new pair's Value is cleared
    ''' first, so calling this again for the same value replaces the graphic instead of adding a
    ''' second entry. Returns SetValue's result, or False for Nothing arguments or an exception.
    ''' </summary>
    Friend Function Default_VG_Pairs_AddUpdateUtil(ByRef VGPairs As clsVGPairs, ByRef Pair As VSVGPairs.VGPair) As Boolean
        If (Pair Is Nothing) Then Return False
        If (VGPairs Is Nothing) Then Return False
        Try

            Dim GPair As VSVGPairs.VGPair = VGPairs.GetPairByValue(Pair.Value)
            If (GPair IsNot Nothing) Then
                VGPairs.ClearValue(Pair.Value)
                Return VGPairs.SetValue(Pair)
            Else
                Return VGPairs.SetValue(Pair)
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function
End Module
End Namespace
