' Serializable data classes for exporting and importing HomeSeer plugin lists, status images,
' devices, events, counters and locations. Each top-level wrapper class starts with default Name
' and Version strings that label what kind of payload an instance holds and which format it uses.
' Its collection members carry the item classes declared alongside it. The device classes come in
' an older flat shape and a newer nested shape, and the two coexist.
Imports HomeSeerAPI
Namespace SyvoNia
<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginList
    Public Name As String = "HomeSeer Installed Plugins"
    Public Version As String = "1.0"
    ''' <summary>
    ''' Plugins is an untyped ArrayList, so nothing here limits what kind of element is added or
    ''' read back.
    ''' </summary>
    Public Plugins As New ArrayList
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class PluginInfo
    Public Property Name As String = ""
    Public Property Version As String = ""
    Public Property VersionAvailable As String = ""
    ''' <summary>
    ''' UpdateAvailable is stored separately and is not computed from Version and VersionAvailable,
    ''' so whoever fills an instance must keep the three consistent.
    ''' </summary>
    Public Property UpdateAvailable As Boolean
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class StatusImage
    Public Property path As String = ""
    ''' <summary>
    ''' The image content travels as Base64 text, so it can sit inside a text-based export next to
    ''' the path that identifies it.
    ''' </summary>
    Public Property base64Image As String = ""
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class ImageList
    Public Name As String = "HomeSeer Status Images"
    Public Version As String = "1.0"
    Public Images As New ArrayList
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class device_datav2
    Public Property [ref] As Integer
    Public Property name As String = ""
    Public Property location As String = ""
    Public Property location2 As String = ""
    Public Property value As Double
    Public Property status As String = ""
    Public Property device_type_string As String = ""
    Public Property last_change As DateTime
    Public Property relationship As Integer
    Public Property hide_from_view As Boolean
    ''' <summary>
    ''' Unlike the list properties below, this array has no initializer and stays Nothing until it
    ''' is assigned, so readers must handle null.
    ''' </summary>
    Public Property associated_devices As Integer()
    Public Property device_type As DeviceTypeInfo_m.DeviceTypeInfo
    Public Property device_image As String = ""
    Public Property UserNote As String = ""
    Public Property UserAccess As String = ""
    Public Property status_image As String = ""
    Public Property voice_command As String = ""
    Public Property misc As UInteger
    Public Property interface_name As String = ""
    ''' <summary>
    ''' Each child is a full device_datav2, so the tree can be any number of levels deep.
    ''' </summary>
    Public Property children As New List(Of device_datav2)
    Public Property ControlPairs As New List(Of CAPI.CAPIControl)
    Public Property StatusPairs As New List(Of VSVGPairs.VSPair)
    ''' <summary>
    ''' StatusControls and StatusGraphics hold PluginSdk objects, while ControlPairs and StatusPairs
    ''' hold the older API's pair types.
    ''' </summary>
    Public Property StatusControls As New List(Of HomeSeer.PluginSdk.Devices.Controls.StatusControl)
    Public Property StatusGraphics As New List(Of HomeSeer.PluginSdk.Devices.StatusGraphic)
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class device_data
    Public Property [ref] As Integer
    Public Property name As String = ""
    Public Property location As String = ""
    Public Property location2 As String = ""
    Public Property value As Double
    Public Property status As String = ""
    Public Property device_type_string As String = ""
    Public Property last_change As DateTime
    Public Property relationship As Integer
    Public Property hide_from_view As Boolean
    Public Property associated_devices As Integer()
    Public Property device_type As DeviceTypeInfo_m.DeviceTypeInfo
    Public Property device_type_values As Integer()
    Public Property UserNote As String = ""
    Public Property UserAccess As String = ""
    Public Property status_image As String = ""
    Public Property voice_command As String = ""
    Public Property misc As UInteger
    Public Property interface_name As String = ""
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class counter_data
    Public Property name As String = ""
    Public Property value As Double
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class device_control
    Public Property [ref] As Integer
    Public Property name As String = ""
    Public Property location As String = ""
    Public Property location2 As String = ""
    Public Property voice_command As String = ""
    ''' <summary>
    ''' Unlike the properties above, ControlPairs is a public field holding an untyped ArrayList.
    ''' </summary>
    Public ControlPairs As New ArrayList
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevelV2
    Public Name As String = "HomeSeer Devices Everything"
    Public Version As String = "2.2"
    Public TempFormatF As Boolean
    Public LocationFirst As Boolean = False
    Public gDeviceFeatureFormatForVoice As Integer
    Public gDeviceFeatureLocationFormatForVoice As Integer
    Public Devices As New List(Of device_datav2)
    Public Events As ArrayList = New ArrayList
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevel
    Public Name As String = "HomeSeer Devices"
    Public Version As String = "1.1"
    Public TempFormatF As Boolean
    Public Devices As New ArrayList
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevelEvents
    Public Name As String = "HomeSeer Events"
    Public Version As String = "1.0"
    Public Events As New ArrayList
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class TopLevelCounters
    Public Name As String = "HomeSeer Counters"
    Public Version As String = "1.0"
    Public Counters As New ArrayList
End Class

<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class event_control
    Public Group As String = ""
    Public Name As String = ""
    Public id As Integer
    Public voice_command As String = ""
    Public voice_command_enabled As Boolean
End Class

'Location export/import class
<Serializable()>
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
Public Class locations
    Public Name As String = "HomeSeer Locations"
    Public Version As String = "1.0"
    ''' <summary>
    ''' Both lists have no initializer and stay Nothing until set, so an instance created with
    ''' defaults carries no location entries.
    ''' </summary>
    Public location2 As IList
    Public location1 As IList
End Class
End Namespace
