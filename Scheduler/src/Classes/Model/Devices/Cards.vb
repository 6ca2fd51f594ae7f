Namespace Classes.Model.Devices
  ''' <summary>
  ''' One feature of a device in its display order: which feature (Ref) and how it is shown.
  ''' </summary>
  Public Class FeatureDisplayPriorityCard
    Public Property Ref As Integer
    Public Property DisplayType As PriorityDisplayType = PriorityDisplayType.DISPLAY_NORMAL
  End Class

  ''' <summary>
  ''' The device shown as a card in the device grid.
  ''' </summary>
  Public Class DeviceGridCard
    Public Property Ref As Integer
  End Class

  ''' <summary>
  ''' A thermostat device shown as a card in the device grid.
  ''' </summary>
  Public Class ThermostatGridCard
    Public Property Ref As Integer
  End Class

  ''' <summary>
  ''' The device shown as a row in the device list.
  ''' </summary>
  Public Class DeviceListCard
    Public Property Ref As Integer
  End Class
End Namespace
