' Clears only the bit worth 32 in feature 69's Misc property. -33 has every other bit set, so a
' Misc of 37 becomes 5.
Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging

Public Class miscflagset

    Public Sub Main(ByVal Parms As Object)

        Dim f As HsFeature = valbedex.GetFeatureByRef(69)

        Dim prop As Integer = -33
        valbedex.UpdatePropertyByRef(69, EProperty.Misc, f.Misc And -33)

    End Sub

End Class
