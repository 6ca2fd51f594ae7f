' Works out whether it is currently dark from sunrise and sunset, then has the Sonos4 plugin play
' a severe weather announcement on one fixed player, with the argument "40".
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Scheduler
Imports System.Data.SqlClient

Class SevereWeatherAlert

    Public Sub Main(Parms As String)

        Dim it_is_dark As Boolean
        it_is_dark = DateAndTime.Now.TimeOfDay < CType(hs.Sunrise, Date).TimeOfDay Or DateAndTime.Now.TimeOfDay > CType(hs.Sunset, Date).TimeOfDay

        hs.PluginFunction("Sonos4", "", "PlayerAnnouncement", New Object() {
                    "warning,,severe weather alert", "RINCON_48A6B8A646EC01400", "40"})

    End Sub

End Class
