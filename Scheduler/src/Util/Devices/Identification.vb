Imports HomeSeer.PluginSdk.Devices

Namespace Util.Devices
Public Module Identification

	<Runtime.CompilerServices.Extension>
	Public Function IsDevice(dv As Classes.DeviceClass) As Boolean
		' Relationship value 2 is treated as a device and 4 as a feature. Any other value is
		' neither.
		Return CInt(dv.HSRelationship) = 2
	End Function
	<Runtime.CompilerServices.Extension>
	Friend Function IsDevice(dv As AbstractHsDevice) As Boolean
		Return CInt(dv.Relationship) = 2
	End Function


	<Runtime.CompilerServices.Extension>
	Public Function IsFeature(dv As Classes.DeviceClass) As Boolean
		Return CInt(dv.HSRelationship) = 4
	End Function
	<Runtime.CompilerServices.Extension>
	Friend Function IsFeature(dv As AbstractHsDevice) As Boolean
		Return CInt(dv.Relationship) = 4
	End Function

End Module

End Namespace
