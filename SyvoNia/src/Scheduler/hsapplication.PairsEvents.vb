' Exposes the host application's API for two things: the value/status and value/graphic pairs held
' by devices, and events (enable/disable, existence and name lookups, plugin extra data, and
' replacing an event's time triggers). The device methods share one pattern. A ref below 1 is
' rejected, the device is looked up in Global_Lists.DeviceListSync under "K" plus the ref, a
' lookup exception counts as not found, and the work is then handed to the device's VSPairs or
' VGPairs collection. The event methods resolve events through EventManager.GetEvent by name or
' ref. Changes to the DISABLED flag rebuild voice commands when the event has a voice trigger and
' are saved through DoDBConfigItem with SaveEvents.
#Region "Imports"
Imports Microsoft.Win32.SafeHandles
Imports HSCF.Communication.Scs.Communication.Messages
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports SyvoNia
Imports SyvoNia.AlvoTra

#End Region

Namespace Scheduler
Partial Public Class hsapplication
	Inherits ScsService
	Implements _hsapplication
	Implements IHSApplication
	Implements HomeSeer.PluginSdk.IHsController

#Region "..."
	'these could be VSP/VGP from Trigger or HS
	Public Function DeviceVSP_Get(ByVal dvRef As Integer, ByVal Value As Double, ByVal VSPType As ePairStatusControl) As VSVGPairs.VSPair Implements IHSApplication.DeviceVSP_Get, _hsapplication.DeviceVSP_Get
		' Refs below 1 return Nothing before any lookup. The device key is "K" plus the ref, so
		' ref 42 is looked up as "K42". A missing key or any other lookup exception is caught and
		' treated the same as an unknown device.
		If dvRef < 1 Then Return Nothing
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return Nothing
		Else
			' VSPType is passed through unchanged, so the pair collection decides which kind of
			' pair matches Value.
			Return dv.VSPairs.GetPairByValue(Value, VSPType)
		End If
	End Function
	Public Function DeviceVSP_GetStatus(ByVal dvRef As Integer, ByVal Value As Double, ByVal VSPType As ePairStatusControl) As String Implements IHSApplication.DeviceVSP_GetStatus, _hsapplication.DeviceVSP_GetStatus
		If dvRef < 1 Then Return ""
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return ""
		Else
			' Status and Control each return a single string. Any other pair type builds a
			' combined "Status: a, Control: b" string from both lookups. Scale text and additional
			' display data are passed each time so the pair text can use them.
			If VSPType = ePairStatusControl.Status Then
				Return dv.VSPairs.GetString(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
			ElseIf VSPType = ePairStatusControl.Control Then
				Return dv.VSPairs.GetStringControl(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
			Else
				Return "Status: " & dv.VSPairs.GetString(Value, dv.HSScaleText, dv.HSAdditionalDisplayData) & ", Control: " & dv.VSPairs.GetStringControl(Value, dv.HSScaleText, dv.HSAdditionalDisplayData)
			End If
		End If
	End Function
	''' <summary>
	''' Returns the device's status pairs. An invalid ref or unknown device gives Nothing, so
	''' callers must check for Nothing before using the result.
	''' </summary>
	Public Function DeviceVSP_GetAllStatus(ByVal dvRef As Integer) As VSVGPairs.VSPair() Implements IHSApplication.DeviceVSP_GetAllStatus, _hsapplication.DeviceVSP_GetAllStatus
		If dvRef < 1 Then Return Nothing
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return Nothing
		Else
			Return dv.VSPairs.GetStatusPairs
		End If

	End Function
	''' <summary>
	''' Always returns False for any ref, without looking up the device. By contrast,
	''' DeviceVGP_PairsProtected asks the device's graphic pairs.
	''' </summary>
	Public Function DeviceVSP_PairsProtected(ByVal dvRef As Integer) As Boolean Implements IHSApplication.DeviceVSP_PairsProtected, _hsapplication.DeviceVSP_PairsProtected
		Return False
	End Function
	Public Function DeviceVGP_AddPair(ByVal dvRef As Integer, ByVal Pair As VSVGPairs.VGPair) As Boolean Implements IHSApplication.DeviceVGP_AddPair, _hsapplication.DeviceVGP_AddPair
		If dvRef < 1 Then Return False
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return False
		Else
			' The Boolean from SetValue is returned as is. An invalid ref or unknown device gives
			' False instead.
			Return dv.VGPairs.SetValue(Pair)
		End If
	End Function
	''' <summary>
	''' -1 marks an invalid ref or unknown device, which lets callers tell it apart from a device
	''' that has zero graphic pairs.
	''' </summary>
	Public Function DeviceVGP_Count(ByVal dvRef As Integer) As Integer Implements IHSApplication.DeviceVGP_Count, _hsapplication.DeviceVGP_Count
		If dvRef < 1 Then Return -1
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return -1
		Else
			Return dv.VGPairs.Count
		End If
	End Function
	''' <summary>
	''' When TrueConfirm is False the call does nothing, not even the lookup. Because this is a Sub,
	''' an unknown device is ignored silently.
	''' </summary>
	Public Sub DeviceVGP_ClearAll(ByVal dvRef As Integer, ByVal TrueConfirm As Boolean) Implements IHSApplication.DeviceVGP_ClearAll, _hsapplication.DeviceVGP_ClearAll
		If dvRef < 1 Then Return
		If TrueConfirm = True Then
			Dim dv As DeviceClass = Nothing
			Try
				dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
			Catch ex As Exception
				dv = Nothing
			End Try
			If Not dv Is Nothing Then
				dv.VGPairs.ClearAll()
			End If
		End If
	End Sub
	''' <summary>
	''' Removes the graphic pair for one value. Returns False for a bad ref or unknown device,
	''' otherwise whatever ClearValue reports.
	''' </summary>
	Public Function DeviceVGP_Clear(ByVal dvRef As Integer, ByVal Value As Double) As Boolean Implements IHSApplication.DeviceVGP_Clear, _hsapplication.DeviceVGP_Clear
		If dvRef < 1 Then Return False
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return False
		Else
			Return dv.VGPairs.ClearValue(Value)
		End If
	End Function
	Public Function DeviceVGP_Get(ByVal dvRef As Integer, ByVal Value As Double) As VSVGPairs.VGPair Implements IHSApplication.DeviceVGP_Get, _hsapplication.DeviceVGP_Get
		If dvRef < 1 Then Return Nothing
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return Nothing
		Else
			Return dv.VGPairs.GetPairByValue(Value)
		End If
	End Function
	Public Function DeviceVGP_GetGraphic(ByVal dvRef As Integer, ByVal Value As Double) As String Implements IHSApplication.DeviceVGP_GetGraphic, _hsapplication.DeviceVGP_GetGraphic
		If dvRef < 1 Then Return ""
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return ""
		Else
			Return dv.VGPairs.GetGraphic(Value)
		End If
	End Function
	Public Function DeviceVGP_PairsProtected(ByVal dvRef As Integer) As Boolean Implements IHSApplication.DeviceVGP_PairsProtected, _hsapplication.DeviceVGP_PairsProtected
		If dvRef < 1 Then Return False
		Dim dv As DeviceClass = Nothing
		Try
			dv = Global_Lists.DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dv = Nothing
		End Try
		If dv Is Nothing Then
			Return False
		Else
			Return dv.VGPairs.PairsProtected
		End If
	End Function
	''' <summary>
	''' Changed is set only if the event was enabled beforehand. An unknown name or an already
	''' disabled event exits early, with no save and no voice rebuild. Lookup errors are written to
	''' the monitor and swallowed.
	''' </summary>
	Public Sub DisableEvent(ByVal evname As String) Implements IHSApplication.DisableEvent, _hsapplication.DisableEvent
		Dim Changed As Boolean = False
		Dim ev As EventClass = Nothing
		Try
			ev = EventManager.GetEvent(evname)

			If Not ev Is Nothing Then
				If ev.MiscCheck(evMISC.DISABLED) = False Then
					Changed = True
					ev.Misc_Set(evMISC.DISABLED)
				Else
					Exit Sub
				End If
			Else
				Exit Sub
			End If
		Catch ex As Exception
			WriteMon("Error", "DisableEvent error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Exit Sub
		End Try
		' Voice commands are rebuilt before the event is saved, and the save passes the event's
		' own ref.
		If Changed Then
			If ev.HasVoiceTrigger Then
				gSpeech.CreateVoiceCommands()
			End If
			DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
		End If

	End Sub

	''' <summary>
	''' Unlike DisableEvent, this sets the flag and saves even when the event is already disabled.
	''' It passes 0 instead of the event ref to the save, saves before rebuilding voice commands,
	''' and has no Try, so a lookup exception reaches the caller.
	''' </summary>
	Public Sub DisableEventByRef(ByVal evref As Integer) Implements IHSApplication.DisableEventByRef, HomeSeer.PluginSdk.IHsController.DisableEventByRef, _hsapplication.DisableEventByRef
		Dim ev As EventClass = Nothing
		ev = EventManager.GetEvent(evref)

		If Not ev Is Nothing Then
			ev.Misc_Set(evMISC.DISABLED)
			DoDBConfigItem(DBDoWhat.SaveEvents, ev, 0)
			If ev.HasVoiceTrigger Then
				gSpeech.CreateVoiceCommands()
			End If
		End If
	End Sub


	Public Event dummy As dummyEventHandler

	''' <summary>
	''' Calls DumpProcesses with False and discards its return. DumpPIDString passes True and
	''' returns the resulting strings.
	''' </summary>
	Public Sub DumpPIDs()
		DumpProcesses(False)
	End Sub

	Public Function DumpPIDString() As String()
		Return DumpProcesses(True)
	End Function

	''' <summary>
	''' Mirrors DisableEvent: only an event whose DISABLED flag is set gets cleared, rebuilt and
	''' saved. Anything else exits without changes.
	''' </summary>
	Public Sub EnableEvent(ByVal evname As String) Implements IHSApplication.EnableEvent, _hsapplication.EnableEvent
		Dim Changed As Boolean = False
		Dim ev As EventClass = Nothing
		Try
			ev = EventManager.GetEvent(evname)

			If Not ev Is Nothing Then
				If ev.MiscCheck(evMISC.DISABLED) = True Then
					Changed = True
					ev.Misc_Clear(evMISC.DISABLED)
				Else
					Exit Sub
				End If
			Else
				Exit Sub
			End If
		Catch ex As Exception
			WriteMon("Error", "EnableEvent error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Exit Sub
		End Try
		If Changed Then
			If ev.HasVoiceTrigger Then
				gSpeech.CreateVoiceCommands()
			End If
			DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
		End If

	End Sub
	''' <summary>
	''' Mirrors DisableEventByRef: it clears and saves without checking the current state and has no
	''' exception handling, but here voice commands are rebuilt before saving.
	''' </summary>
	Public Sub EnableEventByRef(ByVal evref As Integer) Implements IHSApplication.EnableEventByRef, HomeSeer.PluginSdk.IHsController.EnableEventByRef, _hsapplication.EnableEventByRef
		Dim ev As EventClass = Nothing
		ev = EventManager.GetEvent(evref)

		If Not ev Is Nothing Then
			ev.Misc_Clear(evMISC.DISABLED)
			If ev.HasVoiceTrigger Then
				gSpeech.CreateVoiceCommands()
			End If
			DoDBConfigItem(DBDoWhat.SaveEvents, ev, 0)
		End If
	End Sub
	''' <summary>
	''' Both encrypt methods delegate to CryptoAPI.EncryptData. EncryptStringEx turns a Nothing
	''' modifier into "", so in that case it makes the same call as EncryptString.
	''' </summary>
	Public Function EncryptString(ByVal sToEncrypt As String, ByVal sPassword As String) As String Implements IHSApplication.EncryptString, _hsapplication.EncryptString
		Return CryptoAPI.EncryptData(sToEncrypt, sPassword, "", "")
	End Function
	Public Function EncryptStringEx(ByVal sToEncrypt As String, ByVal sPassword As String, ByVal KeyModifier As String) As String Implements IHSApplication.EncryptStringEx, _hsapplication.EncryptStringEx
		If KeyModifier Is Nothing Then KeyModifier = ""
		Return CryptoAPI.EncryptData(sToEncrypt, sPassword, KeyModifier, "")
	End Function

	Public Sub EnterCriticalSection()
	End Sub

	''' <summary>
	''' The getter returns the event's extra data, or Nothing for a ref below 1 or an unknown event.
	''' The setter writes through PlugExtraDataSET and silently ignores the same cases. No
	''' DoDBConfigItem call happens here.
	''' </summary>
	Public Property EventPlugExtraData(ByVal evRef As Integer) As PlugExtraData.clsPlugExtraData

		Get
			If evRef < 1 Then
				Return Nothing
			End If
			Dim ev As EventClass

			Try
				ev = EventManager.GetEvent(evRef)

			Catch ex As Exception
				ev = Nothing
			End Try

			If ev Is Nothing Then
				Return Nothing
			Else
				Return ev.PlugExtraData
			End If
		End Get
		Set(ByVal value As PlugExtraData.clsPlugExtraData)
			If evRef < 1 Then
				Return
			End If
			Dim ev As EventClass

			Try
				ev = EventManager.GetEvent(evRef)

			Catch ex As Exception
				ev = Nothing
			End Try
			If Not ev Is Nothing Then
				ev.PlugExtraDataSET = value
			End If
		End Set
	End Property

	Public ReadOnly Property EventCount() As Integer Implements IHSApplication.EventCount, HomeSeer.PluginSdk.IHsController.EventCount, _hsapplication.EventCount
		Get
			' Any exception from Count is ignored, and the property then yields the Integer
			' default of 0.
			On Error Resume Next
			Return EventManager.Count
		End Get
	End Property
	''' <summary>
	''' An unknown event and a disabled event both give False. A lookup exception is not caught
	''' here.
	''' </summary>
	Public Function EventEnabled(ByVal evRef As Integer) As Boolean Implements IHSApplication.EventEnabled, HomeSeer.PluginSdk.IHsController.EventEnabled, _hsapplication.EventEnabled
		Dim evt As EventClass = Nothing
		evt = EventManager.GetEvent(evRef)
		If evt Is Nothing Then Return False

		Return Not evt.MiscCheck(evMISC.DISABLED)
	End Function
	Public Function EventExists(ByVal event_name As String) As Boolean Implements IHSApplication.EventExists, _hsapplication.EventExists
		' Returns true if the specified event exists
		Try

			' Get a reference to the event:
			If EventManager.GetEvent(event_name) Is Nothing Then
				If EventManager.GetEvent(event_name) Is Nothing Then
					Return False
				End If
				Return True
			Else
				Return True
			End If

		Catch ex As Exception
			' After an exception is logged, the code falls through to return the function's own
			' implicit return value, which is still False.
			WriteMon("Error", "EventExists error " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
		Return EventExists
	End Function
	Public Function EventExistsByRef(ByVal evRef As Integer) As Boolean Implements IHSApplication.EventExistsByRef, HomeSeer.PluginSdk.IHsController.EventExistsByRef, _hsapplication.EventExistsByRef
		Dim evt As EventClass = Nothing
		Try
			evt = EventManager.GetEvent(evRef)
		Catch ex As Exception
			evt = Nothing
		End Try
		If evt Is Nothing Then Return False

		Return True
	End Function
	Public Function EventName(ByVal evRef As Integer) As String Implements IHSApplication.EventName, HomeSeer.PluginSdk.IHsController.GetEventNameByRef, _hsapplication.EventName
		' Name resolution is done entirely by Global_Utils.EventName.
		Return Global_Utils.EventName(evRef)
	End Function

	Public Function EventNoLog(ByVal evRef As Integer) As Boolean Implements IHSApplication.EventNoLog, HomeSeer.PluginSdk.IHsController.IsEventLoggingEnabledByRef, _hsapplication.EventNoLog
		' Returns the EVNO_LOG flag of the event. A ref below 1, an unknown event or a lookup
		' exception gives False.
		If evRef < 1 Then Return False
		Dim evt As EventClass

		Try
			evt = EventManager.GetEvent(evRef)

		Catch ex As Exception
			evt = Nothing
		End Try

		If evt Is Nothing Then
			Return False
		Else
			Return evt.MiscCheck(evMISC.EVNO_LOG)
		End If
	End Function
	Public Function EventSetTimeTrigger(ByVal evRef As Integer, ByVal DT As Date) As Boolean Implements IHSApplication.EventSetTimeTrigger, HomeSeer.PluginSdk.IHsController.EventSetTimeTrigger, _hsapplication.EventSetTimeTrigger
		Dim ev As EventClass = Nothing
		Dim ett As EvTrig_TIME = Nothing
		Dim TempTrigger As EvTrig_BASE = Nothing
		Dim bakdt As Boolean

		Try
			ev = EventManager.GetEvent(evRef)
		Catch ex As Exception
			ev = Nothing
		End Try

		If ev Is Nothing Then Return False

		' A DT equal to Date's default day (1/1/0001) means time only. Any other date sets bakdt,
		' so existing date-day triggers are also removed and a date trigger is added for DT's
		' date.
		If Not (DT.Month = 1 And DT.Day = 1 And DT.Year = 1) Then
			bakdt = True
		Else
			bakdt = False
		End If

		Try
			' Only the trigger returned by GetOne(0, 0) is inspected, over and over. It is removed
			' while it is a time or recurring trigger, or a date-day trigger when bakdt is set.
			' The loop stops at the first other type or when none is returned. Loop Until 1 = 0 is
			' never true, so Exit Do is the only way out.
			Do
				TempTrigger = ev.Triggers.GetOne(0, 0)
				If TempTrigger Is Nothing Then
					Exit Do
				Else
					If TempTrigger.TriggerType = TRIGGER_TYPE.TYPE_TIME Then
						ev.Triggers.RemoveAt(0, 0)
					ElseIf TempTrigger.TriggerType = TRIGGER_TYPE.TYPE_RECURRING Then
						ev.Triggers.RemoveAt(0, 0)
					ElseIf TempTrigger.TriggerType = TRIGGER_TYPE.TYPE_DATE_DAY And bakdt Then
						ev.Triggers.RemoveAt(0, 0)
					Else
						Exit Do
					End If
				End If
			Loop Until 1 = 0
		Catch ex As Exception
			' An exception while removing returns False, and any triggers already removed stay
			' removed.
			Return False
		End Try
		Try
			' make time trigger
			ett = New EvTrig_TIME
			ett.evRef = ev.evRef
			ett.TriggerGroupID = 0
			ett.TriggerSubType = 1
			ett.ev_time = DT ' set the time
			ev.Triggers.Add(ett, 0)

			If bakdt Then ' add in the date as well, for given by date
				Dim ttd As EvTrig_DATE_DAY
				' The date trigger comes from EventManager.CreateTrigger and is cast back to its
				' concrete type. It holds only DT.Date, has Condition True, and is added with 1 as
				' the second argument after the time trigger.
				ttd = CType(EventManager.CreateTrigger(TRIGGER_TYPE.TYPE_DATE_DAY), EvTrig_DATE_DAY)
				ttd.TriggerSubType = 1
				ttd.Condition = True
				ttd.AddSingleDate(DT.Date)
				ev.Triggers.Add(CType(ttd, EvTrig_BASE), 1)
			End If
		Catch ex As Exception
			' A failure here also returns False, after the earlier triggers were already removed.
			' No save to the database happens in this method.
			Return False
		End Try
		Return True
	End Function
#End Region
End Class
End Namespace
