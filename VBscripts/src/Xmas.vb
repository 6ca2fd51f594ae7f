' Switches two groups of lights: an indoor group of one link plus four on/off or plug features,
' and an outdoor group driven by a single link. Each method first resolves the same six feature
' references by name through ten.GetFeatureRefByFullname. It then sends plain numbers through
' valbedex.SendControlForFeatureByValue. The ON methods send -4 to a link and 255 to features, and
' the OFF methods send -3 and 0. AllON and AllOFF run the indoor method before the outdoor one.
Imports tenGlobalMethods

Public Class Xmas


#Region "Hard Coded variables"

#End Region

    ''' <summary>
    ''' Sends -4 to the indoor link first, then 255 to the foyer on/off feature and to the three
    ''' plug features. Each call's Boolean result overwrites Status, so only the last one is kept.
    ''' </summary>
    Public Sub IndoorON(ByVal Parms As Object)
        Dim LinkAllInddorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllInddorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHueRoutFoyerOnOff As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Rout Foyer", "JowiHue JowiHue Rout Foyer On/Off", False)
        Dim FeatureRefJowiHueJowiHuePlug03Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug03", "JowiHue JowiHue Plug03 Plug", False)
        Dim FeatureRefJowiHueJowiHuePlug04Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug04", "JowiHue JowiHue Plug04 Plug", False)
        Dim LinkAllOutdoorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllOutdoorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHuePlug05Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug05", "JowiHue JowiHue Plug05 Plug", False)
        Dim Status As Boolean

        Status = valbedex.SendControlForFeatureByValue(LinkAllInddorXmasLightsLink, -4)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHueRoutFoyerOnOff, 255)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHuePlug03Plug, 255)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHuePlug04Plug, 255)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHuePlug05Plug, 255)

    End Sub

    ''' <summary>
    ''' Mirrors IndoorON in the same order, sending -3 to the indoor link and 0 to each of the four
    ''' features.
    ''' </summary>
    Public Sub IndoorOFF(ByVal Parms As Object)
        Dim LinkAllInddorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllInddorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHueRoutFoyerOnOff As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Rout Foyer", "JowiHue JowiHue Rout Foyer On/Off", False)
        Dim FeatureRefJowiHueJowiHuePlug03Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug03", "JowiHue JowiHue Plug03 Plug", False)
        Dim FeatureRefJowiHueJowiHuePlug04Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug04", "JowiHue JowiHue Plug04 Plug", False)
        Dim LinkAllOutdoorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllOutdoorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHuePlug05Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug05", "JowiHue JowiHue Plug05 Plug", False)
        Dim Status As Boolean

        Status = valbedex.SendControlForFeatureByValue(LinkAllInddorXmasLightsLink, -3)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHueRoutFoyerOnOff, 0)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHuePlug03Plug, 0)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHuePlug04Plug, 0)
        Status = valbedex.SendControlForFeatureByValue(FeatureRefJowiHueJowiHuePlug05Plug, 0)

    End Sub

    ''' <summary>
    ''' Only the outdoor link reference is sent a value, -4. The other five lookups still run before
    ''' it.
    ''' </summary>
    Public Sub OutdoorON(ByVal parms As Object)
        Dim LinkAllInddorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllInddorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHueRoutFoyerOnOff As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Rout Foyer", "JowiHue JowiHue Rout Foyer On/Off", False)
        Dim FeatureRefJowiHueJowiHuePlug03Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug03", "JowiHue JowiHue Plug03 Plug", False)
        Dim FeatureRefJowiHueJowiHuePlug04Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug04", "JowiHue JowiHue Plug04 Plug", False)
        Dim LinkAllOutdoorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllOutdoorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHuePlug05Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug05", "JowiHue JowiHue Plug05 Plug", False)
        Dim Status As Boolean

        Status = valbedex.SendControlForFeatureByValue(LinkAllOutdoorXmasLightsLink, -4)

    End Sub


    ''' <summary>
    ''' Counterpart of OutdoorON that sends -3 to the outdoor link and touches nothing else.
    ''' </summary>
    Public Sub OutdoorOFF(ByVal parm As Object)
        Dim LinkAllInddorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllInddorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHueRoutFoyerOnOff As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Rout Foyer", "JowiHue JowiHue Rout Foyer On/Off", False)
        Dim FeatureRefJowiHueJowiHuePlug03Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug03", "JowiHue JowiHue Plug03 Plug", False)
        Dim FeatureRefJowiHueJowiHuePlug04Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug04", "JowiHue JowiHue Plug04 Plug", False)
        Dim LinkAllOutdoorXmasLightsLink As Integer = ten.GetFeatureRefByFullname(hs, "AllOutdoorXmasLightsLink", "", False)
        Dim FeatureRefJowiHueJowiHuePlug05Plug As Integer = ten.GetFeatureRefByFullname(hs, "JowiHue JowiHue Plug05", "JowiHue JowiHue Plug05 Plug", False)
        Dim Status As Boolean


        Status = valbedex.SendControlForFeatureByValue(LinkAllOutdoorXmasLightsLink, -3)

    End Sub
    ''' <summary>
    ''' No method in this class reads its parameter, so passing Nothing is enough. Indoor lights are
    ''' switched before outdoor ones.
    ''' </summary>
    Public Sub AllON(ByVal parms As Object)
        Call IndoorON(Nothing)
        Call OutdoorON(Nothing)
    End Sub
    ''' <summary>
    ''' Same order as AllON, calling the OFF counterparts with Nothing.
    ''' </summary>
    Public Sub AllOFF(ByVal parms As Object)
        Call IndoorOFF(Nothing)
        Call OutdoorOFF(Nothing)
    End Sub

End Class
