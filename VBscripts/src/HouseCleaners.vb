Imports HomeSeerAPI
Imports HomeSeer
Imports HomeSeer.PluginSdk.Logging
Imports tenGlobalMethods

Public Class HouseCleaners

    Dim SaveName As String = "HouseCleaners"

    Public Sub Main(ByVal Parms As Object)
    End Sub

    Public Function StartCleaning(ByVal AlexaRequest As String) As String
        Dim aryDevicesAltLights() As String = {"Kitchen", "Great Room", "Dining Room", "Front Bedroom", "Guest Bath", "Hallway", "J and J Bath", "Laundry", "Master Bath", "Master Bedroom", "Middle Bedroom", "Office", "Sunroom"}
        hs.TriggerEvent("ShowRoombaStarting")
        Try
            valbedex.WriteLog(ELogType.Info, "AlexaRequest: " & AlexaRequest, "StartCleaning")
            Dim ReturnCode As String
            ReturnCode = ten.SaveDeviceStates(valbedex, SaveName, aryDevicesAltLights)
            valbedex.WriteLog(ELogType.Info, "SaveDeviceStates RC: " & ReturnCode, "StartCleaning")
            ReturnCode = ten.DeviceOn(valbedex, aryDevicesAltLights, False, True)
            valbedex.WriteLog(ELogType.Info, "DeviceOn RC: " & ReturnCode, "StartCleaning")
        Catch ex As Exception
            valbedex.WriteLog(ELogType.Error, "Exception: " & ex.Message, "StartCleaning")
            Return "There was an error attempting to turn on lights for house cleaners, check home seer log"
        End Try
        Return "OK, turning on lighs for house cleaners"
    End Function

    Public Function CleanersFinished(ByVal AlexaRequest As String) As String
        Dim ReturnCode As String
        hs.TriggerEvent("ShowRoombaStarting")
        ReturnCode = ten.RestoreDeviceStates(valbedex, SaveName, True)
        If ReturnCode <> "" Then
            valbedex.WriteLog(ELogType.Error, "RestoreDeviceStates RC: " & ReturnCode, "CleanersFinished")
            Return "Their was an error attempting to restore lights to their prior state, check home seer log"
        Else
            valbedex.WriteLog(ELogType.Info, "Lights Restored to prior state", "CleanersFinished")
            Return "Lights have been restored to saved state"
        End If
    End Function
End Class
