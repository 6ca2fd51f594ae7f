' Helpers for a plugin that sits on an event scheduler: they read the scheduler's event groups and
' events into flat summary records (counts plus "TYPE : name" strings), remove generated delayed
' events, and do small string, file and validation jobs. The summary path is
' Event_Group_Info_All_Real → Event_Group_Process for groups, and Event_Info_Real,
' Event_Info_All_Real or Event_Info_Group_Real → Event_Data_Process for events. These all share
' the module-level EventManager. Most of them return Nothing or a default value on failure rather
' than throwing.
Imports System.Data.SQLite
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Scheduler
Imports Scheduler.Classes
Imports Newtonsoft.Json
Imports SyvoNia.AlvoTra
Imports HomeSeer.PluginSdk.Events

Namespace SyvoNia
Partial Module Global_Utils

#Region "Event API Interface Functions"

	''' <summary>
	''' Builds one group summary from its global actions and conditions. Each half has its own Try,
	''' so a failure in one still leaves the other's data. Null entries are skipped, so a names
	''' array can be shorter than its count. GroupID and GroupName are read outside both Trys, so an
	''' error there reaches the caller.
	''' </summary>
	Private Function Event_Group_Process(ByRef evGroup As EventGroup) As EventGroupData

		If evGroup Is Nothing Then Return Nothing

		Dim ret As New EventGroupData
		ret.Clear()

		Try
			If Not evGroup.GlobalActions Is Nothing Then
				ret.Global_Actions_Count = evGroup.GlobalActions.Count()
				If evGroup.GlobalActions.Count() > 0 Then

					Dim ga() As EvAct_BASE = evGroup.GlobalActions.GetAll

					If Not ga Is Nothing AndAlso ga.Count() > 0 Then
						Dim alist As New List(Of String)
						For Each A As EvAct_BASE In ga
							If A Is Nothing Then Continue For
							alist.Add(A.Action_Type.ToString)
						Next
						ret.Global_Actions = alist.ToArray
					End If
				End If
			End If
		Catch ex As Exception

		End Try

		Try
			If Not evGroup.GlobalConditions Is Nothing Then
				ret.Global_Conditions_Count = evGroup.GlobalConditions.Count()
				If evGroup.GlobalConditions.Count() > 0 Then

					Dim gc() As EvTrig_BASE = evGroup.GlobalConditions.GetAll

					If Not gc Is Nothing AndAlso gc.Count > 0 Then
						Dim clist As New List(Of String)
						For Each C As EvTrig_BASE In gc
							If C Is Nothing Then Continue For
							clist.Add(C.TriggerType.ToString)
						Next

						ret.Global_Conditions = clist.ToArray
					End If

				End If
			End If
		Catch ex As Exception

		End Try

		ret.GroupID = evGroup.Ref
		ret.GroupName = evGroup.Group
		Return ret


	End Function

	''' <summary>
	''' Returns Nothing, not an empty list, when there is no manager, fetching fails or no groups
	''' exist. Groups with an ID below 1 or a blank name are dropped. If GroupName is Nothing, the
	''' Trim throws, the Catch runs, and that group is skipped as well.
	''' </summary>
	Friend Function Event_Group_Info_All_Real() As List(Of EventGroupData)
		If EventManager Is Nothing Then Return Nothing

		Dim ev As EventGroup = Nothing
		Dim evlist As List(Of EventGroup)

		Try
			evlist = EventManager.GetAllEvGroups()
		Catch ex As Exception
			evlist = Nothing
		End Try

		If evlist Is Nothing Then Return Nothing
		If evlist.Count < 1 Then Return Nothing

		Dim et As New EventGroupData

		Dim evapi As New List(Of EventGroupData)


		For Each ev In evlist
			If ev Is Nothing Then Continue For
			et = New EventGroupData
			Try
				et = Event_Group_Process(ev)
				If et.GroupID < 1 Or String.IsNullOrEmpty(et.GroupName.Trim) Then Continue For
				evapi.Add(et)
			Catch ex As Exception
				et = New EventGroupData
			End Try
		Next

		Return evapi

	End Function

	''' <summary>
	''' Any failure, including a missing manager, is caught and gives Nothing, the same as an
	''' unknown reference.
	''' </summary>
	Friend Function Event_Info_Real(ByVal evRef As Integer) As EventData

		Dim ev As EventClass = Nothing

		Try
			ev = EventManager.GetEvent(evRef)
		Catch ex As Exception
			ev = Nothing
		End Try

		If ev Is Nothing Then Return Nothing

		Return Event_Data_Process(ev)

	End Function

	''' <summary>
	''' Unlike the group variant, records whose Event_Name is Nothing are left out. An exception
	''' while checking one record is logged to the monitor with the group-qualified name, and the
	''' loop goes on.
	''' </summary>
	Friend Function Event_Info_All_Real() As List(Of EventData)

		Dim evlist As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")

		If evlist Is Nothing Then Return Nothing
		If evlist.Count < 1 Then Return Nothing

		Dim evapi As New List(Of EventData)
		Dim et As EventData = Nothing
		For Each ev As EventClass In evlist
			If ev Is Nothing Then Continue For
			et = Event_Data_Process(ev)
			Try
				If Not et.Event_Name Is Nothing Then
					evapi.Add(et)
				End If
			Catch ex As Exception
				WriteMon("Event_Info_All", "Exception generating event information for " & EventName(ev) & ":=" & ex.Message, "#FF0000", 0, "HomeSeer", 0, True, 0, 0)
			End Try
		Next

		Return evapi

	End Function

	''' <summary>
	''' Adds every processed record with no name filter and no exception guard. It returns Nothing
	''' when the group yields no events.
	''' </summary>
	Friend Function Event_Info_Group_Real(ByVal GroupID As Integer) As List(Of EventData)

		Dim evlist As List(Of EventClass) = EventManager.GetEvents(GroupID, "All Types")
		If evlist Is Nothing Then Return Nothing
		If evlist.Count < 1 Then Return Nothing

		Dim evapi As New List(Of EventData)
		For Each ev As EventClass In evlist
			If ev Is Nothing Then Continue For
			evapi.Add(Event_Data_Process(ev))
		Next

		Return evapi

	End Function

	''' <summary>
	''' Returns the Dimensions of the supplied Graphic
	''' </summary>
	''' <param name="GFile"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function GetGraphicDimensions(ByVal GFile As String) As ImageDimensions
		' The file is read into memory and the image is made from that stream, so only the bytes
		' are held while width and height are read. A missing file, a decode error or any other
		' exception returns the default ImageDimensions.
		Dim DefaultAns As New ImageDimensions
		Dim pic As Image = Nothing
		Try
			If Not File.Exists(GFile) Then Return DefaultAns
			pic = Image.FromStream(New MemoryStream(File.ReadAllBytes(GFile)))
			If pic Is Nothing Then Return DefaultAns
			DefaultAns.Width = pic.Width
			DefaultAns.Height = pic.Height
			Return DefaultAns
		Catch ex As Exception
			Return DefaultAns
		Finally
			If pic IsNot Nothing Then pic.Dispose()
		End Try
	End Function

	''' <summary>
	''' Flattens one event into an EventData. Action and trigger lists hold their type name, then "
	''' : " and their name; IF/THEN test entries hold the type alone. If the body throws, a bare
	''' EventData with Trigger_Groups set to Nothing is returned.
	''' </summary>
	Private Function Event_Data_Process(ByRef ev As EventClass) As EventData
		If ev Is Nothing Then Return Nothing

		Dim et As New EventData
		et.Clear()

		Try
			et.Event_Name = ev.Name
			et.Event_Ref = ev.evRef

			If Not ev.EvGroup Is Nothing Then
				et.GroupName = ev.EvGroup.Group
				et.GroupID = ev.EvGroup.Ref
			End If

			et.Event_Type = ev.sType

			et.UserNote = ev.UserNote
			et.Last_Triggered = ev.Last_Trigger_Time

			Dim AL As List(Of String)
			Dim FuncST As String

			Dim ActionArray() As Scheduler.Classes.EvAct_BASE
			Dim TL As List(Of EventTriggerGroupData)
			Dim SAT As EventTriggerGroupData
			Dim ts As Classes.EvTrig_BASE

			Try
				' Retrigger_Delay is taken as seconds, so 90 gives 00:01:30. A value that cannot
				' build a TimeSpan leaves the cleared default.
				et.Retrigger_Delay = New TimeSpan(0, 0, ev.Retrigger_Delay)
			Catch ex As Exception

			End Try

			et.Flag_Delayed_Event = ev.MiscCheck(Scheduler.Classes.evMISC.DelayedEvent)
			et.Flag_Delete_After_Trigger = ev.MiscCheck(Scheduler.Classes.evMISC.DeleteAfterTrig)
			et.Flag_Do_Not_Log = ev.MiscCheck(Scheduler.Classes.evMISC.DoNotLogTrig)
			' Enabled is the inverse of the Disabled misc flag.
			et.Flag_Enabled = Not ev.MiscCheck(Scheduler.Classes.evMISC.Disabled)
			et.Flag_Include_in_Powerfail = ev.MiscCheck(Scheduler.Classes.evMISC.IncludeInPowerFail)
			et.Flag_Priority_Event = ev.MiscCheck(Scheduler.Classes.evMISC.PriorityEvent)
			et.Flag_Security = ev.MiscCheck(Scheduler.Classes.evMISC.SecurityEvent)
			et.FlagVoiceCommand = ev.MiscCheck(Scheduler.Classes.evMISC.VoiceCommand)
			et.FlagGoogleDiscoveryEnabled = ev.MiscCheck(Scheduler.Classes.evMISC.GoogleDiscovery)
			et.FlagAlexaDiscoveryEnabled = ev.MiscCheck(Scheduler.Classes.evMISC.AlexaDiscovery)

			FuncST = ""

			ActionArray = ev.GetEventActions()

			If Not ActionArray Is Nothing Then
				AL = New List(Of String)
				' Action_Count is the raw array length. Null actions and actions whose text fails
				' are skipped, so Actions can hold fewer entries than this count.
				et.Action_Count = ActionArray.Count
				If ActionArray.Count > 0 Then
					For Each evAct As EvAct_BASE In ActionArray
						Try
							If evAct Is Nothing Then Continue For

							If evAct.Action_Type = ACTION_TYPE.IFTHEN_TEST Then
								FuncST = evAct.Action_Type.ToString
							Else
								FuncST = evAct.Action_Type.ToString
								FuncST = FuncST & " : "

								Try
									FuncST = FuncST & evAct.ActionName
								Catch ex As Exception
									' A failing ActionName still yields an entry, with a
									' placeholder after the type.
									FuncST = FuncST & "(Action Name Unavailable)"
								End Try

							End If
							AL.Add(FuncST)
						Catch
						End Try
					Next

					et.Actions = AL.ToArray
				End If
			End If

			TL = New List(Of EventTriggerGroupData)
			ts = Nothing
			SAT = New EventTriggerGroupData

			If Not ev.Triggers Is Nothing Then
				et.Trigger_Count = ev.Triggers.Count
				If et.Trigger_Count > 0 Then

					' Trigger groups are walked by zero-based index up to GroupCount. Each group
					' gets its own EventTriggerGroupData with GroupNumber set to that index.
					et.Trigger_Group_Count = ev.Triggers.GroupCount
					For GRP As Integer = 0 To et.Trigger_Group_Count - 1
						Try
							SAT = New EventTriggerGroupData
							AL = New List(Of String)
							SAT.GroupNumber = GRP

							' An empty group is still added to TL, but its Triggers stay unset. A
							' group whose processing throws is not added at all.
							If ev.Triggers.CountInGroup(GRP) > 0 Then
								For I = 0 To ev.Triggers.CountInGroup(GRP) - 1
									Try
										ts = ev.Triggers.GetOne(I, GRP)
										If ts Is Nothing Then Continue For
										If ts.TriggerType = TRIGGER_TYPE.IF_THEN_TEST Then
											FuncST = ts.TriggerType.ToString
										Else
											FuncST = ts.TriggerType.ToString
											FuncST = FuncST & " : "

											Try
												FuncST = FuncST & ts.TriggerName
											Catch ex As Exception
												FuncST = FuncST & "(Trigger Name Unavailable)"
											End Try

										End If
										AL.Add(FuncST)
									Catch
									End Try
								Next
								SAT.Triggers = AL.ToArray
							End If

							TL.Add(SAT)

						Catch

						End Try
					Next
					et.Trigger_Groups = TL.ToArray
				End If
			End If

			Return et

		Catch
			et = New EventData
			Dim TL() As EventTriggerGroupData = Nothing
			et.Trigger_Groups = TL
			Return et
		End Try

	End Function

#End Region

	''' <summary>
	''' Returns the unique name of an event(sub_name).
	''' </summary>
	''' <param name="ev">Event</param>
	''' <returns>String</returns>
	''' <remarks></remarks>
	Public Function EventName(ByVal ev As EventClass) As String
		' Gives "group name" + space + "event name"; for example, group "Lights" and event "Off"
		' give "Lights Off".
		If ev Is Nothing Then Return "(Event Not Found)"
		Return (ev.EvGroup.Group & " " & ev.Name)
	End Function
	'''-------------------------------------------------------------------------------------------------
	''' <summary>	Returns the name of the event indicated by the event reference.
	''' </summary>
	'''
	''' <param name="evRef">	The event reference number. </param>
	'''
	''' <returns>	The event name or an error message. </returns>
	'''-------------------------------------------------------------------------------------------------
	Public Function EventName(ByVal evRef As Integer) As String
		' Returns fixed text in brackets instead of throwing when the manager is missing or the
		' reference is unknown.
		If EventManager Is Nothing Then Return "(Could not determine name)"
		Dim ev As EventClass = Nothing
		ev = EventManager.GetEvent(evRef)
		If ev Is Nothing Then Return "(Event Not Found)"
		Return (ev.EvGroup.Group & " " & ev.Name)
	End Function

	Public Function DeviceAddress(ByRef dv As DeviceClass) As String
		' An empty string stands for "no device".
		If dv Is Nothing Then Return ""
		Return dv.HSAddress
	End Function

	''' <summary>
	''' Replaces only the first match, at or after the 1-based StartAt. Case is ignored because both
	''' strings are upper-cased before the search. For example, ("a:b:c", ":", "") finds ptr=2,
	''' keeps "a", adds the replacement, then appends Right(…, 5-2-1+1=3) = "b:c", giving "ab:c".
	''' </summary>
	Public Function FindReplace(ByVal SearchLine As String, ByVal SearchFor As String, ByVal ReplaceWith As String, Optional ByVal StartAt As Integer = 1) As String
		Dim tempst As String, ptr As Integer
		tempst = ""
		ptr = InStr(StartAt, SearchLine.ToUpper, SearchFor.ToUpper, CompareMethod.Binary)
		tempst = SearchLine
		If ptr = 0 Then Return SearchLine
		tempst = ""
		If ptr > 1 Then tempst = Microsoft.VisualBasic.Left(SearchLine, ptr - 1)
		tempst = tempst & ReplaceWith
		If ptr + SearchFor.Length - 1 < SearchLine.Length Then tempst = tempst & Microsoft.VisualBasic.Right(SearchLine, SearchLine.Length - ptr - SearchFor.Length + 1)
		Return tempst
	End Function

	Public Function GetMachineName() As String
		Dim str1 As String = ""
		Dim HostName As [String] = ""
		Dim i As Integer
		Dim str As String = ""
		' If the buffer has no pair of null characters, i is 0 and Mid gets a length of -1.
		' Because of On Error Resume Next, HostName then stays "".
		On Error Resume Next
		str = ChrW(0) & ChrW(0)
		str1 = New String(Chr(0), 255)
		gethostname(str1, 255)
		i = InStr(1, str1, str)
		HostName = Mid(str1, 1, i - 1)
		Return HostName
	End Function

	Public Function RemoveSpaces(ByVal st As String) As String
		Dim p As Integer = 0
		Do
			p = InStr(1, st, " ")
			' The Mid statement overwrites each space in place, one per pass, so "a b c" becomes
			' "a_b_c". Length never changes.
			If p > 0 Then Mid(st, p, 1) = "_"
		Loop Until p = 0
		Return st
	End Function
	Public Function RemoveCommas(ByVal st As String) As String
		Dim p As Integer = 0
		Do
			p = InStr(1, st, ",")
			' Each comma becomes a period in place; for example, "1,5" becomes "1.5".
			If p > 0 Then Mid(st, p, 1) = "."
		Loop Until p = 0
		Return st
	End Function
	Public Function RemoveColons(ByVal st As String) As String
		Do Until InStr(1, st, ":") = 0
			' FindReplace removes only one colon per call, so the loop repeats until none remain.
			st = FindReplace(st, ":", "", 1)
		Loop
		Return st
	End Function

	''' <summary>
	''' Removes a delayed timer.
	''' </summary>
	''' <param name="dvRef">The Reference number of the primary device, or 0 if you don't know.</param>
	''' <param name="ev_name">The name of an event named "(Delayed Event)" or "" if not known.</param>
	''' <remarks></remarks>
	Public Sub RemoveDelayedTimer(ByVal dvRef As Integer, ByRef ev_name As String)
		Dim dvcx As DeviceClass = Nothing
		Dim ev As EventClass
		Dim Coll As New Collection
		Dim nm As String = ""
		Dim act As EvAct_BASE
		Dim dvcact As EvACT_DEVICE = Nothing
		Dim NewEvlist As List(Of EventClass)

		Try
			' The device is looked up only to get a readable name for the monitor log. If the
			' lookup fails, the log shows the reference instead.
			dvcx = DeviceListSync("K" & dvRef.ToString)
		Catch ex As Exception
			dvcx = Nothing
		End Try

		If dvcx IsNot Nothing Then
			nm = DeviceName(dvcx, False, False, False)
		Else
			nm = "(Ref=" & dvRef.ToString & ")"
			dvcx = Nothing
		End If

		Dim EvActions() As EvAct_BASE

		If dvRef > 0 Then
			' This Do runs once; it exists so the Catch can leave with Exit Do.
			Do
				Try

					NewEvlist = EventManager.GetEvents("All Groups", "All Types")

					For Each ev In NewEvlist
						If ev Is Nothing Then Continue For
						' Only events whose lower-cased name contains "(delayed action)" are
						' checked. An event is collected once, at its first device action that
						' references dvRef.
						If InStr(ev.Name.ToLower, "(delayed action)") <= 0 Then Continue For

						EvActions = ev.GetEventActions()
						If EvActions Is Nothing Then Continue For

						For Each act In EvActions
							If act.Action_Type = ACTION_TYPE.DEVICE_ACTION Then
								dvcact = Nothing
								Try
									dvcact = CType(act, EvACT_DEVICE)
								Catch ex As Exception
									dvcact = Nothing
								End Try
								If dvcact IsNot Nothing Then
									If dvcact.DVRefsContain(dvRef) = True Then
										Coll.Add(ev, Nothing, Nothing, Nothing)
										Exit For
									End If
								End If
							End If
						Next
					Next

				Catch ex As Exception
					' If scanning the event list throws, the matches found so far are dropped and
					' the scan ends. A partial list is never acted on.
					Coll = New Collection
					Exit Do
				End Try
				Exit Do
			Loop

			' Matches are gathered first and removed afterwards, so the scanned list is not
			' changed during enumeration. Each removal deletes the stored config item, then
			' removes the event, then logs it.
			If Coll.Count > 0 Then
				For Each ev In Coll
					DoDBConfigItem(DBDoWhat.DBDelete, Nothing, ev.evRef)
					EventManager.RemoveEvent(ev.evRef)
					WriteMon("Event", "Delayed Device Action Removed For: " & nm, "", 0, "HomeSeer", 0, True, 0, 0)
				Next
				Coll = Nothing
				Coll = New Collection
			End If
		End If

		' A Nothing name compares equal to "" in Visual Basic, so this phase is skipped for both.
		' Coll is empty here, because phase one either found nothing or reset it.
		If Not ev_name = "" Then
			NewEvlist = EventManager.GetEvents("All Groups", "All Types")
			For Each ev In NewEvlist
				If ev Is Nothing Then Continue For
				' Both tests are substring matches on the lower-cased name: the trimmed ev_name
				' and "(delayed event)" must both appear somewhere.
				If InStr(ev.Name.ToLower, ev_name.Trim.ToLower) > 0 And InStr(ev.Name.ToLower, "(delayed event)") > 0 Then
					Coll.Add(ev, Nothing, Nothing, Nothing)
				End If
			Next
			If Coll.Count > 0 Then
				For Each ev In Coll
					DoDBConfigItem(DBDoWhat.DBDelete, Nothing, ev.evRef)
					EventManager.RemoveEvent(ev.evRef)
					WriteMon("Event", "Delayed Trigger Event Removed: " & ev.Name, "", 0, "HomeSeer", 0, True, 0, 0)
				Next
			End If
		End If

	End Sub

	Public Function CheckValidHC(ByVal hc As String) As Boolean
		If hc Is Nothing Then Return False
		If hc.Trim = "" Then Return False
		' Valid only for a single letter A–Z once trimmed, in either case; "b" passes, while "bb"
		' and "1" fail.
		If Len(hc.Trim) > 1 Then Return False
		Dim ic As Integer = 0
		Try
			ic = Asc(hc.Trim.ToUpper)
			If ic >= Asc("A") And ic <= Asc("Z") Then Return True
		Catch ex As Exception
			Return False
		End Try
		Return False
	End Function

	Public Function CheckValidDC(ByVal dc As String) As Boolean
		If dc = "" Then Return False
		' Val reads the leading number, so "12abc" gives 12 and is valid. CInt rounds, so "0.6"
		' gives 1 and passes, while "0" fails.
		Dim I As Integer = CInt(Val(dc))
		If I >= 1 And I <= 999 Then Return True
		Return False
	End Function

	Public Function GetDeviceNameLocation(ByRef dv As DeviceClass) As String
		Try
			Return DeviceName(dv, False, False, False)
		Catch ex As Exception
			Return ""
		End Try
	End Function

	Public Function EventExists(ByVal Name As String) As Boolean
		Try
			' On an exception the error is logged and the function returns False, the default
			' Boolean value.
			If EventManager.GetEvent(Name) Is Nothing Then Return False
			Return True
		Catch ex As Exception
			WriteMon("Error", "GU_EventExists error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Function

	Public Function EvLog(ByRef ev As EventClass) As Boolean
		' The result starts as True, so a Nothing event or an exception counts as logged. Only the
		' DoNotLogTrig flag gives False.
		EvLog = True
		Try
			If ev Is Nothing Then Exit Function
			If ev.MiscCheck(Scheduler.Classes.evMISC.DoNotLogTrig) Then Return False
			Return True
		Catch
		End Try
	End Function

	Public Function GetFile(ByVal fname As String) As String
		Dim fn As String = FixPath(fname)
		' The path goes through FixPath before the existence check. A missing file gives "".
		If (File.Exists(fn) = False) Then Return ""
		Dim s As StreamReader = New StreamReader(fn)
		Dim st As String = s.ReadToEnd
		s.Close()
		Return st
	End Function

	Public Function GetFileSize(ByVal filename As String) As Long
		Dim fiAttr As FileInfo
		' Returns 0 for a null, blank or missing file name and when FileInfo cannot be built.
		' Otherwise it returns the length in bytes.
		If filename Is Nothing Then Return 0
		If String.IsNullOrEmpty(filename.Trim) Then Return 0
		If Not File.Exists(filename) Then Return 0
		Try
			fiAttr = New FileInfo(filename)
		Catch
			Return 0
		End Try
		Return fiAttr.Length
	End Function
End Module
End Namespace
