' Declares lookups that return a grid card, a thermostat grid card or a list card for a device
' reference.
Imports Scheduler.Classes
Namespace Classes.Model.Devices
  Friend Interface IDeviceDisplayInterface
    Function GetDeviceGridCardByRef(ByVal devRef As Integer) As DeviceGridCard
    Function GetThermostatGridCardByRef(ByVal devRef As Integer) As ThermostatGridCard
    Function GetDeviceListCardByRef(ByVal devRef As Integer) As DeviceListCard
  End Interface
End Namespace
