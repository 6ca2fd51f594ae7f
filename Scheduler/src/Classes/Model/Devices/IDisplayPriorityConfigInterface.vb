' Declares reading the feature display-priority cards of one device and saving a list of them
' back.
Namespace Classes.Model.Devices
  Friend Interface IDisplayPriorityConfigInterface
    Function GetFeaturesDisplayPriorityConfig(ByVal devRef As Integer) As List(Of FeatureDisplayPriorityCard)
    Sub SaveFeatureDisplayPriorityConfig(ByVal features As List(Of FeatureDisplayPriorityCard))
  End Interface
End Namespace
