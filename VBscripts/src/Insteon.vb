' Sends 100, 0, 101 and 102 in turn to feature 80 through valbedex.SendControlForFeatureByValue
' and logs each returned flag. log prints feature 80's value and feature 77's status to the
' console.
Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging

Public Class Insteon

    Public Sub Main(ByVal p As Object)
        Dim r As Boolean

        Dim XFeatureRef As Integer = 89
        XFeatureRef = 80
        log("start")
        r = valbedex.SendControlForFeatureByValue(XFeatureRef, 100)
        log("100 " & r.ToString)
        r = valbedex.SendControlForFeatureByValue(XFeatureRef, 0)
        log("0 " & r.ToString)
        r = valbedex.SendControlForFeatureByValue(XFeatureRef, 101)
        log("101 " & r.ToString)
        r = valbedex.SendControlForFeatureByValue(XFeatureRef, 102)
        log("102 " & r.ToString)
        log("end")

    End Sub

    Friend Sub log(ByVal s As String)

        Dim XFeatureRef As Integer = 89
        XFeatureRef = 80
        ' Each log call first pauses two seconds, so the six calls from Main take at least twelve
        ' seconds.
        hs.WaitSecs(2)
        Dim v As Double = valbedex.GetPropertyByRef(XFeatureRef, EProperty.Value)
        Dim ss As String = valbedex.GetPropertyByRef(77, EProperty.Status).ToString
        Console.WriteLine(s & "   Value: " & v.ToString & "  Status: " & ss)

    End Sub

End Class
