' Passes the first two names returned for ref 1780 back to GetFeatureRefByFullname; fewer than two
' elements would throw.
Imports Scheduler
Imports tenGlobalMethods
Public Class testGetFullnameByRef
    Sub Main(ByVal Parms As Object)
    Dim DeviceAndFeatureNames() as string = ten.GetFullnameByRef(valbedex,1780)
    Dim foo as Integer = ten.GetFeatureRefByFullname(hs,DeviceAndFeatureNames(0),DeviceAndFeatureNames(1)) 
    End Sub
End Class
