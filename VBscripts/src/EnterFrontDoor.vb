' Runs a conditional action: if the named area device reads 1 and the named front-door zone reads
' 3, the "Activate" control of Dining Room Ceiling goes to hs.CAPIControlHandler.
Imports Scheduler
Imports HomeSeerAPI
Public Class EnterFrontDoor

    Public Sub Main(ByVal Parms As Object)
        Dim Parm(10) As String
        Parm(0) = ""

        If Parms.ToString.Contains("|") = True Then
            Parm = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            Parm(0) = Parms.ToString
        End If

        hs.WriteLog("EnterFrontDoor", "ScriptRunning")
        ' The zone device is looked up only after the area check passes, and both conditions must
        ' hold.
        If hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Area UltraM1G3 Plugin Area 01 [Harlows]")) = 1 Then
            If hs.DeviceValueEx(hs.GetDeviceRefByName("Elk M1 Zone UltraM1G3 Plugin Zone 017 [Front Door]")) = 3 Then
                hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Dining Room Ceiling"), True, "Activate", False, False))
            End If
        End If

    End Sub

End Class
