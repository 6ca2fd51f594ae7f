' Calls DeviceOn, DeviceOff and DeviceOn on ref 174, appends each returned string to one result,
' and logs that text when any call returned non-empty text.
Imports Scheduler
Imports tenGlobalMethods
public Class testDeviceOnAndDeviceOff
    Sub Main(ByVal Parms As Object)

        Dim results As String = ten.DeviceOn(hs, 174) 
        hs.WaitSecs(1)
        results &= ten.DeviceOff(hs, 174)
        hs.WaitSecs(1)
        results &= ten.DeviceOn(hs, 174)
        If results.length > 0 Then
            hs.WriteLog("testDeviceOnAndDeviceOff", "Bad RCs: " & results)
        End If
           
    End Sub
End Class
