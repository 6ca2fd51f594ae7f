' Produces one ordered list of SDK StatusGraphic entries from a legacy device by merging its
' status-only value pairs, which carry labels, with its graphic pairs, which carry images. It also
' rebuilds legacy clsVGPairs from a CoreDeviceItem. Both sources are sorted by target value and
' then merged head by head. Where entries overlap, ranges are split or trimmed by 0.001 so each
' piece gets both a label and an image where possible.
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports ZenmeTo.Devices.Util

Namespace Util.Devices
Public Module Graphics

	<Runtime.CompilerServices.Extension>
	Public Function HasLegacyGraphics(dv As Classes.DeviceClass) As Boolean
		Return dv.VSPairs?.CountStatus > 0 OrElse dv.VGPairs?.Count > 0
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function HasGraphics(dv As Classes.DeviceClass) As Boolean
		Return dv.GetStatusGraphicCollection.Count > 0
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function GetStatusGraphicCollection(dv As Classes.DeviceClass) As Generic.List(Of StatusGraphic)
		Dim rtnGraphics As New Generic.List(Of StatusGraphic)

		Dim vgPairs = dv?.VGPairs?.GetAllPairs()
		Dim vsPairs = dv?.VSPairs?.GetAllPairs()

		Dim pairGraphics As New Generic.List(Of StatusGraphic)
		Dim orphanCtrlGraphics As New Generic.List(Of StatusGraphic)

		If Not vsPairs Is Nothing Then
			For Each vsPair As VSVGPairs.VSPair In vsPairs
				If vsPair.ControlStatus = ePairStatusControl.Status Then
					orphanCtrlGraphics.Add(ZenmeTo.Devices.Util.Controls.ToStatusGraphic(vsPair))
				End If
			Next
		End If

		If Not vgPairs Is Nothing Then
			For Each vgPair As VSVGPairs.VGPair In vgPairs
				Try
					pairGraphics.Add(ZenmeTo.Devices.Util.Graphics.ToStatusGraphic(vgPair))
				Catch ex As Exception
					' A graphic pair that fails to convert is logged and dropped, and the merge
					' continues with the rest.
					WriteMon(ELogType.Warning, "HomeSeer", "Device " & DeviceName(dv.HSRef) & " has an invalid graphics pair and it is being ignored: " & ex.Message)
				End Try
			Next
		End If

		' need to merge the graphics, much more testing needed for control

		' sort the control status pair graphics
		orphanCtrlGraphics.Sort(Function(x, y) x.GetTargetValue.CompareTo(y.GetTargetValue))

		' sort the graphics pair graphics
		pairGraphics.Sort(Function(x, y) x.GetTargetValue.CompareTo(y.GetTargetValue))

		'merge until both lists are exhausted
		Do While orphanCtrlGraphics.Count > 0 OrElse pairGraphics.Count > 0
			' Each pass looks at the head of both sorted lists; once one list is empty the other
			' is appended whole, which ends the loop.
			If orphanCtrlGraphics.Count = 0 Then
				rtnGraphics.AddRange(pairGraphics)
				pairGraphics.Clear()
			ElseIf pairGraphics.Count = 0 Then
				rtnGraphics.AddRange(orphanCtrlGraphics)
				orphanCtrlGraphics.Clear()
			Else
				' Heads are compared by target value with a 0.001 tolerance; a head range that
				' gets shortened is edited in place and the lists are not re-sorted.
				Dim vgpg As StatusGraphic = pairGraphics.Item(0)
				Dim vspg As StatusGraphic = orphanCtrlGraphics.Item(0)

				' check for overlaps
				If Math.Abs(vspg.GetTargetValue - vgpg.GetTargetValue) < 0.001 Then
					' Equal targets: two single values merge into the graphic entry, which takes
					' the status label. When one side is a single value and the other a range, the
					' single entry takes the other's label or image, and the range's minimum moves
					' up 0.001 so it starts just past that value.
					If (Not vspg.IsRange AndAlso Not vgpg.IsRange) Then
						vgpg.Label = vspg.Label
						rtnGraphics.Add(vgpg)
						pairGraphics.RemoveAt(0)
						orphanCtrlGraphics.RemoveAt(0)
					ElseIf (Not vspg.IsRange AndAlso vgpg.IsRange) Then
						vspg.Graphic = vgpg.Graphic
						rtnGraphics.Add(vspg)
						orphanCtrlGraphics.RemoveAt(0)
						vgpg.RangeMin = vgpg.RangeMin + 0.001
					ElseIf (vspg.IsRange AndAlso Not vgpg.IsRange) Then
						vgpg.Label = vspg.Label
						rtnGraphics.Add(vgpg)
						pairGraphics.RemoveAt(0)
						vspg.RangeMin = vspg.RangeMin + 0.001
					Else
						' both are ranges
						If Math.Abs(vspg.RangeMax - vgpg.RangeMax) < 0.001 Then
							' Two ranges with the same target: equal ends merge into one entry.
							' Otherwise the shorter range is emitted with the other's label or
							' image, and the longer one restarts 0.001 past the shorter one's end.
							vgpg.Label = vspg.Label
							rtnGraphics.Add(vgpg)
							pairGraphics.RemoveAt(0)
							orphanCtrlGraphics.RemoveAt(0)
						ElseIf vspg.RangeMax < vgpg.RangeMax Then
							vspg.Graphic = vgpg.Graphic
							rtnGraphics.Add(vspg)
							orphanCtrlGraphics.RemoveAt(0)
							vgpg.RangeMin = vspg.RangeMax + 0.001
						Else
							' vgpg.RangeMax < vspg.RangeMax 
							vgpg.Label = vspg.Label
							rtnGraphics.Add(vgpg)
							pairGraphics.RemoveAt(0)
							vspg.RangeMin = vgpg.RangeMax + 0.001
						End If
					End If
				ElseIf vspg.GetTargetValue < vgpg.GetTargetValue Then
					' The status head comes first: a single value, or a range ending before the
					' graphic's target, is emitted as is, without an image.
					If Not vspg.IsRange Then
						rtnGraphics.Add(vspg)
						orphanCtrlGraphics.RemoveAt(0)
					Else ' control status pair is a range
						If vspg.RangeMax < vgpg.GetTargetValue Then
							rtnGraphics.Add(vspg)
							orphanCtrlGraphics.RemoveAt(0)
						Else
							' An overlapping status range is split. A clone ending 0.001 below the
							' graphic's target is emitted, and the remainder restarts at that
							' target, becoming a single value if it ended there. For example, a
							' range 0–10 meeting a graphic at 5 emits 0–4.999 and keeps 5–10 for
							' the next pass.
							Dim vgpgc = vspg.Clone()
							vgpgc.RangeMax = vgpg.GetTargetValue - 0.001
							rtnGraphics.Add(vgpgc)
							If Math.Abs(vspg.RangeMax - vgpg.GetTargetValue) < 0.001 Then
								vspg.IsRange = False
								vspg.Value = vgpg.GetTargetValue
								vspg.TargetRange = New ValueRange(0, 0)
							Else
								vspg.RangeMin = vgpg.GetTargetValue
							End If
						End If
					End If
				Else ' vspg.GetTargetValue > vgpg.GetTargetValue
					' Mirror of the branch above with the roles swapped: the graphic head is
					' emitted first, and an overlapping graphic range is split at the status
					' target.
					If Not vgpg.IsRange Then
						rtnGraphics.Add(vgpg)
						pairGraphics.RemoveAt(0)
					Else ' graphics pair is a range
						If vgpg.RangeMax < vspg.GetTargetValue Then
							rtnGraphics.Add(vgpg)
							pairGraphics.RemoveAt(0)
						Else
							Dim vspgc = vgpg.Clone()
							vspgc.RangeMax = vspg.GetTargetValue - 0.001
							rtnGraphics.Add(vspgc)
							If Math.Abs(vgpg.RangeMax - vspg.GetTargetValue) < 0.001 Then
								vgpg.IsRange = False
								vgpg.Value = vspg.GetTargetValue
								vgpg.TargetRange = New ValueRange(0, 0)
							Else
								vgpg.RangeMin = vspg.GetTargetValue
							End If
						End If
					End If
				End If
			End If
		Loop

		Return rtnGraphics
	End Function

	Public Function GetLegacyVgPairs(cdi As ZenmeTo.Devices.CoreDeviceItem) As Classes.clsVGPairs
		Try
			' As with value pairs, a stored legacy blob is preferred, and a failure to decode it
			' falls back to rebuilding from the modern graphics.
			If Not String.IsNullOrWhiteSpace(cdi.LegacyClsVgPairBlob) Then
				Return ZenmeTo.Util.DataEncoding.FromBase64String(Of Classes.clsVGPairs)(cdi.LegacyClsVgPairBlob)
			End If
		Catch ex As Exception
			WriteMon(ELogType.Warning, "HomeSeer", $"Error while converting StatusGraphics to clsVGPairs for {cdi.Name} ({cdi.Ref}) - {ex.Message}")
		End Try
		Dim rtnVgPairs As New Classes.clsVGPairs
		Dim vgPairs = cdi.StatusGraphics?.ToLegacyVgPairs()
		' An empty conversion gives an empty collection; a failure while copying any pair discards
		' the partial result.
		If vgPairs?.Count <= 0 Then Return rtnVgPairs

		Try
			For Each pair As VSVGPairs.VGPair In vgPairs
				rtnVgPairs.SetValue(pair)
			Next
		Catch ex As Exception
			WriteMon(ELogType.Error, "HomeSeer", $"Error while converting StatusGraphicCollection to clsVGPairs - {ex.Message}")
			'Something went wrong. Return an empty collection
			Return New Classes.clsVGPairs
		End Try

		Return rtnVgPairs
	End Function

	<Runtime.CompilerServices.Extension>
	Public Function GetVgPairCount(dv As Classes.DeviceClass) As Integer
		Return dv.VGPairs?.Count
	End Function

End Module
End Namespace
