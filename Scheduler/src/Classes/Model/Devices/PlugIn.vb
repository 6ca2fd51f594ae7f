' Holds a grid feature cap of five and three display-priority levels.
#Region "Helpers"
Namespace Classes.Model.Devices
  Public Module PriorityDisplayConfig
    Public Const MAX_GRID_MAX_FEATURES As Integer = 5
  End Module

  Public Enum PriorityDisplayType
    DISPLAY_NORMAL
    DISPLAY_IMPORTANT
    DISPLAY_HIDDEN
  End Enum
End Namespace
#End Region
