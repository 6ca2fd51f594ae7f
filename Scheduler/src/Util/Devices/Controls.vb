' Converts between legacy value/status pairs and plugin SDK status controls. The DeviceClass
' extensions turn every pair not marked status-only into a StatusControl and leave status-only
' pairs to the graphics module. GetLegacyVsPairs works the other way for a CoreDeviceItem: it
' builds a clsVSPairs from the item's controls plus the status-only pairs derived from its
' graphics. Conversion errors are logged to the monitor instead of being raised.
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports ZenmeTo
Imports ZenmeTo.Devices.Util

Namespace Util.Devices

Public Module Controls

	<Runtime.CompilerServices.Extension>
	Public Function HasLegacyControlPairs(dv As Classes.DeviceClass) As Boolean
		Return dv.VSPairs?.CountControl > 0
	End Function
	<Runtime.CompilerServices.Extension>
	Public Function HasControls(dv As Classes.DeviceClass) As Boolean
		' Builds the whole converted list just to count it, so a device whose pairs are all
		' status-only reports False.
		Return dv.GetStatusControlCollection.Count > 0
	End Function


	<Runtime.CompilerServices.Extension>
	Public Function GetStatusControlCollection(dv As Classes.DeviceClass) As Generic.List(Of StatusControl)
		Dim allPairs = dv.VSPairs?.GetAllPairs()

		If allPairs Is Nothing Then Return New Generic.List(Of StatusControl)

		Dim ctrlPairs As New Generic.List(Of StatusControl)
		For Each allPair As VSVGPairs.VSPair In allPairs
			' Any pair whose ControlStatus is other than Status becomes a control; status-only
			' pairs feed GetStatusGraphicCollection instead.
			If allPair.ControlStatus <> ePairStatusControl.Status Then
				ctrlPairs.Add(ZenmeTo.Devices.Util.Controls.ToStatusControl(allPair))
			End If
		Next

		Return ctrlPairs

	End Function

	<Obsolete("This uses the CoreDeviceItem which has yet to be tested")>
	Friend Function GetLegacyVsPairs(cdi As ZenmeTo.Devices.CoreDeviceItem) As Classes.clsVSPairs
		'Make sure we try the legacy clsVSPairs blob first
		Try
			' A stored legacy blob takes precedence over rebuilding; if decoding it throws, a
			' warning is logged and the method falls through to rebuild from the modern
			' collections.
			If Not String.IsNullOrWhiteSpace(cdi.LegacyClsVsPairBlob) Then
				Return ZenmeTo.Util.DataEncoding.FromBase64String(Of Classes.clsVSPairs)(cdi.LegacyClsVsPairBlob)
			End If
		Catch ex As Exception
			WriteMon(ELogType.Warning, "HomeSeer", $"Error while converting StatusControls to clsVSPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
		End Try

		Dim fromControlCollection = cdi.StatusControls?.ToLegacyVsPairs()

		Dim fromGraphicCollection = cdi.StatusGraphics?.ToStatusOnlyVsPairs()

		' With no status-only graphics the control-derived pairs are returned unchanged, which is
		' Nothing when the item has no StatusControls.
		If fromGraphicCollection Is Nothing OrElse fromGraphicCollection.Count <= 0 Then Return fromControlCollection
		If fromControlCollection Is Nothing Then fromControlCollection = New Classes.clsVSPairs

		For Each sovPair In fromGraphicCollection
			Try
				' Each status-only pair is added on its own, so a rejected value is logged and
				' skipped without losing the rest.
				fromControlCollection.SetValue(sovPair)
			Catch ex As Exception
				WriteMon(ELogType.Warning, "HomeSeer", $"Error while adding status only StatusControl - {sovPair.Status} ({sovPair.Value}) - to clsVSPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
			End Try
		Next

		Return fromControlCollection

	End Function

	<Runtime.CompilerServices.Extension>
	Friend Function ToLegacyVsPairs(controlCollection As StatusControlCollection) As Classes.clsVSPairs
		Dim rtnPairs = New Classes.clsVSPairs
		If controlCollection?.Count <= 0 Then Return rtnPairs
		Try
			For Each control In controlCollection.Values
				' A failure on any control discards every pair converted so far and an empty
				' collection is returned.
				rtnPairs.SetValue(ZenmeTo.Devices.Util.Controls.ToLegacyVsPair(control))
			Next
		Catch ex As Exception
			WriteMon(ELogType.Error, "HomeSeer", $"Error while converting StatusControlCollection to clsVSPair - {ex.Message}")
			'Something went wrong. Return an empty collection
			Return New Classes.clsVSPairs
		End Try

		Return rtnPairs
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function GetVsPairCount(dv As Classes.DeviceClass) As Integer
		Return dv.VSPairs?.Count
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function GetStatusOnlyVsPairCount(dv As Classes.DeviceClass) As Integer
		Return dv.VSPairs?.CountStatusOnly
	End Function

End Module

End Namespace
