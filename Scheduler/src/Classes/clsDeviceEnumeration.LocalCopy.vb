Namespace Classes
  Partial Public Class clsDeviceEnumeration
    ''' <summary>
    ''' The devices LoadIt kept, as an array of their own (the walk position is left as it is).
    ''' </summary>
    Public Function LocalCopy() As DeviceClass()
      Return mvarDevices.ToArray()
    End Function
  End Class
End Namespace
