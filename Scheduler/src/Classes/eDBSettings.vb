' Keeps two obsolete change-notice enums; using either draws an Obsolete warning that names its
' replacement, and Delete_Add_Change uses 0 for Unknown.
Namespace Classes
#Region "Deprecated enums"
  <Obsolete("This is being deprecated. Please use PluginSdk.Systems.EConfigChangeTarget")>
  Public Enum ConfigChangeType As Integer
    change_device
    change_event
    change_event_group
    change_setup_item
  End Enum

  <Obsolete("This is being deprecated. Please use PluginSdk.Systems.EConfigChangeAction")>
  Public Enum Delete_Add_Change As Integer
    Unknown = 0
    Add = 1
    Delete = 2
    Change = 3
  End Enum

#End Region
End Namespace
