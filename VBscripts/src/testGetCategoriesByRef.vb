' Looks up the category names for device ref 174 and writes a trace entry with their count, then
' one trace entry for each name in list order.
Imports Scheduler
Imports tenGlobalMethods
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Public Class testGetCategoriesByRef
    Sub Main(ByVal Parms As Object)
    Dim DevRef as integer=174
    dim CatsList as List(of string)=ten.GetCategoriesByRef(valbedex,DevRef)
    valbedex.WriteLog(ELogType.Trace,"Found " & CatsList.Count.ToString & " Categories for Devref " & DevRef.ToString,"testGetCategoriesByRef")
    For Each Stmp as string In CatsList
        valbedex.WriteLog(ELogType.Trace,Stmp,"testGetCategoriesByRef")
    Next

    End Sub
End Class
