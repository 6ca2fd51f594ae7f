' History modes where Both (3) equals Value (1) plus String (2).
Namespace Classes

  <Serializable()> _
  Public Enum eDeviceHistoryMode As Integer
    None = 0
    Value = 1
    [String] = 2
    Both = 3
    Disabled = None
    Graph = Value
    Status = [String]
    StatusAndGraph = Both
    value_and_status = Both
  End Enum

End Namespace
