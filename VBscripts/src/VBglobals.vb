' Holds the shared HomeSeer handles that VBinit assigns for the scripts.
Option Explicit On
Module VBglobals
    Friend hs As HomeSeerAPI.IHSApplication
    Public valbedex As HomeSeer.PluginSdk.IHsController
End Module
