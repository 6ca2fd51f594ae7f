' Describes the setup pages as data rather than drawing them. TabList names the tabs, and a group
' of private builders produce drop-down choices as dropPair lists from the Data folder, a
' locations file, the html icon folders and the host's own addresses. TabLayoutHolder's
' constructor fills a fixed array with one TabRow per setting, header or custom action. Each row
' carries a tab, section, variable name, label, control kind, width, handler name, optional
' choices, tooltip text and optionally an INI file name. The builders run inside that constructor,
' so creating a holder repeats their file reads and DNS lookup each time.
#Region "Imports"
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation

#End Region

Namespace SyvoNia
Module SetupLayout

	''' <summary>
	''' Tab names in display order. Rows in TabLayoutHolder name their tab with these same strings
	''' in StrTabName, so a spelling change here has to be matched in the rows.
	''' </summary>
	Public TabList() As String = {"General", "Network", "E-Mail", "Voice", "Cameras", "Custom", "Labs"}

	''' <summary>
	''' Lists every *.hsd file in the Data folder except energy.hsd, pairing the bare file name with
	''' its full path. On any exception it logs the message and returns Nothing rather than an empty
	''' list, so row 3 of the layout can end up with DropListValues set to Nothing.
	''' </summary>
	Private Function GetConfigFileNames() As List(Of dropPair)
		Dim m_ret As New List(Of dropPair)
		Try
			' The folder path is built with backslashes and passed through FixPath before the
			' DirectoryInfo is made, as every path in this module is.
			Dim dir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(FixPath(Scheduler.gExePath & "\Data"))
			Dim f As System.IO.FileInfo


			For Each f In dir.GetFiles("*.hsd")
				' The name is lowered before comparing, so "Energy.HSD" or "ENERGY.hsd" is skipped
				' just like "energy.hsd".
				If f.Name.ToLower = "energy.hsd" Then Continue For
				' The full path, not the bare name, is the pair's second value, so the two differ
				' for every entry in this list.
				Dim d As New dropPair(f.Name, FixPath(Scheduler.gExePath & "\Data\" & f.Name))
				m_ret.Add(d)
			Next

			Return m_ret

		Catch ex As Exception
			WriteMon("Error", "In GetConfigFileNames: " & ex.Message)
		End Try
		' Reached only when the Try block threw; a successful run returns inside the Try.
		Return Nothing
	End Function

	''' <summary>
	''' Returns a new, empty list on every call, so the Time Zone row gets a list with no entries
	''' rather than Nothing.
	''' </summary>
	Private Function BuildTimeZoneList() As List(Of dropPair)
		Return New List(Of dropPair)
	End Function

	''' <summary>
	''' Builds the Location choices from a comma-separated file. The result always starts with a
	''' manual-entry pair once a file is found and opened, followed by one pair per accepted data
	''' line. When no file is found or it cannot be opened, an empty list comes back instead,
	''' without the manual entry, and the cause is logged.
	''' </summary>
	Private Function BuildLocationsList() As List(Of dropPair)
		Dim location_file As String = ""
		Dim ThisLine As String = ""
		Dim Parts() As String
		Dim Ver As String
		Dim LineCount As Integer
		Dim Out As New List(Of dropPair)
		If FileExists(FixPath(Scheduler.gExePath & "\Config\locations.csv")) Then
			location_file = FixPath(Scheduler.gExePath & "\Config\locations.csv")
		ElseIf FileExists(FixPath(Scheduler.gExePath & "\Config\us.txt")) Then
			location_file = FixPath(Scheduler.gExePath & "\Config\us.txt")
		ElseIf FileExists(FixPath(Scheduler.gExePath & "\us.txt")) Then
			location_file = FixPath(Scheduler.gExePath & "\us.txt")
		Else
			WriteMon("Error", "Cannot find the locations file in the config folder ""locations.csv"", locations will not be available in setup. ")
			Return Out
		End If

		Dim f As StreamReader
		' Opening is in its own Try so that an open failure returns before the read loop, where f
		' would otherwise be used unopened and closed in the second handler.
		Try
			f = New StreamReader(location_file)
		Catch ex As Exception
			WriteMon("Error", "Cannot open the locations file """ & location_file & """, try re-installing the software.")
			Return Out
		End Try
		Try
			' add manual entry
			Dim dp As New dropPair("(Manually enter Latitude and Longitude)", "(Manually enter Latitude and Longitude)")
			Out.Add(dp)

			' LineCount is an Integer, so it cannot count past 2147483647.
			LineCount = 0
			' An empty version counts as accepted below, so a file with no "version=" line has all
			' its long enough lines read as locations.
			Ver = ""
			Do Until f.EndOfStream
				ThisLine = f.ReadLine
				If Not String.IsNullOrEmpty(ThisLine) Then
					' A line starting with "version=" in any letter case sets the version for the
					' lines after it. For example "Version= 2 " gives Ver "2". The version line
					' itself never becomes a choice.
					If LCase(Left(ThisLine, 8)) = "version=" Then
						Ver = Mid(ThisLine, 9).Trim
					ElseIf (Ver = "1" Or Ver = "2" Or Ver = "") AndAlso ThisLine.Trim.Length > 5 Then
						LineCount = LineCount + 1
						' The shown text is MidString fields 1 and 2 joined by ", ", then fields 3
						' and 4 inside parentheses, giving the form "f1, f2 (f3, f4)". The stored
						' value is the whole untouched line, so the handler gets every field, not
						' just the four shown.
						Dim pair As New dropPair(MidString(ThisLine, 1, ",") & ", " & MidString(ThisLine, 2, ",") & " (" & MidString(ThisLine, 3, ",") & ", " & MidString(ThisLine, 4, ",") & ")", ThisLine)
						Out.Add(pair)
					End If
				End If

			Loop
			' Closing sits in both the normal path and the handler. When a line fails midway, the
			' pairs already added stay in Out and are still returned after the error is logged.
			f.Close()

		Catch ex As Exception
			f.Close()
			WriteMon("Error", "Build locations list: " & ex.Message)
		End Try

		Return Out
	End Function

	''' <summary>
	''' Collects icon set names from the subfolders of html\images\Brightwell. Each folder that
	''' holds a setname.txt file adds one pair whose text and value are both the file's contents.
	''' Errors are swallowed at two levels, so a missing root folder gives an empty list and a bad
	''' subfolder is just skipped.
	''' </summary>
	Private Function BuildIconSetList() As List(Of dropPair)

		Dim dirlist() As String
		Dim filelist() As String
		Dim ret As String

		Dim out As New List(Of dropPair)
		Try
			' GetDirectories returns only the immediate subfolders; deeper folders are never
			' searched.
			dirlist = Directory.GetDirectories(FixPath(Scheduler.gExePath & "\html\images\Brightwell\"))
			For Each d As String In dirlist
				Try
					' GetFileNameWithoutExtension on a folder path yields its last segment minus
					' any dotted suffix. So a folder named "status" or "Status.old" is skipped, in
					' any letter case.
					If Path.GetFileNameWithoutExtension(d).ToLower = "status" Then Continue For
					filelist = Directory.GetFiles(d)
					For Each f As String In filelist
						' This comparison is case-sensitive, so a file named "SetName.txt" is not
						' read.
						If Path.GetFileName(f) = "setname.txt" Then
							' The whole file text is used as is, without trimming, so a trailing
							' line break in setname.txt becomes part of both the text and the
							' value.
							ret = File.ReadAllText(f)
							' Empty files add nothing. Text whose lowercase form equals gIconSet
							' is also left out, so the match succeeds only when gIconSet itself
							' holds lowercase text.
							If ret <> "" And ret.ToLower <> gIconSet Then out.Add(New dropPair(ret, ret))
						End If
					Next
				Catch ex As Exception

				End Try
			Next
		Catch ex As Exception

		End Try
		Return out
	End Function

	''' <summary>
	''' Returns a fixed two-entry list, "10300" first and then "80", with the same string as text
	''' and value.
	''' </summary>
	Private Function BuildMyHomeSeerPortList() As List(Of dropPair)

		Dim out As New List(Of dropPair) From {
			New dropPair("10300", "10300"),
		 New dropPair("80", "80")
		}

		Return out
	End Function

	Private Function BuildIPAddressList() As List(Of dropPair)
		Dim out As New List(Of dropPair)

		' The host's own name is resolved through DNS, so the list reflects what the resolver
		' returns for this machine, not a scan of the network adapters.
		Dim LocalAddress As Net.IPHostEntry = Net.Dns.GetHostEntry(System.Net.Dns.GetHostName)
		For i As Integer = 0 To LocalAddress.AddressList.Length - 1
			' Only entries whose family is InterNetwork (IPv4) and whose text is not empty are
			' kept; IPv6 addresses never appear in the list.
			If LocalAddress.AddressList(i).ToString.Trim Is Nothing Or String.IsNullOrEmpty(LocalAddress.AddressList(i).ToString.Trim) Or LocalAddress.AddressList(i).AddressFamily <> Net.Sockets.AddressFamily.InterNetwork Then Continue For
			Dim d As New dropPair(LocalAddress.AddressList(i).ToString, LocalAddress.AddressList(i).ToString)
			out.Add(d)
		Next
		out.Add(New dropPair("127.0.0.1", "127.0.0.1"))
		' Added last with the same text and value, so this choice is stored as the literal string
		' "(No Binding)".
		out.Add(New dropPair("(No Binding)", "(No Binding)"))

		Return out
	End Function

	''' <summary>
	''' Returns a new, empty list on every call, so the Security drop list on the Network tab
	''' receives no choices from here.
	''' </summary>
	Private Function BuildWIFISecurityList() As List(Of dropPair)
		Return New List(Of dropPair)
	End Function

	''' <summary>
	''' One entry on a setup page: a header, an input control bound to a named setting, or a custom
	''' action. All fields are public and are set only by the two constructors below.
	''' </summary>
	Public Class TabRow
		Public StrTabName As String = ""
		''' <summary>
		''' The section the setting belongs to. Rows use "Settings", "IPBlock" or "Cameras", and the
		''' first two headers leave it empty.
		''' </summary>
		Public StrSection As String = ""
		''' <summary>
		''' The setting name a control reads and writes. It is empty for headers and for the license
		''' row.
		''' </summary>
		Public StrVarName As String = ""
		Public StrLabel As String = ""
		''' <summary>
		''' Decides which kind of control the row becomes; see ControlType for the six kinds.
		''' </summary>
		Public Control As ControlType
		''' <summary>
		''' Width hint for text boxes. Headers, check boxes and drop lists pass 0.
		''' </summary>
		Public TextBoxSize As Integer
		''' <summary>
		''' A handler name kept as a plain string, not as a delegate, so a misspelled name is not
		''' caught when the code is compiled. Several rows can share one name, such as
		''' PostEmailChange.
		''' </summary>
		Public FunctionToCallOnPost As String = ""
		''' <summary>
		''' Choices for DROPLIST rows. Other rows pass Nothing, and a builder may return an empty
		''' list or Nothing.
		''' </summary>
		Public DropListValues As List(Of dropPair)
		''' <summary>
		''' Holds whatever the ninth constructor argument is. Some text box rows pass numbers such
		''' as "50", "14" or "6" here.
		''' </summary>
		Public ToolTip As String = ""
		''' <summary>
		''' Left empty by the nine-argument constructor. Only rows built with the ten-argument form
		''' set it, and all of those pass "hspi_HSTouch.ini".
		''' </summary>
		Public INIFile As String = ""

		''' <summary>
		''' Nine-argument form; every field is copied across except INIFile, which keeps its ""
		''' default.
		''' </summary>
		Public Sub New(p_StrTabName As String, p_StrSection As String, p_StrVarName As String, p_StrLabel As String,
					 p_Control As ControlType, p_text_box_size As Integer, p_function As String, p_droplist_values As List(Of dropPair), p_tooltip As String)
			StrTabName = p_StrTabName
			StrSection = p_StrSection
			StrVarName = p_StrVarName
			StrLabel = p_StrLabel
			Control = p_Control
			TextBoxSize = p_text_box_size
			FunctionToCallOnPost = p_function
			DropListValues = p_droplist_values
			ToolTip = p_tooltip
		End Sub

		''' <summary>
		''' Same as the nine-argument form, plus the INI file name the setting is kept in.
		''' </summary>
		Public Sub New(p_StrTabName As String, p_StrSection As String, p_StrVarName As String, p_StrLabel As String,
				   p_Control As ControlType, p_text_box_size As Integer, p_function As String, p_droplist_values As List(Of dropPair), p_tooltip As String, p_inifile As String)
			StrTabName = p_StrTabName
			StrSection = p_StrSection
			StrVarName = p_StrVarName
			StrLabel = p_StrLabel
			Control = p_Control
			TextBoxSize = p_text_box_size
			FunctionToCallOnPost = p_function
			DropListValues = p_droplist_values
			ToolTip = p_tooltip
			INIFile = p_inifile
		End Sub
	End Class

	Public Class TabLayoutHolder
		''' <summary>
		''' Declared as Object, so code reading an entry must cast it to TabRow to reach its fields.
		''' </summary>
		Public TabLayout() As Object

		Public Sub New()
			With Me
				' Bound 175 gives 176 slots, 0 through 175, and each is assigned exactly once
				' below. Adding a row means raising this bound; otherwise the new assignment
				' throws IndexOutOfRangeException. Rows are grouped by tab in array order General,
				' Voice, E-Mail, Network, Custom, Cameras, Labs, Phone, which is not the order of
				' TabList.
				ReDim .TabLayout(175)

				' Header rows pass width 0, no handler and no choices; the label is the heading
				' text.
				.TabLayout(0) = New TabRow("General", "", "", "License", ControlType.HEADER, 0, "", Nothing, "")
				' A CUSTOM row with no variable name; what it shows is left to the handler named
				' here.
				.TabLayout(1) = New TabRow("General", "Settings", "", "System", ControlType.CUSTOM, 0, "PostHSRegistrationChange", Nothing, "")

				.TabLayout(2) = New TabRow("General", "", "", "Configuration", ControlType.HEADER, 0, "", Nothing, "")
				' The choice list is built right here while the constructor runs, so new .hsd
				' files appear only in holders created afterwards.
				.TabLayout(3) = New TabRow("General", "Settings", "gConfigFilename", "Configuration File", ControlType.DROPLIST, 50, "PostConfigFileChange", GetConfigFileNames, "")

				.TabLayout(4) = New TabRow("General", "Settings", "", "Location (Sunrise/Sunset) Settings", ControlType.HEADER, 0, "", Nothing, "")

				' Gets the empty list from BuildTimeZoneList.
				.TabLayout(5) = New TabRow("General", "Settings", "gLocationTimeZone", "Time Zone", ControlType.DROPLIST, 0, "PostTimeZoneChange", BuildTimeZoneList, "")
				' Each stored value is a whole line from the locations file, or the manual-entry
				' phrase.
				.TabLayout(6) = New TabRow("General", "Settings", "gLocationSelection", "Location", ControlType.DROPLIST, 0, "PostLocationChange", BuildLocationsList, "")
				' Latitude and longitude share the Location row's handler name, so a change to any
				' of the three is posted to PostLocationChange.
				.TabLayout(7) = New TabRow("General", "Settings", "gLatitude", "Latitude", ControlType.TEXTBOX, 6, "PostLocationChange", Nothing, "")
				.TabLayout(8) = New TabRow("General", "Settings", "gLongitude", "Longitude", ControlType.TEXTBOX, 6, "PostLocationChange", Nothing, "")

				.TabLayout(9) = New TabRow("General", "Settings", "", "Other Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(10) = New TabRow("General", "Settings", "gCheckForUpdates", "Check for HS3 Update at Startup", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(11) = New TabRow("General", "Settings", "gLaunchWebStartup", "Launch Web Browser on Startup", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(12) = New TabRow("General", "Settings", "gStartSpeakerClient", "Launch Speaker Client on Startup", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(13) = New TabRow("General", "Settings", "gNoScriptTimeout", "Scripts cannot timeout", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(14) = New TabRow("General", "Settings", "gNewEventDisabled", "New Events are Disabled by Default", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(15) = New TabRow("General", "Settings", "gEnableEventProcessing", "Enable Event Processing", ControlType.CHECKBOX, 0, "", Nothing, "If disabled, events are not processed and automation is halted.")
				.TabLayout(16) = New TabRow("General", "Settings", "gSecurityOffset", "Security Offset +/- (minutes)", ControlType.TEXTBOX, 4, "", Nothing, "")
				.TabLayout(17) = New TabRow("General", "Settings", "gSecurityMode", "Security Offset Enable", ControlType.CHECKBOX, 0, "", Nothing, "If checked, the security offset is added to trigger times.")
				.TabLayout(18) = New TabRow("General", "Settings", "gSWWatchdogEnabled", "HSSentry (Software system monitor)", ControlType.CHECKBOX, 0, "", Nothing, "")
				' Shown text differs from the stored value here: choosing "Fahrenheit" stores
				' "True" and "Celsius" stores "False" into gGlobalTempScaleF.
				Dim temptype As New List(Of dropPair) From {
				 New dropPair("Fahrenheit", "True"),
				 New dropPair("Celsius", "False")
				}
				.TabLayout(19) = New TabRow("General", "Settings", "gGlobalTempScaleF", "Temperature Scale", ControlType.DROPLIST, 0, "PostTempScaleChange", temptype, "")
				.TabLayout(20) = New TabRow("General", "Settings", "gCreateVirtDevicesForCountersTimers", "Create Devices for Counters and Timers", ControlType.CHECKBOX, 0, "", Nothing, "If checked, devices will be created that represent your counters and timers, use for HSTouch display or event triggers.")
				.TabLayout(21) = New TabRow("General", "Settings", "", "Power Failure Recovery Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(22) = New TabRow("General", "Settings", "EnablePowerfail", "Enable event catch-up upon power restoration", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(23) = New TabRow("General", "Settings", "PowerfailHours", "Number of hours to catch-up", ControlType.TEXTBOX, 6, "", Nothing, "")
				.TabLayout(24) = New TabRow("General", "Settings", "PowerfailNoScripts", "Do not allow scripts to run during recovery", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(25) = New TabRow("General", "Settings", "PowerfailDelay", "At startup, delay recovery by # seconds ", ControlType.TEXTBOX, 6, "", Nothing, "")
				.TabLayout(26) = New TabRow("General", "Settings", "", "Log Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(27) = New TabRow("General", "Settings", "gLogEnabled", "Enable Log", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(28) = New TabRow("General", "Settings", "gLogOrderBottom", "Most recent entries at bottom", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(29) = New TabRow("General", "Settings", "gLogShortTime", "Use 24 hour time format in the log display", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(30) = New TabRow("General", "Settings", "gLogSpeech", "Log text-to-speech phrases", ControlType.CHECKBOX, 0, "", Nothing, "")
				' The "50" goes into the tooltip slot, since the ninth argument is ToolTip.
				.TabLayout(31) = New TabRow("General", "Settings", "gLogSizeMB", "Max log size in megabytes (MB) (0=No Pruning)", ControlType.TEXTBOX, 3, "PostLogSize", Nothing, "50")
				.TabLayout(32) = New TabRow("General", "Settings", "gLogDaysToKeep", "Max number of days of log entries to keep", ControlType.TEXTBOX, 3, "PostLogDays", Nothing, "14")
				' First row to use the ten-argument constructor. This setting is kept in
				' hspi_HSTouch.ini rather than with the other General rows.
				.TabLayout(33) = New TabRow("General", "Settings", "gDebugHSTouch", "Detailed HSTouch logging", ControlType.CHECKBOX, 0, "", Nothing, "", "hspi_HSTouch.ini")

				.TabLayout(34) = New TabRow("General", "Settings", "", "Energy Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(35) = New TabRow("General", "Settings", "gEnableEnergy", "Enable Energy Logging and Graphing", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(36) = New TabRow("General", "Settings", "gEnergySizeMB", "Max size in megabytes (MB) for the Energy Database", ControlType.TEXTBOX, 3, "PostEnergySize", Nothing, "50")
				.TabLayout(37) = New TabRow("General", "Settings", "gEnergyRatekwh", "Default Energy Rate (cost per KWH)", ControlType.TEXTBOX, 3, "", Nothing, "6")
				' A CUSTOM row whose action is named EnergyReset. Its tooltip text says a restart
				' is needed after a change.
				.TabLayout(38) = New TabRow("General", "Settings", "gEnergyReset", "Reset Energy Data", ControlType.CUSTOM, 0, "EnergyReset", Nothing, "If changed, the application or system needs to be restarted")

				' Every Voice row after this header is a width-50 text box with no handler.
				.TabLayout(39) = New TabRow("Voice", "Settings", "", "Voice Recognition Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(40) = New TabRow("Voice", "Settings", "gVerifyAllCommands", "Confirm voice commands containing ""All""", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(41) = New TabRow("Voice", "Settings", "gVerifyDateTimeCommands", "Confirm ""In"" and ""On"" voice commands even if the device confirmation is turned off", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(42) = New TabRow("Voice", "Settings", "gDeviceVRInConfirm", "Future ""in""/""at"" device voice command confirmation:", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(43) = New TabRow("Voice", "Settings", "gDeviceVRConfirm", "Other Device voice command confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(44) = New TabRow("Voice", "Settings", "gEventInVRConfirm", "Future ""in""/""at"" event voice command confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(45) = New TabRow("Voice", "Settings", "gEventVRConfirm", "Other Event voice command confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(46) = New TabRow("Voice", "Settings", "gEventInNameConfirm", "Future ""in""/""at"" event name voice command confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(47) = New TabRow("Voice", "Settings", "gEventNameConfirm", "Other Event name voice command confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(48) = New TabRow("Voice", "Settings", "gRemindInVRConfirm", "Reminder voice ""in""/""at"" confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(49) = New TabRow("Voice", "Settings", "gRemindVRConfirm", "Other Reminder voice command confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(50) = New TabRow("Voice", "Settings", "gRemoveDelayDeviceConfirm", "Remove delayed device action voice confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(51) = New TabRow("Voice", "Settings", "gRemoveDelayEventConfirm", "Remove delayed event action voice confirmation", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(52) = New TabRow("Voice", "Settings", "gRemoveDelayDeviceEx", "Remove delayed device action voice command execution", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(53) = New TabRow("Voice", "Settings", "gRemoveDelayEventEx", "Remove delayed event action voice command execution", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(54) = New TabRow("Voice", "Settings", "gDeviceVRInEx", "Device ""in""/""at"" voice command execution phrase", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(55) = New TabRow("Voice", "Settings", "gDeviceVREx", "Other Device voice command execution phrase", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(56) = New TabRow("Voice", "Settings", "gEventInVREx", "Event ""in""/""at"" voice command execution phrase", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(57) = New TabRow("Voice", "Settings", "gEventVREx", "Other event voice command execution phrase", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(58) = New TabRow("Voice", "Settings", "gEventInNameEx", "Event Name ""in""/""at"" voice command execution phrase", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(59) = New TabRow("Voice", "Settings", "gEventNameEx", "Other Event Name voice command execution phrase", ControlType.TEXTBOX, 50, "", Nothing, "")
				.TabLayout(60) = New TabRow("Voice", "Settings", "gRemindEx", "Reminder voice command execution phrase", ControlType.TEXTBOX, 50, "", Nothing, "")

				.TabLayout(61) = New TabRow("E-Mail", "Settings", "", "E-Mail Settings General", ControlType.HEADER, 0, "", Nothing, "")
				' Every E-Mail input row names PostEmailChange, so a change to any mail field goes
				' to that one handler.
				.TabLayout(62) = New TabRow("E-Mail", "Settings", "gEmailUseGmail", "Use Gmail", ControlType.CHECKBOX, 0, "PostEmailChange", Nothing, "")
				.TabLayout(63) = New TabRow("E-Mail", "Settings", "gGmailUser", "Gmail Username", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(64) = New TabRow("E-Mail", "Settings", "gGmailPass", "Gmail Password", ControlType.TEXTBOXPASSWORD, 20, "PostEmailChange", Nothing, "")
				' This header also names PostEmailChange, unlike the other E-Mail headers, which
				' pass "".
				.TabLayout(65) = New TabRow("E-Mail", "Settings", "", "E-Mail Settings Sending", ControlType.HEADER, 0, "PostEmailChange", Nothing, "")
				.TabLayout(66) = New TabRow("E-Mail", "Settings", "gSMTPServer", "SMTP Server", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(67) = New TabRow("E-Mail", "Settings", "gSMTPPortNumber", "SMTP Server Port (default=25)", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(68) = New TabRow("E-Mail", "Settings", "gSMTPUserName", "SMTP Username", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(69) = New TabRow("E-Mail", "Settings", "gSMTPPassword", "SMTP Password", ControlType.TEXTBOXPASSWORD, 20, "PostEmailChange", Nothing, "")
				.TabLayout(70) = New TabRow("E-Mail", "Settings", "gSMTPDomain", "Mail Domain (enter if your username does not include @domain part)", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(71) = New TabRow("E-Mail", "Settings", "gSMTPFrom", "Default From address", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(72) = New TabRow("E-Mail", "Settings", "gSMTPUseSSL", "Use SSL", ControlType.CHECKBOX, 0, "PostEmailChange", Nothing, "")
				.TabLayout(73) = New TabRow("E-Mail", "Settings", "gSMTPTo", "Default ""TO"" E-Mail address", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(74) = New TabRow("E-Mail", "Settings", "gSMTPDefSubj", "Default E-Mail Subject", ControlType.TEXTBOX, 40, "PostEmailChange", Nothing, "")
				.TabLayout(75) = New TabRow("E-Mail", "Settings", "gSMTPDefMess", "Default E-Mail Message", ControlType.TEXTBOX, 40, "PostEmailChange", Nothing, "")
				.TabLayout(76) = New TabRow("E-Mail", "Settings", "", "E-Mail Settings Receiving", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(77) = New TabRow("E-Mail", "Settings", "gPOPCheckForMail", "Check E-Mail", ControlType.CHECKBOX, 0, "PostEmailChange", Nothing, "")
				.TabLayout(78) = New TabRow("E-Mail", "Settings", "gPOPCheckTime", "Check Frequency (minutes)", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(79) = New TabRow("E-Mail", "Settings", "gPOPServer", "Receiving Server (POP)", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(80) = New TabRow("E-Mail", "Settings", "gPOPUseSSL", "Use SSL", ControlType.CHECKBOX, 0, "PostEmailChange", Nothing, "")
				.TabLayout(81) = New TabRow("E-Mail", "Settings", "gPOPPort", "Server Port (default=110)", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(82) = New TabRow("E-Mail", "Settings", "gPOPUsername", "POP Username", ControlType.TEXTBOX, 20, "PostEmailChange", Nothing, "")
				.TabLayout(83) = New TabRow("E-Mail", "Settings", "gPOPPassword", "POP Password", ControlType.TEXTBOXPASSWORD, 20, "PostEmailChange", Nothing, "")

				.TabLayout(84) = New TabRow("Network", "Settings", "", "Ethernet Settings", ControlType.HEADER, 0, "", Nothing, "")
				' Ethernet rows all name PostEthernetSettingsChange, and the WIFI rows below all
				' name PostWIFISettingsChange, keeping the two adapters' changes apart.
				.TabLayout(85) = New TabRow("Network", "Settings", "gEthDHCP", "Enable DHCP (Automatically assign IP address)", ControlType.CHECKBOX, 0, "PostEthernetSettingsChange", Nothing, "")
				.TabLayout(86) = New TabRow("Network", "Settings", "gIPAddress", "Static IP Address", ControlType.TEXTBOX, 20, "PostEthernetSettingsChange", Nothing, "")
				.TabLayout(87) = New TabRow("Network", "Settings", "gIPSubnetMask", "Subnet Mask", ControlType.TEXTBOX, 20, "PostEthernetSettingsChange", Nothing, "")
				.TabLayout(88) = New TabRow("Network", "Settings", "gIPGateway", "Gateway IP Address", ControlType.TEXTBOX, 20, "PostEthernetSettingsChange", Nothing, "")
				.TabLayout(89) = New TabRow("Network", "Settings", "gIPDNS", "DNS (NameServer) IP Address", ControlType.TEXTBOX, 20, "PostEthernetSettingsChange", Nothing, "")
				.TabLayout(90) = New TabRow("Network", "Settings", "", "WIFI Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(91) = New TabRow("Network", "Settings", "gWIFISSID", "Name (SSID)", ControlType.TEXTBOX, 20, "PostWIFISettingsChange", Nothing, "")
				' Gets the empty list from BuildWIFISecurityList.
				.TabLayout(92) = New TabRow("Network", "Settings", "gWIFISecurity", "Security", ControlType.DROPLIST, 0, "PostWIFISettingsChange", BuildWIFISecurityList, "")
				.TabLayout(93) = New TabRow("Network", "Settings", "gWIFIPhrase", "Passphrase", ControlType.TEXTBOXPASSWORD, 20, "PostWIFISettingsChange", Nothing, "")
				.TabLayout(94) = New TabRow("Network", "Settings", "gWIFIDHCP", "Enable DHCP (Automatically assign IP address)", ControlType.CHECKBOX, 0, "PostWIFISettingsChange", Nothing, "")
				.TabLayout(95) = New TabRow("Network", "Settings", "gWIFIIPAddress", "Static IP Address", ControlType.TEXTBOX, 20, "PostWIFISettingsChange", Nothing, "")
				.TabLayout(96) = New TabRow("Network", "Settings", "gWIFIIPSubnetMask", "Subnet Mask", ControlType.TEXTBOX, 20, "PostWIFISettingsChange", Nothing, "")
				.TabLayout(97) = New TabRow("Network", "Settings", "gWIFIIPGateway", "Gateway IP Address", ControlType.TEXTBOX, 20, "PostWIFISettingsChange", Nothing, "")
				.TabLayout(98) = New TabRow("Network", "Settings", "gWIFIIPDNS", "DNS IP Address", ControlType.TEXTBOX, 20, "PostWIFISettingsChange", Nothing, "")
				.TabLayout(99) = New TabRow("Network", "Settings", "", "Web Server Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(100) = New TabRow("Network", "Settings", "gWebSvrEnabled", "Enable Server for Remote Access", ControlType.CHECKBOX, 0, "", Nothing, "If checked will only allow connections from Brightwell system IP address.")
				.TabLayout(101) = New TabRow("Network", "Settings", "gAllowBrowserImageCaching", "Allow Web Browsers to Cache Images", ControlType.CHECKBOX, 0, "", Nothing, "If enabled, images are cached in the browser. Note that some plugins may not update their status properly if this is enabled.")

				' The port row and the UPNP, SSL and bind rows all name PostWebServerChanged.
				.TabLayout(102) = New TabRow("Network", "Settings", "gWebSvrPort", "Server Port (80=default)", ControlType.TEXTBOX, 20, "PostWebServerChanged", Nothing, "")
				.TabLayout(103) = New TabRow("Network", "Settings", "gWebSvrLogErrorsEnabled", "Log Server Errors", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(104) = New TabRow("Network", "Settings", "gInactivityLogin", "Inactivity Logout", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(105) = New TabRow("Network", "Settings", "gWebSvrLogLoginsEnabled", "Log Remote Logins", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(106) = New TabRow("Network", "Settings", "gLogLocalLogins", "Log Local Logins", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(107) = New TabRow("Network", "Settings", "gNoPW192", "No Password Required for Local/Same Network Login (Web Browser/HSTouch)", ControlType.CHECKBOX, 0, "PostNoPass", Nothing, "")
				.TabLayout(108) = New TabRow("Network", "Settings", "gWebSubnets", "Additional Local Subnets, Comma Separated", ControlType.TEXTBOX, 40, "", Nothing, "")
				.TabLayout(109) = New TabRow("Network", "Settings", "gUPNPDiscoverEnabled", "System is Discoverable Using UPNP", ControlType.CHECKBOX, 0, "PostWebServerChanged", Nothing, "")

				' These four rows use section "IPBlock" rather than "Settings" and have no header
				' of their own, so they follow the web server rows directly.
				.TabLayout(110) = New TabRow("Network", "IPBlock", "IPBlock_Enabled", "Enable IP Hack Blocking", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(111) = New TabRow("Network", "IPBlock", "IPBlock_BlockTimeMinutes", "Time to block triggered IP addresses (minutes)", ControlType.TEXTBOX, 6, "", Nothing, "")
				.TabLayout(112) = New TabRow("Network", "IPBlock", "IPBlock_Failures", "Invalid access 'hits' before block imposed", ControlType.TEXTBOX, 6, "", Nothing, "")
				.TabLayout(113) = New TabRow("Network", "IPBlock", "IPBlock_Fail_IntervalSeconds", "Time between 'hits' to count toward block being imposed (seconds)", ControlType.TEXTBOX, 6, "", Nothing, "")

				.TabLayout(114) = New TabRow("Network", "Settings", "gPageViews", "Page Views", ControlType.TEXTBOX, 20, "", Nothing, "")
				' The label includes the text returned by Scheduler.AddLink, evaluated once while
				' the constructor runs.
				.TabLayout(115) = New TabRow("Network", "Settings", "", "MyHS Remote Access Settings " & Scheduler.AddLink("https://shop.brightwell.example/pages/myhs-free-remote-access-service", "More Info", Nothing, 0, 0, "", "_blank"), ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(116) = New TabRow("Network", "Settings", "gMyHomeSeerEnabled", "Enable remote access through MyHS service", ControlType.CHECKBOX, 0, "PostMyHomeSeerChanged", Nothing, "")
				.TabLayout(117) = New TabRow("Network", "Settings", "gMyHSAutoCreateHSTouchUsers", "Automatically create HSTouch users authenticated through MyHS", ControlType.CHECKBOX, 0, "", Nothing, "If checked, HSTouch users are automatically created when they are added to MyHS through the MyHS portal")

				.TabLayout(118) = New TabRow("Network", "Settings", "", "Remote Control Settings", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(119) = New TabRow("Network", "Settings", "gAllowJSONRequests", "Enable control using JSON", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(120) = New TabRow("Network", "Settings", "gEnableASCIIPort", "Enable control using ASCII commands", ControlType.CHECKBOX, 0, "PostASCIIEnabledChanged", Nothing, "")
				.TabLayout(121) = New TabRow("Network", "Settings", "gASCIIPort", "Control port (default is 11000)", ControlType.TEXTBOX, 6, "", Nothing, "")
				.TabLayout(122) = New TabRow("Network", "Settings", "", "HSTouch Settings", ControlType.HEADER, 0, "", Nothing, "")
				' These HSTouch rows pass the HSTouch INI name, so they are kept in that file
				' rather than with the main settings.
				.TabLayout(123) = New TabRow("Network", "Settings", "gHSTouchEnabled", "Enable HSTouch", ControlType.CHECKBOX, 0, "PostHSTouchEnabledChanged", Nothing, "If enabled, HSTouch client applications can connect", "hspi_HSTouch.ini")
				.TabLayout(124) = New TabRow("Network", "Settings", "screenpasscode", "Default passcode for protected screens", ControlType.TEXTBOX, 20, "", Nothing, "", "hspi_HSTouch.ini")
				.TabLayout(125) = New TabRow("Network", "Settings", "speakeruser", "Speaker Username", ControlType.TEXTBOX, 20, "", Nothing, "", "hspi_HSTouch.ini")
				.TabLayout(126) = New TabRow("Network", "Settings", "speakerpass", "Speaker Password", ControlType.TEXTBOXPASSWORD, 20, "", Nothing, "", "hspi_HSTouch.ini")
				.TabLayout(127) = New TabRow("Network", "Settings", "weatherapikey", "Weather API key", ControlType.TEXTBOX, 20, "", Nothing, "", "hspi_HSTouch.ini")

				.TabLayout(128) = New TabRow("Network", "Settings", "", "Speaker Clients", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(129) = New TabRow("Network", "Settings", "gSpeechPort", "Speaker Client network port (default is 10401)", ControlType.TEXTBOX, 6, "", Nothing, "")
				.TabLayout(130) = New TabRow("Network", "Settings", "gDefaultSpeakerClients", "Default clients to speak to, comma separated list, blank=all clients", ControlType.TEXTBOX, 40, "", Nothing, "Example: Brightwell:Default,Kitchen:*")

				.TabLayout(131) = New TabRow("Custom", "Settings", "", "Web Site Settings", ControlType.HEADER, 0, "", Nothing, "")

				' Icon set choices come from the folder scan in BuildIconSetList.
				.TabLayout(132) = New TabRow("Custom", "Settings", "gIconSet", "Status Icon Set", ControlType.DROPLIST, 0, "PostIconSetChanged", BuildIconSetList, "")

				.TabLayout(133) = New TabRow("Custom", "Settings", "gWebPageTitle", "Home Page Title", ControlType.TEXTBOX, 20, "PostHomePageTitleChanged", Nothing, "")
				.TabLayout(134) = New TabRow("Custom", "Settings", "gCustomPageDesc1", "Custom Page 1 Title", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(135) = New TabRow("Custom", "Settings", "gCustomPageFile1", "Custom Page 1 URL", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(136) = New TabRow("Custom", "Settings", "gCustomPageDesc2", "Custom Page 2 Title", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(137) = New TabRow("Custom", "Settings", "gCustomPageFile2", "Custom Page 2 URL", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(138) = New TabRow("Custom", "Settings", "gCustomPageDesc3", "Custom Page 3 Title", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(139) = New TabRow("Custom", "Settings", "gCustomPageFile3", "Custom Page 3 URL", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(140) = New TabRow("Custom", "Settings", "gCustomPageDesc4", "Custom Page 4 Title", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(141) = New TabRow("Custom", "Settings", "gCustomPageFile4", "Custom Page 4 URL", ControlType.TEXTBOX, 20, "", Nothing, "")
				.TabLayout(142) = New TabRow("Custom", "Settings", "BODY_OnLoad", "Body OnLoad Script", ControlType.TEXTBOX, 20, "", Nothing, "")

				.TabLayout(143) = New TabRow("Custom", "Settings", "gStartWithCustom", "Use Custom Page 1 as Home Page", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(144) = New TabRow("Custom", "Settings", "gCustomPassword", "Require a Password for Custom Page 1", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(145) = New TabRow("Custom", "Settings", "gEnableDeviceStatusPage", "Enable Device Status Control Page", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(146) = New TabRow("Custom", "Settings", "gColShowDeviceImage", "Show Device Image Column on Device Management Page", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(147) = New TabRow("Custom", "Settings", "gColLastChange", "Show Last Change Column on Device Management Page", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(148) = New TabRow("Custom", "Settings", "gColCode", "Show Device Address/Code Column on Device Management Page", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(149) = New TabRow("Custom", "Settings", "gColType", "Show Device Type Column on Device Management Page", ControlType.CHECKBOX, 0, "", Nothing, "")
				.TabLayout(150) = New TabRow("Custom", "Settings", "gEnableDeviceRefColumn", "Show Device Reference Number on Device Management Page (for developers)", ControlType.CHECKBOX, 0, "", Nothing, "")

				.TabLayout(151) = New TabRow("Custom", "Settings", "", "Device Location Display Options", ControlType.HEADER, 0, "", Nothing, "")

				' All five location display rows name PostLocation2EnableChange, including the two
				' label text boxes.
				.TabLayout(152) = New TabRow("Custom", "Settings", "gLocLabel", "Location 1 Label", ControlType.TEXTBOX, 20, "PostLocation2EnableChange", Nothing, "")
				.TabLayout(153) = New TabRow("Custom", "Settings", "bUseLocation2", "Use Location 2", ControlType.CHECKBOX, 0, "PostLocation2EnableChange", Nothing, "")
				.TabLayout(154) = New TabRow("Custom", "Settings", "gLocLabel2", "Location 2 Label", ControlType.TEXTBOX, 20, "PostLocation2EnableChange", Nothing, "")
				.TabLayout(155) = New TabRow("Custom", "Settings", "bLocationFirst", "Display Location 1 First", ControlType.CHECKBOX, 0, "PostLocation2EnableChange", Nothing, "")
				.TabLayout(156) = New TabRow("Custom", "Settings", "bUseLocDrillDown", "Filter Display by Location", ControlType.CHECKBOX, 0, "PostLocation2EnableChange", Nothing, "If checked devices matching both location 1 and location 2 are displayed, if unchecked devices matching location 1 or location 2 are displayed.")

				.TabLayout(157) = New TabRow("Custom", "Settings", "", "Startup", ControlType.HEADER, 0, "", Nothing, "")


				.TabLayout(158) = New TabRow("Custom", "Settings", "gStartupScript", "Startup Script", ControlType.TEXTBOX, 20, "", Nothing, "")

				.TabLayout(159) = New TabRow("Custom", "Settings", "gShutdownScript", "Shutdown Script", ControlType.TEXTBOX, 20, "", Nothing, "")

				' The Cameras header and the discover row carry the HSTouch INI name. The two
				' resolution rows use section "Cameras" and no INI name.
				.TabLayout(160) = New TabRow("Cameras", "Settings", "", "Cameras", ControlType.HEADER, 0, "", Nothing, "", "hspi_HSTouch.ini")
				.TabLayout(161) = New TabRow("Cameras", "Settings", "gFoscamDiscover", "Auto Discover Foscam and Amcrest Cameras", ControlType.CHECKBOX, 0, "", Nothing, "", "hspi_HSTouch.ini")
				.TabLayout(162) = New TabRow("Cameras", "Cameras", "hres", "Horizontal Resolution", ControlType.TEXTBOX, 20, "", Nothing, "For H264 Streaming")
				.TabLayout(163) = New TabRow("Cameras", "Cameras", "vres", "Vertical Resolution", ControlType.TEXTBOX, 20, "", Nothing, "For H264 Streaming")

				.TabLayout(164) = New TabRow("Labs", "Settings", "", "Brightwell Labs", ControlType.HEADER, 0, "", Nothing, "")
				.TabLayout(165) = New TabRow("Labs", "Settings", "gUseNormalLogFolder", "Log is Persistent (saved to Data folder)", ControlType.CHECKBOX, 0, "PostLogLocationChange", Nothing, "")
				' The export and import rows are both CUSTOM and name the same ExportImportEvents
				' handler; they differ only by variable name and label.
				.TabLayout(166) = New TabRow("Labs", "Settings", "gSaveEventsJSON", "Export events to JSON (to file localhost/events.json)", ControlType.CUSTOM, 0, "ExportImportEvents", Nothing, "Exports events to JSON, only portions of the events are exported!")
				.TabLayout(167) = New TabRow("Labs", "Settings", "gLoadEventsJSON", "Import events from JSON (from file html/events.json)(CURRENT EVENTS ARE DELETED!)", ControlType.CUSTOM, 0, "ExportImportEvents", Nothing, "Imports events from JSON, any existing events are deleted!")
				.TabLayout(168) = New TabRow("Labs", "Settings", "gWebSvrSSLEnabled", "Enable SSL Secure Server", ControlType.CHECKBOX, 0, "PostWebServerChanged", Nothing, "")
				.TabLayout(169) = New TabRow("Labs", "Settings", "gWebSvrSSLPort", "SSL Server Port", ControlType.TEXTBOX, 6, "PostWebServerChanged", Nothing, "")
				.TabLayout(170) = New TabRow("Labs", "Settings", "gCertPW", "SSL Server Certificate Password", ControlType.TEXTBOXPASSWORD, 20, "", Nothing, "")
				' Built from a live DNS lookup while the constructor runs, so an error there stops
				' construction of the holder.
				.TabLayout(171) = New TabRow("Labs", "Settings", "gServerAddressBind", "Bind Server to IP Address", ControlType.DROPLIST, 0, "PostWebServerChanged", BuildIPAddressList, "If system has multiple network adapters use this to bind the web server to an adapter.")
				.TabLayout(172) = New TabRow("Labs", "Settings", "gStartPluginsInBackground", "Load plug-ins in the background on startup", ControlType.CHECKBOX, 0, "", Nothing, "If checked, application will start up faster and plugins will load in the background.")

				.TabLayout(173) = New TabRow("Labs", "Settings", "gUseFindService", "Use find.brightwell.example to find your Brightwell system", ControlType.CHECKBOX, 0, "", Nothing, "If checked, Brightwell will register its WAN IP with find.brightwell.example. If unchecked, IP will not be registered and WAN IP will not be obtained.")
				.TabLayout(174) = New TabRow("Labs", "Settings", "gParenChildFix", "Fix Parent/Child Relationship", ControlType.CUSTOM, 0, "FixParentChild", Nothing, "Attempt to fix the parent/child relationships, cannot be undone, backup first!")

				' Last slot, index 175, matching the ReDim bound above.
				.TabLayout(175) = New TabRow("Phone", "Settings", "gPhoneEnabled", "HSPhone Enabled", ControlType.CHECKBOX, 0, "PostPhoneEnableChange", Nothing, "Do not check unless you have a Way2Call phone adapter installed.")

			End With

		End Sub

	End Class


	''' <summary>
	''' Members start at 1, so a ControlType variable left at its default value of 0 matches none of
	''' them. Both TabRow constructors always set Control, so rows made through them get a named
	''' kind.
	''' </summary>
	Public Enum ControlType
		CHECKBOX = 1
		TEXTBOX = 2
		DROPLIST = 3
		''' <summary>
		''' Label-only rows that group the settings under them. They carry width 0 and no choices.
		''' </summary>
		HEADER = 4
		''' <summary>
		''' Used for every password and passphrase row, so those fields are set apart from plain
		''' text boxes.
		''' </summary>
		TEXTBOXPASSWORD = 5
		''' <summary>
		''' Marks rows whose content or action is left to their named handler, such as EnergyReset,
		''' ExportImportEvents and FixParentChild.
		''' </summary>
		CUSTOM = 6
	End Enum


End Module
End Namespace
