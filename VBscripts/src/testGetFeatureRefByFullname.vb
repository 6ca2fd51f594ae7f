' Looks up a feature ref twice, once with the full name "Sonos Office Artist" and once with
' "Artist" plus a True fourth argument, and logs each returned integer at trace level.
Imports Scheduler
Imports tenGlobalMethods
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging

Public Class testGetFeatureRefByFullname
    Sub Main(ByVal Parms As Object)
    Dim foo as Integer = ten.GetFeatureRefByFullname(hs,"Sonos Office Player","Sonos Office Artist") 
    valbedex.WriteLog(ELogType.Trace,foo.ToString,"testGetFeatureRefByFullname")
    foo = ten.GetFeatureRefByFullname(hs,"Sonos Office Player","Artist",True) 
    valbedex.WriteLog(ELogType.Trace,foo.ToString,"testGetFeatureRefByFullname")
    End Sub
End Class
