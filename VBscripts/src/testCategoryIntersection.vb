' Runs the same category intersection three times, passing the refs found under both "Office" and
' "Lights" to DeviceOn, then DeviceOff, then DeviceOn, with a three-second WaitSecs call between
' the steps.
Imports Scheduler
Imports tenGlobalMethods
public Class testCategoryIntersection
    Sub Main(ByVal Parms As Object)
        
        Dim results As String = ten.DeviceOn(hs, ten.GetRefsInBothLists(ten.GetRefsByCategoryName(valbedex,"Office"),ten.GetRefsByCategoryName(valbedex,"Lights")))
        hs.WaitSecs(3)
        results = ten.DeviceOff(hs, ten.GetRefsInBothLists(ten.GetRefsByCategoryName(valbedex,"Office"),ten.GetRefsByCategoryName(valbedex,"Lights")))
        hs.WaitSecs(3)
        results = ten.DeviceOn(hs, ten.GetRefsInBothLists(ten.GetRefsByCategoryName(valbedex,"Office"),ten.GetRefsByCategoryName(valbedex,"Lights"))) 

    End Sub
End Class
