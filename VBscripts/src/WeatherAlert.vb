' Reacts to a new weather alert. It logs the parameter and runs the tablet script with
' "DisplayWeatherAlerts", waiting for it to finish. It then plays a Sonos announcement, but only
' during daytime hours.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Scheduler
Imports System.Data.SqlClient

Class WeatherAlert
    Public Sub Main(Parms As String)

        Dim it_is_dark As Boolean
        it_is_dark = DateAndTime.Now.TimeOfDay < CType(hs.Sunrise, Date).TimeOfDay Or DateAndTime.Now.TimeOfDay > CType(hs.Sunset, Date).TimeOfDay

        Dim AlertStatus = hs.CAPIGetStatus(hs.GetDeviceRefByName("weather Alerts weatherXML Saint Louis Last Alert")).Status
        Dim AlertText = hs.DeviceStringByName("weather Alerts weatherXML Saint Louis Last Alert")

        hs.WriteLog("WeatherAlert.vb", Parms)
        hs.RunScriptFunc("SendToTablet.vb", "Main", "DisplayWeatherAlerts", True, True)

        ' The announcement plays only when the hour is from 9 to 21. For example, 21:59 announces,
        ' while 22:00 and 08:59 do not.
        If DateAndTime.Now.Hour > 8 And DateAndTime.Now.Hour < 22 Then
            hs.PluginFunction("Sonos4", "", "PlayerAnnouncement", New Object() {
                    "There is a new weather alert", "RINCON_48A6B8A646EC01400", "40"})
        End If

    End Sub

End Class
