' Puts the house into its night state. It first looks up the Sonos master control feature, then
' fires three named events and sends the "Snap Off" control to a fixed list of light, fan and
' group devices. Last, it sets the Sonos feature through valbedex. Every device is found by its
' name on each run, so a renamed device or feature in HomeSeer stops matching here. The steps run
' in one pass with no waits or checks between them.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports HSCF.Scheduler
Imports System.Data.SqlClient
Imports tenGlobalMethods

Public Class Bedtime

    Public Sub Main(Parms As Object)

        Dim parts(10) As String
        parts(0) = ""
        If Parms.ToString.Contains("|") Then
            parts = Parms.ToString.Split(Convert.ToChar("|"))
        Else
            parts(0) = Parms.ToString
        End If

        ' The feature is resolved before anything is switched, by its full name plus its control
        ' name. The reference is used only in the final valbedex call.
        Dim Ref = ten.GetFeatureRefByFullname(hs, "Sonos4 Master Sonos Master Control", "Sonos4 Master Control", False)

        ' These events are fired by name. They are issued ahead of the direct device commands
        ' below.
        hs.TriggerEvent("AllKitchenLightsOFF")
        hs.TriggerEvent("KitchenTvOff")
        hs.TriggerEvent("MoRoomTvOff")
        ' Each line looks up a device by its exact name, asks it for its single control whose
        ' label is "Snap Off", and hands that control to the handler. The label match ignores case
        ' and must be the whole label, not a partial match. A new device to switch off at bedtime
        ' takes one more line of the same form.
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("MissouriRoomLights"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("MO Room Fan Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Great Room ALL OFF"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Dining Room Ceiling"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("DeckALLOFF"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Foyer Ceiling Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hallway Ceiling North Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Hallway Ceiling South Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Guest Bathroom Light Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Office Ceiling Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Office Desk Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Ceiling Light Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Lamps Llink"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Fan Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Front Bedroom Closet Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom Ceiling Light Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom Lamps Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Middle Bedroom Ceiling Fan Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("JandJ ALL Link"), True, "Snap Off", False, False))
        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("All Basement OFF Link"), True, "Snap Off", False, False))

        Dim st As Boolean

        ' Only after every light, fan and TV has been sent off is the Sonos master control set to
        ' value 1000 through the VALBEDEX interface. That value must be one the feature's controls
        ' accept.
        st = valbedex.SendControlForFeatureByValue(Ref, 1000)


    End Sub


End Class
