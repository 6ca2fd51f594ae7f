' Builds plugin SDK HsDevice and HsFeature objects from a legacy DeviceClass by copying its fields
' across. The feature path also pulls in status controls and the merged status graphics from the
' sibling modules, picks the image for the current value and computes the displayed status from
' the assembled feature. Both methods end with RevertChanges, so the copied values are not left as
' pending changes on the new object.
Imports HomeSeer.PluginSdk.Devices
Imports ZenmeTo

Namespace Util.Devices

Public Module Converters

	<Runtime.CompilerServices.Extension>
	Public Function ToModernDevice(ind As Classes.DeviceClass) As HsDevice

		' The associated references are copied into a new HashSet, so duplicate refs collapse and
		' the result does not share the legacy array.
		Dim hsDevice = New HsDevice(ind.HSRef) With {
			.LastChange = ind.HSLast_Change,
			.Name = ind.HSName,
			.Value = ind.HSdevValue,
			.Status = ind.HSdevString,
			.StatusString = ind.HSdevString,
			.Address = ind.HSAddress,
			.Location = ind.HSLocation,
			.Location2 = ind.HSLocation2,
			.Interface = ind.HSInterface,
			.Relationship = ind.HSRelationship,
			.UserNote = ind.HSUserNote,
			.UserAccess = ind.HSUserAccess,
			.Misc = ind.Misc,
			.AssociatedDevices = New Generic.HashSet(Of Integer)(ind.HSAssociatedDevices),
			.VoiceCommand = ind.HSVoiceCommand,
			.IsValueInvalid = ind.InvalidValue,
			.TypeInfo = PluginLegacyTypeUtil.ToModernType(ind.HSDeviceType),
			.PlugExtraData = ZenmeTo.Devices.Util.Ped.ToModernType(ind.HSPlugExtraData),
			.Version = ind.Version,
			.DisplayedStatus = Nothing
		}
		' Summary is set after TypeInfo is built, so the legacy type string overrides whatever
		' ToModernType put there.
		hsDevice.TypeInfo.Summary = ind.HSDevice_Type_String

		hsDevice.RevertChanges()

		Return hsDevice

	End Function

	<Runtime.CompilerServices.Extension>
	Public Function ToModernFeature(ind As Classes.DeviceClass) As HsFeature

		Dim scheduleFeature = New HsFeature(ind.HSRef) With {
			.LastChange = ind.HSLast_Change,
			.Name = ind.HSName,
			.Value = ind.HSdevValue,
			.Status = ind.HSdevString,
			.StatusString = ind.HSdevString,
			.Address = ind.HSAddress,
			.Location = ind.HSLocation,
			.Location2 = ind.HSLocation2,
			.Interface = ind.HSInterface,
			.Relationship = ind.HSRelationship,
			.UserNote = ind.HSUserNote,
			.UserAccess = ind.HSUserAccess,
			.Misc = ind.Misc,
			.AssociatedDevices = New Generic.HashSet(Of Integer)(ind.HSAssociatedDevices),
			.VoiceCommand = ind.HSVoiceCommand,
			.IsValueInvalid = ind.InvalidValue,
			.TypeInfo = PluginLegacyTypeUtil.ToModernType(ind.HSDeviceType),
			.PlugExtraData = ZenmeTo.Devices.Util.Ped.ToModernType(ind.HSPlugExtraData),
			.Version = ind.Version
		}
		scheduleFeature.TypeInfo.Summary = ind.HSDevice_Type_String
		Try
			' AdditionalStatusData is not left Nothing: missing, empty or unconvertible display
			' data all give an empty list.
			If ind.HSAdditionalDisplayData Is Nothing OrElse ind.HSAdditionalDisplayData.Length = 0 Then
				scheduleFeature.AdditionalStatusData = New Generic.List(Of String)
			Else
				scheduleFeature.AdditionalStatusData = ind.HSAdditionalDisplayData?.ToList()
			End If
		Catch ex As Exception
			scheduleFeature.AdditionalStatusData = New Generic.List(Of String)
		End Try

		scheduleFeature.AddStatusControls(ind.GetStatusControlCollection())
		scheduleFeature.AddStatusGraphics(ind.GetStatusGraphicCollection())

		scheduleFeature.SetDisplayPriority(ind.DisplayIndex)
		scheduleFeature.DisplayType = CInt(ind.DisplayType)

		' The image is chosen from the graphic pairs by the device's current value.
		scheduleFeature.Image = ind.VGPairs.GetGraphic(ind.HSdevValue)

		' Set last because it is derived from the assembled feature, so controls, graphics, value
		' and image must already be in place.
		scheduleFeature.DisplayedStatus = Status.GetStatusForFeature(scheduleFeature)

		scheduleFeature.RevertChanges()

		Return scheduleFeature

	End Function

End Module

End Namespace
