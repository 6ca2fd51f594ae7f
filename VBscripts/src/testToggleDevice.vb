' Calls ToggleDevice for ref 174 with its third argument left at its default and 100 as the
' fourth, and logs any non-empty result.
Imports Scheduler
Imports tenGlobalMethods
public Class testToggleDevice
    Sub Main(ByVal Parms As Object)

        Dim results As String = ten.ToggleDevice(hs, 174, , 100)
        If results.length > 0 Then
            hs.WriteLog("testToggleDevice", "Error from ToggleDevice: " & results)
        End If

    End Sub
End Class
