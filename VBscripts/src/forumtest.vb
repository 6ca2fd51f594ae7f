' Calls hs.SetDeviceValueByRef for device 2560 with value 37 and ignores its argument.
Imports Scheduler
Imports HomeSeerAPI

Public Class forumtest

    Public Sub Main(ByVal Parms As Object)
        hs.SetDeviceValueByRef(2560, 37, False)
    End Sub

End Class
