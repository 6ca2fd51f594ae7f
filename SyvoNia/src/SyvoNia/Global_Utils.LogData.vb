' Reads recent or filtered rows from the database log into LogEntry arrays and provides assorted
' helpers. The helpers pick the current user, filter strings, strip HTML, build location and
' device-type lists, create default events, check running scripts and look up remote speech hosts.
' GetLogDetail_Real hands off to GetDBLogData when no filter is set, and both convert rows the
' same way, returning Nothing rather than an empty array on no data or error. Several helpers read
' or write module state such as gCurrentUserObj, gGuestUser, gScrActive (guarded by
' gScrActiveLock), gSelectedGroup and gNewEventDisabled. DefaultAndAddEvent depends on
' DefaultEvent running first so the event has a name, group and reference before it is added and
' saved.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Web.HttpUtility
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Partial Module Global_Utils

	''' <summary>
	''' Returns the newest log rows by asking GetLogMatch for the ID window ending at the last log
	''' ID, with an all-covering date range and no other filters; exceptions are reported through
	''' WriteMon and yield Nothing.
	''' </summary>
	Friend Function GetDBLogData() As LogEntry()
		Dim LogList As Generic.List(Of LogEntry) = New Generic.List(Of LogEntry)
		Dim MaxRow As Int32
		Dim dsDatas As DataSet
		Dim dt As DataTable
		Dim dRow As DataRow
		Dim LE As LogEntry = Nothing
		Dim hs_frac As Single
		Dim dec_sep As String = ""

		Try
			' The current culture's separator is prefixed to the integer fraction column so
			' Convert.ToSingle parses it with the same culture, e.g. separator "." and fraction 25
			' give ".25", which is 0.25 seconds.
			dec_sep = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator

			'get max id so we know where to work backwards from
			MaxRow = HSDBLog.GetLogLastID()
			' An empty log produces Nothing, not an empty array, so callers must test for Nothing.
			If MaxRow < 1 Then
				Return Nothing
			End If
			'get the last rows (100)
			dsDatas = HSDBLog.GetLogMatch(MaxRow - 100, MaxRow, #1/1/1900#, #12/31/2999#, "", "", -1, -1, True, -1, "", "", False, -1, False, False)

			If dsDatas Is Nothing Then Return Nothing
			dt = dsDatas.Tables("Log")
			dsDatas.Dispose()
			If dt Is Nothing Then Return Nothing
			If (dt.Rows.Count = 0) Then Return Nothing

			For iRow As Integer = 0 To dt.Rows.Count - 1
				dRow = dt.Rows(iRow)
				If Not dRow Is Nothing Then
					LE = New LogEntry
					LE.LogErrorCode = Convert.ToInt32(dRow.Item("ErrorCode"))
					LE.LogFrom = dRow.Item("Log_From").ToString
					LE.LogPriority = Convert.ToInt32(dRow.Item("Log_Priority"))
					LE.LogStyleColor = dRow.Item("Log_ClassColor").ToString
					LE.LogText = dRow.Item("Log_Entry").ToString
					LE.LogType = dRow.Item("Log_Type").ToString
					LE.LogTime = Convert.ToDateTime(dRow.Item("Log_DateTime"))
					hs_frac = Convert.ToSingle(dec_sep & Convert.ToInt32(dRow.Item("Log_Time_Fraction")).ToString())
					LE.LogTime = LE.LogTime.AddSeconds(hs_frac)
					' LogLength adds the lengths of the type, the text and the culture-formatted
					' timestamp string.
					LE.LogLength = LE.LogType.Length + LE.LogText.Length + LE.LogTime.ToString.Length
					LE.LogDevID = Convert.ToInt32(dRow.Item("Log_DevID"))
					LE.LogEventID = Convert.ToInt32(dRow.Item("Log_EventID"))
					LogList.Add(LE)
				End If
			Next
			dt.Dispose()

			Return LogList.ToArray

		Catch ex As Exception
			WriteMon("Error", "Exception in GetDBLogData: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Turns the UI filter arguments into GetLogMatch parameters and converts the matching rows
	''' with the same per-row mapping as GetDBLogData.
	''' </summary>
	Public Function GetLogDetail_Real(ByVal Date_Start As Date, ByVal Date_End As Date, ByVal LogType As String, ByVal LogEntry As String, ByVal LogEntry_RegEx As Boolean, ByVal Priority_Start As Integer, ByVal Priority_End As Integer, ByVal Show_NoPri As Boolean, ByVal ErrorCode As Int32, ByVal ErrorCode_ShowAll As Boolean) As LogEntry()
		Dim LogList As Generic.List(Of LogEntry) = New Generic.List(Of LogEntry)
		Dim dsDatas As DataSet
		Dim dt As DataTable
		Dim dRow As DataRow
		Dim LE As LogEntry = Nothing
		Dim hs_frac As Single

		Dim bRequestDateForLastNHours As Boolean = False
		Dim findAll_dt0 As Date = #1/1/1900#
		Dim findAll_dt1 As Date = #12/31/2999#
		' Only dates strictly inside the Date range replace the 1900 and 2999 defaults, so
		' MinValue and MaxValue mean no date limit.
		If Date_Start > Date.MinValue Then findAll_dt0 = Date_Start
		If Date_End < Date.MaxValue Then findAll_dt1 = Date_End

		'set priorities
		Dim lPriority_Start As Integer = -1
		Dim lPriority_End As Integer = -1
		' Hiding entries without a priority sets a default range of 1 to 9999999; otherwise -1
		' leaves priority unfiltered.
		If Not Show_NoPri Then
			lPriority_Start = 1
			lPriority_End = 9999999
		End If
		' An explicit range wins; a single nonzero bound becomes a one-value range. Start 2 End 5
		' gives 2..5, Start 3 End 0 gives 3..3, Start 0 End 4 gives 4..4, and Start 5 End 2 falls
		' to the second branch and gives 5..5.
		If Priority_End > Priority_Start AndAlso Priority_Start <> Priority_End Then
			lPriority_Start = Priority_Start
			lPriority_End = Priority_End
		ElseIf Priority_Start > 0 Then
			lPriority_Start = Priority_Start
			lPriority_End = Priority_Start
		ElseIf Priority_End > 0 Then
			lPriority_Start = Priority_End
			lPriority_End = Priority_End
		End If

		If StringIsNullOrEmpty(LogType) Then LogType = ""
		If StringIsNullOrEmpty(LogEntry) Then LogEntry = ""

		'set error code
		Dim lErrorCode As Int32 = -1
		If ErrorCode_ShowAll Then lErrorCode = -1
		' A positive error code overrides ErrorCode_ShowAll; otherwise the code stays -1 and is
		' not filtered.
		If ErrorCode > 0 Then lErrorCode = ErrorCode

		' This is reached only when Show_NoPri is True and neither priority bound is positive,
		' since otherwise the priority defaults are no longer -1; the unbounded query is then
		' replaced by the last-rows read.
		If findAll_dt0 = #1/1/1900# And findAll_dt1 = #12/31/2999# And lPriority_Start = -1 And lPriority_End = -1 And StringIsNullOrEmpty(LogType) And lErrorCode < 0 And StringIsNullOrEmpty(LogEntry) Then
			'do not allow really bad idea query, we should try to limit the total number of records passed back
			' try probable good idea instead
			bRequestDateForLastNHours = True
		End If

		Dim dec_sep As String = ""

		Try
			dec_sep = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator

			If bRequestDateForLastNHours Then
				Return GetDBLogData()
			End If

			' Unlike GetDBLogData, no ID window is given here, so the result size depends on the
			' filters alone.
			dsDatas = HSDBLog.GetLogMatch(-1, -1, findAll_dt0, findAll_dt1, LogType, "", lPriority_Start, lPriority_End, Show_NoPri, lErrorCode, "", LogEntry, LogEntry_RegEx, -1, False, False)
			If dsDatas Is Nothing Then Return Nothing
			dt = dsDatas.Tables("Log")
			dsDatas.Dispose()
			If dt Is Nothing Then Return Nothing
			If (dt.Rows.Count = 0) Then Return Nothing

			For iRow As Integer = 0 To dt.Rows.Count - 1
				dRow = dt.Rows(iRow)
				If Not dRow Is Nothing Then
					LE = New LogEntry
					LE.LogErrorCode = Convert.ToInt32(dRow.Item("ErrorCode"))
					LE.LogFrom = dRow.Item("Log_From").ToString
					LE.LogPriority = Convert.ToInt32(dRow.Item("Log_Priority"))
					LE.LogStyleColor = dRow.Item("Log_ClassColor").ToString
					LE.LogText = dRow.Item("Log_Entry").ToString
					LE.LogType = dRow.Item("Log_Type").ToString
					LE.LogTime = CDate(dRow.Item("Log_DateTime"))
					hs_frac = Convert.ToSingle(dec_sep & Convert.ToInt32(dRow.Item("Log_Time_Fraction")).ToString())
					LE.LogTime = LE.LogTime.AddSeconds(hs_frac)
					LE.LogLength = LE.LogType.Length + LE.LogText.Length + LE.LogTime.ToString.Length
					LE.LogDevID = Convert.ToInt32(dRow.Item("Log_DevID"))
					LE.LogEventID = Convert.ToInt32(dRow.Item("Log_EventID"))
					LogList.Add(LE)
				End If
			Next
			dt.Dispose()

			Return LogList.ToArray

		Catch ex As Exception
			WriteMon("Error", "Exception in GetLogDetail_Real: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Matches the user name case-insensitively, falls back to the first stored user named Guest,
	''' and otherwise builds a fresh Guest with USER_GUEST rights that is also kept in gGuestUser.
	''' </summary>
	Public Sub SetCurrentUserObj(ByRef u_user As String)
		Dim o_user As Users

		For Each user As DictionaryEntry In UserList
			o_user = user.Value
			If UCase(o_user.username) = UCase(u_user) Then
				gCurrentUserObj = o_user
				Exit Sub
			End If
		Next

		For Each user As DictionaryEntry In UserList
			o_user = user.Value
			If o_user.username.ToUpper = "GUEST" Then
				gCurrentUserObj = o_user
				Exit Sub
			End If
		Next

		' default
		gGuestUser = New Users
		gGuestUser.Rights = USER_GUEST
		gGuestUser.username = "Guest"
		gCurrentUserObj = gGuestUser
	End Sub

	''' <summary>
	''' Keeps each character IsAlpha accepts, walking one-based with Mid; an empty or Nothing string
	''' gives "".
	''' </summary>
	Public Function StrToAlpha(ByRef st As String) As String
		Dim i As Integer
		Dim c As String = ""
		Dim s As String = ""

		For i = 1 To Len(st)
			c = Mid(st, i, 1)
			If IsAlpha(c) = True Then
				s = s + c
			End If
		Next i
		StrToAlpha = s
	End Function

	''' <summary>
	''' An empty string returns True because the loop body never runs.
	''' </summary>
	Public Function IsStrAlpha(ByRef st As String) As Boolean
		Dim i As Integer
		Dim c As String = ""

		On Error Resume Next

		For i = 1 To Len(st)
			c = Mid(st, i, 1)
			If IsAlpha(c) = False Then
				IsStrAlpha = False
				Exit Function
			End If
		Next i

		IsStrAlpha = True

	End Function

	''' <summary>
	''' Nothing gives "", otherwise the text is wrapped in an XML comment with a CRLF before and
	''' after.
	''' </summary>
	Public Function XMLComment(ByRef sText As String) As String

		If sText Is Nothing Then Return ""

		Return vbCrLf & "<!-- " & sText & " -->" & vbCrLf

	End Function


	Public Function stripHTMLutil(ByVal strHTML As String) As String
		'Purpose: Strips HTML from strHTML

		Dim objRegExp As Regex
		Dim strOutput As String

		' The lazy match removes each "<...>" span, including ones spanning newlines, so
		' "a<b>c</b>" becomes "ac"; a "<" with no closing ">" is left in place.
		objRegExp = New Regex("<(.|\n)+?>", RegexOptions.IgnoreCase)

		strOutput = objRegExp.Replace(strHTML, "")

		Return strOutput
	End Function

    ''' <summary>
    ''' Keeps "-" (45), "." (46) and digits, and turns ":" (58) into "."; "N 45:30.5" becomes
    ''' "45.30.5".
    ''' </summary>
    Public Function stripLatLong(ByVal sIn As String) As String
        Dim s As String = ""
        Dim j As Short
        Dim aVal As Integer
        For j = 1 To Len(sIn)
            aVal = Asc(Mid(sIn, j, 1))
            If aVal >= 45 And aVal <= 46 Then
                s += Mid(sIn, j, 1)
            ElseIf aVal >= 48 And aVal <= 57 Then
                s += Mid(sIn, j, 1)
            ElseIf aVal = 58 Then
                s += "."
            End If
        Next
        Return s
    End Function

    Public Function StripTags(ByRef strContent As String) As String

        Dim sOut As String = ""

        If String.IsNullOrEmpty(strContent) Then Return ""

        On Error Resume Next

        ' Tags are removed before entities are decoded, so encoded text such as "&lt;b&gt;"
        ' survives as a literal "<b>".
        sOut = stripHTMLutil(strContent)

        ' HS 4.1.3291.2
        sOut = HtmlDecode(sOut)
        sOut = sOut.Trim

        ' remove cr + lf
        sOut = sOut.Replace(vbCr, "")
        sOut = sOut.Replace(vbLf, "")

        Return sOut


    End Function


    Public Sub ClearEventLog()
		' Clearing is skipped when no log system has been created.
		If gLogSystem IsNot Nothing Then
			gLogSystem.ClearLog()
		End If
	End Sub

	''' <summary>
	''' Reports the group and name of the most recently triggered event through the ByRef arguments;
	''' sLast is left unchanged when no event has a trigger time after MinValue.
	''' </summary>
	Public Sub SetLastEventVariables(ByRef sLast As String, ByRef dtLast As Date)
		Dim o_ev As Classes.EventClass = Nothing
		Dim colEvs As Generic.List(Of Classes.EventClass)

		'ac Date (1/1/0001 12:00:00 AM) is used as DateTime.MinValue to indicate that the event has not yet been triggered
		'   let's not show that.....
		dtLast = DateTime.MinValue
		Try
			colEvs = EventManager.GetEvents("All Groups", "All Types")
			If colEvs Is Nothing Then Exit Sub
			If colEvs.Count < 1 Then Exit Sub

			For Each o_ev In colEvs
				If Not o_ev Is Nothing Then
					' DateDiff is negative when the event's time is later than the current best,
					' so untriggered events holding MinValue never win.
					If DateDiff(DateInterval.Second, o_ev.Last_Trigger_Time, dtLast) < 0 Then
						dtLast = o_ev.Last_Trigger_Time
                        sLast = o_ev.EvGroup.Group & " : " & o_ev.Name
					End If
				End If
			Next
		Catch ex As Exception
			' Any failure resets both outputs so callers never see a partial result.
			sLast = ""
			dtLast = DateTime.MinValue
		End Try
	End Sub

	''' <summary>
	''' Rebuilds the three lists from the devices the user may access, keyed by trimmed lower-case
	''' text so case variants collapse and the first-seen spelling is displayed.
	''' </summary>
	Public Sub SetLocationsList(ByRef gLocationsList As SortedList, ByRef gLocations2List As SortedList, ByRef gDeviceTypesList As SortedList, ByVal user As String, ByVal IncludeALL As Boolean)
		Dim dv As Scheduler.Classes.DeviceClass = Nothing
		Dim sLocation As String = ""
		gLocationsList.Clear()
		gLocations2List.Clear()
		gDeviceTypesList.Clear()
		If IncludeALL Then
			Try
				gDeviceTypesList.Add("All", "All")
			Catch ex As Exception
			End Try
			Try
				gLocationsList.Add("All", "All")
			Catch ex As Exception
			End Try
			If bUseLocation2 Then
				Try
					gLocations2List.Add("All", "All")
				Catch ex As Exception
				End Try
			End If
		End If

		' With no synchronized devices the lists keep only the optional "All" entries.
		If DeviceListSync.Count = 0 Then
			Exit Sub
		End If

		Try
			Dim devenum As Scheduler.Classes.clsDeviceEnumeration = DV_Request(Classes.DeviceList_Request.LIST_ALL, "")
			Do While Not devenum.Finished
				dv = devenum.GetNext
				If dv Is Nothing Then Continue Do
				If Not CheckUserHasAccess(user, dv.HSUserAccess) Then Continue Do

				' A Nothing field is written back to the device as "" so the Trim calls below
				' cannot fail.
				If dv.HSDevice_Type_String Is Nothing Then dv.HSDevice_Type_String = ""
				sLocation = dv.HSDevice_Type_String
				If Not String.IsNullOrEmpty(sLocation.Trim) Then
					Try
						If Not gDeviceTypesList.ContainsKey(sLocation.Trim.ToLower) Then
							gDeviceTypesList.Add(sLocation.Trim.ToLower, sLocation.Trim)
						End If
					Catch ex As Exception
					End Try
				End If

				sLocation = ""
				If dv.HSDeviceType IsNot Nothing Then
					' A device contributes both its type string and an API label to the type list;
					' an unlisted API value 7 would appear as "Type: 7, " followed by the type
					' description.
					Select Case dv.HSDeviceType.Device_API
						Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.No_API
							sLocation = "Type: Not Set"
						Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
							If dv.HSInterface Is Nothing Then dv.HSInterface = ""
							If String.IsNullOrEmpty(dv.HSInterface.Trim) Then
								sLocation = "Type: Plug-In"
							Else
								sLocation = "Type: Plug-In: " & dv.HSInterface.Trim
							End If
						Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Media
							sLocation = "Type: Music API"
						Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Security
							sLocation = "Type: Security API"
						Case DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat
							sLocation = "Type: Thermostat API"
						Case Else
							sLocation = "Type: " & Convert.ToInt32(dv.HSDeviceType.Device_API).ToString & ", " & dv.HSDeviceType.Device_Type_Description
					End Select
				End If
				If Not String.IsNullOrEmpty(sLocation.Trim) Then
					Try
						If Not gDeviceTypesList.ContainsKey(sLocation.Trim.ToLower) Then
							gDeviceTypesList.Add(sLocation.Trim.ToLower, sLocation.Trim)
						End If
					Catch ex As Exception
					End Try
				End If

				If dv.HSLocation Is Nothing Then dv.HSLocation = ""
				sLocation = dv.HSLocation

				' Blank locations are grouped under "Unknown" rather than skipped.
				If String.IsNullOrEmpty(sLocation.Trim) Then
					sLocation = "Unknown"
				End If

				If Not gLocationsList.ContainsKey(sLocation.Trim.ToLower) Then
					Try
						gLocationsList.Add(sLocation.Trim.ToLower, sLocation.Trim)
					Catch ex As Exception
					End Try
				End If

				' The second location list is filled only when bUseLocation2 is set, matching the
				' optional "All" entry above.
				If bUseLocation2 Then
					If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
					sLocation = dv.HSLocation2

					If String.IsNullOrEmpty(sLocation.Trim) Then
						sLocation = "Unknown"
					End If

					If Not gLocations2List.ContainsKey(sLocation.Trim.ToLower) Then
						Try
							gLocations2List.Add(sLocation.Trim.ToLower, sLocation.Trim)
						Catch ex As Exception
						End Try
					End If
				End If
			Loop

		Catch ex As Exception
			WriteMon("Error", "SetLocationsList error, " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Sub


	''' <summary>
	''' DefaultEvent must run first because both AddEvent and the database save rely on the name,
	''' group and evRef it assigns.
	''' </summary>
	Public Sub DefaultAndAddEvent(ByRef ev As Classes.EventClass, ByVal new_name As String, ByVal Group As String, ByVal sType As String, Optional ByVal unique_name As Boolean = False)
		DefaultEvent(ev, unique_name, new_name, Group, sType)
		EventManager.AddEvent(ev, True)
		AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveEvent, ev, ev.evRef)

	End Sub

	''' <summary>
	''' Fills in name, group, type, disabled flag, a fresh event reference and a manual trigger on
	''' an event about to be added.
	''' </summary>
	Public Sub DefaultEvent(ByRef ev As Classes.EventClass, ByVal unique_name As Boolean, ByVal new_name As String, ByVal Group As String, ByVal sType As String)
		Dim evgroup As Classes.EventGroup
		Try
			' A blank or failing name lookup falls back to MakeNameUnique(""); a given name is
			' made unique only when unique_name is set.
			If new_name IsNot Nothing AndAlso Not String.IsNullOrEmpty(new_name.Trim) Then
				If unique_name Then
					ev.Name = EventManager.MakeNameUnique(new_name)
				Else
					ev.Name = new_name
				End If
			Else
				ev.Name = EventManager.MakeNameUnique("")
			End If
		Catch ex As Exception
			ev.Name = EventManager.MakeNameUnique("")
		End Try
		If Group Is Nothing OrElse String.IsNullOrEmpty(Group.Trim) Then
			' A blank group takes the selected group unless that is the "All Groups" view, which
			' is not a real group, so "Default" is used.
			If gSelectedGroup <> "All Groups" Then
				Group = gSelectedGroup
			Else
				Group = "Default"
			End If
		End If

		evgroup = Nothing
		Try
			evgroup = EventManager.GetEvGroup(Group)
		Catch ex As Exception
			evgroup = Nothing
		End Try

		If evgroup Is Nothing Then
			evgroup = New Classes.EventGroup
			evgroup.Group = Group
			evgroup.Ref = EventManager.GetUniqueEvGroupID
		End If

		' AddGroup is attempted for found and new groups alike; any exception it raises is
		' ignored.
		Try
			EventManager.AddGroup(evgroup)
		Catch ex As Exception
		End Try

		ev.SetEvGroup = evgroup.Ref
		If sType Is Nothing Then sType = ""
		ev.sType = sType

		If gNewEventDisabled Then
			ev.Misc_Set(Classes.evMISC.evMisc_Disabled)
		Else
			ev.Misc_Clear(Classes.evMISC.evMisc_Disabled)
		End If

		'  Default to a manual trigger if they save it without adding a trigger. 
		ev.evRef = EventManager.GenEvRef
		Dim TM As New Classes.EvTrig_MANUAL
        TM.evRef = ev.evRef
        TM.TriggerGroupID = 0
		ev.Triggers.Add(TM, 0)
	End Sub

	Public Function CheckScriptRunning(ByRef scr As String) As Boolean
		Dim c As Integer
		Dim sScr As String = ""
		Dim sScr2 As String = ""

        ' Scans the 41 slots 0 to 40 under the lock; "*" returns True if any slot is in use.
        SyncLock (gScrActiveLock)
            For c = 0 To 40
                If gScrActive(c) <> "" Then
                    If scr = "*" Then
                        CheckScriptRunning = True
                        Exit Function
                    End If

                    sScr = gScrActive(c)
                    sScr2 = scr

                    Try
                        ' Only file names are compared, case-insensitively after FixPath, so
                        ' scripts with the same name in different folders count as the same.
                        sScr2 = Path.GetFileName(sScr2)
                        sScr = Path.GetFileName(sScr)
                        If FixPath(sScr.Trim.ToLower) = FixPath(sScr2.Trim.ToLower) Then
                            CheckScriptRunning = True
                            Exit Function
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
        End SyncLock
		CheckScriptRunning = False
	End Function

	''' <summary>
	''' Returns Nothing when remote speech is unavailable, an empty RemoteHost when no host matches
	''' or an error occurs, and otherwise the first match, as Collection indexes start at 1.
	''' </summary>
	Public Function GetRemoteHost(ByVal host As String) As HomeSeerAPI.RemoteHost
		Dim hostobj As New HomeSeerAPI.RemoteHost
		Dim hostname As String = ""
		Dim hostport As String = ""
		Dim col As Collection

		Try
			gSpeech.SplitHost(host, hostname, hostport)

			If gSpeech.REMSpeech Is Nothing Then
				Return Nothing
			End If

			col = gSpeech.REMSpeech.GetRemoteHost(hostname, hostport)

			If col.Count = 0 Then
				Return hostobj
			End If

			Return CType(col.Item(1), HomeSeerAPI.RemoteHost)
		Catch ex As Exception
			Return hostobj
		End Try
	End Function
End Module
End Namespace
