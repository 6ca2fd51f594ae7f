Imports Scheduler
Imports HomeSeerAPI
Class videoToggleDevice
    ' Purpose:  Script called to toggle a device (used on Video screen)
    Public Sub Main(ByVal Parms As String)

        ' Expecting the Device Name, which is passed to us
        Dim DevName As String = Parms.ToString()

        Dim oControl As CAPI.CAPIControl
        ' The device is looked up by name. Without an Off control, it cannot be toggled, so the
        ' script logs and returns.
        oControl = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(DevName), ePairControlUse._Off)
        ' Get Control Use -- Is it -Off
        If IsNothing(oControl) Then
            hs.WriteLog("ToggleDevice", "ControlUse not define for device: " & DevName)
            Return
        End If

        Dim oProc As HomeSeerAPI.CAPI.CAPIControl


        Dim CurrentStatus As String
        Dim CurrentState As String
        CurrentState = oControl.Label
        CurrentStatus = hs.CAPIGetStatus(hs.GetDeviceRefByName(DevName)).Status

        ' The device counts as off when its status text equals the Off label, ignoring case and
        ' outer spaces. It is then sent On, otherwise Off.
        If CurrentState.ToUpper.Trim = CurrentStatus.ToUpper.Trim Then
            'Device is currently Off; so turn it On
            oProc = hs.CAPIGetSingleControlByUse(hs.GetDeviceRefByName(DevName), ePairControlUse._On)
            Dim ccResponse = hs.CAPIControlHandler(oProc)
            ' Any response other than All_Success is only logged and is not retried.
            If ccResponse <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponse.ToString)
            End If

        Else
            Dim ccResponse = hs.CAPIControlHandler(oControl)
            If ccResponse <> CAPI.CAPIControlResponse.All_Success Then
                hs.WriteLog("ToggleDevice", "CapiControlHandler Failed, ccResponse: " & ccResponse.ToString)
            End If

        End If

    End Sub
End Class
