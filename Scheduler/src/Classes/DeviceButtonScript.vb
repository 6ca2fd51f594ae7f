Namespace Classes
  ''' <summary>
  ''' A button on a device that runs a script instead of setting a value. A device keeps its
  ''' buttons in ButtonScripts, keyed by Value.ToString.
  ''' </summary>
  <Serializable()> _
  Public Class DeviceButtonScript
    Public Label As String = ""
    Public Value As Double
    Public ScriptFile As String = ""
    Public ScriptFunc As String = ""
    Public ScriptParam As String = ""
    Public ButtonRow As Integer
    Public ButtonColumn As Integer
    Public ButtonColumnSpan As Integer

    ''' <summary>
    ''' Where the button is drawn, built from ButtonRow, ButtonColumn and ButtonColumnSpan.
    ''' </summary>
    Public ReadOnly Property ButtonLocation As HomeSeerAPI.CAPI.CAPIControlLocation
      Get
        Dim loc As New HomeSeerAPI.CAPI.CAPIControlLocation
        loc.Row = ButtonRow
        loc.Column = ButtonColumn
        loc.ColumnSpan = ButtonColumnSpan
        Return loc
      End Get
    End Property
  End Class
End Namespace
