' Handles HSTouch client commands that drive HomeSeer devices through their CAPI controls, and
' commands that return energy data. A status command's parameters are split on "|" into device
' reference, command and optional dim level, then the command is mapped to a control: "9000"
' dashboard toggle, "dimab", "on", "off", "toggleonoff", or else a numeric value matched against
' each control's range or value. The two GetTheOneIWant overloads and the min/max dim helpers each
' fetch the device's control list afresh with CAPIGetControl and pick one control or a bound from
' it. The energy handlers send a base64 graph image or lists of records. Every reply is
' "id|payload" ended by ChrW(2), with ChrW(3) between fields and ChrW(6) after or between records.
#Region "Imports"
Imports System.Drawing
Imports System.Management
Imports System.Net.Sockets
Imports His = Scheduler.clsHomeSeerIface
Imports S = Scheduler.clsJSONService

#End Region

Namespace Scheduler.HSPI_HSTOUCH
Partial Public Class HSTServer
#Region "PRIVATE AND PROTECTED SERVER FUNCTIONS"
#Region "COMMON SERVER COMMAND HANDLER FUNCTIONS"

	''' <summary>
	''' Parameters arrive as "ref|command|dimlevel". Failures are logged with WriteMon and sent back
	''' as a numbered message. Success is acknowledged through ReplySuccess unless the command type
	''' is COMMAND_NOACK.
	''' </summary>
	Protected Sub DeviceCommand_CAPIHandleStatus(ByVal Command_Args As Command_Data)
		' Set by whichever branch fires a control. If it is still False after the Select, the
		' command text is tried as a plain control value.
		Dim ccWasControlled As Boolean
		Dim devRef As Integer
		Dim dimVal As Integer
		Dim Err As String
		Dim ErrDetails As Exception

		Try
			Command_Args.dataArray = Split(Command_Args.parms, "|")
		Catch e As Exception
			Command_Args.dataArray = Nothing
			ErrDetails = e
		End Try

		If Not (Command_Args.dataArray Is Nothing) Then
			' At least three fields are required even for on/off, so "12|on" (UBound 1) is
			' rejected with error (1), while "12|on|" passes.
			If UBound(Command_Args.dataArray) < 2 Then
				SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(1) CAPIHandleStatus was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
				Command_Args.sender.SendData(Command_Args.id & "|" & "(1) CAPIHandleStatus was not provided with a complete set of parameters." & ChrW(2))
				Exit Sub
			End If
		Else
			SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(2) CAPIHandleStatus was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True, 0, 0)
			Command_Args.sender.SendData(Command_Args.id & "|" & "(2) CAPIHandleStatus was not provided with a complete set of parameters." & ChrW(2))
			Exit Sub
		End If

		' Val reads leading digits and yields 0 for non-numeric text, so "12abc" becomes 12 and
		' "abc" becomes 0, which is rejected below.
		devRef = Val(Command_Args.dataArray(0).Trim)
		If devRef < 1 Then
			SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id.", "", 0, "HomeSeer", 0, True, 0, 0)
			Command_Args.sender.SendData(Command_Args.id & "|" & "(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id." & ChrW(2))
			Exit Sub
		End If

		Command_Args.cmd = Command_Args.dataArray(1)
		If Command_Args.cmd Is Nothing Then Command_Args.cmd = ""
		If Command_Args.cmd.Trim = "" Then
			SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(4) CAPIHandleStatus was passed an invalid command.", "", 0, "HomeSeer", 0, True, 0, 0)
			Command_Args.sender.SendData(Command_Args.id & "|" & "(4) CAPIHandleStatus was passed an invalid command." & ChrW(2))
			Exit Sub
		End If

		Try
			' Val returns 0 for a blank or non-numeric third field. This only matters to "dimab".
			dimVal = Val(Command_Args.dataArray(2).Trim)
		Catch e As Exception
			dimVal = 0
		End Try

		Err = ""
		Try

			Dim CAPIControl As HomeSeerAPI.CAPI.CAPIControl = Nothing
			' This control list is used only by the "9000", "on" and "off" cases and by the
			' numeric fallback. The helper functions fetch their own copies.
			Dim theControlObject() As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(devRef)

			WriteDebug("CAPIHandleStatus, command:" & Command_Args.cmd.ToLower)

			Select Case Command_Args.cmd.ToLower
				' Finds the control whose value equals the device's current value and fires its
				' opposite: Off when it is On or Dim, On when it is Off. If no such use-based pair
				' fires, controls labelled "on"/"off" (case-insensitive) are tried the same way.
				Case "9000"
					'dashboard refresh request keeps coming
					Dim devStatus As Double = SyvoNia.Global_Vars2.hsiface.DeviceValue(devRef)
					For Each cc In theControlObject
						If cc Is Nothing Then
							Exit For
						End If
						If cc.ControlValue = devStatus Then
							If cc.ControlUse = HomeSeerAPI.ePairControlUse._On Or cc.ControlUse = HomeSeerAPI.ePairControlUse._Dim Then
								'find _Off and control it
								For Each cco In theControlObject
									If cco.ControlUse = HomeSeerAPI.ePairControlUse._Off Then
										If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(cco) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success = False Then SyvoNia.Global_Utils.WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
										ccWasControlled = True
										Exit For
									End If
								Next
							ElseIf cc.ControlUse = HomeSeerAPI.ePairControlUse._Off Then
								'find _On and control it
								For Each cco In theControlObject
									If cco.ControlUse = HomeSeerAPI.ePairControlUse._On Then
										If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(cco) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success = False Then SyvoNia.Global_Utils.WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
										ccWasControlled = True
										Exit For
									End If
								Next
							End If
							If ccWasControlled Then Exit For
							' Reached only when the use-based search above fired nothing, for
							' example when the matching control is neither On, Dim nor Off.
							If cc.Label.ToLower = "on" Then
								'find _off
								For Each cco In theControlObject
									If cco.Label.ToLower = "off" Then
										If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(cco) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
											Exit For
										Else
											SyvoNia.Global_Utils.WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
											Exit For
										End If
									End If
								Next
							ElseIf cc.Label.ToLower = "off" Then
								'fine _on
								For Each cco In theControlObject
									If cco.Label.ToLower = "on" Then
										If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(cco) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
											Exit For
										Else
											SyvoNia.Global_Utils.WriteMon("Warning", "HSTouch was not able to control device with reference number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
											Exit For
										End If
									End If
								Next
							End If
						End If
					Next
				' Turns a requested level into a control. A Dim control gets the level written
				' into it, except that levels at or beyond the device's bounds map to the Off or
				' On control.
				Case "dimab" 'dimmer level change
					Dim minDimVal As Integer = GetMinDimValue(devRef)
					Dim maxDimVal As Integer = GetMaxDimValue(devRef)

					'get control endpoint
					CAPIControl = GetTheOneIWant(devRef, HomeSeer.PluginSdk.Devices.Controls.EControlUse.[Dim], dimVal)
					' With no Dim control, the level is clamped and the control whose range or
					' value covers it is used. For example, with values 0 and 99 and a request of
					' 150, dimVal becomes 99 and the control holding 99 is fired.
					If CAPIControl Is Nothing Then
						If dimVal > maxDimVal Then dimVal = maxDimVal
						If dimVal < minDimVal Then dimVal = minDimVal
						CAPIControl = GetTheOneIWant(devRef, dimVal)
						'control the device
						If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CAPIControl) = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success = False Then
							SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
						End If
						ccWasControlled = True
						Exit Select
					Else
						'found a dim control at dimVal.
						If CAPIControl.ControlValue <= minDimVal Then
							CAPIControl = GetTheOneIWant(devRef, HomeSeer.PluginSdk.Devices.Controls.EControlUse.Off, dimVal)
						ElseIf CAPIControl.ControlValue >= maxDimVal Then
							CAPIControl = GetTheOneIWant(devRef, HomeSeer.PluginSdk.Devices.Controls.EControlUse.On, dimVal)
						End If
						'control the device
						If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CAPIControl) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
							SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
						End If
						ccWasControlled = True
						Exit Select
					End If
				' Fires the first control whose use is On. Failing that, it fires the control
				' whose range or value covers the device's highest dim value.
				Case "on"
					Dim cc As HomeSeerAPI.CAPI.CAPIControl = Nothing
					If theControlObject Is Nothing Then Exit Select
					For Each cc In theControlObject
						If cc Is Nothing = False Then
							If cc.ControlUse = HomeSeerAPI.ePairControlUse._On Then
								ccWasControlled = True
								If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(cc) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
									SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
								End If
								Exit For
							End If
						End If
					Next
					If ccWasControlled Then Exit Select
					'no control with on actions associated, look for something else to turn on
					'look for dimming_pairs
					Dim maxDimVal As Integer = GetMaxDimValue(devRef)
					CAPIControl = GetTheOneIWant(devRef, maxDimVal)
					If CAPIControl Is Nothing = False Then
						'control it
						If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CAPIControl) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
							SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
						End If
						ccWasControlled = True
						Exit Select
					End If
				' Mirror of "on": the first Off control, else the control covering the device's
				' lowest dim value.
				Case "off"
					Dim cc As HomeSeerAPI.CAPI.CAPIControl = Nothing
					If theControlObject Is Nothing = False Then
						For Each cc In theControlObject
							If cc Is Nothing = False Then
								If cc.ControlUse = HomeSeerAPI.ePairControlUse._Off Then
									ccWasControlled = True
									If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(cc) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
										SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
									Exit For
								End If
							End If
						Next
					End If
					If ccWasControlled Then Exit Select
					'no control with off actions associated, look for something else to turn off
					'look for dimming_pairs
					Dim minDimVal As Integer = GetMinDimValue(devRef)
					CAPIControl = GetTheOneIWant(devRef, minDimVal)
					If CAPIControl Is Nothing = False Then
						If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CAPIControl) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
							SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
						End If
						ccWasControlled = True
						Exit Select
					End If
				' Reads the device's current value, finds the control covering it, then looks up
				' the opposite On or Off control. A matching Dim control counts as on.
				Case "toggleonoff"
					Dim devStatus As Double = SyvoNia.Global_Vars2.hsiface.DeviceValue(devRef)
					WriteDebug("Current value & " & devStatus.ToString)
					CAPIControl = GetTheOneIWant(devRef, devStatus)
					If CAPIControl Is Nothing = False Then
						WriteDebug("found ccobj for dimval, controluse:" & CAPIControl.ControlUse.ToString)
						If CAPIControl.ControlUse = HomeSeerAPI.ePairControlUse._On Or CAPIControl.ControlUse = HomeSeerAPI.ePairControlUse._Dim Then
							CAPIControl = GetTheOneIWant(devRef, HomeSeer.PluginSdk.Devices.Controls.EControlUse.Off, devStatus)
							WriteDebug("got ccobj for _On or _Dim")
						ElseIf CAPIControl.ControlUse = HomeSeerAPI.ePairControlUse._Off Then
							CAPIControl = GetTheOneIWant(devRef, HomeSeer.PluginSdk.Devices.Controls.EControlUse.On, devStatus)
							WriteDebug("got ccobj for _Off")
						End If
						If CAPIControl Is Nothing = False Then
							If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CAPIControl) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
								SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
							End If
						End If
					End If
					' Set even when no control was found or fired, so a toggle never falls through
					' to the numeric match below.
					ccWasControlled = True
			End Select


			' Fallback for commands not named above: the command text is treated as an integer
			' value. The first control whose range covers it, or whose ControlValue equals it when
			' it has no range, is fired. For example, "50" fires a ranged control spanning 1 to
			' 99.
			If Not ccWasControlled Then
				If theControlObject Is Nothing = False Then
					For Each CAPIControl In theControlObject
						If CAPIControl Is Nothing = False Then
							' Non-numeric command text makes Convert.ToInt32 throw. The outer
							' Catch turns that into error reply (5).
							Dim ccval As Integer = Convert.ToInt32(Command_Args.cmd)
							If CAPIControl.Range Is Nothing = False Then
								If ccval >= CAPIControl.Range.RangeStart And ccval <= CAPIControl.Range.RangeEnd Then
									ccWasControlled = True
									If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CAPIControl) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
										SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
									Exit For
								End If
							Else
								If CAPIControl.ControlValue = ccval Then
									ccWasControlled = True
									If SyvoNia.Global_Vars2.hsiface.CAPIControlHandler(CAPIControl) <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
										SyvoNia.Global_Utils.WriteMon("HSTouch Server", "Error, could not control device with ref number " & devRef.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
									End If
									Exit For
								End If
							End If
						End If
					Next
				End If
			End If
		Catch e1 As Exception
			' Any exception inside the dispatch ends up here and is reported once below as error
			' (5), instead of the success reply.
			Err = (e1.Message)
		End Try

		If Err Is Nothing Then Err = ""
		If Not (Err.Trim = "") Then
			SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "(5) CAPIHandleStatus failed with reason: " & Err, "", 0, "HomeSeer", 0, True, 0, 0)
			Command_Args.sender.SendData(Command_Args.id & "|" & "(5) CAPIHandleStatus failed with reason: " & Err & ChrW(2))
			Return
		End If

		' The comparison is trimmed and case-insensitive, so " command_noack" also suppresses the
		' acknowledgement.
		If Command_Args.cmd_type.Trim.ToUpper <> "COMMAND_NOACK" Then
			ReplySuccess(Command_Args)
		End If
	End Sub

	''' <summary>
	''' Returns the first non-null control in the device's list whose Range covers Value
	''' inclusively, or, when the control has no Range, whose ControlValue equals Value exactly.
	''' Returns Nothing when none qualifies. The list order decides ties.
	''' </summary>
	Private Function GetTheOneIWant(ByVal dvRef As Integer, ByVal Value As Double) As HomeSeerAPI.CAPI.CAPIControl
		Dim theControlObject() As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(dvRef)
		For Each cc In theControlObject
			If cc Is Nothing = False Then
				If cc.Range Is Nothing = False Then
					If Value >= cc.Range.RangeStart And Value <= cc.Range.RangeEnd Then
						Return cc
					End If
				Else
					If cc.ControlValue = Value Then
						Return cc
					End If
				End If
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Returns the first control whose use matches Which, or Nothing. A Dim match comes back with
	''' its ControlValue overwritten by DimValue, so the CAPI handler sends that level.
	''' </summary>
	Private Function GetTheOneIWant(ByVal dvRef As Integer, ByVal Which As HomeSeer.PluginSdk.Devices.Controls.EControlUse, Optional ByVal DimValue As Double = 0) As HomeSeerAPI.CAPI.CAPIControl
		Dim theControlObject() As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(dvRef)
		For Each cc In theControlObject
			' ControlUse (ePairControlUse) and Which (EControlUse) are different enums, so they
			' are matched by their integer values.
			If cc Is Nothing = False AndAlso CInt(cc.ControlUse) = CInt(Which) Then
				If Which = HomeSeer.PluginSdk.Devices.Controls.EControlUse.[Dim] Then
					cc.ControlValue = DimValue
					Return cc
				Else
					Return cc
				End If
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Returns the smallest ControlValue among Dim controls when any exist, otherwise the smallest
	''' among all other controls. Values are stored as Integer.
	''' </summary>
	Private Function GetMinDimValue(dvRef As Integer) As Integer
		' Sentinel start value. A device with no non-null controls returns 999999999.
		Dim minDimVal As Integer = 999999999
		Dim minNonDimVal As Integer = 999999999
		Dim dimming_pair_found As Boolean
		Dim theControlObject() As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(dvRef)
		For Each cc In theControlObject
			If cc Is Nothing = False Then
				If cc.ControlUse = HomeSeerAPI.ePairControlUse._Dim Then
					dimming_pair_found = True
					If cc.ControlValue < minDimVal Then minDimVal = cc.ControlValue
				Else
					If cc.ControlValue < minNonDimVal Then
						minNonDimVal = cc.ControlValue
					End If
				End If
			End If
		Next
		If dimming_pair_found = True Then
			Return minDimVal
		Else
			Return minNonDimVal
		End If
	End Function

	''' <summary>
	''' Returns the largest Dim bound when any Dim control exists, otherwise the largest
	''' ControlValue among the other controls. Returns 0 for an empty list.
	''' </summary>
	Private Function GetMaxDimValue(dvRef As Integer) As Integer
		Dim maxDimVal As Integer = 0
		Dim maxNonDimVal As Integer = 0
		Dim dimming_pair_found As Boolean
		Dim theControlObject() As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.Global_Vars2.hsiface.CAPIGetControl(dvRef)
		For Each cc In theControlObject
			If cc Is Nothing = False Then
				If cc.ControlUse = HomeSeerAPI.ePairControlUse._Dim Then
					dimming_pair_found = True
					' A ranged Dim control sets the result to its RangeEnd directly, without
					' comparing, so a later ranged Dim control replaces an earlier one.
					If cc.Range Is Nothing = False Then
						maxDimVal = Convert.ToInt32(cc.Range.RangeEnd)
					Else
						If cc.ControlValue > maxDimVal Then maxDimVal = cc.ControlValue
					End If
				Else
					If cc.ControlValue > maxNonDimVal Then
						maxNonDimVal = cc.ControlValue
					End If
				End If
			End If
		Next
		If dimming_pair_found = True Then
			Return maxDimVal
		Else
			Return maxNonDimVal
		End If
	End Function

	''' <summary>
	''' Expects "ref|maxpoints|start|end|ticktype". It replies with the graph image as base64, or
	''' with an empty payload on any failure.
	''' </summary>
	Protected Sub EnergyCommand_GetGraph(Command_Args As Command_Data)
		Dim deviceReference As Integer
		Dim maxDataPoints As String = ""
		Dim startTicks As Integer
		Dim endTicks As Integer
		Dim dataTickType As String = ""
		Try
			'Command data contains the parameters for the command in the dataArray array.
			Command_Args.dataArray = Split(Command_Args.parms, "|")
		Catch e As Exception
			Command_Args.dataArray = Nothing
		End Try

		Try
			' A missing field (IndexOutOfRange), non-integer text or an unsplit parameter string
			' all land in the Catch and get an empty reply.
			deviceReference = Convert.ToInt32(Command_Args.dataArray(0))
			maxDataPoints = Convert.ToInt32(Command_Args.dataArray(1))
			startTicks = Convert.ToInt32(Command_Args.dataArray(2))
			endTicks = Convert.ToInt32(Command_Args.dataArray(3))
			dataTickType = Command_Args.dataArray(4)
		Catch ex As Exception
			Command_Args.sender.SendData(Command_Args.id & "|" & ChrW(2))
			WriteDebug("Exception building energy graph: " & ex.Message)
			Return
		End Try

		Try
			' Using disposes the returned image after it has been encoded and sent.
			Using imageMemory As Image = SyvoNia.Global_Vars2.hsiface.Energy_GetGraph(deviceReference, maxDataPoints, startTicks, endTicks, dataTickType)
			If Not imageMemory Is Nothing Then
				Dim converter As New ImageConverter
				' ImageConverter turns the Image into a byte array, which is then base64-encoded
				' so it can travel in the text reply.
				Dim imageData As String = Convert.ToBase64String(CType(converter.ConvertTo(imageMemory, GetType(Byte())), Byte()))
				Command_Args.sender.SendData(Command_Args.id & "|" & imageData & ChrW(2))
			Else
				Command_Args.sender.SendData(Command_Args.id & "|" & ChrW(2))
			End If
			End Using
		Catch ex As Exception
			Command_Args.sender.SendData(Command_Args.id & "|" & ChrW(2))
		End Try
	End Sub

	''' <summary>
	''' Replies with every graph data ID as "key ChrW(3) name ChrW(6)". An empty or missing list
	''' gives an empty payload.
	''' </summary>
	Protected Sub EnergyCommand_GetGraphTypes(Command_Args As Command_Data)
		Dim outVal As New System.Text.StringBuilder
		Try
			Dim graphReferences As SortedList(Of Integer, String) = SyvoNia.Global_Vars2.hsiface.Energy_GetGraphDataIDs()
			If Not graphReferences Is Nothing AndAlso graphReferences.Count > 0 Then
				For Each kv As KeyValuePair(Of Integer, String) In graphReferences
					' ChrW(6) follows every entry, the last one included, unlike
					' EnergyCommand_GetAll, which puts it only between records.
					outVal.Append(kv.Key.ToString & ChrW(3) & kv.Value & ChrW(6))
				Next
			End If
		Catch ex As Exception
			Command_Args.sender.SendData(Command_Args.id & "|" & ChrW(2))
			WriteDebug("Exception building energy graph references: " & ex.Message)
			Return
		End Try

		Command_Args.sender.SendData(Command_Args.id & "|" & outVal.ToString() & ChrW(2))
	End Sub

	''' <summary>
	''' Same reply layout as EnergyCommand_GetGraphTypes, built from the energy device references
	''' list.
	''' </summary>
	Protected Sub EnergyCommand_GetAvailableEnergyDevices(Command_Args As Command_Data)
		Dim outVal As New System.Text.StringBuilder
		Try
			Dim energyReferences As SortedList(Of Integer, String) = SyvoNia.Global_Vars2.hsiface.Energy_GetEnergyRefs(True)
			If Not energyReferences Is Nothing AndAlso energyReferences.Count > 0 Then
				For Each kv As KeyValuePair(Of Integer, String) In energyReferences
					outVal.Append(kv.Key.ToString & ChrW(3) & kv.Value & ChrW(6))
				Next
			End If
		Catch ex As Exception
			Command_Args.sender.SendData(Command_Args.id & "|" & ChrW(2))
			WriteDebug("Exception building available energy devices references: " & ex.Message)
			Return
		End Try

		Command_Args.sender.SendData(Command_Args.id & "|" & outVal.ToString() & ChrW(2))
	End Sub

	''' <summary>
	''' Builds one record per energy child device of a known type. Each record holds the type
	''' number, root ref, name, location, location2 and a total from EnergyGetTotalValueForRoot. A
	''' root with several qualifying children appears once per child.
	''' </summary>
	Protected Sub EnergyCommand_GetAll(ByVal Command_Args As Command_Data)
		Dim outVal As New System.Text.StringBuilder
		Dim deviceEnumerator As Classes.clsDeviceEnumeration = GetDeviceEnumerator(Command_Args.sender.user)
		' In this case only a monitor entry is written and no reply is sent to the client.
		If deviceEnumerator Is Nothing Then
			SyvoNia.Global_Utils.WriteMon("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.", "", 0, "HomeSeer", 0, True, 0, 0)
			Return
		End If

		Try
			'get a list of energy device types
			For Each d As Classes.DeviceClass In deviceEnumerator.LocalCopy
				Dim devtype As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo = d.DeviceType_Get(Nothing)
				If devtype.Device_API = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Energy Then
					If d.Relationship(Nothing) = HomeSeerAPI.Enums.eRelationship.Child Then
						Dim rootdev As Classes.DeviceClass = Nothing
						Try
							' A child with no associated devices, or whose root cannot be looked
							' up, is skipped silently.
							rootdev = GetDeviceByRefLocal(d.AssociatedDevices(Nothing)(0))
						Catch ex As Exception
						End Try
						If Not rootdev Is Nothing Then
							Select Case devtype.Device_Type
								Case HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Energy_Monitor
									' The ChrW(6) separator goes between records only, so a single
									' record carries no trailing separator.
									If outVal.Length > 0 Then outVal.Append(ChrW(6))
									outVal.Append(CInt(HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Energy_Monitor).ToString & ChrW(3) & _
												 rootdev.Ref(Nothing).ToString & ChrW(3) & _
												 rootdev.Name(Nothing) & ChrW(3) & _
												 rootdev.Location(Nothing) & ChrW(3) & _
												 rootdev.Location2(Nothing) & ChrW(3) & _
												 EnergyGetTotalValueForRoot(rootdev, HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Energy_Monitor).ToString)
								Case HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Sense_Energy_Clone
									If outVal.Length > 0 Then outVal.Append(ChrW(6))

									outVal.Append(CInt(HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Sense_Energy_Clone).ToString & ChrW(3) & _
												          rootdev.Ref(Nothing).ToString & ChrW(3) & _
												          rootdev.Name(Nothing) & ChrW(3) & _
												          rootdev.Location(Nothing) & ChrW(3) & _
												          rootdev.Location2(Nothing) & ChrW(3) & _
												          EnergyGetTotalValueForRoot(rootdev, HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Sense_Energy_Clone).ToString)

								Case HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Sense_Energy_Device
									If outVal.Length > 0 Then outVal.Append(ChrW(6))
									outVal.Append(CInt(HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Sense_Energy_Device).ToString & ChrW(3) & _
												  rootdev.Ref(Nothing).ToString & ChrW(3) & _
												  rootdev.Name(Nothing) & ChrW(3) & _
												  rootdev.Location(Nothing) & ChrW(3) & _
												  rootdev.Location2(Nothing) & ChrW(3) & _
												  EnergyGetTotalValueForRoot(rootdev, HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Sense_Energy_Device).ToString)
								Case HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Rainforest_Eagle
									If outVal.Length > 0 Then outVal.Append(ChrW(6))
									outVal.Append(CInt(HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Rainforest_Eagle).ToString & ChrW(3) & _
												  rootdev.Ref(Nothing).ToString & ChrW(3) & _
												  rootdev.Name(Nothing) & ChrW(3) & _
												  rootdev.Location(Nothing) & ChrW(3) & _
												  rootdev.Location2(Nothing) & ChrW(3) & _
												  EnergyGetTotalValueForRoot(rootdev, HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Energy.Rainforest_Eagle).ToString)
							End Select
						End If
					End If
				End If
			Next
		Catch e As Exception
			Command_Args.sender.SendData(Command_Args.id & "|" & ChrW(2))
			WriteDebug("Exception building energy information: " & e.Message)
			Return
		End Try

		' Sent even when no device qualified, giving an empty payload.
		Command_Args.sender.SendData(Command_Args.id & "|" & outVal.ToString & ChrW(2))
	End Sub

#End Region
#End Region
End Class
End Namespace
