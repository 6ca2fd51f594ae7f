' Serves plugin requests for devices, features, refs and properties from the application's device
' store and answers in plugin SDK types. Single lookups fetch a DeviceClass from DeviceListSync
' with the ref prefixed by "K". Listings walk every entry with the enumerator from
' GetDeviceEnumerator. Results are converted to HsDevice or HsFeature through
' Util.Devices.Converters. Devices and features live in the same store and are told apart only by
' HSRelationshipRaw being Feature. UpdateDeviceByRef is the one method here that writes: it
' applies property changes to the stored device, then saves it through DoDBConfigItem.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.Runtime.InteropServices
Imports HomeSeer.Jui.Types
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Enums = HomeSeerAPI.Enums

#End Region

Namespace Scheduler
Partial Public Class hsapplication
	Inherits HSCF.Communication.ScsServices.Service.ScsService
	Implements _hsapplication, HomeSeer.PluginSdk.IHsController, IHSApplication

#Region "Events"

#End Region

#Region "   --- START : New Interfaces ---"

#Region "   --- Devices ---"


#Region "   --- Get Device/Feature ---"

	''' <summary>
	''' Converts the device first, then fetches and converts each ref in its AssociatedDevices. Each
	''' feature is added to Features and recorded for FeatureDisplayPriority. If the device or any
	''' one feature fails to convert, the whole call fails and no partial device is returned. The
	''' inner exception is wrapped, then wrapped again by the outer handler, so the caller sees the
	''' outer message with the original error further down the chain.
	''' </summary>
	Function GetDeviceWithFeaturesByRef(devRef As Integer) As HomeSeer.PluginSdk.Devices.HsDevice Implements _
	                                      HomeSeer.PluginSdk.IHsController.GetDeviceWithFeaturesByRef, _
	                                      _hsapplication.GetDeviceWithFeaturesByRef
		Try
			If PluginDebug Then
				WriteMon(ELogType.Debug, "Plugin", $"GetDeviceWithFeaturesByRef - devRef : {devRef}")
			End If

			' Refs are looked up with a "K" prefix, so ref 42 is fetched as "K42"; every ref
			' lookup in this class uses the same key form.
			Dim hsDev As DeviceClass = DeviceListSync($"K{devRef.ToString()}")
			Dim modernDev As HomeSeer.PluginSdk.Devices.HsDevice
			Try
				modernDev = Util.Devices.Converters.ToModernDevice(hsDev)
			Catch ex As Exception
				If PluginDebug Then
					WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {devRef} to HsDevice : {ex.Message}")
				End If

				Throw New Exception($"Error while converting {devRef} to HsDevice : {ex.Message}", ex)
			End Try

			' Keys are display priorities, so features come out sorted by them. A feature with
			' priority 0 is keyed by the current entry count instead. With features of priority 0,
			' 0, then 1, the keys are 0, 1, then 1 again. A stable sort keeps repeated keys in the
			' order the features were read.
			Dim ordList As New List(Of KeyValuePair(Of Integer, Integer))

			For Each featRef As Integer In modernDev.AssociatedDevices
				Try
					Dim feature As HomeSeer.PluginSdk.Devices.HsFeature = Util.Devices.Converters.ToModernFeature(
						DeviceListSync($"K{featRef.ToString()}"))

					' sort the features by preserving their priority
					If feature.DisplayPriority = 0 Then
						ordList.Add(New KeyValuePair(Of Integer, Integer)(ordList.Count, feature.Ref))
					Else
						ordList.Add(New KeyValuePair(Of Integer, Integer)(feature.DisplayPriority, feature.Ref))
					End If

					' Features keeps the order of AssociatedDevices; the display order is built
					' separately from ordList below.
					modernDev.Features.Add(feature)
				Catch ex As Exception
					If PluginDebug Then
						WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {featRef} to HsFeature : {ex.Message}")
					End If

					Throw New Exception($"Error while converting {featRef} to HsFeature : {ex.Message}", ex)
				End Try
			Next

			' set the feature priority
			modernDev.FeatureDisplayPriority = ordList.OrderBy(Function(p) p.Key).Select(Function(p) p.Value).ToList()

			' Runs only after Features and FeatureDisplayPriority are assigned, just before the
			' device is returned.
			modernDev.RevertChanges()

			If PluginDebug Then
				WriteMon(ELogType.Debug, "Plugin", $"GetDeviceWithFeaturesByRef - devRef : {devRef} - found {modernDev.Name}")
			End If

			Return modernDev
		Catch ex As Exception
			If PluginDebug Then
				WriteMon(ELogType.Debug, "Plugin", $"Exception while executing GetDeviceWithFeaturesByRef - devRef : {devRef} - message : {ex.Message}")
			End If

			Throw New Exception(
				$"Exception while executing GetDeviceWithFeaturesByRef - devRef : {devRef} - message : {ex.Message}", ex)
		End Try
	End Function

#End Region

#Region "   --- Get Refs ---"

' ReSharper disable once ConvertToExtensionMethod
	Function GetAllRefs() As List(Of Integer) Implements HomeSeer.PluginSdk.IHsController.GetAllRefs, _
	                                                     _hsapplication.GetAllRefs
		' Walks the whole store once and returns every ref, devices and features alike, in
		' enumeration order; an empty store gives an empty list.
		Dim devEnumerator As clsDeviceEnumeration = GetDeviceEnumerator()
		Dim refs As New List(Of Integer)

		While Not devEnumerator.Finished
			Dim d As DeviceClass = devEnumerator.GetNext()

			refs.Add(d.HSRef)
		End While

		Return refs
	End Function

' ReSharper disable once ConvertToExtensionMethod
	Function GetAllDeviceRefs() As List(Of Integer) Implements HomeSeer.PluginSdk.IHsController.GetAllDeviceRefs, _
	                                                           _hsapplication.GetAllDeviceRefs
		Dim devEnumerator As clsDeviceEnumeration = GetDeviceEnumerator()
		Dim refs As New List(Of Integer)

		While Not devEnumerator.Finished
			Dim d As DeviceClass = devEnumerator.GetNext()

			' Anything whose relationship is not Feature counts as a device here, whatever other
			' relationship value it holds.
			If d.HSRelationshipRaw <> Enums.eRelationship.Feature Then refs.Add(d.HSRef)
		End While

		Return refs
	End Function

	Function GetAllDevices(withFeatures As Boolean) As List(Of HomeSeer.PluginSdk.Devices.HsDevice) Implements _
		HomeSeer.PluginSdk.IHsController.GetAllDevices, _hsapplication.GetAllDevices
		' Logged as a warning on every call, whatever the debug setting, because the call converts
		' every device in the store.
		WriteMon(ELogType.Warning, "Plugin", "A plugin has requested a list of all of the devices in HomeSeer")
		Dim devEnumerator As clsDeviceEnumeration = GetDeviceEnumerator()
		Dim devs As New List(Of HomeSeer.PluginSdk.Devices.HsDevice)

		While Not devEnumerator.Finished
			Dim d As DeviceClass = devEnumerator.GetNext()

			If d.HSRelationshipRaw <> Enums.eRelationship.Feature Then
				Dim modernDev As HomeSeer.PluginSdk.Devices.HsDevice
				Try
					modernDev = Util.Devices.Converters.ToModernDevice(d)
				Catch ex As Exception
					If PluginDebug Then
						WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {d.HSRef} to HsDevice : {ex.Message}")
					End If

					' A device that fails to convert is skipped and the listing goes on, unlike
					' GetDeviceWithFeaturesByRef, which throws.
					Continue While
				End Try

				If withFeatures Then
					For Each featRef As Integer In modernDev.AssociatedDevices
						' A feature that fails to load is left out and its device is still
						' returned. Here features are only added to Features; no display-priority
						' list is built as in GetDeviceWithFeaturesByRef.
						Try
							Dim feat As DeviceClass = DeviceListSync($"K{featRef.ToString()}")
							modernDev.Features.Add(Util.Devices.Converters.ToModernFeature(feat))
						Catch ex As Exception
							If PluginDebug Then
								WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {featRef} to HsFeature : {ex.Message}")
							End If
						End Try
					Next
				End If

				devs.Add(modernDev)
			End If
		End While

		Return devs
	End Function

' ReSharper disable once ConvertToExtensionMethod
	Function GetAllFeatureRefs() As List(Of Integer) Implements HomeSeer.PluginSdk.IHsController.GetAllFeatureRefs, _
	                                                            _hsapplication.GetAllFeatureRefs
		Dim devEnumerator As clsDeviceEnumeration = GetDeviceEnumerator()
		Dim refs As New List(Of Integer)

		While Not devEnumerator.Finished
			Dim d As DeviceClass = devEnumerator.GetNext()

			' The exact complement of GetAllDeviceRefs: together the two lists hold the same refs
			' as GetAllRefs.
			If d.HSRelationshipRaw = Enums.eRelationship.Feature Then refs.Add(d.HSRef)
		End While

		Return refs
	End Function

	Function GetRefsByInterface(interfaceName As String, Optional deviceOnly As Boolean = False) As List(Of Integer) _
		Implements HomeSeer.PluginSdk.IHsController.GetRefsByInterface, _hsapplication.GetRefsByInterface
		Dim devEnumerator As clsDeviceEnumeration = GetDeviceEnumerator()
		Dim refs As New List(Of Integer)

		While Not devEnumerator.Finished
			Dim d As DeviceClass = devEnumerator.GetNext()

			' Matching ignores case because both sides are lowercased, so "Z-Wave" matches
			' "z-wave".
			If Not d.HSInterface.ToLower() = interfaceName.ToLower() Then Continue While

			' With deviceOnly True, features are dropped; with the default False, devices and
			' features are both returned.
			If deviceOnly And d.HSRelationshipRaw = Enums.eRelationship.Feature Then Continue While

			refs.Add(d.HSRef)
		End While

		Return refs
	End Function

#End Region

#Region "   --- Get Properties ---"

	Function GetPropertyByInterface(interfaceName As String, devProp As HomeSeer.PluginSdk.Devices.EProperty,
	                                Optional deviceOnly As Boolean = False) As Dictionary(Of Integer, Object) Implements _
		HomeSeer.PluginSdk.IHsController.GetPropertyByInterface, _hsapplication.GetPropertyByInterface
		Dim devEnumerator As clsDeviceEnumeration = GetDeviceEnumerator()
		Dim propDict As New Dictionary(Of Integer, Object)

		While Not devEnumerator.Finished
			Dim d As DeviceClass = devEnumerator.GetNext()

			If Not d.HSInterface.ToLower() = interfaceName.ToLower() Then Continue While

			If deviceOnly And d.HSRelationshipRaw = Enums.eRelationship.Feature Then Continue While

			' The result is keyed by ref, and each value is whatever GetPropertyByType returns for
			' that entry, boxed as Object.
			propDict.Add(d.HSRef, d.GetPropertyByType(devProp))
		End While

		Return propDict
	End Function

	Function GetNameByRef(devRef As Integer) As String Implements HomeSeer.PluginSdk.IHsController.GetNameByRef, _
	                                                              _hsapplication.GetNameByRef
		Return DeviceName(devRef)
	End Function


#End Region

#Region "   --- Is Feature Value Valid ---"

	Function IsFeatureValueValid(devRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.IsFeatureValueValid, _
	                                                                       _hsapplication.IsFeatureValueValid
		Dim d As DeviceClass

		' Any failure, including an unknown ref, is reported as False rather than thrown.
		Try
			d = DeviceListSync($"K{devRef.ToString()}")

			Return d.IsValueValid()
		Catch ex As Exception

		End Try

		Return False
	End Function


#End Region

#Region "   --- Thin Devices ---"

	Function GetPropertyByRef(devOrFeatRef As Integer, prop As HomeSeer.PluginSdk.Devices.EProperty) As Object Implements HomeSeer.PluginSdk.IHsController.GetPropertyByRef, _
	                                                                                                                       _hsapplication.GetPropertyByRef
		Dim d As DeviceClass

		Try
			' An unknown ref or a failed read gives Nothing, so a caller cannot tell it from a
			' property whose value is Nothing.
			d = DeviceListSync($"K{devOrFeatRef.ToString()}")

			Return d.GetPropertyByType(prop)
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Function IsFlagOnRef(devOrFeatRef As Integer, miscFlag As HomeSeer.PluginSdk.Devices.EMiscFlag) As Boolean Implements _
		HomeSeer.PluginSdk.IHsController.IsFlagOnRef, _hsapplication.IsFlagOnRef
		Dim d As DeviceClass

		Try
			d = DeviceListSync($"K{devOrFeatRef.ToString()}")

			' Errors map to False, so an unknown ref reads the same as a flag that is not set.
			Return d.MISC_Check(Nothing, miscFlag)
		Catch ex As Exception
			Return False
		End Try
	End Function


	Function IsRefDevice(devRef As Integer) As Boolean Implements HomeSeer.PluginSdk.IHsController.IsRefDevice, _
	                                                              _hsapplication.IsRefDevice
		' Refs below 1, such as 0 or -5, return False without a lookup. A ref that is not found,
		' or that is a feature, also returns False.
		If devRef < 1 Then Return False

		Dim d As DeviceClass = Nothing

		Try
			d = DeviceListSync($"K{devRef.ToString()}")
		Catch ex As Exception
			d = Nothing
		End Try

		If d Is Nothing Then Return False

		Return (d.HSRelationshipRaw <> Enums.eRelationship.Feature)
	End Function

#End Region

#Region "   --- Get Feature ---"

	Function GetFeatureByRef(featRef As Integer) As HomeSeer.PluginSdk.Devices.HsFeature Implements HomeSeer.PluginSdk.IHsController.GetFeatureByRef, _
	                                                                                               _hsapplication.GetFeatureByRef
		Try

			' The relationship is not checked here, so whatever entry the ref names is converted
			' as a feature.
			Dim oDev As DeviceClass = DeviceListSync($"K{featRef.ToString()}")
			Return Util.Devices.Converters.ToModernFeature(oDev)

		Catch ex As Exception
			' Errors are logged at error level and the method returns Nothing instead of throwing.
			WriteMon("Error", $"Error while getting feature {featRef} : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		Return Nothing
	End Function

	Function GetFeatureByCode(featCode As String) As HomeSeer.PluginSdk.Devices.HsFeature Implements HomeSeer.PluginSdk.IHsController.GetFeatureByCode, _
	                                                                                                 _hsapplication.GetFeatureByCode
		Try
			' Looked up by code rather than by ref key.
			Dim d As DeviceClass = GetDeviceByCode(featCode)

			If d Is Nothing Then
				' This message is written whether or not PluginDebug is set.
				WriteMon(ELogType.Debug, "Plugin", $"GetFeatureByCode: No feature found with code {featCode}")
				Return Nothing
			End If

			Return Util.Devices.Converters.ToModernFeature(d)
		Catch ex As Exception
			WriteMon("Error", $"GetFeatureByCode: Error while getting feature with code {featCode} : {ex.Message}", "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		Return Nothing
	End Function

	Function GetFeatureByAddress(featAddress As String) As HomeSeer.PluginSdk.Devices.HsFeature Implements HomeSeer.PluginSdk.IHsController.GetFeatureByAddress, _
	                                                                                                      _hsapplication.GetFeatureByAddress
		Try
			' Unlike GetFeatureByCode, both a missing address and an error return Nothing without
			' any log entry.
			Dim d As DeviceClass = GetDeviceByAddress(featAddress)

			If d Is Nothing Then Return Nothing

			Return Util.Devices.Converters.ToModernFeature(d)
		Catch ex As Exception
		End Try

		Return Nothing
	End Function

#End Region

#Region "   --- Update Device ---"

	''' <summary>
	''' Returns Nothing for an unknown ref and throws for a feature ref. An error on one property is
	''' logged and the remaining changes are still applied. The device is saved once at the end and
	''' returned converted.
	''' </summary>
	Function UpdateDeviceByRef(devRef As Integer, changes As Dictionary(Of HomeSeer.PluginSdk.Devices.EProperty, Object)) As HomeSeer.PluginSdk.Devices.HsDevice Implements _
		HomeSeer.PluginSdk.IHsController.UpdateDeviceByRef, _
		_hsapplication.UpdateDeviceByRef
		Dim d As DeviceClass = Nothing

		Try
			d = DeviceListSync($"K{devRef.ToString()}")
		Catch ex As Exception
			d = Nothing
		End Try

		If d Is Nothing Then Return Nothing

		If d.HSRelationshipRaw = Enums.eRelationship.Feature Then
			Throw New Exception($"Ref {devRef} is a feature.  Please use UpdateFeatureByRef()")
		End If

		Dim doUpdateLastChange As Boolean = False

		'Add this property change explicitly as we don't want it treated as a status change unless the plugin changes other properties at the same time
		If changes.ContainsKey(EProperty.Value)

			' Value is set here, before the loop, and the loop's Value case does nothing, so Value
			' is applied once and never stamps HSLast_Change on its own.
			d.SetPropertyByType(EProperty.Value, changes(EProperty.Value))

		End If

		For Each e As KeyValuePair(Of EProperty, Object) In changes
			Try
				'Note values for these properties can be changed without affecting the hsLast_Change property. 
				'The hsLast_change prop is only changed if a plugin changes the other properties at the same time.
				'We don't want plugins to falsely trigger any device status change/changer only automations
				'Polling plugins also set these values, upon every successful poll of the device, we can't expect plugins to only update
				'the hsLast_change value if the reported value has changed 'they may not even know or care. 
				Select Case e.Key
					' Status, Last_Change and AssociatedDevices in changes are ignored. For
					' example, {Value: 5, Name: "x"} sets both and stamps the last change, while
					' {Value: 5, Status: ...} only sets the value.
					Case EProperty.Value, EProperty.Status, EProperty.Last_Change, EProperty.AssociatedDevices
						'Don't alter l.Status here as this is an HSObject who's value is meaninless and not reported in any plugin SDK dev

					Case EProperty.FeaturePriority
						' The value must be exactly List(Of Integer); other collection types are
						' rejected. A Nothing value also fails at GetType and is logged by the
						' handler below, like any other error.
						If Not e.Value.GetType() Is GetType(List(Of Integer)) Then _
							Throw New ArgumentException($"Invalid type for property {EProperty.FeaturePriority}")

						' The list is checked against the device's associated devices before any
						' feature is touched, so a rejected list changes nothing.
						If Not ZenmeTo.Util.Comparisons.IsEqual(d.HSAssociatedDevices, e.Value) Then
							If PluginDebug Then _
								WriteMon(ELogType.Debug, "Plugin",
								         $"UpdateDeviceByRef ({devRef}) - Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")

							Throw New ArgumentException(
								"Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
						End If


						Dim fl As DeviceClass
						Dim newPriorities As List(Of Integer) = e.Value
						' Priorities are 1-based list positions: {30, 12, 45} gives feature 30
						' priority 1, feature 12 priority 2 and feature 45 priority 3. Each
						' feature is saved at once, separately from the device save at the end.
						For x As Integer = 1 To newPriorities.Count
							Try
								fl = DeviceListSync("K" & newPriorities(x - 1).ToString())

								' need to temporarily save the DisplayPriority onto the feature
								If fl IsNot Nothing Then fl.SetPropertyByType(EProperty.FeaturePriority, x)
								' A ref that yields no feature ends up in the catch below, which
								' logs x as its 1-based position.
								SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, fl, fl.HSRef)
							Catch ex As Exception
								If PluginDebug Then _
									WriteMon(ELogType.Debug, "Plugin",
									         $"Error while updating device {devRef} property {e.Key} : No feature found with ref at index {x}")
							End Try
						Next

					' Every other property goes through SetPropertyByType and counts as a real
					' change for HSLast_Change.
					Case Else
						d.SetPropertyByType(e.Key, e.Value)
						doUpdateLastChange = True
				End Select
			Catch ex As Exception
				WriteMon(ELogType.Error, "Plugin",
				         $"Error while updating device {devRef} property {e.Key} : {ex.Message}")
			End Try
		Next

		' Stamped once, however many properties changed. A call that only changes Value, the
		' ignored properties or FeaturePriority leaves HSLast_Change untouched.
		If doUpdateLastChange Then d.HSLast_Change = DateTime.Now
		' The device is saved even when nothing changed or every change failed.
		SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, d, d.HSRef)

		' Converted with ToModernDevice only; features are not added the way
		' GetDeviceWithFeaturesByRef adds them.
		Return Util.Devices.Converters.ToModernDevice(d)
	End Function

#End Region

#Region "   --- OBSOLETE List of Device ---"

#End Region
#End Region
#End Region

End Class
End Namespace
