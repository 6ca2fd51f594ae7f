' Exposes the application API that scripts and plug-ins call: it registers event and status-change
' callbacks, runs scripts, reports host and process figures, and forwards web-link, message and
' COM-port calls to shared global objects. Event callbacks are asynchronous. SendEventCallBack
' puts each event on cbqueue and signals cbev, and the single worker cbthread drains the queue.
' The worker sends RUN_SCRIPT_SPECIAL to the status-change scripts and every other event to
' SendEventCallBackReal. SendEventCallBackReal passes the parameters to HSTouch and then walks
' CBObjList. CBObjList is shared, so both RegisterEventCB and that dispatch loop lock its
' SyncRoot.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Threading
Imports HomeSeer.PluginSdk
Imports System.Web
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.ScsServices.Service
Imports Newtonsoft.Json
Imports SyvoNia
Imports SyvoNia.AlvoTra

Namespace Scheduler

	Partial Public Class hsapplication
		Inherits ScsService
		Implements IHsController, HomeSeerAPI.IHSApplication

		''' <summary>
		''' Adds a script callback to CBObjList under a key built from the trimmed script name and
		''' the event type name. For example, script " a.vb " with VALUE_CHANGE gets key
		''' "Ka.vb_VALUE_CHANGE" and Script "a.vb".
		''' </summary>
		Public Sub RegisterEventCB(ByVal evtype As Enums.HSEvent, ByVal ScriptFile As String, ByVal ScriptProc As String) Implements HomeSeerAPI.IHSApplication.RegisterEventCB
			' IsDefined is false for a value that is not itself a named member, so an unnamed
			' combination of event bits is silently ignored.
			If [Enum].IsDefined(GetType(Enums.HSEvent), evtype) = False Then Exit Sub
			If ScriptFile Is Nothing Then Exit Sub
			If String.IsNullOrEmpty(ScriptFile.Trim) Then Exit Sub
			' A null or blank procedure name falls back to "Main", the same default RunScriptFunc
			' uses.
			If ScriptProc Is Nothing Then ScriptProc = "Main"
			If String.IsNullOrEmpty(ScriptProc.Trim) Then ScriptProc = "Main"

			Dim tmpcbo As New objcb
			tmpcbo.Script = ScriptFile.Trim
			tmpcbo.ScriptProc = ScriptProc.Trim
			tmpcbo.evtype = evtype
			SyncLock CBObjList.SyncRoot
				Try
					' Adding a key that already exists raises ArgumentException, which is
					' swallowed. The first registration of a script and event pair stays in place,
					' and a later one with a different procedure is ignored.
					CBObjList.Add("K" & tmpcbo.Script & "_" & evtype.ToString, tmpcbo)
				Catch ex As System.ArgumentException

				End Try
			End SyncLock
		End Sub

		Public Sub RegisterHelpLink(ByVal cbo As HomeSeerAPI.WebPageDesc) Implements HomeSeerAPI.IHSApplication.RegisterHelpLink
			gWebServer.RegisterHelpLink(cbo)
		End Sub

		Public Sub UnRegisterHelpLinks(ByVal plugin_name As String, ByVal plugin_instance As String) Implements HomeSeerAPI.IHSApplication.UnRegisterHelpLinks
			gWebServer.UnRegisterHelpLinks(plugin_name, plugin_instance)
		End Sub

		Public Sub RegisterLinkEx(ByVal cbo As HomeSeerAPI.WebPageDesc) Implements HomeSeerAPI.IHSApplication.RegisterLinkEx
			Call gWebServer.RegisterLinkEx(cbo)
		End Sub

		Public Sub UnRegisterLinkEx(ByVal cbo As HomeSeerAPI.WebPageDesc) Implements HomeSeerAPI.IHSApplication.UnRegisterLinkEx
			Call gWebServer.UnRegisterLink(cbo)
		End Sub

		''' <summary>
		''' Returns False only for a missing or blank script name or for an error while adding. A
		''' null func becomes an empty string.
		''' </summary>
		Public Function RegisterStatusChangeCB(ByVal script As String, ByVal func As String) As Boolean Implements HomeSeerAPI.IHSApplication.RegisterStatusChangeCB
			If script Is Nothing Then Return False
			If String.IsNullOrEmpty(script.Trim) Then Return False
			If func Is Nothing Then func = ""
			Try
				' The list is created on first use. Entries are not checked for duplicates, so
				' registering the same script twice makes it run twice for each RUN_SCRIPT_SPECIAL
				' event.
				If gStatusChangeCBScript Is Nothing Then
					gStatusChangeCBScript = New List(Of SyvoNia.Global_Vars2.StatusChangeItem)
				End If
				Dim gSCI As New SyvoNia.Global_Vars2.StatusChangeItem
				gSCI.script = script
				gSCI.func = func
				gStatusChangeCBScript.Add(gSCI)
				Return True
			Catch ex As Exception
				WriteMon("Error", "Registering callback script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
				Return False
			End Try
		End Function

		Public Sub RemoveDelayedEvent(ByVal dvRef As Integer, ByVal event_name As String) Implements HomeSeerAPI.IHSApplication.RemoveDelayedEvent
			'this function removes delayed events waiting to be run
			RemoveDelayedTimer(dvRef, event_name)
		End Sub

		''' <summary>
		''' The warning is written before ShutDown so the log shows that an external caller asked
		''' for the restart.
		''' </summary>
		Public Sub RestartSystem() Implements HomeSeerAPI.IHSApplication.RestartSystem
			WriteMon("Warning", "System is being restarted by external API. (script or plugin)", "", 0, "HomeSeer", 0, True, 0, 0)
			gPISC_Ref.ShutDown(True, False)
		End Sub

		Public Function RunScript(ByVal Script As String, ByVal Wait As Boolean, ByVal SingleInstance As Boolean) As Object Implements HomeSeerAPI.IHSApplication.RunScript
			'make call to real script running function to run interface script
			If Script Is Nothing Then Return Nothing
			If String.IsNullOrEmpty(Script.Trim) Then Return Nothing
			' Always calls the script's "Main" procedure with no parameters; use RunScriptFunc to
			' choose a procedure or pass parameters.
			Return Trigger.TriggerRunScript(Script, SingleInstance, 1, "", Wait, "", "", -1, "Main", Nothing, 0, True)
		End Function

		Public Function RunScriptFunc(ByVal Script As String, ByVal Proc As String, ByVal Params As Object, ByVal Wait As Boolean, ByVal SingleInstance As Boolean) As Object Implements HomeSeerAPI.IHSApplication.RunScriptFunc
			'make call to real script running function to run interface script
			If Script Is Nothing Then Return Nothing
			If String.IsNullOrEmpty(Script.Trim) Then Return Nothing
			If Proc Is Nothing Then Proc = "Main"
			If String.IsNullOrEmpty(Proc.Trim) Then Proc = "Main"
			Return Trigger.TriggerRunScript(Script, SingleInstance, 1, "", Wait, "", "", -1, Proc, Params, 0, True)
		End Function

		Public Function LANIP() As String Implements HomeSeerAPI.IHSApplication.LANIP
			' Result has the form "address (host name)", built from the cached global values.
			Return gHostIP & " (" & gThisHostName & ")"
		End Function

		''' <summary>
		''' Keeps only the digits and dots from GetMyWANIP. It reverse-resolves that address only
		''' when it has exactly four dot-separated parts, and returns "Unknown" otherwise or when
		''' any step throws, including the DNS lookup.
		''' </summary>
		Public Function WANIP() As String Implements HomeSeerAPI.IHSApplication.WANIP
			'return external IP address
			Dim wan As String = ""
			Dim pwan As String = ""
			Dim i As Short
			Dim hs As Net.IPHostEntry
			hs = New Net.IPHostEntry
			Try
				wan = GetMyWANIP()
				If wan.Trim.Length > 0 Then
					pwan = ""
					For i = 1 To Len(wan)
						Select Case Asc(Mid(wan, i, 1))
							'Ignore All Except Dot and numbers
							Case 46, 48 To 57
								pwan = pwan & Mid(wan, i, 1)
						End Select
					Next
					If UBound(Split(pwan, ".")) = 3 Then
						hs = System.Net.Dns.GetHostEntry(pwan)
						Return pwan & " (" & hs.HostName & ")"
					End If
				End If
			Catch ex As Exception
			End Try
			Return "Unknown"
		End Function

		Public Function WebServerPort() As Integer Implements HomeSeerAPI.IHSApplication.WebServerPort
			Return gWebSvrPort
		End Function

		Public Function WebServerSSLPort() As Integer Implements HomeSeerAPI.IHSApplication.WebServerSSLPort
			Return gWebSvrSSLPort
		End Function

		Public Function HSMemoryUsed() As String Implements HomeSeerAPI.IHSApplication.HSMemoryUsed
			Dim t, c, th As Integer
			Dim mp, vm, ws, pvm, pws As Long
			' The first value GetPIDInfo fills is formatted by MakeKMG, and "bytes" is appended.
			GetPIDInfo(mp, pvm, pws, c, th)
			Return MakeKMG(mp, False, True) & "bytes"
		End Function

		Public Function HSModules() As Integer Implements HomeSeerAPI.IHSApplication.HSModules
			Dim t, c, th As Integer
			Dim mp, vm, ws, pvm, pws As Long
			' HSModules returns the fourth value GetPIDInfo fills.
			GetPIDInfo(mp, pvm, pws, c, th)
			Return c
		End Function

		Public Function HSThreads() As Integer Implements HomeSeerAPI.IHSApplication.HSThreads
			Dim c, t, th As Integer
			Dim mp, vm, ws, pvm, pws As Long
			' Here t sits in the fifth position, so HSThreads returns the fifth value, not the
			' fourth one HSModules returns.
			GetPIDInfo(mp, pvm, pws, c, t)
			Return t
		End Function

		Public Sub SaveEventsDevices() Implements HomeSeerAPI.IHSApplication.SaveEventsDevices
			' Voice commands are rebuilt before the full save so they match the current events and
			' devices.
			gSpeech.CreateVoiceCommands()
			DoDBConfigItem(Classes.DBDoWhat.SaveEverything, gConfigFilename, 0)
		End Sub

		Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal Value As String, ByVal FileName As String) Implements HomeSeerAPI.IHSApplication.SaveINISetting, IHsController.SaveINISetting
			Call SaveSettingWithFile(section, key, Value, FileName)
		End Sub

		''' <summary>
		''' The getter always returns Nothing and the setter discards its value.
		''' </summary>
		Public Property ScheduleFile() As String Implements HomeSeerAPI.IHSApplication.ScheduleFile
			Get
				Return Nothing
			End Get
			Set(ByVal Value As String)
			End Set
		End Property

		''' <summary>
		''' Scans slots 0 through 40 of gScrActive while holding its lock and joins the file names
		''' of the non-empty slots with commas. It returns an empty string when no script is active.
		''' </summary>
		Public Function ScriptsRunning() As String Implements HomeSeerAPI.IHSApplication.ScriptsRunning
			Dim c As Integer
			Dim st As String = ""
			On Error Resume Next
			st = ""
			SyncLock gScrActiveLock
				For c = 0 To 40
					If Not gScrActive(c) = "" Then
						If st = "" Then
							st = System.IO.Path.GetFileName(gScrActive(c))
						Else
							st = st & "," & System.IO.Path.GetFileName(gScrActive(c))
						End If
					End If
				Next
			End SyncLock
			Return st
		End Function

		''' <summary>
		''' Never blocks the caller. The event is queued here, and a background thread does the
		''' dispatch.
		''' </summary>
		Protected Friend Sub SendEventCallBack(ByRef EventType As Enums.HSEvent, ByVal Parms As Object)
			'just handles the queue and starts the messagequeue datachanged event in the webserver
			Try
				If gInShutDown = True Then Exit Sub
				' When more than 2000 entries are waiting, new events are discarded. The warning
				' is written once per overflow episode, and the flag is cleared by the next event
				' that is accepted.
				If cbqueue.Count > 2000 Then
					'do not let the queue's size get too high ( if we have started dropping events to not fill things up further
					If Not CbQueueFullMessageDisplayed Then
						' The device reference is read from Parms(4) for these two types and from
						' Parms(3) for STRING_CHANGE. If the read fails, the message shows 0.
						If EventType = Enums.HSEvent.VALUE_SET Or EventType = Enums.HSEvent.VALUE_CHANGE Then
							Dim dv As Integer = 0
							Try
								dv = CInt(Parms(4))
							Catch
							End Try
							WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString &
																				" Device Ref: " & dv.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates", "", 0, "", 0, False, 0, 0)
						ElseIf EventType = Enums.HSEvent.STRING_CHANGE Then
							Dim dv As Integer = 0
							Try
								dv = CInt(Parms(3))
							Catch
							End Try
							WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString &
																				" Device Ref: " & dv.ToString & ") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates", "", 0, "", 0, False, 0, 0)
						Else
							WriteMon("Warning", "Dropping event callbacks due to full queue (Type: " & EventType.ToString &
																				") (2000 entries), system may be too busy, plugins and HSTouch may not receive all device updates", "", 0, "", 0, False, 0, 0)
						End If
						CbQueueFullMessageDisplayed = True
					End If
					Return
				End If
				If CbQueueFullMessageDisplayed Then CbQueueFullMessageDisplayed = False
				Dim cbo As New objCallback
				cbo.Event_Type = EventType
				cbo.Parms = Parms
				' The callback is queued before cbev is set, so a woken worker always finds it.
				cbqueue.Enqueue(cbo)
				' The worker thread is created on the first event that reaches the queue and is
				' reused after that; an error that ends it has it made again at the next event.
				If cbth Is Nothing Then
					cbth = New Thread(AddressOf cbthread)
					cbth.Start()
				End If
				' Setting cbev wakes the worker at once. The worker also polls every 100 ms, so a
				' missed signal only delays delivery.
				cbev.Set()
			Catch ex As Exception

			End Try
		End Sub

		''' <summary>
		''' Runs until ShuttingDown. On each wake it drains the whole queue in order before it waits
		''' again.
		''' </summary>
		Private Sub cbthread()
			Dim ce As SyvoNia.Global_Vars2.StatusChangeItem
			Try
				Do Until ShuttingDown = True
					'wait on the event
					'check the queue
					cbev.WaitOne(100)
					' Nothing is queued, so the loop returns to waiting, or exits if shutdown has
					' started.
					If Not cbqueue.Count > 0 Then Continue Do
					Do
						' process the queue then go back to waiting.
						Dim cbo As objCallback = Nothing
						' A failed dequeue skips to the loop test, which ends the drain once the
						' queue is empty.
						If cbqueue.TryDequeue(cbo) = False OrElse cbo Is Nothing Then Continue Do
						' RUN_SCRIPT_SPECIAL goes only to the status change scripts and never reaches
						' SendEventCallBackReal, so HSTouch and registered callbacks do not see it
						' here.
						If cbo.Event_Type = Enums.HSEvent.RUN_SCRIPT_SPECIAL Then
							If gStatusChangeCBScript Is Nothing Then Continue Do
							If gStatusChangeCBScript.Count <= 0 Then Continue Do
							For Each ce In gStatusChangeCBScript
								If ce.script Is Nothing Then Continue For
								If String.IsNullOrEmpty(ce.script.Trim) Then Continue For
								Try
									' Each status-change script runs with Wait set to True. The
									' scripts therefore run one after another, and the worker
									' blocks until each one finishes; any exception is ignored so
									' the remaining scripts still run.
									Trigger.TriggerRunScript(ce.script, False, 1, "", True, "", "", -1, CStr(ce.func), cbo.Parms, 0, True)
								Catch ex As Exception
								End Try
							Next
						Else
							' All other event types go through the synchronous dispatcher on this
							' same worker thread.
							SendEventCallBackReal(cbo.Event_Type, cbo.Parms)
						End If
					Loop Until cbqueue.Count <= 0

				Loop
			Catch ex As Exception
				' Clearing cbth lets the next SendEventCallBack start a fresh worker.
				cbth = Nothing
			End Try
		End Sub

		''' <summary>
		''' Delivers one event to HSTouch and then to every matching entry in CBObjList. The list
		''' stays locked for the whole pass, so RegisterEventCB waits until delivery finishes.
		''' </summary>
		Protected Friend Sub SendEventCallBackReal(ByRef EventType As Integer, ByVal Parms As Object)

			Dim cb As objcb
			Try

				Dim de As DictionaryEntry
				Dim ob As Object
				Dim ev As Object

				Try
					If Not HST_Server Is Nothing Then
						If gHSTouchEnabled Then
							' HSTouch receives every event that reaches here, whatever is
							' registered. Its errors are swallowed so the registered callbacks
							' still run.
							HST_Server.EventQueueAddEvent(Parms)
						End If
					End If
				Catch ex As Exception
				End Try

				SyncLock CBObjList.SyncRoot
					For Each ob In CBObjList
						de = DirectCast(ob, DictionaryEntry)
						ev = de.Key
						cb = DirectCast(de.Value, objcb)
						If Not cb Is Nothing Then
							If cb.Script Is Nothing Then
								cb.Script = ""
							End If
						End If
						' Matching is bitwise. For example, a registration with value 4 and an
						' incoming event with value 6 match because 4 And 6 = 4.
						If (CInt(cb.evtype) And EventType) <> 0 Then

							' An entry with a LocalFunction is called by name on its own object,
							' and its script and plug-in fields are ignored.
							If Not cb.LocalFunction = "" Then
								'local code "module"
								CallByNameLocal(cb.LocalObject, cb.LocalObject.GetType, cb.LocalFunction, CallType.Method, Parms)
							Else
								'plugin or script callback
								If String.IsNullOrEmpty(cb.Script.Trim) Then
									' if we have no scripts registered for this event then plugins get the callback
									' we do not have to worry about plugins becoming unrisponsive as we have already spun off
									' in a thread and can not do anything about the unresponsiveness of the callback to this event
									' on any other callbacks.
									Try
										' DEBUG_EVENTS in gDebug turns on per-call timing in the event
										' debug log.
										If (gDebug And DEBUG_EVENTS) = DEBUG_EVENTS Then
											Dim sw As New Stopwatch
											sw.Start()
											fDEBUG_EVENTS("Calling event " & evName(EventType) & " callback for plug-in " & cb.PIName)
											' The plug-in is addressed by its name, instance and
											' ID. A slow plug-in delays every callback after it in
											' this pass.
											gHSPI.HSEvent(cb.PIName, cb.PIInstance, cb.ID, EventType, Parms)
											sw.Stop()
											fDEBUG_EVENTS("Calling event " & evName(EventType) & " callback for plug-in " & cb.PIName & " Complete, time: " & sw.ElapsedMilliseconds.ToString & " ms")
										Else
											gHSPI.HSEvent(cb.PIName, cb.PIInstance, cb.ID, EventType, Parms)
										End If
									Catch ex As NullReferenceException
										WriteMon("Warning", "Plug-in " & cb.PIName & " not responding, " & evName(EventType) & " callbacks cancelled.", "", 0, "", 0, False, 0, 0)
										' Each failed delivery records a strike on the entry. The
										' entry is not removed here.
										cb.AddStrike()
									Catch ex As Exception
										WriteMon("Warning", "In event " & evName(EventType) & " callback for plug-in " & cb.PIName & ", object not removed, error:  " & _
												 ex.Message & " Source: " & ex.Source, "", 0, "", 0, False, 0, 0)
										cb.AddStrike()
									End Try
								Else
									' if we have scripts registered for this event then they are the only things that gets called
									If Not String.IsNullOrEmpty(cb.Script.Trim) Then
										Try
											fDEBUG_EVENTS("Calling script " & evName(EventType) & " callback for script " & cb.Script)
											' Wait is False here, so the script is started without
											' holding up the loop. The event name is passed along
											' with the parameters.
											Trigger.TriggerRunScript(cb.Script, False, 1, "", False, evName(EventType), "", -1, cb.ScriptProc, Parms, 0, False)
										Catch ex As NullReferenceException
											WriteMon("Warning", "Script " & cb.Script & " failed to be run, " & evName(EventType) & " callbacks cancelled.", "", 0, "", 0, False, 0, 0)
											cb.AddStrike()
										Catch Ex As Exception
											WriteMon("Warning", "In event " & evName(EventType) & " callback for script " & cb.Script & ", object not removed, error:  " & _
													 Ex.Message & " Source: " & Ex.Source, "", 0, "", 0, False, 0, 0)
											cb.AddStrike()
										End Try
									Else
										'callback registered with no call back script or plug-in.
										cb.AddStrike()
									End If
								End If
							End If
						End If
					Next
				End SyncLock
			Catch ex As Exception

			End Try


		End Sub

		''' <summary>
		''' Named members give their enum name, and any other value gives "(Unknown Type)" for log
		''' messages.
		''' </summary>
		Private Function evName(ByVal event_type As Integer) As String

			If [Enum].IsDefined(GetType(Enums.HSEvent), event_type) Then
				Return CType(event_type, Enums.HSEvent).ToString
			End If
			Return "(Unknown Type)"

		End Function

		Public Function SendMessage(ByVal message As String, ByVal host As String, ByVal showballoon As Boolean) As Integer Implements HomeSeerAPI.IHSApplication.SendMessage
			' Forwards to the speech object and returns its result unchanged.
			Return gSpeech.SendMessage(message, host, showballoon)
		End Function


		Public Sub SendToComPort(ByVal port As Integer, ByVal str1 As String) Implements HomeSeerAPI.IHSApplication.SendToComPort
			' The COM-port calls pass straight to gclsComPorts, which handles port selection and
			' any errors.
			gclsComPorts.SendToComPort(port, str1)
		End Sub

		Public Sub SendToComPortBytes(ByVal port As Integer, ByVal Data() As Byte) Implements HomeSeerAPI.IHSApplication.SendToComPortBytes
			gclsComPorts.SendToComPortBytes(port, Data)
		End Sub


		Public Sub SetComPortRTSDTR(ByVal port As Integer, ByVal rtsval As Boolean, ByVal dtrval As Boolean) Implements HomeSeerAPI.IHSApplication.SetComPortRTSDTR
			gclsComPorts.SetComPortRTSDTR(port, rtsval, dtrval)
		End Sub

	End Class

End Namespace
