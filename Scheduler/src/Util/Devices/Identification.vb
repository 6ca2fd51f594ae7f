Imports HomeSeer.PluginSdk.Devices

Namespace Util.Devices
''' <summary>
''' Each check comes in two overloads, one for the legacy DeviceClass and one for the plugin SDK's
''' AbstractHsDevice, so callers holding either model get the same test.
''' </summary>
Public Module Identification

	<Runtime.CompilerServices.Extension>
	Public Function IsDevice(dv As Classes.DeviceClass) As Boolean
		' Parent_Root (2) is treated as a device and Child (4) as a feature. Any other value is
		' neither.
		Return dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root
	End Function
	''' <summary>
	''' Friend, so only this assembly can call the SDK overload; it reads Relationship and compares
	''' against the SDK's ERelationship rather than the legacy enum.
	''' </summary>
	<Runtime.CompilerServices.Extension>
	Friend Function IsDevice(dv As AbstractHsDevice) As Boolean
		Return dv.Relationship = HomeSeer.PluginSdk.Devices.Identification.ERelationship.Device
	End Function


	<Runtime.CompilerServices.Extension>
	Public Function IsFeature(dv As Classes.DeviceClass) As Boolean
		Return dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child
	End Function
	''' <summary>
	''' Any relationship other than Device or Feature makes both SDK checks return False.
	''' </summary>
	<Runtime.CompilerServices.Extension>
	Friend Function IsFeature(dv As AbstractHsDevice) As Boolean
		Return dv.Relationship = HomeSeer.PluginSdk.Devices.Identification.ERelationship.Feature
	End Function

End Module

End Namespace
