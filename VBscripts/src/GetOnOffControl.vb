' Looks up the On and Off controls of one feature and prints each control's target value, or a
' failure line, to the console. Main reads the feature ref from its argument, which can be a
' pipe-delimited string or a string array. It then calls GetControl twice, for On and then for
' Off, with label matching enabled both times. GetControl first looks for a control whose use is
' On or Off, and only falls back to scanning labels when that finds nothing.
Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls

Public Class GetOnOffControl

    Public Sub Main(ByVal Parms As Object)
        Dim Parm(0) As String
        ' A string is split on "|", so "123|x" gives Parm(0) = "123". Any other argument is cast
        ' to String(), and that cast raises an exception if the argument is not a string array.
        If Parms.GetType.ToString = "System.String" Then
            Parm(0) = ""
            If Parms.ToString.Contains("|") = True Then
                Parm = Parms.ToString.Split(Convert.ToChar("|"))
            Else
                Parm(0) = Parms.ToString
            End If
        Else
            Parm = CType(Parms, String())
        End If

        ' Parm(0) must be numeric text; otherwise CInt raises an exception and neither lookup
        ' runs.
        Dim dv As Integer = CInt(Parm(0))

        Dim ctl As StatusControl
        ctl = GetControl(valbedex, dv, True, True)

        If IsNothing(ctl) Then
            Console.WriteLine("GetControl ON Failed")
        Else
            Console.WriteLine("GetControl ON returned Value: " & ctl.TargetValue.ToString)
        End If

        ctl = GetControl(valbedex, dv, False, True)
        If IsNothing(ctl) Then
            Console.WriteLine("GetControl OFF Failed")
        Else
            Console.WriteLine("GetControl OFF returned Value: " & ctl.TargetValue.ToString)
        End If

    End Sub

    ' Purpose:  This function is intended to return a HomeSeer CAPI control for a give DeviceValue
    ' Returns a control or null 
    ' It will first check for a control of use On or Off; if none is found and TryControlLabel is set, it will check the control labels for ON or OFF
    Friend Function GetControl(ByVal valbedex As IHsController, ByVal FeatureRef As Integer, TurnOn As Boolean, Optional ByVal TryControlLabel As Boolean = False) As StatusControl

        ' A missing controller returns Nothing without logging, because the log call below also
        ' goes through it.
        If IsNothing(valbedex) Then
            Return Nothing
        End If

        Dim feature As HsFeature
        ' Lookup exceptions become Nothing, so an unknown ref takes the same logged path as a null
        ' result.
        Try
            feature = valbedex.GetFeatureByRef(FeatureRef)
        Catch ex As Exception
            feature = Nothing
        End Try

        If IsNothing(feature) Then
            valbedex.WriteLog(Logging.ELogType.Error, FeatureRef.ToString & " is an invalid FeatureRef", "tenGlobalMethods.GetControl")
            Return Nothing
        End If

        Dim sc As StatusControl

        Dim ActionType As HomeSeer.PluginSdk.Devices.Controls.EControlUse
        If TurnOn Then
            ActionType = HomeSeer.PluginSdk.Devices.Controls.EControlUse.[On]
        Else
            ActionType = HomeSeer.PluginSdk.Devices.Controls.EControlUse.Off
        End If

        ' HasControlForUse guards GetFirstControlForUse. Any exception here leaves sc as Nothing,
        ' so the label fallback can still run.
        Try
            If feature.HasControlForUse(ActionType) Then
                sc = feature.GetFirstControlForUse(ActionType)
            Else
                sc = Nothing
            End If
        Catch ex As Exception
            sc = Nothing
        End Try

        If Not IsNothing(sc) Then Return sc

        If Not TryControlLabel Then
            Return Nothing
        End If

        ' Padding both sides with spaces makes this a whole-word match. The label "Turn On"
        ' becomes " TURN ON ", which contains " ON ". The label "Online" becomes " ONLINE ", which
        ' does not.
        Dim ccLabel = ""
        If TurnOn Then
            ccLabel = " ON "
        Else
            ccLabel = " OFF "
        End If

        Dim sclist As List(Of StatusControl)
        sclist = valbedex.GetStatusControlsByRef(FeatureRef)

        If sclist.Count < 1 Then
            Return Nothing
        End If

        Dim tsc As StatusControl
        Dim tLabel As String
        Dim testLabel As String
        ' Range controls are skipped. The first single-value control, in list order, whose label
        ' for its own target value matches is returned.
        For Each tsc In sclist
            If tsc.IsRange = False Then
                tLabel = tsc.GetLabelForValue(tsc.TargetValue, Nothing)
                testLabel = " " & tLabel.ToUpper & " "
                If testLabel.Contains(ccLabel) = True Then
                    Return tsc
                End If
            End If
        Next

        Return Nothing

    End Function
End Class
