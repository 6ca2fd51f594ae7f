' Collects the device refs in the "Lights" category, logs how many were found, then reads each
' ref's Relationship property and logs it at trace level.
Imports Scheduler
Imports tenGlobalMethods
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Devices
Public Class testGetRefsByCategoryName
    Sub Main(ByVal Parms As Object)
    Dim CatName as string="Lights"
    dim RefsList as List(of integer)=ten.GetRefsByCategoryName(valbedex,CatName)
    valbedex.WriteLog(ELogType.Trace,"Found " & RefsList.Count.ToString & " Devices for Category " & CatName.ToString,"testGetRefsByCategoryName")
    For Each r as integer In RefsList
        ' Writes one log line per ref, in the order GetRefsByCategoryName returned them.
        dim relationship as string = 	valbedex.GetPropertyByRef(r,EProperty.Relationship).ToString
        valbedex.WriteLog(ELogType.Trace,relationship,"testGetRefsByCategoryName")
    Next

    End Sub
End Class
