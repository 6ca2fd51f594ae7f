' Routes control requests to devices, builds a display status for a device, and lists the controls
' a device offers. Incoming control requests are checked against the device list, and only those
' whose device resolves go on to ControlDevice. The status builder returns the value, a CSS class,
' status text and an image path. The control lister numbers its entries with a running CCIndex:
' button scripts first, then control pairs. Because the counter rises with every Add, CCIndex
' equals list position, and CAPIGetControlByRefAndIndex depends on that when it indexes the list.
' Device lookups that throw are treated as device not found.
Imports HomeSeer.PluginSdk
Imports HomeSeerAPI
Imports HomeSeerAPI.CAPI
Imports HomeSeerAPI.Enums
Imports ZenmeTo.Devices.Util
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Public Module CAPICode

	''' <summary>
	''' CAPI Activity and Events Control Handler
	''' </summary>
	Public Function CAPIControlHandler(ByVal CCInfo As CAPIControl) As CAPIControlResponse
		' A null request counts as success. A non-null request is wrapped in a one-element array
		' so the array overload does the validation and the call.
		If CCInfo Is Nothing Then Return CAPIControlResponse.All_Success

		Return CAPIControlHandler(New CAPIControl() {CCInfo})
	End Function

	''' <summary>
	''' Returns Indeterminate when no non-null requests remain, All_Failed when the ignored count
	''' equals that number, Some_Failed when some were ignored, and All_Success otherwise. For
	''' example, three non-null requests where one has Ref 0 give expected 3 and ignored 1, so the
	''' result is Some_Failed.
	''' </summary>
	Public Function CAPIControlHandler(ByVal CCInfo() As CAPIControl) As CAPIControlResponse
		If CCInfo Is Nothing Then Return CAPIControlResponse.All_Success
		If CCInfo.Count < 1 Then Return CAPIControlResponse.All_Success

		Dim provisional As List(Of CAPIControl) = New List(Of CAPIControl)

		Dim dv As DeviceClass = Nothing
		Dim dvIngored As Integer = 0

		Dim dcaList As List(Of CAPIControl) = New List(Of CAPIControl)
		Dim dca As CAPIControl = Nothing

		' Null entries are dropped in this first pass so that expected counts only real requests,
		' but each one still adds to the ignored count.
		For Each dca In CCInfo
			If dca Is Nothing Then
				dvIngored += 1
				Continue For
			End If

			dcaList.Add(dca)
		Next

		Dim expected As Integer = dcaList.Count

		For Each dca In dcaList
			If dca IsNot Nothing Then
				' Refs below 1 are never valid devices, so they are rejected without a lookup.
				If dca.Ref < 1 Then
					dvIngored += 1
				Else
					dv = Nothing
					Try
						' A lookup that throws is handled the same way as a missing device.
						dv = Scheduler.Global_Utils.GetDeviceByRef(dca.Ref)
					Catch ex As Exception
						dv = Nothing
					End Try

					If dv Is Nothing Then
						dvIngored += 1
					Else
						provisional.Add(dca)
					End If
				End If
			End If
		Next

		' Only requests whose device was found are forwarded. This call runs before the result is
		' worked out, even when the list is empty.
		ControlDevice(provisional, True, "")

		If (expected = 0) Then Return CAPIControlResponse.Indeterminate

		If dvIngored > 0 Then
			If (dvIngored = expected) Then Return CAPIControlResponse.All_Failed
			Return CAPIControlResponse.Some_Failed
		End If

		Return CAPIControlResponse.All_Success
	End Function


	''' <summary>
	''' CAPI GetStatus
	''' </summary>
	<Obsolete("Use Util.Devices.Status.GetCapiStatus() instead")>
	Public Function CAPIGetStatus(ByVal dvRef As Integer) As CAPI.CAPIStatus
		' Refs below 1 return a default status without touching the device list.
		If dvRef < 1 Then Return New CAPI.CAPIStatus()

		Dim dv As DeviceClass = Nothing
		Try
			' The device list is keyed by "K" plus the ref, so ref 12 is looked up as "K12".
			dv = CType(Scheduler.Global_Lists.DeviceListSync("K" & dvRef.ToString), DeviceClass)
		Catch ex As Exception
			dv = Nothing
		End Try

		If dv Is Nothing Then Return New CAPI.CAPIStatus()

		Return Scheduler.Util.Devices.Status.GetCapiStatus(dv)
	End Function




	''' <summary>
	''' An object oriented way to call CAPI GetStatus
	''' </summary>
	<Obsolete("Use Util.Devices.Status.GetCapiStatus() instead")>
	Public Function CAPIGetStatus(ByRef dv As Scheduler.Classes.DeviceClass) As CAPI.CAPIStatus
		' The class stays "tablecelldefault" unless the value maps to an On, Off or Dim use, or
		' custom text replaces it.
		Dim CS As CAPIStatus = New CAPIStatus
		CS.ClassName = "tablecelldefault"

		If dv Is Nothing Then Return CS

		Dim status As Devices.Controls.EControlUse = Devices.Controls.EControlUse.NotSpecified

		Dim devValue As String = dv.HSdevString
		If devValue Is Nothing Then devValue = ""

		CS.Value = dv.HSdevValue

		Try
			' An invalid value returns at once with the unknown text and image, skipping every
			' text and image rule below.
			If dv.InvalidValue Then
				CS.ClassName = "tablecellunknown"
				CS.Status = "Unknown"
				CS.StatusHTML = "Unknown"
				CS.ImageFile = "/images/HomeSeer/status/unknown.png"
				Return CS
			End If

			' The class comes from the control use of the current value. On and OnAlternate share
			' the same class.
			status = dv.VSPairs.GetControlUse(dv.HSdevValue)

			Select Case status
				Case Devices.Controls.EControlUse.On,
					Devices.Controls.EControlUse.OnAlternate
					CS.ClassName = "tablecellon"
				Case Devices.Controls.EControlUse.Off
					CS.ClassName = "tablecelloff"
				Case Devices.Controls.EControlUse.Dim
					CS.ClassName = "tablecelldim"
			End Select

			Dim sText As String = devValue
			If sText Is Nothing Then sText = ""

			' With NO_STATUS_DISPLAY set, this block builds no status text.
			If dv.dvMISC_Check(dvMISC.NO_STATUS_DISPLAY) = False Then
				' A non-blank device string wins over every pair. StatusHTML keeps the markup, and
				' Status gets "<br>" turned into line breaks before the HTML is stripped.
				If Not String.IsNullOrWhiteSpace(sText) Then
					CS.ClassName = "tablecellcustom"
					CS.StatusHTML = sText
					CS.Status = StripHTML(sText.Replace("<br>", vbCrLf), True)

				Else
					' First try VSPairs
					Dim statuses As Nullable(Of Integer) = dv.VSPairs?.CountStatus
					Dim ranges As Nullable(Of Integer) = dv.VGPairs?.Count
					Dim VSVGPairFound As Boolean = False


					' Status pairs are tried first. A leading "~" is removed from the pair text
					' before it is shown.
					If (statuses.HasValue AndAlso statuses.Value > 0) Then
						sText = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)

						If sText Is Nothing Then sText = ""
						If sText.StartsWith("~") Then sText = sText.Substring(1)

						CS.StatusHTML = sText
						CS.Status = StripHTML(sText.Replace("<br>", vbCrLf), True)

						VSVGPairFound = True

					End If

					' Version 4.0 and later devices get two more sources. Any VSPair is used if no
					' status pair matched, and then a range graphic label overrides whatever text
					' was found earlier.
					If dv.Version >= 4.0 Then

						statuses = dv.VSPairs?.Count
						If Not VSVGPairFound AndAlso (statuses.HasValue AndAlso statuses.Value > 0) Then
							sText = dv.VSPairs.GetString(dv.HSdevValue, dv.HSScaleText, dv.HSAdditionalDisplayData)

							If sText Is Nothing Then sText = ""
							If sText.StartsWith("~") Then sText = sText.Substring(1)

							CS.StatusHTML = sText
							CS.Status = StripHTML(sText.Replace("<br>", vbCrLf), True)

							VSVGPairFound = True

						End If

						If (ranges.HasValue AndAlso ranges.Value > 0) Then

							' We have at least one range
							Dim vgp As VSVGPairs.VGPair = dv.VGPairs.GetPairByValue(dv.HSdevValue)
							Dim sg As Devices.StatusGraphic = vgp?.ToStatusGraphic()
							If sg IsNot Nothing Then
								' Get a string
								Dim pstring As String = Nothing
								If sg.TryGetLabelForValue(pstring, dv.HSdevValue, dv.HSAdditionalDisplayData) Then
									' If the label lookup succeeds but yields null, the earlier
									' text is reused.
									If pstring IsNot Nothing Then sText = pstring
									CS.StatusHTML = sText
									CS.Status = StripHTML(sText.Replace("<br>", vbCrLf), True)
									VSVGPairFound = True
								End If
							End If
						End If
					End If
				End If
			End If

			' Null fields become empty strings so the image logic below can call Trim safely.
			If CS.StatusHTML Is Nothing Then CS.StatusHTML = ""
			If CS.Status Is Nothing Then CS.Status = ""

			Dim sFileS As String

			sText = CS.StatusHTML
			If sText Is Nothing Then sText = ""

			' With no explicit graphic, an image name is built from the status text with spaces
			' removed and lowercased, so "On Now" becomes "onnow.gif". Four folders are searched
			' for it, then the same four for .png and then .jpg, and the first file found wins.
			If Not String.IsNullOrEmpty(sText.Trim) Then
				sFileS = Replace(sText.Trim, " ", "").ToLower & ".gif"
				' If the text already holds an img tag, the image path is taken from its src
				' attribute instead.
				If InStr(1, sFileS, "<img") = 0 Then
					' first check real graphic
					CS.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
					If CS.ImageFile Is Nothing Then CS.ImageFile = ""

					If String.IsNullOrEmpty(CS.ImageFile.Trim) Then

						If IO.File.Exists(FixPath(gExePath & "\html\" & sFileS)) Then
							CS.ImageFile = sFileS
						ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & sFileS)) Then
							CS.ImageFile = "/images/" & sFileS
						ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & sFileS)) Then
							CS.ImageFile = "/images/HomeSeer/status/" & sFileS
						ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & sFileS)) Then
							CS.ImageFile = "/images/HomeSeer/ui/" & sFileS
						Else
							sFileS = sFileS.Replace(".gif", ".png")
							If IO.File.Exists(FixPath(gExePath & "\html\" & sFileS)) Then
								CS.ImageFile = sFileS
							ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & sFileS)) Then
								CS.ImageFile = "/images/" & sFileS
							ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & sFileS)) Then
								CS.ImageFile = "/images/HomeSeer/status/" & sFileS
							ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & sFileS)) Then
								CS.ImageFile = "/images/HomeSeer/ui/" & sFileS
							Else
								sFileS = sFileS.Replace(".png", ".jpg")
								If IO.File.Exists(FixPath(gExePath & "\html\" & sFileS)) Then
									CS.ImageFile = sFileS
								ElseIf IO.File.Exists(FixPath(gExePath & "/html/images/" & sFileS)) Then
									CS.ImageFile = "/images/" & sFileS
								ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\status\" & sFileS)) Then
									CS.ImageFile = "/images/HomeSeer/status/" & sFileS
								ElseIf IO.File.Exists(FixPath(gExePath & "\html\images\HomeSeer\ui\" & sFileS)) Then
									CS.ImageFile = "/images/HomeSeer/ui/" & sFileS
								End If
							End If
						End If

					End If
				Else
					' The src search runs on the lowercased text but the quote search runs on the
					' original. Both strings have the same length, so the positions line up.
					Dim posIMG As Integer = InStr(sText.ToLower, "src=")

					If posIMG >= 1 Then
						' Adding five skips "src=" and the opening quote. For "<img src='a.png'>",
						' src is at 6, the path starts at 11, the closing quote is at 16, and Mid
						' returns "a.png".
						posIMG += 5

						' The path ends at the first single quote, else the first double quote,
						' else the first backtick. If none is found, the image is left empty.
						Dim posIMGend As Integer = InStr(posIMG, sText, "'")
						If posIMGend = 0 Then
							posIMGend = InStr(posIMG, sText, """")
							If posIMGend = 0 Then
								posIMGend = InStr(posIMG, sText, "`")
							End If
						End If
						If posIMGend = 0 Then
							CS.ImageFile = ""
						Else
							CS.ImageFile = Mid(sText, posIMG, posIMGend - posIMG)
						End If
					Else
						CS.ImageFile = ""
					End If
				End If
			Else
				'no status, pull real device graphic
				CS.ImageFile = dv.VGPairs.GetGraphic(dv.HSdevValue)
				If CS.ImageFile Is Nothing Then CS.ImageFile = ""
			End If

			' This writes back to the device that was passed in, turning a null interface into an
			' empty string.
			If dv.HSInterface Is Nothing Then dv.HSInterface = ""

			' SHOW_NO_IMAGE clears the image whatever path was chosen above.
			If dv.dvMISC_Check(dvMISC.SHOW_NO_IMAGE) Then
				CS.ImageFile = ""
			End If

		Catch ex As Exception
			' After an exception, the status is returned with whatever fields were set before it.
			WriteMon("Error", "Exception in GetStatus for " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & ": " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		' A path that is only ".gif", ignoring case and surrounding spaces, is treated as no
		' image.
		If CS.ImageFile.Trim.ToLower = ".gif" Then CS.ImageFile = ""

		Return CS

	End Function

	''' <summary>
	''' CAPI Get Control By Ref And Index
	''' </summary>
	''' <remarks>Return the Control Item that matches the Device Ref and the "CCIndex" property</remarks>
	Public Function CAPIGetControlByRefAndIndex(ByVal dvRef As Integer, ByVal index As Integer) As CAPIControl
		Dim dv As DeviceClass = Nothing
		Try
			' Unlike the other lookups, there is no ref check here. An unknown ref simply finds no
			' device and returns Nothing.
			dv = CType(Scheduler.Global_Lists.DeviceListSync("K" & dvRef.ToString), DeviceClass)
		Catch ex As Exception
			dv = Nothing
		End Try

		If dv Is Nothing Then Return Nothing

		' SingleRangeEntry is True here, so each range pair takes one index. An index out of range
		' throws inside the Try and returns Nothing.
		Dim ccs As List(Of CAPIControl) = CAPIGetAllControls(dvRef, True)
		Dim cc As CAPIControl = Nothing
		Try
			cc = ccs(index)
		Catch ex As Exception

		End Try

		Return cc

	End Function

	''' <summary>
	''' CAPI Get All Controls for a Device by its Ref
	''' </summary>
	''' <param name="SingleRangeEntry">True: Ranges are single control. False: Each Range is broken into a DropList of all values (Virtual Devices Only)</param>
	Public Function CAPIGetAllControls(ByVal dvRef As Integer, ByVal SingleRangeEntry As Boolean) As List(Of CAPIControl)
		Dim ccs As List(Of CAPIControl) = New List(Of CAPIControl)
		' Refs below 1 or unknown devices yield an empty list rather than Nothing.
		If dvRef < 1 Then Return ccs

		Dim dv As DeviceClass = Nothing
		Try
			dv = CType(Scheduler.Global_Lists.DeviceListSync("K" & dvRef.ToString), DeviceClass)
		Catch ex As Exception
			dv = Nothing
		End Try

		If dv Is Nothing Then Return ccs

		Return CAPIGetAllControls(dv, SingleRangeEntry)

	End Function

	''' <summary>
	''' CAPI Get All Controls for a Device by objeect
	''' </summary>
	''' <param name="SingleRangeEntry">True: Ranges are single control. False: Each Range is broken into a DropList of all values (Virtual Devices Only)</param>
	Public Function CAPIGetAllControls(ByRef dv As Scheduler.Classes.DeviceClass, ByVal SingleRangeEntry As Boolean) As List(Of CAPIControl)
		Dim ccs As List(Of CAPIControl) = New List(Of CAPIControl)
		If dv Is Nothing Then Return ccs

		Dim index As Integer = 0
		Dim dca As CAPIControl

		' Already have cond code
		If dv.dvMISC_Check(dvMISC.SHOW_CONTROL) = False Then Return ccs

		If dv.dvMISC_Check(dvMISC.NO_LOG) Then
			' For now use this value to block the control - don't know what else to use
			Return ccs
		End If

		' Without control pairs or button scripts there is nothing to list.
		If dv.VSPairs.CountControl < 1 AndAlso dv.ButtonScriptsCount < 1 Then Return ccs

		Try
			'BEGIN ButtonScripts protion
			If dv.ButtonScriptsCount > 0 Then
				Dim bs As DeviceButtonScript = Nothing

				' Button scripts come out of the collection as DictionaryEntry values. Any value
				' that fails the cast is skipped.
				For Each kvp As DictionaryEntry In dv.ButtonScripts
					If kvp.Value IsNot Nothing Then
						Try
							bs = DirectCast(kvp.Value, DeviceButtonScript)

						Catch ex As Exception
							bs = Nothing
						End Try

						If bs IsNot Nothing Then
							dca = New CAPIControl(dv.HSRef)
							dca.ControlLocation = bs.ButtonLocation
							dca.ControlType = CAPIControlType.Button_Script
							dca.Label = bs.Label
							dca.ControlValue = bs.Value

							' CCIndex is the running position shared with the pair controls added
							' later.
							dca.CCIndex = index
							index += 1

							ccs.Add(dca)
						End If
					End If

				Next
			End If
		Catch ex As Exception
			WriteMon("Error", "CAPIGetAllControls exception on Script Buttons: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			' A failure here returns only the button scripts gathered so far, and no pair
			' controls.
			Return ccs
		End Try

		' Lists made only of button scripts stop here.
		If dv.VSPairs.CountControl < 1 Then Return ccs
		Dim vsp As VSVGPairs.VSPair

		Try
			Dim vspList As VSVGPairs.VSPair() = dv.VSPairs.GetControlPairs
			For Each vsp In vspList
				If vsp IsNot Nothing Then
					dca = New CAPIControl(dv.HSRef)

					dca.ControlLocation = vsp.Render_Location
					dca.ControlUse = vsp.ControlUse

					' Type 1: VSPair ( On, Off, Dim )
					If vsp.PairType = VSVGPairs.VSVGPairType.SingleValue Then
						dca.ControlType = vsp.Render 'Set the Pair Type, Range, HBar, Button, List, etc...

						If vsp.PairButtonImage Is Nothing Then
							dca.ControlButtonCustom = ""

						Else
							dca.ControlButtonCustom = vsp.PairButtonImage

						End If
						dca.ControlButtonType = vsp.PairButtonImageType

						' The string list is attached only for the two text-from-list render
						' types. An empty list is stored as Nothing.
						If vsp.Render = CAPIControlType.Single_Text_from_List Or vsp.Render = CAPIControlType.List_Text_from_List Then
							If vsp.StringList IsNot Nothing AndAlso vsp.StringList.Count > 0 Then
								dca.ControlStringList = vsp.StringList
							Else
								dca.ControlStringList = Nothing
							End If
						End If

						dca.ControlValue = vsp.Value
						dca.Label = vsp.GetPairString(vsp.Value, dv.HSScaleText, dv.HSAdditionalDisplayData)

						dca.CCIndex = index
						dca.SingleRangeEntry = SingleRangeEntry
						index += 1
						ccs.Add(dca)
					ElseIf (vsp.PairType = VSVGPairs.VSVGPairType.Range) Then
						dca.ControlType = vsp.Render 'Set the Pair Type, Range, HBar, Button, List, etc...

						If vsp.PairButtonImage Is Nothing Then
							dca.ControlButtonCustom = ""

						Else
							dca.ControlButtonCustom = vsp.PairButtonImage

						End If

						dca.ControlButtonType = vsp.PairButtonImageType

						' In single-entry mode a range becomes one control. Its value and label
						' are taken at RangeStart, and a range descriptor is attached so the
						' client can build any value in the range.
						If SingleRangeEntry Then
							'A Single Virtual Device gets ONE Control Entry for device, and 
							'processes value using "IncDecSetValue" method.
							'LOOP through Control Range, Create single instance of CAPIControl
							'Included ControlForegroundColor and ControlBackgrounColor Values
							'based on Graphic Slider from "SliderHelper"

							dca.ControlValue = vsp.RangeStart
							dca.Label = vsp.GetRangePairString(vsp.RangeStart, dv.HSScaleText, dv.HSAdditionalDisplayData)

							Dim vr As New CAPIControl.clsValueRange

							vr.RangeStart = vsp.RangeStart
							vr.RangeEnd = vsp.RangeEnd
							vr.RangeStatusDecimals = vsp.RangeStatusDecimals
							vr.RangeStatusPrefix = vsp.RangeStatusPrefix
							vr.RangeStatusSuffix = vsp.RangeStatusSuffix
							vr.RangeStatusValueOffset = vsp.ValueOffset
							vr.RangeStatusDivisor = vsp.RangeStatusDivisor
							If vsp.HasScale Then
								' "@S@" is set as the placeholder to replace when the pair has a
								' scale.
								vr.ScaleReplace = "@S@"
								vr.HasScale = vsp.HasScale
							End If

							dca.Range = vr
							dca.CCIndex = index
							dca.SingleRangeEntry = SingleRangeEntry

							If vsp.Render = CAPIControlType.Single_Text_from_List Or vsp.Render = CAPIControlType.List_Text_from_List Then
								If vsp.StringList IsNot Nothing AndAlso vsp.StringList.Count > 0 Then
									dca.ControlStringList = vsp.StringList
								Else
									dca.ControlStringList = Nothing
								End If
							End If

							index += 1
							ccs.Add(dca)
						Else
							'Multi-Range Virtual Devices get a List of Values based on how many clicks into their range

							Dim DropListRangedValues As Double() = DropListRangeCalculator(vsp.RangeStart, vsp.RangeEnd, vsp.RangeStatusDivisor)

							For i As Integer = 0 To DropListRangedValues.Length - 1
								dca = New CAPIControl(dv.HSRef)
								dca.ControlType = CAPIControlType.Values
								dca.ControlUse = vsp.ControlUse

								dca.ControlValue = DropListRangedValues(i)
								dca.Label = vsp.GetPairString(DropListRangedValues(i), dv.HSScaleText, dv.HSAdditionalDisplayData)

								dca.CCIndex = index
								dca.SingleRangeEntry = SingleRangeEntry

								If vsp.Render = CAPIControlType.Single_Text_from_List Or vsp.Render = CAPIControlType.List_Text_from_List Then
									If vsp.StringList IsNot Nothing AndAlso vsp.StringList.Count > 0 Then
										dca.ControlStringList = vsp.StringList
									Else
										dca.ControlStringList = Nothing
									End If
								End If

								index += 1
								ccs.Add(dca)

							Next

						End If
					End If
				End If

			Next
		Catch ex As Exception
			' A failure part way through returns the controls built so far, button scripts
			' included.
			WriteMon("Error", "CAPIGetAllControls exception on VS Pairs with device: " & dv.HSName & " (" & dv.HSRef.ToString & ") :" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return ccs
		End Try

		Return ccs

	End Function

End Module
End Namespace
