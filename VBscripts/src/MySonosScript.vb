' Looks up a named Sonos control feature by its full name, then sends it control value 1001.
Option Explicit On
Imports Scheduler
Imports tenGlobalMethods
Public Class MySonosScript
    Public Sub Main(ByVal Parms As Object)
        Dim DV As Integer
        Dim CV As Boolean

        DV = ten.GetFeatureRefByFullname(hs, "Sonos4 Office Office", "Sonos4 Office Controls", False)

        CV = valbedex.SendControlForFeatureByValue(DV, 1001)
    End Sub
End Class
