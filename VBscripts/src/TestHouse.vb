' Runs through the home's interfaces one after another as a manual test. It speaks on the tablet,
' sends an email, changes Harmony activities, cycles the kitchen links, fires an event, notifies
' Alexa, makes a Sonos announcement and speaks a closing message. AlexaRequest always returns an
' empty string.
Imports HomeSeerAPI
Imports System.Text

Class TestHouse
    Public Sub Main(Parms As Object)
        Dim rc As String = AlexaRequest("")

    End Sub

    Public Function AlexaRequest(Parms As String) As String
        Dim sb As New StringBuilder

        hs.RunScriptFunc("SendToTablet.vb", "Main", "Speak tablet, tablet, tablet, tablet, tablet", False, True)

        ' The parameter follows SendAnEmail's subject~recipient~body format. This call passes True
        ' for waiting, so the test pauses until the email script returns.
        hs.RunScriptFunc("SendAnEmail.vb", "Main", "TEN Test~5550100199@txt.att.net~Test Email From TEN", True, True)

        hs.CAPIControlHandler(hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Plugin HarmonyHub Current Activity"), True, "Watch Roku", False, False))

        Dim sendCAPIControl As CAPI.CAPIControl = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen ON Link"), True, "Activate", False, False)
        Dim sendCAPIControlResp As CAPI.CAPIControlResponse = hs.CAPIControlHandler(sendCAPIControl)

        ' The two-second pauses between the kitchen ON, DIM, OFF and ON links leave time to see
        ' each step. The sequence ends with the lights on.
        hs.WaitSecs(2)
        sendCAPIControl = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen DIM Link"), True, "Activate", False, False)
        sendCAPIControlResp = hs.CAPIControlHandler(sendCAPIControl)

        hs.WaitSecs(2)
        sendCAPIControl = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen OFF Link"), True, "Activate", False, False)
        sendCAPIControlResp = hs.CAPIControlHandler(sendCAPIControl)

        hs.WaitSecs(2)
        sendCAPIControl = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Kitchen ON Link"), True, "Activate", False, False)
        sendCAPIControlResp = hs.CAPIControlHandler(sendCAPIControl)

        hs.TriggerEvent("AlexaTest")

        hs.RunScriptFunc("SendToAlexa.vb", "Main", "test notification from ten", False, True)

        hs.WaitSecs(3)
        hs.PluginFunction("Sonos4", "", "PlayerAnnouncement", New Object() {
                    "test test test test", "RINCON_48A6B8A646EC01400", "40"})

        sendCAPIControl = hs.CAPIGetSingleControl(hs.GetDeviceRefByName("Plugin HarmonyHub Current Activity"), True, "PowerOff", False, False)
        sendCAPIControlResp = hs.CAPIControlHandler(sendCAPIControl)

        ' The five-second wait comes after the Harmony power-off and before the closing message.
        ' The message uses a "|" to separate the speaker from the text.
        hs.WaitSecs(5)
        hs.RunScriptFunc("AlexaSpeak.vb", "Main", "Kitchen|finished testing all of ten's interfaces", False, True)

        Return sb.ToString

    End Function
End Class
