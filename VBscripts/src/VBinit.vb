Option Explicit On
Public Class VBinit
    'assign a reference to HS into my namespace
    Public Sub SetHsObject(ByVal hsobject As HomeSeerAPI.IHSApplication, hs4object As HomeSeer.PluginSdk.IHsController)
        ' This must run before any script's Main reads these shared fields.
        VBglobals.hs = hsobject
        VBglobals.valbedex = hs4object
    End Sub
End Class
