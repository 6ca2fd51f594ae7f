' Calls ToggleDeviceOnOff once for ref 174 and writes the returned string to the log only when it
' is non-empty.
Imports Scheduler
Imports tenGlobalMethods
public Class testToggleDeviceOnOff
    Sub Main(ByVal Parms As Object)

        Dim results As String = ten.ToggleDeviceOnOff(hs, 174) 
        If results.length > 0 Then
            hs.WriteLog("testToggleDeviceOnOff", "Error from ToggleDeviceOnOff: " & results)
        End If

    End Sub
End Class
