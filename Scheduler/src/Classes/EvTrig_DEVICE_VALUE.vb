Imports System.Text
Imports System.Runtime.Serialization
Imports Scheduler.clsJQuery
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Scheduler.Util
Imports Scheduler.Util.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Devices

Namespace Classes
	''' <summary>
	''' A trigger or condition on one device's value, or on any device's value, with subtypes 1 to
	''' 10. The condition flag decides which subtypes are shown, built and evaluated.
	''' </summary>
	<Serializable()> Public Class EvTrig_DEVICE_VALUE
		Implements EvTrig_BASE
		''' <summary>
		''' OptionalField lets older binary data without this field load. The field then stays 0,
		''' because field initializers do not run during binary deserialization.
		''' </summary>
		<OptionalField(VersionAdded:=2)> Public ev_trig_dvRef As Integer

		Public dev_value_time As TimeSpan = New TimeSpan(0) 'time that the device must have been at the specified value before this event triggers
		Public AnyDevice As Boolean = False
		Public AnyValue As Boolean = False
		Public CustomValueEntry As Boolean = False
		Public RangeStartEndUsed As Boolean = False
		Public DeviceInvalidValue As Boolean = False

		Public ValueStartSet As Boolean = False
		''' <summary>
		''' -9999.9999 and -99999.98765 are both treated as "no value" by the value UI, which shows
		''' them as 0.
		''' </summary>
		<OptionalField(VersionAdded:=2)> Public mvarValue_or_Start As Double = -9999.9999 'stores a specific value to trigger off of, or the start of a range
		Public ValueEndSpecificSet As Boolean = False
		Private mvarValueEnd_or_Specific As Double 'stores the end of a range or the specific value

		'allows a 'friendly' UI if a range of values matches up with a status pair on the device itself, 
		'so the user can choose from the set of pairs OR from a specific value within a given range
		Public UIRangeSpecificValue As Boolean = False 'set or clear from the events UI, the flag shows how to build the UI and dictates how entries from the UI are handled
		Public UIRangeSpecificUserForced As Boolean = False 'set if the user is selecting a specific value over a pair range, even though they don't have to

		Private mvarRef As Integer
		Private mvarTriggerGroupID As Short
		Private mvarTrigMISC As UInt32
		Private mvarCondition As Boolean 'mirrors the EvTrig's condition flag
		Public mvarTriggerSubType As Integer

		Private mvarMessage As String = "" 'user message whenever the event triggers (and threshold has passed)

		'does the user have a proper operation selected for this trigger?
		Public mvarOperationSelected As Boolean = False

		''' <summary>
		''' Left out of JSON because the public field mvarValue_or_Start already carries the value.
		''' </summary>
		<JsonIgnore()> Public Property ValStart As Double
			Get
				Return mvarValue_or_Start 'has both the old ND safe start of a range and oldschool start of a single value
			End Get
			Set(ByVal value As Double)
				' Any write through this property, including the -9999.9999 "nothing" value, marks
				' the start as set. Code that only wants to store a placeholder must clear
				' ValueStartSet afterwards.
				mvarValue_or_Start = value
				ValueStartSet = True
			End Set
		End Property
		''' <summary>
		''' The backing field is private, so JSON carries the end value through this property.
		''' </summary>
		Public Property ValEnd_Spec As Double
			Get
				Return mvarValueEnd_or_Specific
			End Get
			Set(ByVal value As Double)
				' Every write through this setter, including reading back from JSON, marks the end
				' as set.
				mvarValueEnd_or_Specific = value
				ValueEndSpecificSet = True
			End Set
		End Property
		<JsonIgnore()> Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
			Get
				If mvarMessage Is Nothing Then mvarMessage = ""
				Return mvarMessage
			End Get
			Set(value As String)
				If value Is Nothing Then
					mvarMessage = ""
				Else
					mvarMessage = value
				End If
			End Set
		End Property

		Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
			Get
				Return True
			End Get
		End Property

		Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
			Get
				Return True
			End Get
		End Property

		Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
			Get
				Return mvarTriggerSubType
			End Get
			Set(value As Integer)
				' Only the flags are reset. The stored start, end and time span stay as they were,
				' but without their "set" flags they are not used.
				If value <> mvarTriggerSubType Then
					'if the subtype is changing, reset all bets
					CustomValueEntry = False
					RangeStartEndUsed = False
					DeviceInvalidValue = False
					ValueStartSet = False
					ValueEndSpecificSet = False
					UIRangeSpecificValue = False
					UIRangeSpecificUserForced = False
				End If
				mvarTriggerSubType = value
			End Set
		End Property

		Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
			Get
				' This must match the highest case handled in SubTriggerName, BuildUI, FormatUI
				' and TriggerTrue.
				Return 10
			End Get
		End Property

		Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
			Get
				' -1 selects the current subtype.
				Return Me.SubTriggerName(-1)
			End Get
		End Property

		Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
			Get
				Dim iTest As Integer
				If iSubTrig < 0 Then
					iTest = mvarTriggerSubType
				Else
					iTest = iSubTrig
				End If
				SubTriggerName = ""

				' An empty name means the subtype is not offered in the current mode. Subtype 4
				' exists only as a condition; 1, 3, 8, 9 and 10 exist only as triggers.
				Select Case iTest
					Case 1
						If mvarCondition Then
							SubTriggerName = ""
						Else
							SubTriggerName = "This Device Changes and Becomes..."
						End If
					Case 2
						SubTriggerName = "This Device Has Been/For at Least..."
					Case 3
						If mvarCondition Then
							SubTriggerName = ""
						Else
							SubTriggerName = "This Device Has Been/For Exactly..."
						End If
					Case 4
						If mvarCondition Then
							SubTriggerName = "This Device Has a Value Equal to..."
						Else
							SubTriggerName = ""
						End If
					Case 5
						If mvarCondition Then
							SubTriggerName = "This Device Has a Value Not Equal to..."
						Else
							SubTriggerName = "This Device Had its Value Set and is Not Equal to..."
						End If
					Case 6
						If mvarCondition Then
							SubTriggerName = "This Device Has a Value Greater Than..."
						Else
							SubTriggerName = "This Device Had its Value Set and is Greater Than..."
						End If
					Case 7
						If mvarCondition Then
							SubTriggerName = "This Device Has a Value Less Than..."
						Else
							SubTriggerName = "This Device Had its Value Set and is Less Than..."
						End If
					Case 8
						If mvarCondition Then
							SubTriggerName = ""
						Else
							SubTriggerName = "This Device Has a Value that Just Changed:"
						End If
					Case 9
						If mvarCondition Then
							SubTriggerName = ""
						Else
							SubTriggerName = "This Device Had its Value Set to..."
						End If
					Case 10
						If mvarCondition Then
							SubTriggerName = ""
						Else
							SubTriggerName = "This Device Just Had its Value Set or Changed."
						End If
				End Select
			End Get
		End Property

		<JsonIgnore()> ReadOnly Property IsTimeTrigger As Boolean
			Get
				Select Case mvarTriggerSubType
					Case 2 : Return True
					Case 3 : Return True
					Case Else : Return False
				End Select
			End Get
		End Property

		''' <summary>
		''' Decides whether enough is set to save the trigger. Getting this value can change
		''' ValEnd_Spec and the misc flags.
		''' </summary>
		Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
			Get
				Dim bConfigured As Boolean = False
				Dim dv As DeviceClass = Nothing

				If ev_trig_dvRef > 0 Then
					Try
						' A missing key throws and is treated as no device. Keys are "K" followed
						' by the ref.
						dv = DirectCast(Global_Lists.DeviceListSL.Item("K" & ev_trig_dvRef.ToString), DeviceClass)
					Catch ex As Exception
						dv = Nothing
					End Try
				End If

				Try
					EventManager.GetEvent(evRef)
				Catch

				End Try

				If Not AnyDevice And dv Is Nothing Then Return False
				Select Case mvarTriggerSubType
					' The equality condition needs an explicit operation choice, which the post
					' handlers set.
					Case 4 'any range trigger with operation selected...need to verify that the user selected a trigger operation before saying this trigger is ok
						If Not mvarOperationSelected Then Return False
				End Select

				If mvarTriggerSubType = 10 Or mvarTriggerSubType = 8 Then
					'valid, not dependent upon whether the value triggers specifically
					Return True
				ElseIf mvarTriggerSubType = 9 And AnyValue Then
					'valid...when any value trigger doesn't care what value is set
					Return True
				ElseIf mvarTriggerSubType = 1 And AnyValue Then
					'valid, device changes to any value
					Return True
				Else 'sub-trigger requires assessment of the configured value (or range of values) to see if this trigger is properly configured
					Select Case mvarTriggerSubType
						Case 1, 2, 3, 9, 10 'these trigger subtypes require that a value be chosen that is not invalid
							' For these subtypes, choosing the invalid or error state is a
							' complete configuration without any values.
							If DeviceInvalidValue Then Return True 'for this subtype this is the correct configuration
					End Select

					If UIRangeSpecificValue Or UIRangeSpecificUserForced Then 'we want a specific value
						'specific values, stored as the start with the end flagged as empty
						bConfigured = True
						If RangeStartEndUsed Then
							If ValueEndSpecificSet Then
								bConfigured = True 'specific value is selected with an offset
							Else
								bConfigured = False 'specific value not enabled
							End If
						Else 'maybe an old timer?
							If ValueStartSet Then
								bConfigured = True
							Else
								bConfigured = False
							End If
							If CustomValueEntry Then
								If RangeStartEndUsed Then
									If ValueEndSpecificSet Then
										bConfigured = True
									Else
										bConfigured = False
									End If
								Else
									bConfigured = True
								End If
							End If
						End If
					ElseIf RangeStartEndUsed Then 'range of values should be set-up
						If ValueStartSet = True Then
							If ValueEndSpecificSet Then
								bConfigured = True
							Else 'no end point, so the range is off
								bConfigured = False

								' Reading this property can write ValEnd_Spec: when only the start
								' of a device range was chosen, the end is taken from the status
								' graphic or status pair that contains the start. Through the
								' setter this also sets ValueEndSpecificSet.
								If dv IsNot Nothing Then 'for new style, ensure that we have the end point of the range configured (the value may have been selected elsewhere with a different state)
									If dv.Version >= 4 Then
										Dim fMod As HsFeature = dv.ToModernFeature()
										If fMod IsNot Nothing AndAlso fMod.StatusGraphics.ContainsValue(ValStart) Then
											Dim sgFound As StatusGraphic = fMod.StatusGraphics(ValStart)
											If sgFound IsNot Nothing AndAlso sgFound.IsRange AndAlso Not ValueEndSpecificSet Then
												' Using the setter matters here: it also sets
												' ValueEndSpecificSet, so the check below sees a
												' complete range.
												ValEnd_Spec = sgFound.RangeMax
												bConfigured = True
											End If
										End If
									Else 'for old style, find out if this range start selected was for a range and then set the end accordingly
										Dim pair As HomeSeerAPI.VSVGPairs.VSPair = Nothing
										pair = dv.VSPairs.GetPairByValue(ValStart, HomeSeerAPI.ePairStatusControl.Status)
										If pair IsNot Nothing Then
											If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range AndAlso Not ValueEndSpecificSet Then
												' As above, the setter marks the end as set, so the
												' range check below can pass.
												ValEnd_Spec = pair.RangeEnd 'makes it possible to select a value using a 'friendly' UI by selecting an item in a pair range and then a specific value in that range from the provided drop-down
												bConfigured = True
											End If
										End If
									End If
								End If
							End If
						Else
							bConfigured = False
						End If

						' Past this point a two-ended range counts as configured only when both
						' ends are set and the start is below the end. For example, 10 to 20
						' passes, -5 to 3 passes, and -5 to -10 fails. This overrides the result
						' of the end-point lookup above.
						If ValueStartSet And ValueEndSpecificSet Then
							If ValStart < ValEnd_Spec Then
								bConfigured = True 'BOTH start and end OR...
							Else
								bConfigured = False
							End If
						Else
							bConfigured = False
						End If
					Else
						If ValueStartSet Then 'a valid range but can only have a start or part of the range is enabled (can happen with older triggers and commands if say only the first part of a condition is set, like Val >= 10 is OR value < 5 OR value = 4
							bConfigured = True
						Else  'uh oh, still no start set either!
							bConfigured = False
						End If
					End If

					' The TRIGGER_CONFIGURED bit is only updated on this path. The early returns
					' above leave it as it was, so it can hold a stale value for subtypes 8 and
					' 10, for any-value triggers, for invalid-state triggers, and for a missing
					' device.
					If bConfigured Then
						Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
					Else
						Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
					End If

					Return bConfigured
				End If
			End Get
		End Property

		Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
			Get
				Return "A Device's Value is..."
			End Get
		End Property

		''' <summary>
		''' The value is left out of JSON when it is 0 and becomes 0 when missing.
		''' </summary>
		<DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
			Get
				Return mvarTriggerGroupID
			End Get
			Set(value As Short)
				mvarTriggerGroupID = value
			End Set
		End Property

		''' <summary>
		''' Links Trigger to Event Manager parent
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		Property evRef() As Integer Implements EvTrig_BASE.evRef
			Get
				evRef = mvarRef
			End Get
			Set(ByVal value As Integer)
				mvarRef = value
			End Set
		End Property

		ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
			Get
				Return TRIGGER_TYPE.TYPE_VALUE_CHANGE
			End Get
		End Property

		''' <summary>
		''' Left out of JSON by the attribute, so the flag bits are not carried in that form.
		''' </summary>
		<JsonIgnore()> Property iTrigMisc As UInt32 Implements EvTrig_BASE.iTrigMisc
			Get
				Return mvarTrigMISC
			End Get
			Set(value As UInt32)
				mvarTrigMISC = value
			End Set
		End Property
		Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
			' Any nonzero result of the bitwise And converts to True.
			If (mvarTrigMISC And CheckMisc) Then 'use logical AND (&) operator to test only the desired bit
				Misc = True 'bit is set
			Else
				Misc = False 'bit is not set
			End If
		End Function
		Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
			mvarTrigMISC = mvarTrigMISC Or Misc
		End Sub
		Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
			' Clears only the given bits and keeps all others.
			mvarTrigMISC = mvarTrigMISC And Not Misc
		End Sub


		''' <summary>
		''' Publish a html string that can be used to display
		''' a configuration for this trigger type while editing
		''' the Event
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
			' Each case first resets UIRangeSpecificValue, because BuildValueSelection reads it to
			' choose between the custom and specific-value controls.
			Dim sRet As New StringBuilder

			Try
				Dim dl As jqDropList

				Select Case mvarTriggerSubType
					Case 1
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)
						If mvarCondition Then
							Return ""
						Else
							sRet.Append(dl.Build)
							If ev_trig_dvRef > 0 Or AnyDevice Then
								sRet.Append(" changes and becomes ")
								sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, True))
							End If
						End If
					Case 2
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device set for at least time span (DEV TS)
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, False)
						sRet.Append(dl.Build)
						' An Integer used as a condition is true when nonzero, so both the -2 Any
						' Device value and any positive ref show the value selection.
						If ev_trig_dvRef Then
							sRet.Append(" has been ")
							sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
							sRet.Append(" for at least ")
							Dim tsp As jqTimeSpanPicker
							' The "Offset" prefix must match the key ProcessPostUI reads for the
							' time span.
							tsp = New jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
							tsp.showSeconds = True
							tsp.showDays = True
							tsp.defaultTimeSpan = Me.dev_value_time
							tsp.width = 3
							tsp.submitForm = True
							sRet.Append(tsp.Build)
						End If
					Case 3
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device set for exactly time span (DEV TS)
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, False)
						If mvarCondition Then
							Return ""
						Else
							sRet.Append(dl.Build)
							If ev_trig_dvRef Then
								sRet.Append(" has been ")
								sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
								sRet.Append(" for exactly ")
								Dim tsp As jqTimeSpanPicker
								tsp = New jqTimeSpanPicker("Offset" & sUnique, "", "Events", False)
								' mvarCondition is always False here because of the return above,
								' so seconds are always shown.
								tsp.showSeconds = IIf(mvarCondition, False, True)
								tsp.showDays = True
								tsp.defaultTimeSpan = Me.dev_value_time
								tsp.width = 3
								tsp.submitForm = True
								sRet.Append(tsp.Build)
							End If
						End If
					Case 4
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device has a specific value
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)

						sRet.Append(dl.Build)

						' Same nonzero test: -2 for Any Device also shows the value selection
						' here.
						If ev_trig_dvRef Then
							sRet.Append(" is ")
							sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, True))
						End If

					Case 5
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device has a value not equal to
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)

						sRet.Append(dl.Build)

						If ev_trig_dvRef Then
							sRet.Append(" is not equal to ")
							sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
						End If

					Case 6
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device value greater than
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)

						sRet.Append(dl.Build)

						If ev_trig_dvRef Then
							sRet.Append(" is greater than ")
							sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
						End If

					Case 7
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device value less than
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)

						sRet.Append(dl.Build)

						If ev_trig_dvRef Then
							sRet.Append(" is less than ")
							sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, False))
						End If

					Case 8
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device has a value that has just changed
						If mvarCondition Then
							Return ""
						End If

						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)

						sRet.Append(dl.Build)
						sRet.Append(" has a value that just changed.")

					Case 9
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device just set to a specific value
						If mvarCondition Then
							Return ""
						End If
						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)

						sRet.Append(dl.Build)

						If ev_trig_dvRef Then
							sRet.Append(" is set to ")
							sRet.Append(BuildValueSelection(sUnique, ev_trig_dvRef, True))
						End If

					Case 10
						UIRangeSpecificValue = SetUIRangeSpecificValue()
						'Device just set, no value selection
						If mvarCondition Then
							Return ""
						End If

						dl = BuildDeviceList(sUnique, ev_trig_dvRef, True)

						sRet.Append(dl.Build)
						sRet.Append(" just had its value set or changed.")

					Case Else
						Return ""
				End Select

			Catch ex As Exception
				' Errors are logged, and whatever HTML was built before the error is still
				' returned.
				WriteMon("Error", "Exception in Device Value trigger/BuildUI: " & ex.Message, "", 0, "HomeSeer", 0, True)
			End Try

			Return sRet.ToString
		End Function

		''' <summary>
		''' Sets a flag used when building the UI to allow selected values to
		''' span a range and a specific value, IF a pair or status graphic
		''' is found for the value on the device
		''' </summary>
		''' <returns></returns>
		''' <remarks></remarks>
		Private Function SetUIRangeSpecificValue() As Boolean
			' True means a value picked inside a pair range is stored as a specific value rather
			' than as the whole range. Unknown subtypes give True. If an exception occurs, the
			' function returns False, the default.
			Try
				'condition checks
				'everything in range correspond with pair ranges found on the device
				Select Case mvarTriggerSubType
					Case 1 'changes to
						Return False 'any specific value in range OR pair range choice is the same
					Case 2
						Return True 'cant allow custom because it takes a LOT of code to check this (hard to check a time constantly between specific values if only in 1 second intervals)
					Case 3 'exactly equals can allow custom entry
						Return True
					Case 4 'is
						Return True
					Case 5 'is not
						Return False 'too complex to allow a values only detected in one point typs of triggers with a saved value comparison, pair choice insead plz (<- , ) also be too complex to allow a device in a pair value situation straddle the middle of a currently set value and another value by chance
					Case 6 '>
						Return True 'fine supply a value greater than or equal to pair value used as limit value
					Case 7 '<
						Return True 'fine posible to supply a value or pair value
					Case 8 'particular value changed
						Return False 'not needed for value changed triggers, just any change is good
					Case 9 'device set to some value
						Return False
					Case 10 'device set, no check needed
						Return False
					Case Else
						Return True 'OK for any of the missing fields
				End Select
			Catch
			End Try

		End Function


		''' <summary>
		''' Builds a jqDropList with device choices, pre-selected choice can be passed in
		''' Also allows you to optionally include choices like Any DEvice etc, can also include other sensible choices to be
		''' sorted into the device list in the text string!
		''' </summary>
		''' <param name="sUnique">An id, must be unique on the page it will info and leave blank or prefill.</param>
		''' <param name="Selected">Leave blank to just have a blank selection first/Preselect the device choice by setting Selected to the Device Reference#.</param>
		''' <param name="IncludeAny">Set to true to include an 'Any Device' choice in the dropdown</param>
		''' <returns>a jqDropList</returns>
		''' <remarks></remarks>
		Private Function BuildDeviceList(ByVal sUnique As String, ByVal Selected As Integer, ByVal IncludeAny As Boolean) As jqDropList
			Dim dl As New jqDropList("DeviceSelect" & sUnique, "Events", True)
			Dim bFound As Boolean = False
			Dim dv As DeviceClass = Nothing
			Dim dev_enum As clsDeviceEnumeration = Nothing
			dl.autoPostBack = True
			dl.submitForm = True
			dl.style = "width: 300px"

			' Devices are sorted by name before they are added, so the drop list appears in name
			' order.
			Dim si_list As SortedList = New SortedList 'giving a list of items that can then be sorted using the sorted list BEFORE adding to the combo_box
			Try
				dev_enum = DV_Request(DeviceList_Request.Get_Enumerator, "")
				If dev_enum Is Nothing Then Return dl
				Do While Not (dev_enum.Finished)
					dv = dev_enum.GetNext

					If dv Is Nothing Then Continue Do
					If dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.HIDDEN) Then Continue Do

					Dim p As HomeSeerAPI.Pair = Nothing 'SortedList(key, value) uses the Name property as the key, Value as the Value, so pre-assign both, this is done to avoid errors with devices that may have the same name

					p.Name = DeviceName(dv, False, False, False)
					p.Value = dv.HSRef.ToString

					If Not StringIsNullOrEmpty(p.Name) AndAlso Not StringIsNullOrEmpty(p.Value) Then
						'need to create a unique key name from the pair and add it to the sorted list
						Try
							' The ref is added to the key so devices sharing a name still get
							' separate entries. If the second key also fails, the device is left
							' out of the list.
							si_list.Add(p.Name & "_" & p.Value, p)
						Catch ex As Exception
							Try
								si_list.Add(p.Name & "_" & p.Value & "_" & p.Value, p)
							Catch

							End Try
						End Try

						If dv.HSRef = Selected Then bFound = True
					End If
				Loop

				' Hidden devices are never listed. A trigger whose stored device is hidden or gone
				' therefore shows "(Select A Device)" with value -1, which the post handlers
				' ignore so the old ref is kept.
				If Not bFound Then dl.AddItem("(Select A Device)", "-1", True)
				' -2 is the Any Device value that the post handlers turn into AnyDevice.
				If IncludeAny Then dl.AddItem("Any Device", "-2", IIf(Selected = -2, True, False))

				Dim devPair As HomeSeerAPI.Pair
				Dim bSel As Boolean
				For i As Integer = 0 To si_list.Count - 1
					devPair = DirectCast(si_list.GetByIndex(i), HomeSeerAPI.Pair)
					bSel = False
					If bFound = True And devPair.Value = Selected.ToString Then 'we have an existing selection being set up
						bSel = True
					End If
					dl.AddItem(devPair.Name, devPair.Value, bSel)
				Next
			Catch ex As Exception
				WriteMon("Error", "Exception generating device list: " & ex.Message, "", 0, "HomeSeer", 0, True)
				Return dl
			End Try

			Return dl
		End Function
		Public Sub SetDeviceTimeSpan(ByVal ts As TimeSpan)
			dev_value_time = ts
		End Sub
		Public Function GetDeviceTimeSpan() As TimeSpan
			Return dev_value_time
		End Function

		''' <summary>
		''' Returns Nothing if formatting throws.
		''' </summary>
		Public Function DeviceTimeSpanFormatted() As String
			Try
				Return FormatTimeSpan(dev_value_time, True, True, False)
			Catch
				'No Handler
			End Try
		End Function

		Public Sub SetSpecificUserForced(ByVal value As Boolean)
			UIRangeSpecificUserForced = value
		End Sub


		''' <summary>
		''' Returns the value choices as data in a ui_layout instead of HTML. It returns Nothing if
		''' building the layout throws.
		''' </summary>
		Public Function BuildValueSelectionUI(ByVal AllowAny As Boolean) As ui_layout
			Dim dev_UI As New ui_layout
			Dim dv As DeviceClass = Nothing

			'settingUIRangeSpecificValue here because this section can get called alone without BUildDeviceList() and if it isnt set, everything is assumed to be a specific value
			'which can lead to problems with non-numeric choices given possible values like error states (usually set to -1.11) and also makes the user unable to select from 
			'the drop-down instead of typing in values.

			UIRangeSpecificValue = SetUIRangeSpecificValue()

			If ev_trig_dvRef > 0 Then
				Try
					dv = DirectCast(Global_Lists.DeviceListSL.Item("K" & ev_trig_dvRef.ToString), DeviceClass)
				Catch ex As Exception
					dv = Nothing
				End Try
			End If

			' With no device and no "any" allowed, an empty layout is returned. Below this line dv
			' is Nothing only when AllowAny is set.
			If dv Is Nothing And AllowAny = False Then Return dev_UI
			Dim bRange As Boolean = False
			Try
				'Add any choices we may need

				Select Case mvarTriggerSubType
					' Unlike BuildValueSelection, subtype 10 does not get the invalid or error
					' choice here.
					Case 1 To 3, 9 'device changes to, device has been for at least..., exactly... device is set to
						bRange = True 'new clsdeviceutilities can handle a value for these commands and not for others (those with offset portions on them)
				End Select

				Dim bCustomExists As Boolean = False
				If dv Is Nothing And AllowAny Then
					bCustomExists = True
				Else
					' Both status and graphic pairs count. Only a device with neither gets free
					' value entry.
					If dv.VSPairs.CountStatus + dv.VGPairs.Count < 1 Then bCustomExists = True 'no pairs are available, enable custom selection
				End If

				If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then
					If CustomValueEntry Then
						dev_UI.ui_select.Add(New DVSPair("a custom value or value range of", "CustomSelected", True))
					Else
						dev_UI.ui_select.Add(New DVSPair("(Enter a custom value or value range)", "Custom", False)) 'user's choice?
					End If
				Else
					If CustomValueEntry Then
						dev_UI.ui_select.Add(New DVSPair("a custom value of", "CustomSelected", True))
					Else
						dev_UI.ui_select.Add(New DVSPair("(Enter a custom value)", "Custom", False)) 'only provides a textbox for user entry of a specific value
					End If
				End If

				If AllowAny Then
					If AnyValue Then
						dev_UI.ui_select.Add(New DVSPair("ANY value", "anyvalueselected", True))
					Else
						dev_UI.ui_select.Add(New DVSPair("(Set to 'Any Value')", "anyvalue", False))
					End If
				End If

				If bRange Then
					dev_UI.ui_select.Add(New DVSPair("An Invalid or Error State", "deviceinvalidvalue", DeviceInvalidValue))
				End If

				Dim bTrigrangeSelected As Boolean = False
				Dim bNamedPair As Boolean = False
				Dim arrPairs As New List(Of DVSPair)
				Dim bPairRange As Boolean = False


				If Not (dv Is Nothing) Then
					If dv.Version >= 4 Then
						Dim fMod = dv.ToModernFeature()
						If fMod?.StatusGraphics IsNot Nothing Then
							For Each sg In fMod.StatusGraphics.Values
								If sg IsNot Nothing Then
									If sg.IsRange Then
										Dim p As DVSPair = New DVSPair
										p.Selected = False
										If StringIsNullOrEmpty(sg.Label) Then
											Dim dStart As String = sg.GetLabelForValue(sg.RangeMin, fMod?.AdditionalStatusData?.ToArray)
											Dim dEnd As String = sg.GetLabelForValue(sg.RangeMax, fMod?.AdditionalStatusData?.ToArray)
											p.Name = $"A value in range of {dStart} to {dEnd}"
										Else
											p.Name = sg.Label
										End If
										If ValueStartSet = True And CustomValueEntry = False Then
											If sg.IsValueInRange(ValStart) Then
												bTrigrangeSelected = True
												p.Selected = True
											End If
										End If
										' "R" plus the lower bound marks a range entry. The post
										' handlers strip the "R" and store the bound as ValStart
										' with RangeStartEndUsed set.
										p.Value = "R" & sg.RangeMin.ToString
										arrPairs.Add(p)
									Else
										Dim p As DVSPair = New DVSPair
										Dim pairLabel As String = ""
										p.Selected = False
										If Not sg.TryGetLabelForValue(pairLabel, sg.Value, fMod?.AdditionalStatusData?.ToArray) Then
											If Not fMod.StatusControls.ContainsValue(sg.Value) OrElse Not fMod.StatusControls.Item(sg.Value).TryGetLabelForValue(pairLabel, sg.Value, fMod?.AdditionalStatusData?.ToArray) Then
												pairLabel = $"Value={sg.Value}"
											End If
										End If

										If ValueStartSet = True And CustomValueEntry = False Then
											If sg.IsValueInRange(ValStart) Then
												p.Selected = True
											End If
										End If
										p.Name = pairLabel
										p.Value = sg.Value.ToString
										arrPairs.Add(p)
									End If

								End If
							Next
						End If

					ElseIf Not (dv.VSPairs Is Nothing) Then
						For Each pair As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs
							If pair Is Nothing Then Continue For

							Dim pairLabel As String
							If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then 'need support here for pair ranges
								bPairRange = False
								pairLabel = pair.GetRangePairString(pair.RangeStart, dv.HSScaleText, dv.HSAdditionalDisplayData)
								Dim tValue As String = pair.RangeStart.ToString 'use the value of the lower end of the range to name the item
								If StringIsNullOrEmpty(pairLabel) Then Continue For

								If ValueStartSet = True And CustomValueEntry = False Then
									If ValStart >= pair.RangeStart And ValStart <= pair.RangeEnd Then 'OK, this range should be the selected range
										bTrigrangeSelected = True
										bPairRange = True
									End If
								End If

								Dim p As New DVSPair 'this creates a deep copy of the data entry provided from pairs
								p.Name = pairLabel
								p.Value = "R" & tValue
								p.Selected = bPairRange
								arrPairs.Add(p)
							Else
								bNamedPair = False
								pairLabel = pair.GetPairString(pair.Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
								Dim tValue As String = pair.Value.ToString
								If StringIsNullOrEmpty(pairLabel) Then Continue For

								If ValueStartSet = True And CustomValueEntry = False Then
									If pair.Value = ValStart Then bNamedPair = True
								End If

								Dim p As New DVSPair 'this creates a deep copy of the data entry provided from pairs
								p.Name = pairLabel
								p.Value = tValue
								p.Selected = bNamedPair

								arrPairs.Add(p)
							End If
						Next
					End If
					If Not arrPairs Is Nothing Then
						If arrPairs.Count > 0 Then
							For Each el As DVSPair In arrPairs
								' A selected ANY value overrides any pair the stored value would
								' select.
								dev_UI.ui_select.Add(New DVSPair(el.Name, el.Value, IIf(AllowAny = True And AnyValue = True, False, el.Selected))) 'disregard selected flag if all value is selected

							Next
						End If
					End If
				End If

				' An invalid-state choice needs no value controls, so the layout stops at the drop
				' list.
				If DeviceInvalidValue Then Return dev_UI

				If UIRangeSpecificValue = False Then
					If bTrigrangeSelected Then
						dev_UI.ui_checkbox = True
						If UIRangeSpecificUserForced Then
							dev_UI.ui_checkbox_checked = True
						Else
							dev_UI.ui_checkbox_checked = False
						End If
					End If
				End If

				' Any value needs no textbox or range list.
				If AnyValue = True Then Return dev_UI

				If bCustomExists = True Or CustomValueEntry = True Then
					Dim dS As Double = ValStart
					Dim dE As Double = ValEnd_Spec
					' Both placeholder values are shown as 0 instead of a meaningless large
					' negative number.
					If dS = -9999.9999 Or dS = -99999.98765 Then dS = 0 'for early device value triggers they are stored with empty values as -9999.9999
					If dE = -9999.9999 Or dE = -99999.98765 Then dE = 0
					If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then
						dev_UI.ui_textbox_start = True
						dev_UI.ui_start_value = dS
						dev_UI.ui_textbox_end = True
						dev_UI.ui_end_value = dE
						Return dev_UI
					Else

						If bTrigrangeSelected = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then 'just want to present the specific value textbox, not drop down
							dev_UI.ui_textbox_end = True
							dev_UI.ui_end_value = ValEnd_Spec
							Return dev_UI
						Else
							dev_UI.ui_textbox_start = True
							dev_UI.ui_start_value = dS
							Return dev_UI
						End If
					End If
				End If

				If bTrigrangeSelected = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then
					If Not dv Is Nothing Then
						If dv.Version >= 4 Then
							Dim fMod As HsFeature = dv.ToModernFeature()
							Dim sg As StatusGraphic = Nothing

							If ValueStartSet AndAlso fMod?.StatusGraphics IsNot Nothing AndAlso fMod.StatusGraphics.ContainsValue(ValStart) Then
								sg = fMod.StatusGraphics(ValStart)
							End If

							If sg Is Nothing OrElse Not sg.IsRange Then Return dev_UI 'unable to find the start of the range, bail!

							Dim dS As Double = sg.RangeMin
							Dim dE As Double = sg.RangeMax
							' Divisor is one step at the graphic's decimal places. For example, 2
							' places gives 0.01. A range of 0 to 100 at 1 place is 1000 steps,
							' which is over 200, so only a textbox is built.
							Dim Divisor As Double = 10 ^ (-1 * sg.TargetRange.DecimalPlaces)
							If (dE - dS) / Divisor > 200 Then
								'There are too many items here, don't build a huge dropdown - they'll just get a textbox
								If ValueStartSet AndAlso Not (ValStart >= sg.RangeMin And ValStart <= sg.RangeMax) Then
									' The setter marks the start as set, so the flag must be
									' cleared after the reset, not before.
									ValStart = sg.RangeMin
									ValueStartSet = False
								End If
								Dim dEndSelected As String = ""
								If Not ValEnd_Spec = -99999.98765 Then dEndSelected = ValEnd_Spec.ToString
								dev_UI.ui_textbox_end = True
								If Not dEndSelected = "" Then
									dev_UI.ui_end_value = CDbl(dEndSelected)
								End If
								Return dev_UI
							End If

							' The loop steps at a tenth of Divisor, and an item is only added
							' where the graphic gives a non-blank label for that value.
							For i As Double = dS To dE Step Divisor / 10
								Dim sLabel As String = ""
								If sg.TryGetLabelForValue(sLabel, i, fMod.AdditionalStatusData?.ToArray) AndAlso Not String.IsNullOrWhiteSpace(sLabel) Then
									bRange = False
									If RangeStartEndUsed Then
										' Stored values are matched with a tolerance of a tenth of
										' Divisor instead of exact equality, since the loop value
										' builds up floating-point error.
										If ValueEndSpecificSet And Math.Abs(i - ValEnd_Spec) < Divisor / 10 Then bRange = True
									ElseIf ValueStartSet And Math.Abs(i - ValStart) < Divisor / 10 Then
										bRange = True
									End If

									dev_UI.ui_select_range.Add(New DVSPair(sLabel, i.ToString, bRange))

								End If
								'Avoid rounding errors
								If Math.Abs(i - dE) < Divisor / 10 Then i = dE
							Next

							Return dev_UI

						Else
							Dim vsExist As HomeSeerAPI.VSVGPairs.VSPair = Nothing
							If Not dv.VSPairs Is Nothing Then
								For Each pair As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs
									If pair Is Nothing Then Continue For

									If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then 'range of values available, put some in the list
										Dim s As String = pair.GetRangePairString(pair.RangeStart, dv.HSScaleText, dv.HSAdditionalDisplayData)
										If StringIsNullOrEmpty(s) = False Then
											If ValueStartSet = True And ValStart >= pair.RangeStart And ValStart <= pair.RangeEnd Then
												vsExist = pair
												Exit For
											End If
										End If
									End If
								Next
								If vsExist Is Nothing Then
									Return dev_UI
								Else
									Dim testlength As Double = vsExist.RangeEnd - vsExist.RangeStart
									' The width is measured in status steps. For example, 0 to
									' 1000 with a divisor of 10 gives 100, which is not over 120,
									' so a list is built.
									If vsExist.RangeStatusDivisor <> 0 Then testlength = testlength / vsExist.RangeStatusDivisor 'ranges can be fractional so make room for this and avoid possibly huge range jq drop-downs
									If testlength > 120 Then 'there are too many items here, don't build a huge dropdown - just use a range text box pair with a warning later about out of range values

										'if we are here, then a range pair with too many choices is selected but ValueStartSet may be true but with the incorrect value (since previously the user could select a pair with more options than there were in the original pair)
										'so we need to make sure that if this is the case, we REPLACE the original range value with a current one to make sure that if the user sets a custom value in the range it is consistent

										If ValueStartSet = True AndAlso Not (ValStart >= vsExist.RangeStart And ValStart <= vsExist.RangeEnd) Then
											' Same order as above: assign the range start first,
											' then clear the flag the setter raised.
											ValStart = vsExist.RangeStart
											ValueStartSet = False
										End If

										Dim dEndSelected As String = ""
										If Not ValEnd_Spec = -99999.98765 Then dEndSelected = ValEnd_Spec.ToString
										dev_UI.ui_textbox_end = True
										Try
											dev_UI.ui_end_value = CDbl(dEndSelected)
										Catch

										End Try

										Return dev_UI
									Else
										For iRange As Integer = vsExist.RangeStart To vsExist.RangeEnd
											Dim el As String = dv.VSPairs.GetString(iRange, dv.HSScaleText, dv.HSAdditionalDisplayData)
											If el Is Nothing Then el = ""
											If String.IsNullOrEmpty(el.Trim) = False Then
												bRange = False
												If ValueEndSpecificSet = True And iRange = ValEnd_Spec Then
													bRange = True
												End If
												If ValueEndSpecificSet = False And iRange = ValStart Then
													bRange = True
												End If
												dev_UI.ui_select_range.Add(New DVSPair(el, iRange.ToString, bRange))
											End If
										Next
										Return dev_UI
									End If
								End If
							End If

						End If
					End If
				End If

				Return dev_UI
			Catch ex As Exception
				Console.WriteLine("Exception creating the Value selection UI for the Device Trigger: " & ex.Message)
			End Try

			Return Nothing
		End Function


		''' <summary>
		''' Creates the selection for the device value
		''' </summary>
		''' <param name="sUnique"></param>
		''' <param name="dvRef"></param>
		''' <returns></returns>
		''' <remarks>Never call this directly, this needs to be processed automatically every time the user changes a choice on the UI</remarks>
		Private Function BuildValueSelection(ByVal sUnique As String, ByVal dvRef As Integer, ByVal AllowAny As Boolean) As String '- a precursor to having 4 sub-triggers, custom name choice will be based on whether the user selected ANY for the device
			Dim dv As DeviceClass = Nothing
			If dvRef > 0 Then
				Try
					dv = DirectCast(Global_Lists.DeviceListSL.Item("K" & dvRef.ToString), DeviceClass)
				Catch ex As Exception '(only keys starting with ID are taken from the dvref submitted
					dv = Nothing
				End Try
			End If

			If dv Is Nothing And AllowAny = False Then
				Return "(No Valid Device Selection)"
			End If

			Dim bRange As Boolean = False
			Try
				'Add any choices we may need

				Select Case mvarTriggerSubType
					' Unlike BuildValueSelectionUI, this list also offers the invalid or error
					' state for subtype 10.
					Case 1, 2, 3, 9, 10
						bRange = True
				End Select

				'Populate the string list of possible pairs to choose from

				Dim bCustomExists As Boolean = False

				Dim sRange As String = ""
				Dim sPairList As New List(Of String)

				Dim sb As New StringBuilder

				' Closes the current cell, the row and the table.
				Dim sclose_table As String = "</td>" & vbCrLf &
					"</tr>" & vbCrLf & vbCrLf &
					"</table>" & vbCrLf & vbCrLf

				' Ends the current row and starts a new row and cell within the same table.
				Dim stop_row_start_cell As String = "</td>" & vbCrLf &
					"</tr>" & vbCrLf & vbCrLf &
					HTML_StartRow("", "", HTML_Align.LEFT, "", Nothing) & vbCrLf &
					HTML_StartCell("", 1, HTML_Align.LEFT, False, 0, "", Nothing, 0, "") & vbCrLf

				Dim sSpecificValueExists As String = ""


				If dv Is Nothing And AllowAny = True Then
					bCustomExists = True
				ElseIf Not dv Is Nothing Then
					Dim iPairCount As Integer = dv.VSPairs.CountStatus
					If iPairCount < 1 Then
						bCustomExists = True
					End If
					If iPairCount > 0 Then
						For Each pair As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs
							If pair Is Nothing Then Continue For

							If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range AndAlso pair.ControlStatus <> HomeSeerAPI.ePairStatusControl.Control Then 'range of values available, put some in the list
								'avoided using the new range format to maintain backwards compatibility with previous version of scheduler
								'new format starts with R & has the minimum of the range preceded as the value used to ID everything in the new list, since it is always
								'going to be distinctly different than a single value
								sRange = pair.RangeStart.ToString & " to " & pair.RangeEnd.ToString
								sPairList.Add(sRange)
							End If
						Next
					End If
				End If

				Dim dl As New jqDropList("Operation" & sUnique, "Events", True)
				dl.autoPostBack = True
				dl.submitForm = True

				' The blank first item posts -9999.9999, which the handlers treat as "no operation
				' selected".
				dl.AddItem(" ", "-9999.9999", True)

				If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then
					If CustomValueEntry Then
						dl.AddItem("a custom value or value range of", "CustomSelected", True)
					Else
						dl.AddItem("(Enter a custom value or value range)", "Custom", False) 'user's choice?
					End If
				Else
					If CustomValueEntry Then
						dl.AddItem("a custom value of", "CustomSelected", True)
					Else
						dl.AddItem("(Enter a custom value)", "Custom", False) 'only provides a textbox for user entry of a specific value
					End If
				End If

				If AllowAny Then
					If AnyValue Then
						dl.AddItem("ANY value", "anyvalueselected", True)
					Else
						dl.AddItem("(Set to 'Any Value')", "anyvalue", False)
					End If
				End If

				If bRange Then
					Dim bChecked As Boolean = DeviceInvalidValue
					dl.AddItem("An Invalid or Error State", "deviceinvalidvalue", bChecked)
				End If

				Dim bTrigrangeSelected As Boolean = False
				Dim bNamedPair As Boolean = False
				Dim arrPairs As New List(Of DVSPair)
				Dim bPairRange As Boolean = False

				If Not (dv Is Nothing) Then
					If Not (dv.VSPairs Is Nothing) Then
						For Each pair As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs
							If pair Is Nothing Then Continue For

							Dim pairLabel As String
							If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then 'need support here for pair ranges
								bPairRange = False
								pairLabel = pair.GetRangePairString(pair.RangeStart, dv.HSScaleText, dv.HSAdditionalDisplayData)
								Dim tValue As String = pair.RangeStart.ToString 'use the value of the lower end of the range to name the item
								If StringIsNullOrEmpty(pairLabel) Then Continue For

								If ValueStartSet = True And CustomValueEntry = False Then
									If ValStart >= pair.RangeStart And ValStart <= pair.RangeEnd Then 'OK, this range should be the selected range
										bTrigrangeSelected = True
										bPairRange = True
									End If
								End If

								Dim p As New DVSPair 'this creates a deep copy of the data entry provided from pairs
								p.Name = pairLabel
								' This must keep the "R" prefix format that ProcessPostUI and
								' ProcessPostDeviceValue parse with Substring(1). For example,
								' "R25" becomes a start of 25.
								p.Value = "R" & tValue
								p.Selected = bPairRange
								arrPairs.Add(p)
							Else
								bNamedPair = False
								pairLabel = pair.GetPairString(pair.Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
								Dim tValue As String = pair.Value.ToString
								If StringIsNullOrEmpty(pairLabel) Then Continue For

								If ValueStartSet = True And CustomValueEntry = False Then
									If pair.Value = ValStart Then bNamedPair = True
								End If

								Dim p As New DVSPair 'this creates a deep copy of the data entry provided from pairs
								p.Name = pairLabel
								p.Value = tValue
								p.Selected = bNamedPair

								arrPairs.Add(p)
							End If
						Next
					End If
				End If
				If Not dv Is Nothing AndAlso Not dv.VSPairs Is Nothing Then
					If Not arrPairs Is Nothing Then
						If arrPairs.Count > 0 Then
							For Each el As DVSPair In arrPairs
								dl.AddItem(el.Name, el.Value, IIf(AllowAny = True And AnyValue = True, False, el.Selected)) 'disregard selected flag if all value is selected

							Next
						End If
					End If
				End If

				' For an invalid or error state, no value controls are needed, only the operation
				' list.
				If DeviceInvalidValue Then Return dl.Build 'if the device value is set to invalid/error then return the base value only

				' This table is only sent when sb is appended to the result. Each of those returns
				' closes it with sclose_table, which ends the cell, the row and the table.
				sb.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "", Nothing, -1, -1) & vbCrLf)
				sb.Append(HTML_StartRow("", "", HTML_Align.LEFT, "", Nothing) & vbCrLf)
				sb.Append(HTML_StartCell("", 1, HTML_Align.LEFT, True, 0, "", Nothing, 0, "") & vbCrLf)

				If UIRangeSpecificValue = False Then
					If bTrigrangeSelected Then
						' The checkbox posts "checked" or "unchecked" under the SpecificForce key,
						' which ProcessPostUI reads into UIRangeSpecificUserForced.
						Dim aLabel As New jqCheckBox("SpecificForce" & sUnique, "", "Events", True, True)
						If UIRangeSpecificUserForced Then
							aLabel.checked = True
						Else
							aLabel.checked = False
						End If
						sSpecificValueExists = aLabel.Build & " (Choose a specific value in this range)"
					Else
						sSpecificValueExists = ""
					End If
				End If

				' Any value needs no textbox or range list.
				If AnyValue = True Then 'do not build any text boxes..they are not needed if all values will work to set the trigger
					Return dl.Build
				End If

				If bCustomExists = True Or CustomValueEntry = True Then
					'we want to give an extra option once you select a pair with a range, the extra option which replaces the drop down is to choose a specific number inside the range
					Dim dStart As Double = ValStart
					Dim dEnd As Double = ValEnd_Spec
					' Same placeholders as in BuildValueSelectionUI: they are shown as 0 in the
					' textboxes.
					If dStart = -9999.9999 Or dStart = -99999.98765 Then dStart = 0 'for early device value triggers they are stored with empty values as -9999.9999
					If dEnd = -9999.9999 Or dEnd = -99999.98765 Then dEnd = 0
					If UIRangeSpecificValue = False And UIRangeSpecificUserForced = False Then
						Dim txtStart As New jqTextBox("DeviceValueStart" & sUnique, "text", dStart.ToString, "Events", 8, True)
						Dim txtEnd As New jqTextBox("DeviceValueEnd" & sUnique, "text", dEnd.ToString, "Events", 8, True)
						sb.Append(stop_row_start_cell)
						sb.Append(txtStart.Build & " to " & txtEnd.Build)
						sb.Append(sclose_table)
						Return dl.Build & sb.ToString
					Else

						If bTrigrangeSelected = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then 'just want to present the specific value textbox, not drop down
							' Unlike the start box, this shows ValEnd_Spec without replacing
							' placeholder values.
							Dim txtEnd As New jqTextBox("DeviceValueEnd" & sUnique, "text", ValEnd_Spec.ToString, "Events", 8, True)
							Return dl.Build & txtEnd.Build

						Else
							Dim txtStart As New jqTextBox("DeviceValueStart" & sUnique, "text", dStart.ToString, "Events", 8, True)
							Return dl.Build & txtStart.Build
						End If
					End If
				End If

				If bTrigrangeSelected = True And (UIRangeSpecificValue = True Or UIRangeSpecificUserForced = True) Then
					Dim vsExist As HomeSeerAPI.VSVGPairs.VSPair = Nothing
					If Not dv Is Nothing Then
						If Not dv.VSPairs Is Nothing Then
							For Each pair As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs
								If pair Is Nothing Then Continue For

								If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then 'range of values available, put some in the list
									Dim s As String = pair.GetRangePairString(pair.RangeStart, dv.HSScaleText, dv.HSAdditionalDisplayData)
									If StringIsNullOrEmpty(s) = False Then
										If ValueStartSet = True And ValStart >= pair.RangeStart And ValStart <= pair.RangeEnd Then
											vsExist = pair
											Exit For
										End If
									End If
								End If
							Next
							If vsExist Is Nothing Then
								Return dl.Build
							Else
								Dim testlength As Double = vsExist.RangeEnd - vsExist.RangeStart
								If vsExist.RangeStatusDivisor <> 0 Then testlength = testlength / vsExist.RangeStatusDivisor 'ranges can be fractional so make room for this and avoid possibly huge range jq drop-downs
								If testlength > 120 Then 'there are too many items here, don't build a huge dropdown - just use a range text box pair with a warning later about out of range values

									'if we are here, then a range pair with too many choices is selected but ValueStartSet may be true but with the incorrect value (since previously the user could select a pair with more options than there were in the original pair)
									'so we need to make sure that if this is the case, we REPLACE the original range value with a current one to make sure that if the user sets a custom value in the range it is consistent

									If ValueStartSet = True AndAlso Not (ValStart >= vsExist.RangeStart And ValStart <= vsExist.RangeEnd) Then
										' The assignment raises ValueStartSet, and this line
										' lowers it again, so keep the two in this order.
										ValStart = vsExist.RangeStart
										ValueStartSet = False 'maybe unnec.
									End If

									Dim dEndSelected As String = ""
									If Not ValEnd_Spec = -99999.98765 Then dEndSelected = ValEnd_Spec.ToString
									Dim txtEnd As New jqTextBox("DeviceValueEnd" & sUnique, "text", dEndSelected, "Events", 8, True)
									' A range starting at Integer.MinValue gets a plain lead-in
									' with no bounds.
									If vsExist.RangeStart = Integer.MinValue Then 'testing the device itself?...so build the lead-in value type string
										sRange = "the value is "
									Else
										sRange = "the value, using values from "
										sRange = sRange & vsExist.RangeStart.ToString
										sRange = sRange & " to "
										sRange = sRange & vsExist.RangeEnd.ToString
										sRange = sRange & " is "
									End If

									sb.Append(stop_row_start_cell)
									sb.Append(sRange & txtEnd.Build)
									sb.Append(AddNBSP(4) & sSpecificValueExists)
									sb.Append(sclose_table)
									Return " a value in the range..." & dl.Build & sb.ToString
								Else
									'build the list of values
									Dim dl2 As New jqDropList("DeviceValueEnd" & sUnique, "Events", True)
									dl2.autoPostBack = True
									dl2.submitForm = True
									' The blank item posts "NOTHING", which the DeviceValueEnd
									' handler treats as no specific value chosen.
									dl2.AddItem(" ", "NOTHING", True)

									Dim el As String
									For iRange As Double = vsExist.RangeStart To vsExist.RangeEnd
										el = dv.VSPairs.GetString(iRange, dv.HSScaleText, dv.HSAdditionalDisplayData)
										If el Is Nothing Then el = ""
										If String.IsNullOrEmpty(el.Trim) = False Then
											bRange = False
											If ValueEndSpecificSet = True And iRange = ValEnd_Spec Then
												bRange = True
											End If
											dl2.AddItem(el, iRange.ToString, bRange)
										End If
									Next
									sb.Append(stop_row_start_cell)
									sb.Append(" and is " & dl2.Build)
									sb.Append(AddNBSP(4) & sSpecificValueExists)
									sb.Append(sclose_table)
									Return "in the range..." & dl.Build & sb.ToString
								End If
							End If
						End If
					End If
				End If

				'if we are here, then we want some selection texts to appear
				If sSpecificValueExists Is Nothing Then sSpecificValueExists = ""
				If String.IsNullOrEmpty(sSpecificValueExists.Trim) Then 'do not show remnants of script created when the specific value existed, but no longer does (due to a switch to another device)
					Return dl.Build
				Else
					sb.Append(stop_row_start_cell)
					sb.Append(sSpecificValueExists)
					sb.Append(sclose_table)
					Return dl.Build & sb.ToString
				End If

			Catch ex As Exception
				Return "Exception creating the Value selection UI for the Device Trigger: " & ex.Message
			End Try

		End Function


		''' <summary>
		''' When the operation drop-down is changed with a post, this function handles the post data appropriately
		''' </summary>
		''' <param name="sValue">The new value from the operation drop-down that identifies how a device should be treated</param>
		''' <remarks></remarks>
		Public Sub ProcessPostDeviceValue(ByVal sValue As String)
			' Mirrors the Operation case of ProcessPostUI, so changes must be made in both places.
			' Any exception, such as one from a Nothing sValue, is swallowed and leaves the fields
			' partly updated.
			Try
				mvarOperationSelected = True
				DeviceInvalidValue = False 'starts off as invalid, but by  using the value from the drop down selection, reset is always turned off where needed
				AnyValue = False
				If sValue.Trim.ToLower = "deviceinvalidvalue" Then
					DeviceInvalidValue = True
				ElseIf sValue.Trim.ToLower = "anyvalue" Then 'choose ANY value to have the device trigger whenever it just activates, no matter the value 
					AnyValue = True
					CustomValueEntry = False
					' ValStart and ValEnd_Spec raise their flags when assigned, so the flags are
					' cleared only after both assignments.
					ValStart = -99999.98765
					ValEnd_Spec = -99999.98765
					ValueStartSet = False
					ValueEndSpecificSet = False
					RangeStartEndUsed = False
				ElseIf sValue.Trim.ToLower = "anyvalueselected" Then 'select the drop-down option when ANY value was already selected
					AnyValue = True
					RangeStartEndUsed = False
				ElseIf sValue.Trim.ToLower = "custom" Then 'set to set a custom value, normally not set when a custom value is already set
					CustomValueEntry = True
					AnyValue = False
					ValueStartSet = False
					ValueEndSpecificSet = False
				ElseIf sValue.Trim.ToLower = "customselected" Then 'set to set a custom value, normally not set when a custom value is already set
					CustomValueEntry = True
				ElseIf StringIsNullOrEmpty(sValue) = False Then
					If sValue.Trim.ToLower = "-9999.9999" Then 'this is commoon value for nothing
						mvarOperationSelected = False
						ValStart = CDbl("-9999.9999") 'setting to nothing, not useful for the current assessment of whether a user has a trigger set or not, less useful if this value is randomly set and assessed later
					ElseIf sValue.Trim.StartsWith("R") Then
						Dim dStart As Double = ValStart
						CustomValueEntry = False
						AnyValue = False
						RangeStartEndUsed = True
						Dim bErr2 As Boolean = False
						Dim dValStart As Double
						Try
							' Drops the leading "R", so "R25" yields 25.
							dValStart = CDbl(Val(sValue.Trim.Substring(1)))
						Catch ex As Exception
							bErr2 = True
						End Try
						If Not bErr2 Then
							ValStart = dValStart
						End If
						' A new start value drops the end or specific value, because it belonged
						' to the previous range or value. Re-posting the same value keeps it. For
						' example, moving from R0 to R100 clears ValueEndSpecificSet, but posting
						' R0 again does not.
						If ValStart = dStart Then
						Else
							ValueEndSpecificSet = False
						End If

					Else
						AnyValue = False
						Dim dStart As Double = ValStart
						CustomValueEntry = False
						RangeStartEndUsed = False
						Dim bErr As Boolean = False
						Dim dValStart As Double
						Try
							dValStart = CDbl(Val(sValue.Trim))
						Catch ex As Exception
							bErr = True
						End Try
						If Not bErr Then
							ValStart = dValStart
						End If
						If ValStart = dStart Then
						Else
							ValueEndSpecificSet = False
						End If

					End If 'cases where just a custom value is entered by the user            
				End If
			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' When the device selection drop-down is changed with a post, this function handles the post data appropriately
		''' </summary>
		Public Sub ProcessPostSelectDevice(ByVal sValue As String)
			' Mirrors the DeviceSelect case of ProcessPostUI: -2 selects any device, other values
			' below 1 keep the current device, and a real change clears the stored values.
			Try
				Dim oldID As Integer = ev_trig_dvRef
				'TriggerDevice = -2 for Any device and -1 for Not any device and no device
				Try
					' Val gives 0 for non-numeric text, and the rule below then keeps the old
					' device.
					ev_trig_dvRef = CInt(Val(sValue.Trim))
				Catch
					ev_trig_dvRef = -1
				End Try

				If ev_trig_dvRef = -2 Then 'any device
					AnyDevice = True
				Else
					AnyDevice = False
					If ev_trig_dvRef < 1 Then ev_trig_dvRef = oldID 'so that if an invalid selection is set read as normal, keeping the old device
				End If
				If ev_trig_dvRef <> oldID Then 'changing to another device, so we want to reset some values
					CustomValueEntry = False

					' Reset order matters: the property writes set the flags, and the lines after
					' them clear the flags.
					ValStart = -99999.98765
					ValEnd_Spec = -99999.98765
					ValueStartSet = False
					ValueEndSpecificSet = False
					RangeStartEndUsed = False
				End If

			Catch
				'No Handler
			End Try
		End Sub

		''' <summary>
		''' Data is a URL-encoded form post. The result is the error text for the user, and an empty
		''' result means nothing to report.
		''' </summary>
		Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
			' Process Form Post
			' Split into UI Elements
			If StringIsNullOrEmpty(Data) = True Then Return ""

			Dim col As Collections.Specialized.NameValueCollection
			Dim sb As New System.Text.StringBuilder
			Dim sKey As String
			Dim sValue As String
			Dim ctlInfo As eventsPageBuilder.EventWebControlInfo
			Dim sTimeSpan As String = ""
			Dim bTimeSpanFound As Boolean = False
			' Only an Operation post of anyvalue or anyvalueselected sets AnyValue again. A post
			' without the Operation control therefore always clears it.
			AnyValue = False 'assume that any value box is unchecked unless posted value is found
			Try
				col = Web.HttpUtility.ParseQueryString(Data)
				If col Is Nothing Then Return "" 'no data passed

				If col.Count > 0 Then

					' Keys are handled in the order they appear in Data. A DeviceSelect that
					' changes the device resets the start, end and custom flags, so any value
					' posted before it for the old device is lost.
					For pointer As Integer = 0 To col.Count - 1
						sKey = col.GetKey(pointer)
						sValue = col(sKey).Trim
						If StringIsNullOrEmpty(sKey) = True Then Continue For
						If sKey.EndsWith("_name") = True Then Continue For 'not needed for this phase
						If sKey.Trim = "id" Then Continue For

						' Parse Keys 
						'	Name_TriggerGroupActionGroupid_ItemID_triggeroractionid
						ctlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
						If ctlInfo.Decoded = False Then Continue For
						' Every control on the page is posted together, so only keys for this
						' trigger group and this trigger ID are applied.
						If Not (ctlInfo.EventTriggerGroupID = mvarTriggerGroupID And ctlInfo.TriggerORActionID = TriggerID) Then Continue For

						Select Case ctlInfo.Name_or_ID
							' "Offset" is the time span picker built in BuildUI for subtypes 2 and
							' 3.
							Case "Offset"
								If Not (ctlInfo.EventTriggerGroupID = mvarTriggerGroupID And ctlInfo.TriggerORActionID = TriggerID) Then Continue For
								If StringIsNullOrEmpty(sValue) = True Then Continue For

								sTimeSpan = sValue.Trim
								bTimeSpanFound = True

							Case "DeviceSelect"
								Dim oldID As Integer = ev_trig_dvRef
								'TriggerDevice = -2 for Any device and -1 for Not any device and no device
								Try
									ev_trig_dvRef = CInt(Val(sValue.Trim))
								Catch
									ev_trig_dvRef = -1
								End Try

								If ev_trig_dvRef = -2 Then 'any device
									AnyDevice = True
								Else
									AnyDevice = False
									If ev_trig_dvRef < 1 Then ev_trig_dvRef = oldID 'so that if an invalid selection is set read as normal, keeping the old device
								End If
								If ev_trig_dvRef <> oldID Then 'changing to another device, so we want to reset some values
									CustomValueEntry = False

									' As in ProcessPostSelectDevice, the flags are cleared after
									' the placeholder values are written.
									ValStart = -99999.98765
									ValEnd_Spec = -99999.98765
									ValueStartSet = False
									ValueEndSpecificSet = False
									RangeStartEndUsed = False

								End If

							Case "Operation"
								mvarOperationSelected = True
								DeviceInvalidValue = False 'starts off as invalid, but by  using the value from the drop down selection, reset is always turned off where needed
								If sValue.Trim.ToLower = "deviceinvalidvalue" Then
									DeviceInvalidValue = True
								ElseIf sValue.Trim.ToLower = "anyvalue" Then 'choose ANY value to have the device trigger whenever it just activates, no matter the value 
									AnyValue = True
									CustomValueEntry = False
									ValStart = -99999.98765
									ValEnd_Spec = -99999.98765
									ValueStartSet = False
									ValueEndSpecificSet = False
									RangeStartEndUsed = False
								ElseIf sValue.Trim.ToLower = "anyvalueselected" Then 'select the drop-down option when ANY value was already selected
									AnyValue = True
									RangeStartEndUsed = False
								ElseIf sValue.Trim.ToLower = "custom" Then 'set to set a custom value, normally not set when a custom value is already set
									CustomValueEntry = True
									AnyValue = False
									ValueStartSet = False
									ValueEndSpecificSet = False
								ElseIf sValue.Trim.ToLower = "customselected" Then 'set to set a custom value, normally not set when a custom value is already set
									CustomValueEntry = True
								ElseIf StringIsNullOrEmpty(sValue) = False Then
									If sValue.Trim.ToLower = "-9999.9999" Then 'this is commoon value for nothing
										mvarOperationSelected = False
										ValStart = CDbl("-9999.9999") 'setting to nothing, not useful for the current assessment of whether a user has a trigger set or not, less useful if this value is randomly set and assessed later
									ElseIf sValue.Trim.StartsWith("R") Then
										Dim dStart As Double = ValStart
										CustomValueEntry = False
										AnyValue = False
										RangeStartEndUsed = True
										Dim bErr2 As Boolean = False
										Dim dValStart As Double
										Try
											dValStart = CDbl(Val(sValue.Trim.Substring(1)))
										Catch ex As Exception
											bErr2 = True
										End Try
										If Not bErr2 Then
											ValStart = dValStart
										End If
										' Same rule as in ProcessPostDeviceValue: only a changed
										' start clears the stored end or specific value.
										If ValStart = dStart Then
										Else
											ValueEndSpecificSet = False
										End If

									Else
										Dim dStart As Double = ValStart
										CustomValueEntry = False
										RangeStartEndUsed = False
										Dim bErr As Boolean = False
										Dim dValStart As Double
										Try
											dValStart = CDbl(Val(sValue.Trim))
										Catch ex As Exception
											bErr = True
										End Try
										If Not bErr Then
											ValStart = dValStart
										End If
										If ValStart = dStart Then
										Else
											ValueEndSpecificSet = False
										End If

									End If 'cases where just a custom value is entered by the user            

								End If

							Case "SpecificForce"
								If sValue.Trim.ToLower = "checked" Then
									UIRangeSpecificUserForced = True
								ElseIf sValue.Trim.ToLower = "unchecked" Then
									UIRangeSpecificUserForced = False
								End If

							Case "DeviceValueStart"
								If StringIsNullOrEmpty(sValue) = False Then
									' A range value can reach this box when controls are swapped,
									' so it is handled the same way as a range choice from the
									' operation list.
									If sValue.Trim.StartsWith("R") Then
										' mixing up the controls results in a range value being posted to the range start text box
										Dim dStart As Double = ValStart
										CustomValueEntry = False
										AnyValue = False
										RangeStartEndUsed = True
										Dim bErr2 As Boolean = False
										Dim dValStart As Double
										Try
											dValStart = CDbl(Val(sValue.Trim.Substring(1)))
										Catch ex As Exception
											bErr2 = True
										End Try
										If Not bErr2 Then
											ValStart = dValStart
										End If
										If ValStart = dStart Then
										Else
											ValueEndSpecificSet = False
										End If
									Else
										Dim dStart As Double = ValStart
										RangeStartEndUsed = False
										Dim bErr As Boolean = False
										Dim dValStart As Double
										Try
											dValStart = CDbl(Val(sValue.Trim))
										Catch ex As Exception
											bErr = True
										End Try
										If Not bErr Then
											ValStart = dValStart
										End If
										If ValStart = dStart Then
										Else
											ValueEndSpecificSet = False
										End If
									End If 'cases where just a custom value is entered by the user            
								End If

							Case "DeviceValueEnd"
								If sValue.Trim.ToUpper = "NOTHING" Then
									ValueEndSpecificSet = False
								ElseIf StringIsNullOrEmpty(sValue) = False Then
									Dim bErr As Boolean = False
									Dim dValStartSpecific As Double
									Try
										' Val reads leading numeric text and gives 0 when there is
										' none, so the Catch is only reached for values CDbl
										' cannot hold.
										dValStartSpecific = CDbl(Val(sValue.Trim))
									Catch ex As Exception
										bErr = True
									End Try
									If Not bErr Then
										ValEnd_Spec = dValStartSpecific
									End If
								End If
						End Select

					Next

					If bTimeSpanFound = True And StringIsNullOrEmpty(sTimeSpan) = False Then
						Try
							' A badly formatted entry keeps the previous hold time and returns
							' the message.
							Dim tsParsed As TimeSpan
							If TimeSpan.TryParse(sTimeSpan, tsParsed) = False Then
								sb.Append("Time value of " & sTimeSpan & " is not formatted properly.")
							Else
								dev_value_time = tsParsed
							End If
						Catch ex As Exception
							sb.Append("Exception parsing the value entered (" & sTimeSpan & "): " & ex.Message)
						End Try
					End If
					bTimeSpanFound = False
				End If
			Catch ex As Exception
			End Try

			Return sb.ToString
		End Function

		''' <summary>
		''' Builds the readable HTML description. An empty string means this subtype is not shown in
		''' the current mode.
		''' </summary>
		Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
			Dim sb As New StringBuilder
			Dim sDevOnly As String
			Dim dSelectedVal As Double 'stores the selected value when it is a single value or start of a range
			Dim dSelectedEnd As Double ' stores the end of a range if a range of values is actually used
			Dim bValueSelected As Boolean 'stores if the trigger has both a start and end value, or just a start value
			Dim bSetFound As Boolean 'stores if the trigger has enough values configured to be shown

			Dim sDblSelectedVal As String 'stores the selected dev of the single value or start of a range
			Dim sDblSelectedEnd As String 'stores the selected end of a range if a pair range has been configured well
			Dim sCalcTime As String 'stores the time offset set by the user for a trigger
			Dim sArrangedText As String = "" 'stores the selected value in the trigger as a string displayed in the appropriate order 


			Dim dv As DeviceClass = Nothing
			sDevOnly = ""
			Try
				' Only positive refs are looked up. -2 is shown as Any Device, and anything else
				' that fails the lookup as not found.
				If ev_trig_dvRef >= 1 Then dv = DirectCast(Global_Lists.DeviceListSL.Item("K" & ev_trig_dvRef.ToString), DeviceClass)
			Catch ex As Exception
				dv = Nothing
			End Try
			If dv Is Nothing Then
				If ev_trig_dvRef = -2 Then
					sDevOnly = HTML_Font("", "", "event_Txt_Option") & "Any Device</font>"
				Else
					sDevOnly = HTML_Font("", "", "event_Txt_Error") & "(Device Not Found)</font>"
				End If
			Else
				sDevOnly = HTML_Font("", "", "event_Txt_Option") & DeviceName(dv, True, False, False) & "</font>"
			End If

			sDblSelectedVal = ""
			sDblSelectedEnd = ""
			sArrangedText = ""
			bSetFound = False

			If Not DeviceInvalidValue Then
				' bValueSelected is only set by this call. It stays False for invalid-state
				' triggers and when too little is configured.
				Set_Start_End_Both(dSelectedVal, dSelectedEnd, bValueSelected, bSetFound)

				If bSetFound Then
					If bValueSelected Then
						sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & dSelectedVal.ToString & "</font>"
						sDblSelectedEnd = HTML_Font("", "", "event_Txt_Selection") & dSelectedEnd.ToString & "</font>"
					Else
						sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & dSelectedVal.ToString & "</font>"
					End If
				End If
			End If

			If Not dv Is Nothing Then 'check for specific selections in the data table generated and build up the text as needed
				If dv.Version >= 4 Then
					Dim fMod As HsFeature = dv.ToModernFeature()
					If bValueSelected Then
						' Labels are taken from status graphics first, then status controls. If
						' neither gives a label, the plain number set above is kept.
						If fMod?.StatusGraphics IsNot Nothing AndAlso fMod.StatusGraphics.ContainsValue(dSelectedVal) AndAlso fMod.StatusGraphics(dSelectedVal).TryGetLabelForValue(sArrangedText, dSelectedVal, fMod.AdditionalStatusData?.ToArray) Then
							sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
						ElseIf fMod?.StatusControls IsNot Nothing AndAlso fMod.StatusControls.ContainsValue(dSelectedVal) AndAlso fMod.StatusControls(dSelectedVal).TryGetLabelForValue(sArrangedText, dSelectedVal, fMod.AdditionalStatusData?.ToArray) Then
							sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
						End If
						If fMod?.StatusGraphics IsNot Nothing AndAlso fMod.StatusGraphics.ContainsValue(dSelectedEnd) AndAlso fMod.StatusGraphics(dSelectedEnd).TryGetLabelForValue(sArrangedText, dSelectedEnd, fMod.AdditionalStatusData?.ToArray) Then
							sDblSelectedEnd = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
						ElseIf fMod?.StatusControls IsNot Nothing AndAlso fMod.StatusControls.ContainsValue(dSelectedEnd) AndAlso fMod.StatusControls(dSelectedEnd).TryGetLabelForValue(sArrangedText, dSelectedEnd, fMod.AdditionalStatusData?.ToArray) Then
							sDblSelectedEnd = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
						End If
					Else
						If fMod?.StatusGraphics IsNot Nothing AndAlso fMod.StatusGraphics.ContainsValue(dSelectedVal) AndAlso fMod.StatusGraphics(dSelectedVal).TryGetLabelForValue(sArrangedText, dSelectedVal, fMod.AdditionalStatusData?.ToArray) Then
							sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
						ElseIf fMod?.StatusControls IsNot Nothing AndAlso fMod.StatusControls.ContainsValue(dSelectedVal) AndAlso fMod.StatusControls(dSelectedVal).TryGetLabelForValue(sArrangedText, dSelectedVal, fMod.AdditionalStatusData?.ToArray) Then
							sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
						End If
						sDblSelectedEnd = ""
					End If
				Else
					Dim numPairs As Integer
					If dv.VSPairs Is Nothing Then
						numPairs = 0
					Else
						numPairs = dv.VSPairs.CountStatus
					End If

					If numPairs > 0 Then
						If bValueSelected Then
							' When no label exists for the value, the number itself is shown.
							sArrangedText = dv.VSPairs.GetString(dSelectedVal, dv.HSScaleText, dv.HSAdditionalDisplayData)
							If sArrangedText Is Nothing Then sArrangedText = ""
							If String.IsNullOrEmpty(sArrangedText.Trim) Then
								sArrangedText = dSelectedVal.ToString
							End If

							sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
							sArrangedText = dv.VSPairs.GetString(dSelectedEnd, dv.HSScaleText, dv.HSAdditionalDisplayData)
							If sArrangedText Is Nothing Then sArrangedText = ""
							If String.IsNullOrEmpty(sArrangedText.Trim) Then
								sArrangedText = dSelectedEnd.ToString
							End If

							sDblSelectedEnd = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"
						Else
							sArrangedText = dv.VSPairs.GetString(dSelectedVal, dv.HSScaleText, dv.HSAdditionalDisplayData)
							If sArrangedText Is Nothing Then sArrangedText = ""
							If String.IsNullOrEmpty(sArrangedText.Trim) Then
								sArrangedText = dSelectedVal.ToString
							End If

							sDblSelectedVal = HTML_Font("", "", "event_Txt_Selection") & sArrangedText & "</font>"

							sDblSelectedEnd = ""
						End If
					End If
				End If

			End If


			' This replaces any value text with plain "Any Value".
			If AnyValue Then
				sDblSelectedVal = "Any Value"
			End If

			sCalcTime = HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(Me.dev_value_time, True, True, False) & "</font>"
			Try
				Select Case mvarTriggerSubType
					Case 1 'device changes to.. <dev change from x to y choices
						If mvarCondition Then Return ""
						sb.Append(sDevOnly)
						sb.Append(" changes and becomes ")
						If DeviceInvalidValue Then
							sb.Append("an " & HTML_StartFont("#FF0000") & "INVALID/ERROR</font> state.")
						Else
							If bValueSelected = True Then
								sb.Append("a value in the range of ")
								sb.Append(sDblSelectedVal)
								sb.Append(" to ")
								sb.Append(sDblSelectedEnd)
							Else
								sb.Append(sDblSelectedVal)
							End If
						End If
					Case 2 'device set for at least... 'can start with... OK
						sb.Append(sDevOnly)
						sb.Append(" has been ")
						If DeviceInvalidValue Then
							sb.Append("in an " & HTML_StartFont("#FF0000") & "INVALID/ERROR</font> state")
						Else
							If bValueSelected Then
								sb.Append("a value in the range of ")
								sb.Append(sDblSelectedVal)
								sb.Append(" to ")
								sb.Append(sDblSelectedEnd)
							Else
								sb.Append(sDblSelectedVal)
							End If
						End If
						sb.Append(" for at least ")
						sb.Append(sCalcTime)

					Case 3 'device set for exactly...
						If mvarCondition Then Return ""
						sb.Append(sDevOnly)
						sb.Append(" has been ")
						If DeviceInvalidValue Then
							sb.Append("in an " & HTML_StartFont("#FF0000") & "INVALID/ERROR</font> state")
						Else
							If bValueSelected Then
								sb.Append("a value in the range of ")
								sb.Append(sDblSelectedVal)
								sb.Append(" to ")
								sb.Append(sDblSelectedEnd)
							Else
								sb.Append(sDblSelectedVal)
							End If
						End If
						sb.Append(" for exactly ")
						sb.Append(sCalcTime)

					Case 4
						sb.Append(sDevOnly)
						If mvarCondition = True Then
							sb.Append(" has a value equal to ")
						Else
							sb.Append(" was set and has a value equal to ")
						End If
						If bValueSelected Then
							sb.Append("a value in the range of ")
							sb.Append(sDblSelectedVal)
							sb.Append(" to ")
							sb.Append(sDblSelectedEnd)
						Else
							sb.Append(sDblSelectedVal)
						End If

					Case 5
						sb.Append(sDevOnly)
						If mvarCondition = True Then
							sb.Append(" has a value that is not equal to ")
						Else
							sb.Append(" was set and has a value that is not equal to ")
						End If
						If bValueSelected Then
							sb.Append("a value in the range of ")
							sb.Append(sDblSelectedVal)
							sb.Append(" to ")
							sb.Append(sDblSelectedEnd)
						Else
							sb.Append(sDblSelectedVal)
						End If

					Case 6
						sb.Append(sDevOnly)
						If mvarCondition = True Then
							sb.Append(" has a value that is greater than ")
						Else
							sb.Append(" was set and has a value that is greater than ")
						End If
						If bValueSelected Then
							' For a range, "greater than" is shown against the range end, just as
							' TriggerTrue compares NewValue with dvMax.
							sb.Append(sDblSelectedEnd)
						Else
							sb.Append(sDblSelectedVal)
						End If
					Case 7
						sb.Append(sDevOnly)
						If mvarCondition = True Then
							sb.Append(" has a value that is less than ")
						Else
							sb.Append(" was set and has a value that is less than ")
						End If
						If bValueSelected Then
							sb.Append(sDblSelectedEnd)
						Else
							sb.Append(sDblSelectedVal)
						End If

					Case 8 'dev just changed whatever val
						If mvarCondition Then Return ""
						sb.Append(sDevOnly)
						sb.Append(" has a value that just changed.")

					Case 9 'dev just set to 'x'
						If mvarCondition Then Return ""
						sb.Append(sDevOnly)
						If DeviceInvalidValue Then
							sb.Append(" was set to an " & HTML_StartFont("#FF0000") & "INVALID/ERROR</font> State.")
						Else
							sb.Append(" had its value set to ")
							If bValueSelected Then
								sb.Append("a value in the range of ")
								sb.Append(sDblSelectedVal)
								sb.Append(" to ")
								sb.Append(sDblSelectedEnd)
							Else
								sb.Append(sDblSelectedVal)
							End If
						End If
					Case 10
						If mvarCondition Then Return ""
						sb.Append(sDevOnly)
						sb.Append(" just had its value set or changed.")

					Case Else
						Return ""

				End Select

			Catch ex As Exception

			End Try

			Return sb.ToString

		End Function

		''' <summary>
		''' The value is left out of JSON when False and becomes False when missing.
		''' </summary>
		<DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> Public Property Condition As Boolean Implements EvTrig_BASE.Condition
			Get
				Return mvarCondition
			End Get
			Set(value As Boolean)
				mvarCondition = value
			End Set
		End Property
		''' <summary>
		''' Fills the value or values to compare against and sets Result to False when not enough is
		''' configured. In specific-value mode inside a pair range, the chosen value is stored in
		''' ValEnd_Spec and returned as both start and end. For example, range R10 with specific 15
		''' gives 15 and 15. Both is only written in the range and single-value branches, so callers
		''' must initialise it.
		''' </summary>
		Private Sub Set_Start_End_Both(ByRef _Start As Double, ByRef _End As Double, ByRef Both As Boolean, ByRef Result As Boolean)
			' Checks to see if we have enough info
			Try
				If SetUIRangeSpecificValue() = True Or UIRangeSpecificUserForced = True Then
					If RangeStartEndUsed = True Then
						If ValueEndSpecificSet = True Then
							_Start = ValEnd_Spec
							_End = ValEnd_Spec
						Else
							Result = False
							Return
						End If
					Else
						If ValueStartSet = True Then
							_Start = ValStart
							_End = ValStart
						Else
							Result = False
							Return
						End If


						If CustomValueEntry = True Then
							If ValueEndSpecificSet = False Then
								If ValueStartSet = True Then
									_Start = ValStart
									_End = ValStart
								Else
									Result = False
									Return
								End If
							End If
						End If
					End If
				Else
					' A custom entry or a pair range needs both ends before Both is reported; a
					' single custom number alone does not qualify here.
					If RangeStartEndUsed = True Or CustomValueEntry = True Then
						If ValueStartSet = True Then
							If ValueEndSpecificSet = True Then
								_Start = ValStart
								_End = ValEnd_Spec
								Both = True
							Else
								Result = False
								Return
							End If
						Else
							Result = False
							Return
						End If
					Else
						If ValueStartSet = True Then
							_Start = ValStart
							Both = False
						Else
							Result = False
							Return
						End If
					End If
				End If

				Result = True

			Catch ex As Exception
				Result = False
				Return
			End Try
		End Sub

		''' <summary>
		''' Trigger check routine
		''' </summary>
		''' <param name="TrigDVRef"></param>
		''' <param name="OldValue"></param>
		''' <param name="NewValue"></param>
		''' <param name="OldInvalid"></param>
		''' <param name="NewInvalid"></param>
		''' <param name="TimeVal"></param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function TriggerTrue(ByVal TrigDVRef As Integer, ByVal OldValue As Double, ByVal NewValue As Double, ByVal OldInvalid As Boolean, ByVal NewInvalid As Boolean, ByVal TimeVal As Date) As Boolean
			' Triggers never fire while the system is starting up.
			If gStartingUp Then Return False
			If AnyDevice = False And Not ev_trig_dvRef = TrigDVRef Then Return False

			Dim evTest As EventClass = Nothing
			Try
				evTest = EventManager.GetEvent(evRef)
			Catch
				evTest = Nothing
			End Try

			' While catching up, only events flagged INCLUDE_PF are allowed to fire.
			If gCatchingUp = True AndAlso evTest.MiscCheck(evMISC.INCLUDE_PF) = False Then
				Return False
			End If

			Dim dev As DeviceClass = Nothing

			' With any device, dev stays Nothing, so the time subtypes below rely on a device
			' being set.
			If Not AnyDevice Then 'true if any device triggers are set
				Try
					dev = DirectCast(Global_Lists.DeviceListSL.Item("K" & ev_trig_dvRef.ToString), DeviceClass)
				Catch ex As Exception
					dev = Nothing
				End Try
				If dev Is Nothing Then Return False
			End If

			'we should always be checking the trigger condition when in continous loop mode...

			If mvarCondition Then
				' As a condition, these subtypes never match. SubTriggerName returns an empty name
				' for them in condition mode, and BuildUI builds nothing for them.
				Select Case mvarTriggerSubType
					Case 1, 3, 8, 9, 10 'device changes to, device set for exactly
						Return False
				End Select
			End If
			'So if they only want to test open / closed for X period of time then send ONE notification, I would set up "Open" 
			'as a "not condition", so any change from open to closed would start the timer, but closed to open, or open to open 
			'would be ignored.  Now if they want repeated notification then turning off "Open" conditions is what needs to 
			'happen, I think, allowing ALL changes to restart the time.

			'in order to implement a condition on triggers, we will need to save the flag and the sub-trigger in case we need it ever

			'check to see if this is a 'Value Changed' trigger
			If mvarTriggerSubType = 8 Then 'value changed trigger handled here only
				If Not OldValue = NewValue Then 'make sure that it's coming from a diff point
					Return True
				Else
					Return False
				End If
			ElseIf mvarTriggerSubType = 10 Then 'Device just set, no value involved - this trigger returns true any time a DRG_CHANGE sends it through
				' Reaching here already means the device matched, so no value test is needed.
				Return True 'if the command gets here you already know the dv is equal to the device you want to check
			Else
				Select Case mvarTriggerSubType
					Case 1, 9 'device changes to & device just set
						' Any value and the invalid-state choice are decided before the configured
						' values are read, so they work without a start or end.
						If AnyValue = True Then Return True ' test if we want any device value to set this trigger
						If DeviceInvalidValue And NewInvalid Then Return True
				End Select

				Dim dvMin As Double = -9999.01234
				Dim dvMax As Double = -9999.56789

				Dim bRangeType As Boolean = False
				Dim bFound As Boolean = False

				' dvMin and dvMax keep these placeholder values when nothing is found. The
				' DeviceInvalidValue path below does not use them.
				Set_Start_End_Both(dvMin, dvMax, bRangeType, bFound)

				'bfound is set to true if we found at least one entry we want
				If bFound = False And Not DeviceInvalidValue Then Return False

				Try
					Select Case mvarTriggerSubType
						Case 2 'device set for at least...
							Dim ts As Integer
							Try
								' This is the whole seconds since the device last changed, and
								' CInt rounds to the nearest value. If the subtraction throws, it
								' is treated as 0 seconds, which fails the time test.
								ts = CInt(TimeVal.Subtract(dev.HSLast_Change).TotalSeconds)
							Catch
								ts = 0
							End Try
							' The comparison is strict. With a hold time of 300 seconds, this
							' needs a rounded elapsed time of 301 or more. The value is then read
							' from the device's current value, not from NewValue.
							If ts > dev_value_time.TotalSeconds Then
								If AnyValue Then
									'if we only care that it's set to a value for long enough then just count the time, not the value.
									Return True
								End If
								If DeviceInvalidValue And dev.InvalidValue Then Return True
								If bRangeType = True Then 'conditions value must be inside this range
									If dev.HSdevValue >= dvMin And dev.HSdevValue <= dvMax Then
										' New value in Range
										Return True
									End If
								Else
									If dev.HSdevValue = dvMin Then Return True
								End If
							End If
							Return False
						Case 3 'device set for exactly...
							Dim ts As Integer
							Try
								ts = CInt(TimeVal.Subtract(dev.HSLast_Change).TotalSeconds)
							Catch
								ts = 0
							End Try
							' "Exactly" needs the rounded seconds to equal the hold time, so this
							' only fires if a check happens to fall within that one second. A hold
							' time with a fraction of a second can never match.
							If ts = dev_value_time.TotalSeconds Then
								If AnyValue Then
									Return True
								End If
								If DeviceInvalidValue And dev.InvalidValue Then Return True
								If bRangeType = True Then 'conditions value must be inside this range
									If dev.HSdevValue >= dvMin And dev.HSdevValue <= dvMax Then
										Return True
									End If
								Else
									If dev.HSdevValue = dvMin Then Return True
								End If
							End If
							Return False
						Case 8 'value just changed
							If NewValue <> OldValue Then Return True
						Case 1 'device changes to...
							If NewValue <> OldValue Then
								If AnyValue Then Return True
								If bRangeType = True Then 'conditions value must be inside this range
									If NewValue >= dvMin And NewValue <= dvMax Then Return True
								Else
									If NewValue = dvMin Then Return True
								End If
							End If
						Case 4
							If AnyValue = True Then Return True
							If bRangeType = True Then 'conditions value must be inside this range
								If NewValue >= dvMin And NewValue <= dvMax Then
									Return True
								End If
							Else
								If NewValue = dvMin Then Return True
							End If
						Case 5
							' For "not equal" with a range, the value must lie outside both ends.
							If bRangeType = True Then 'conditions value must be outside this range
								If NewValue < dvMin Or NewValue > dvMax Then
									Return True
								End If
							Else
								If NewValue <> dvMin Then Return True
							End If
						Case 6
							' For "greater than" with a range, the value must be above the end.
							If bRangeType = True Then 'conditions value must be above this range
								If NewValue > dvMax Then
									Return True
								End If
							Else
								If NewValue > dvMin Then Return True
							End If

						Case 7
							If bRangeType = True Then 'conditions value must be lower than this range
								If NewValue < dvMin Then
									Return True
								End If
							Else
								If NewValue < dvMin Then Return True
							End If
						Case 9 'device set to...
							If bRangeType = True Then 'conditions value must be inside this range
								If NewValue >= dvMin And NewValue <= dvMax Then Return True
							Else
								If NewValue = dvMin Then Return True
							End If
					End Select
				Catch ex As Exception
					' Errors are logged and the trigger reports False.
					WriteMon("Error", "CheckTriggerStatusChange error (EE), " & ex.Message, "", 0, "HomeSeer", 0, True)
				End Try
			End If
			Return False
		End Function

		''' <summary>
		''' ui_select holds the operation choices, and ui_select_range the specific values within a
		''' selected range. The flags say which textboxes and checkbox to show and what to put in
		''' them.
		''' </summary>
		Public Class ui_layout
			Public ui_select As New List(Of DVSPair)
			Public ui_select_range As New List(Of DVSPair)
			Public ui_textbox_start As Boolean
			Public ui_start_value As Double
			Public ui_textbox_end As Boolean
			Public ui_end_value As Double
			Public ui_checkbox As Boolean
			Public ui_checkbox_checked As Boolean
		End Class
	End Class

End Namespace
