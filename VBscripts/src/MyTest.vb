' Reads device 1121's value, gets the status text that hs.DeviceVSP_GetStatus pairs with that
' value, and shows it in a message box.
Imports Scheduler
Imports HomeSeerAPI
Public Class MyTest
    Public Sub Main(ByVal Parms As Object)
        Dim Parm(10) As String
        Parm(0) = ""

        If Parms.ToString.Contains("|") = True Then
            Parm = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            Parm(0) = Parms.ToString
        End If
        Dim rc As String = hs.DeviceVSP_GetStatus(1121, hs.DeviceValue(1121), ePairStatusControl.Status)
        MsgBox(rc)
    End Sub

End Class
