Imports Scheduler

Namespace SyvoNia

Class clsLogging

#Region "Variables"

	Private mvarMaxLen As Integer			'Approximate maximum length of log before truncatiing
	Private mvarCurLen As Integer			'Current approximate length of log
	Private mvarRecount As Integer			'Tells clsLogging when to recount the log string length to avoid number drift
	Private mvarCulture As Globalization.CultureInfo	'Current culture, for managing the Log Time Format
	Private mvarSeparator As String = "~!~"	'Separator used to separate items in the log output
	Private colLog_Real As Queue				'Collection that holds the actual log entries
	Private colLog As Queue						'Synchronized wrapper class to access the log queue object
	Private colLogAdd_Real As Queue				'Collection that holds the actual log entries
	Private colLogAdd As Queue					'Synchronized wrapper class to access the log add queue object
	Dim LogTimeFormat As String = "HH:mm:ss.fff"
	Public KeyPairs As SortedList		'sorted list that contains all filters and their colors
	Private CheckLenThread As Threading.Thread		'thread that handles removing old entries from the log if it gets too large
	Private CheckLenLock As New Object				'Ensures only one thread runs CheckLen_Work at a time
	Friend ShuttingDown As Boolean = False			'Becomes true when HomeSeer is shutting down, tells the logging delete thread to shut down

	Private colLogHist As List(Of AlvoTra.LogDatabase.clsAddLog) 'Collection of log entries to write to db

#End Region

	''' <summary>
	''' Clear all of the log display filters
	''' </summary>
	Public Sub ClearFilter()

		' The default view starts when this run of the application began, so older database
		' entries stay hidden until the filter is changed.
		Log_Date_Start = SC_Main.AppStartDateTime ' Date, DateTime.MinValue = no filter
		Log_Date_End = DateTime.MaxValue
		Log_Time_Start_HR = SC_Main.AppStartDateTime.Hour
		Log_Time_End_HR = 23 ' No Filter
		Log_Time_Start_MN = SC_Main.AppStartDateTime.Minute
		Log_Time_End_MN = 59 ' No Filter
		Log_Priority = 0 ' 0 = no filter
		Log_Show_NoPri = True ' default true - Show Log Entries Without a Priority (Priority of 0)
		Log_Type = "" ' "" = no filter
		Log_ErrorCode = 0 '0 = no filter
		Log_ErrorCode_ShowAll = False
		Log_From = "" ' "" = no filter
		Log_Entry_Text = "" '"" = no filter
		Log_Entry_Regex = False
		Log_Page_Filtered_Start_Index = 0
		GetLogHTML_LastID = 0
		Log_Page_Index = 0
		Log_Page_Start_Col = New SortedList

	End Sub

	Public Property Separator() As String
		Get
			Return mvarSeparator
		End Get
		Set(ByVal Value As String)
			' Nothing is stored as "", and GetLog then joins the fields directly.
			If Value Is Nothing Then Value = "" ' strip out possible Nulls
			mvarSeparator = Value
		End Set
	End Property

#Region "Log Entries"

	Sub New(iLen As Integer)

		mvarCulture = System.Threading.Thread.CurrentThread.CurrentCulture
		ClearFilter()

		' LogTimeFormat is built from the culture's short time pattern, forced to 24-hour with
		' seconds and no AM/PM marker. For "h:mm tt" with ":" as separator this gives "HH:mm tt",
		' then "HH:mm", then "HH:mm:ss". A pattern already using "H" keeps it, so "H:mm" becomes
		' "H:mm:ss".
		Dim strShortTime As String = mvarCulture.DateTimeFormat.ShortTimePattern
		Dim strTimeSep As String = mvarCulture.DateTimeFormat.TimeSeparator

		If (strShortTime.Contains("h")) And (Not (strShortTime.Contains("hh"))) Then
			strShortTime = strShortTime.Replace("h", "HH")
		End If
		If (strShortTime.Contains("hh")) Then strShortTime = strShortTime.Replace("hh", "HH")
		' " tt" is removed first so no trailing space is left. The next line removes a marker not
		' preceded by a space.
		If (strShortTime.Contains("tt")) Then strShortTime = strShortTime.Replace(" tt", "")
		If (strShortTime.Contains("tt")) Then strShortTime = strShortTime.Replace("tt", "")
		If (Not (strShortTime.Contains("mm"))) Then strShortTime = strShortTime.Replace("m", "mm")
		If (strShortTime.Contains("s")) And (Not (strShortTime.Contains("ss"))) Then
			strShortTime = strShortTime.Replace("s", "ss")
		End If
		If (Not (strShortTime.Contains("ss"))) Then
			strShortTime = strShortTime.Replace("mm", "mm" & strTimeSep & "ss")
		End If
		LogTimeFormat = strShortTime

		colLog_Real = New Queue
		colLog = Queue.Synchronized(colLog_Real)
		colLogAdd_Real = New Queue
		colLogAdd = Queue.Synchronized(colLogAdd_Real)

		KeyPairs = New SortedList
		LoadKeys()

		' The maximum is clamped to 100..199999999, measured in LogLength units.
		If iLen < 100 Then iLen = 100
		If iLen > 199999999 Then iLen = 199999999
		mvarMaxLen = iLen

		' Starts the background trimming thread. A failure to start is swallowed.
		Try
			CheckLen()
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	'''Updates the length value in the log delete queue and removes log entries older than the MaxLen
	'''</summary>
	'''<remarks></remarks>
	Friend Sub ShutdownLogging()
		Try
			' The flag makes the worker run the work on every pass from now on. The direct call
			' flushes pending entries to the database on the calling thread without waiting for
			' the next poll.
			ShuttingDown = True
			SyncLock CheckLenLock
				CheckLen_Work()
			End SyncLock
		Catch ex As Exception

		End Try
	End Sub

	Private Sub LoadKeys()
		Dim CP As clsLogging.ColorPair	'colorpair object for adding to the keys collection

		If KeyPairs IsNot Nothing Then
			KeyPairs.Clear()
		Else
			KeyPairs = New SortedList
		End If

		Dim num As Integer = 0	'Colorpair index
		Dim val As String = ""	'Color pair index, left zero filled to three digits

		' loop until we run out of color pairs and add them to the keypairs collection
		Try
			' Pairs are read as 001, 002, and so on. Loading stops at the first index whose filter
			' is missing ("!XxX!"), so a gap hides every later pair.
			Do
				num += 1
				val = num.ToString("000")
				' An error on reading the settings will throw us out of this loop
				CP = New ColorPair
				Try
					CP.Filter = GetConfigSetting("HomeSeer", "LogColorPairs", val & "_Filter", "!XxX!")
				Catch e As Exception
					CP.Filter = "!XxX!"
				End Try
				If CP.Filter = "!XxX!" Then Exit Do

				Try
					CP.ColorStyle = GetConfigSetting("HomeSeer", "LogColorPairs", val & "_Color", "!XxX!")
				Catch e As Exception
					CP.ColorStyle = "#000000"
				End Try
				' A missing colour falls back to black instead of dropping the pair.
				If CP.ColorStyle = "!XxX!" Then CP.ColorStyle = "#000000"

				Try
					' The "K" prefix with three-digit padding keeps SortedList order equal to
					' numeric order for indexes up to 999, and ApplyFilters depends on that order.
					KeyPairs.Add("K" & val, CP)
				Catch e As Exception
				End Try
			Loop

		Catch ex As Exception
			WriteMon("Error", "Exception loading LOG color preferances (" & Erl().ToString() & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Sub

	Public Sub SaveKeys()
		Try

			' The section is cleared first so pairs removed from KeyPairs do not survive in the
			' file. With no pairs the section is left empty.
			gSettingsINI.ClearSection("LogColorPairs")

			If KeyPairs Is Nothing Then KeyPairs = New SortedList
			If KeyPairs.Count = 0 Then Exit Sub

			Dim CP As clsLogging.ColorPair	'colorpair object for adding to the keys collection
			Dim val As Integer = 0

			Dim num As Integer = 0	'index of color pair being written
			Dim valstr As String = ""	'num, left filled with zeros to three digits

			For Num = 0 To KeyPairs.Count - 1
				CP = KeyPairs.GetByIndex(Num)
				If CP Is Nothing Then Continue For
				If String.IsNullOrEmpty(CP.Filter) Then Continue For
				' Numbering restarts at 001 and skips pairs with no filter, so the saved indexes
				' have no gaps and LoadKeys reads all of them.
				val += 1
				valstr = val.ToString("000")
				If String.IsNullOrEmpty(CP.ColorStyle) Then CP.ColorStyle = "#000000"
				SaveConfigSetting("HomeSeer", "LogColorPairs", valstr & "_Filter", CP.Filter, False, "")
				SaveConfigSetting("HomeSeer", "LogColorPairs", valstr & "_Color", CP.ColorStyle, False, "")
			Next
		Catch ex As Exception
			WriteMon("Error", "Saving log colors settings to settings.ini file: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Sub

	''' <summary>
	'''Ensures that assorted characters can be put into the log without breaking the HTML of the event log page
	'''</summary>
	'''<param name="sIN">Passes in the log entry to be checked for illegal (ASCII) characters</param>
	'''<returns>String with none-ASCII characters are converted to hex ( ie {0x0d} ) or entirely removed if an
	'''associated entity can not be determined.
	'''</returns>
	'''<remarks></remarks>
	Private Function CheckEntryText(ByVal sIN As String) As String
		If sIN Is Nothing Then Return ""
		' Whitespace-only input is returned as is.
		If String.IsNullOrEmpty(sIN.Trim) Then
			Return sIN
		End If

		Dim foundError As Boolean = False
		Dim trunc As Boolean = False
		Dim sWork As String
		Dim val As Integer
		Dim strResults As New Text.StringBuilder
		Dim strStart As String = ""
		Dim InRegion As Boolean = False

		' Control characters and < > ; are written as hex, and a run of them shares one brace
		' group. "a<>b" becomes "a{0x3C3E}b", and a tab becomes "{0x9}" because Hex does not pad.
		For idx As Integer = 0 To sIN.Length - 1
			sWork = sIN.Substring(idx, 1)
			foundError = False
			val = Asc(sWork)
			'valid characters for log entries (taken from http://www.asciitable.com/)
			If (val < 32) Or (val = 60) Or (val = 62) Or (val = 59) Then
				foundError = True
				'Invalid Character Replaced with Binary Value
				If InRegion Then
					sWork = Hex(val)
				Else
					sWork = "{0x" & Hex(val)
					InRegion = True
				End If
			End If
			If Not (foundError) And (InRegion) Then
				InRegion = False
				strResults.Append("}")
			End If
			strResults.Append(sWork)
		Next
		If InRegion Then
			strResults.Append("}")
		End If
		If trunc Then
			strStart = "[Log Entry Truncated to 2000]"
		End If
		Return strStart & strResults.ToString

	End Function

	Public Sub Add(ByVal LTime As Date, ByVal LType As String, ByVal LEntry As String, ByVal LColorStyle As String, ByVal LPriority As Integer, ByVal LFrom As String, ByVal LErrorCode As Integer, ByVal LDevID As Integer, ByVal LEventID As Integer)
		Try
			If StringIsNullOrEmpty(LType) Then LType = ""
			If StringIsNullOrEmpty(LEntry) Then LEntry = ""
			If StringIsNullOrEmpty(LFrom) Then LFrom = ""

			LEntry = StripHTMLScript(LEntry, False)
			LType = StripHTMLScript(LType, False)
			LFrom = StripHTMLScript(LFrom, False)

			If StringIsNullOrEmpty(LColorStyle) Then LColorStyle = ""

			If colLog Is Nothing Then
				colLog_Real = New Queue
				colLog = Queue.Synchronized(colLog_Real)
			End If
			If colLogAdd Is Nothing Then
				colLogAdd_Real = New Queue
				colLogAdd = Queue.Synchronized(colLogAdd_Real)
			End If

			' The entry only goes to colLogAdd. The worker thread later moves it into colLog and
			' the database, so Count and GetLog do not show it until then.
			Dim thisEntry As New LogEntry
			thisEntry.LogTime = LTime
			thisEntry.LogType = LType
			thisEntry.LogText = LEntry
			thisEntry.LogPriority = LPriority
			thisEntry.LogErrorCode = LErrorCode
			If StringIsNullOrEmpty(LFrom) Then
				thisEntry.LogFrom = ""
			Else
				thisEntry.LogFrom = LFrom
			End If

			If StringIsNullOrEmpty(LColorStyle) Then
				thisEntry.LogStyleColor = ""
			Else
				thisEntry.LogStyleColor = LColorStyle
			End If
			thisEntry.LogDevID = LDevID
			thisEntry.LogEventID = LEventID
			' LogLength is the estimate used for trimming. A 20-character time string, type
			' "Error" and a 40-character entry give 65. Source and colour are not counted.
			thisEntry.LogLength = LTime.ToString.Length + LType.Length + LEntry.Length
			colLogAdd.Enqueue(thisEntry)
			' mvarCurLen is raised now, while the entry is still pending, so StringLength includes
			' entries not yet in colLog.
			mvarCurLen += thisEntry.LogLength
		Catch ex As Exception
			WriteMon("Error", "Exception adding log entry (" & Erl().ToString() & ") : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

	End Sub

	''' <summary>
	''' Matching is a case-insensitive substring test on both text and type. Every pair is checked
	''' and a later match in key order replaces an earlier one, so the highest-numbered matching
	''' pair sets the colour. No match gives black. Because LE is ByRef, a null LogType or LogText
	''' on the caller's entry is set to "".
	''' </summary>
	Public Function ApplyFilters(ByRef LE As LogEntry) As String
		On Error Resume Next
		If StringIsNullOrEmpty(LE.LogType) And StringIsNullOrEmpty(LE.LogText) Then Return "#000000"
		If StringIsNullOrEmpty(LE.LogType) Then LE.LogType = ""
		If StringIsNullOrEmpty(LE.LogText) Then LE.LogText = ""
		If LE.LogType.Trim = "" And LE.LogText.Trim = "" Then Return "#000000"	'its possible that these could be only an "&nbsp;"

		If KeyPairs Is Nothing Then KeyPairs = New SortedList
		If KeyPairs.Count = 0 Then Return "#000000"

		Dim CP As clsLogging.ColorPair

		Dim color As String = "#000000"

		For Num = 0 To KeyPairs.Count - 1
			CP = KeyPairs.GetByIndex(Num)
			If CP Is Nothing Then Continue For
			If LE.LogText.ToLower.Contains(CP.Filter.ToLower) Then
				color = CP.ColorStyle
			End If
			If LE.LogType.ToLower.Contains(CP.Filter.ToLower) Then
				color = CP.ColorStyle
			End If
		Next
		Return color
	End Function

	Public ReadOnly Property StringLength() As Integer
		Get
			Return mvarCurLen
		End Get
	End Property

	''' <summary>
	''' Counts only entries already moved into colLog; those still in colLogAdd are not included.
	''' </summary>
	Public ReadOnly Property Count As Integer
		Get
			If colLog Is Nothing Then Return 0
			Return colLog.Count
		End Get
	End Property

#Region "Show Log"

	Public Function GetLog(Optional ByVal Reverse As Boolean = False) As String
		Try
			If colLog.Count < 1 Then Return ""

			Dim sb As New System.Text.StringBuilder
			Dim le As LogEntry
			' Works on a snapshot so the worker can enqueue and dequeue while the text is built.
			' Each line is time, separator, type, separator, text and CRLF, and Reverse puts the
			' newest first. An entry that fails to format is skipped.
			Dim Arr() As Object = colLog.ToArray
			Dim StartI As Integer
			Dim StopI As Integer
			Dim IncI As Integer
			If Reverse Then
				StartI = Arr.Length - 1
				StopI = 0
				IncI = -1
			Else
				StartI = 0
				StopI = Arr.Length - 1
				IncI = 1
			End If
			Dim sNull As String = ""
			For ix As Integer = StartI To StopI Step IncI
				Try
					le = Arr(ix)
					If StringIsNullOrEmpty(le.LogText) Then le.LogText = ""
					If StringIsNullOrEmpty(le.LogType) Then le.LogType = ""
					Try
						sNull = le.LogTime.ToString & le.LogType & le.LogText
					Catch
						sNull = ""
					End Try
					If Not (String.IsNullOrEmpty(sNull)) Then
						sb.Append(le.LogTime.ToString & mvarSeparator & le.LogType & mvarSeparator & le.LogText & vbCrLf)
					End If
				Catch
				End Try
			Next
			Arr = Nothing
			Return sb.ToString
		Catch ex As Exception
			WriteMon("Error", "Exception retrieving current log (GetLog)[" & Erl().ToString() & "]: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return "Exception retrieving current log (GetLog)[" & Erl().ToString() & "]"
		End Try

	End Function

#End Region

#End Region

	''' <summary>
	''' Empties both in-memory queues and resets the length counters. A batch held for the database
	''' and stored entries are untouched.
	''' </summary>
	Public Sub ClearLog()
		mvarCurLen = 0
		mvarRecount = 0
		If colLogAdd Is Nothing Then
			colLogAdd_Real = New Queue
			colLogAdd = Queue.Synchronized(colLogAdd_Real)
		Else
			colLogAdd.Clear()
		End If
		If colLog Is Nothing Then
			colLog_Real = New Queue
			colLog = Queue.Synchronized(colLog_Real)
		Else
			colLog.Clear()
		End If
	End Sub

#Region "Common database log retrivals"

	''' <summary>
	''' Uses the same filter rules as GetDBLogDataMatch. Any failure, including a missing table,
	''' returns 0.
	''' </summary>
	Public Function GetDBLogDataMatchCountOnly() As Integer
		Dim retAL As New List(Of LogEntry)
		Dim ds As DataSet
		Dim ds_table As DataTable


		Dim dtStart As Date = #1/1/1900#
		Dim dtEnd As Date = #12/31/2999#

		If Log_Date_Start > Date.MinValue Then dtStart = Log_Date_Start
		If Log_Date_End < Date.MaxValue Then dtEnd = Log_Date_End
		Dim currencysep As String
		Dim intLogPriorityMin As Integer = -1
		Dim intLogPriorityMax As Integer = -1
		If Log_Show_NoPri = False Then
			intLogPriorityMin = 1
			intLogPriorityMax = 9999999
		End If
		If Log_Priority > 0 Then
			intLogPriorityMin = Log_Priority
			intLogPriorityMax = Log_Priority
		End If
		If StringIsNullOrEmpty(Log_Type) Then Log_Type = ""
		If StringIsNullOrEmpty(Log_From) Then Log_From = ""
		If StringIsNullOrEmpty(Log_Entry_Text) Then Log_Entry_Text = ""
		Dim intLogErrorCodeMin As Integer = -1
		If Log_ErrorCode_ShowAll Then intLogErrorCodeMin = 0
		If Log_ErrorCode > 0 Then intLogErrorCodeMin = Log_ErrorCode

		If (dtStart = #1/1/1900#) And (dtEnd = #12/31/2999#) And (intLogPriorityMin = -1) And (intLogPriorityMax = -1) And (StringIsNullOrEmpty(Log_Type)) And (StringIsNullOrEmpty(Log_From)) And (intLogErrorCodeMin < 0) And (StringIsNullOrEmpty(Log_Entry_Text)) Then
			'no filtering
		Else
			'applying filtering
		End If

		Try
			currencysep = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
			ds = HSDBLog.GetLogMatch(-1, -1, dtStart, dtEnd, Log_Type, Log_From, intLogPriorityMin, intLogPriorityMax, Log_Show_NoPri, intLogErrorCodeMin, "", Log_Entry_Text, Log_Entry_Regex, -1, True, False)
			If ds Is Nothing = False Then
				ds_table = ds.Tables("Log")
				ds.Dispose()
				If ds_table Is Nothing = False Then
					Dim count As Integer = CInt(ds_table.Rows(0)("Total"))
					ds_table.Dispose()
					Return count
				End If
			End If
		Catch : End Try
		Return 0
	End Function

	Public Function GetDBLogDataMatch(Optional ByVal FirstIDToFetch As Integer = -1, Optional ByVal LastIDToFetch As Integer = -1, Optional ByVal NumEntries As Integer = -1, Optional ByVal reverse As Boolean = False) As LogEntry()

		Dim retAL As New List(Of LogEntry)
		Dim ds As DataSet
		Dim ds_table As DataTable
		Dim dr As DataRow
		Dim le As LogEntry = Nothing
		Dim bFetchAll As Boolean = False
		'get filtered records
		Dim dtStart As Date = #1/1/1900#
		Dim dtEnd As Date = #12/31/2999#

		If Log_Date_Start > Date.MinValue Then dtStart = Log_Date_Start
		If Log_Date_End < Date.MaxValue Then dtEnd = Log_Date_End
		Dim currencysep As String
		' -1/-1 means any priority. Hiding entries without a priority gives 1..9999999, and a
		' chosen priority narrows the range to that single value.
		Dim intLogPriorityMin As Integer = -1
		Dim intLogPriorityMax As Integer = -1
		If Log_Show_NoPri = False Then
			intLogPriorityMin = 1
			intLogPriorityMax = 9999999
		End If
		If Log_Priority > 0 Then
			intLogPriorityMin = Log_Priority
			intLogPriorityMax = Log_Priority
		End If
		If StringIsNullOrEmpty(Log_Type) Then Log_Type = ""
		If StringIsNullOrEmpty(Log_From) Then Log_From = ""
		If StringIsNullOrEmpty(Log_Entry_Text) Then Log_Entry_Text = ""
		' Error code: -1 means no filter, 0 is used when all codes are shown, otherwise the chosen
		' code.
		Dim intLogErrorCodeMin As Integer = -1
		If Log_ErrorCode_ShowAll Then intLogErrorCodeMin = 0
		If Log_ErrorCode > 0 Then intLogErrorCodeMin = Log_ErrorCode


		If (dtStart = #1/1/1900#) And (dtEnd = #12/31/2999#) And (intLogPriorityMin = -1) And (intLogPriorityMax = -1) And (StringIsNullOrEmpty(Log_Type)) And (StringIsNullOrEmpty(Log_From)) And (intLogErrorCodeMin < 0) And (StringIsNullOrEmpty(Log_Entry_Text)) Then
			bFetchAll = True
		Else
			'applying filtering
		End If


		Try
			currencysep = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator

			' With no filter in effect the unfiltered fetch is used, and
			' Log_Page_Filtered_Last_Index is not updated.
			If bFetchAll Then
				Return GetDBLogData()
			End If

			' This first query, with the count flag set, returns one row whose Total column is the
			' number of matches. It is stored for paging before the page itself is fetched.
			ds = HSDBLog.GetLogMatch(-1, -1, dtStart, dtEnd, Log_Type, Log_From, intLogPriorityMin, intLogPriorityMax, Log_Show_NoPri, intLogErrorCodeMin, "", Log_Entry_Text, Log_Entry_Regex, -1, True, False)
			If ds Is Nothing = False Then
				ds_table = ds.Tables("Log")
				ds.Dispose()
				If ds_table Is Nothing = False Then
					Log_Page_Filtered_Last_Index = CInt(ds_table.Rows(0)("Total"))
					ds_table.Dispose()
				End If
			End If


			ds = HSDBLog.GetLogMatch(FirstIDToFetch, LastIDToFetch, dtStart, dtEnd, Log_Type, Log_From, intLogPriorityMin, intLogPriorityMax, Log_Show_NoPri, intLogErrorCodeMin, "", Log_Entry_Text, Log_Entry_Regex, NumEntries, False, reverse)

			If ds Is Nothing Then Return Nothing
			ds_table = ds.Tables("Log")
			ds.Dispose()

			If ds_table Is Nothing Then Return Nothing
			' No matching rows gives Nothing, not an empty array.
			If ds_table.Rows.Count = 0 Then Return Nothing

			For i As Integer = 0 To ds_table.Rows.Count - 1
				dr = ds_table.Rows(i)
				If dr IsNot Nothing Then
					le = New LogEntry
					le.LogErrorCode = Convert.ToInt32(dr("ErrorCode"))
					le.LogFrom = dr("Log_From").ToString
					le.LogPriority = Convert.ToInt32(dr("Log_Priority"))
					le.LogStyleColor = dr("Log_ClassColor").ToString
					le.LogText = dr("Log_Entry").ToString
					le.LogType = dr("Log_Type").ToString
					le.LogTime = CDate(dr("Log_DateTime"))
					le.LogLength = le.LogType.Length + le.LogText.Length + le.LogTime.ToString.Length
					le.LogId = Convert.ToInt32(dr("ID"))
					le.LogDevID = Convert.ToInt32(dr("Log_DevID"))
					le.LogEventID = Convert.ToInt32(dr("Log_EventID"))

					retAL.Add(le)
				End If
			Next
			ds_table.Dispose()

			Return retAL.ToArray

		Catch ex As Exception
			WriteMon("Error", "Exception in GetDBLogDataMatch: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return Nothing
		End Try

	End Function

	''' <summary>
	'''Returns the number of log entries in the database that are older than the given date
	'''</summary>
	'''<returns></returns>
	'''<remarks></remarks>
	Public Function GetDBLogDataMatchCount(OlderThan As Date) As Integer

		Dim ds As DataSet
		Dim ds_table As DataTable
		Dim dtStart As Date = Date.MinValue
		Dim dtEnd As Date = OlderThan

		Try
			' Only the date bound applies: every entry up to OlderThan is counted, whatever its
			' type, priority or code.
			ds = HSDBLog.GetLogMatch(-1, -1, dtStart, dtEnd, "", "", -1, -1, True, -1, "", "", False, -1, True, False)
			If ds Is Nothing Then Return 0
			ds_table = ds.Tables("Log")
			ds.Dispose()
			If ds_table Is Nothing Then Return 0
			Dim count = CInt(ds_table.Rows(0)("Total"))
			ds_table.Dispose()
			Return count

		Catch ex As Exception
			WriteMon("Error", "Exception in GetDBLogDataMatchCount: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return 0
		End Try

	End Function

#End Region

	''' <summary>
	'''Outputs the requested log entry to an HTML formatted string
	'''</summary>
	'''<param name="LE">Log entry obect for the log enrty to be output</param>
	'''<param name="row">Incoming row value (as odd or even determines row color), toggled after each use</param>
	'''<param name="NoHSDefaults">True to skip the default error and warning coloring</param>
	'''<returns>String containing the log HTML formated</returns>
	'''<remarks></remarks>
	Private Function FormatLogHTML(ByRef LE As LogEntry, ByRef row As Integer, ByRef NoHSDefaults As Boolean) As String
		Dim bWarn As Boolean = False ' Warning Flasg
		Dim bError As Boolean = False ' Error Flag
		Dim sFilter As String = ""   ' Filter string

		Dim st As New System.Text.StringBuilder
		Dim sWork As String = ""

		If StringIsNullOrEmpty(LE.LogText) Then LE.LogText = ""
		If StringIsNullOrEmpty(LE.LogType) Then LE.LogType = ""

		Try

			If Not (NoHSDefaults) Then
				If CheckLogError(LE.LogType) Then bError = True
				If CheckLogWarning(LE.LogType) Then bWarn = True
			End If

			' A colour stored on the entry takes precedence over the filter pairs. Error and
			' warning types override both when NoHSDefaults is False.
			If StringIsNullOrEmpty(LE.LogStyleColor) Then
				sFilter = Me.ApplyFilters(LE)
				If String.IsNullOrEmpty(sFilter) Then sFilter = "#000000"
			Else
				sFilter = LE.LogStyleColor
			End If
			st.Append(HTML_StartTable(0, 0, -1, "", "log_table_row", 0, -1, -1))
			st.Append(HTML_StartRow("", "", 0, "", 0) & vbCrLf)

			If gLogShortTime Then
				sWork = LE.LogTime.ToString("MMM-dd") & " " & LE.LogTime.ToString(LogTimeFormat)
			Else
				sWork = LE.LogTime.ToString("MMM-dd") & " " & LE.LogTime.ToLongTimeString
			End If
			If gLogShortTime Then
				FormatLogHTML_Util(sWork, st, row, 1, 2, True, "LogDateShort LogDateTime", sFilter, bError, bWarn)
			Else
				FormatLogHTML_Util(sWork, st, row, 1, 2, True, "LogDateLong LogDateTime", sFilter, bError, bWarn)
			End If

			If LE.LogPriority = 0 Then
				sWork = AddNBSP(1)
			Else
				sWork = LE.LogPriority.ToString
			End If
			FormatLogHTML_Util(sWork, st, row, 1, 2, False, "LogPri", sFilter, bError, bWarn)

			sWork = LE.LogType
			FormatLogHTML_Util(sWork, st, row, 3, 2, False, "LogType", sFilter, bError, bWarn)

			sWork = LE.LogText
			FormatLogHTML_Util(sWork, st, row, 8, 2, False, "LogEntry", sFilter, bError, bWarn)

			st.Append("</tr>" & vbCrLf)
			st.Append("</table>" & vbCrLf)


			' The second row, with error code and source, is written only when one of them has
			' data. The source cell also depends on Log_Show_From.
			If Not (Log_Hide_FE) Then
				If LE.LogErrorCode < 1 And StringIsNullOrEmpty(LE.LogFrom) Then
					'skip if no data in it
				Else
					st.Append(HTML_StartTable(0, 0, -1, "", "log_table_row", 0, -1, -1))
					st.Append(HTML_StartRow("", "", 0, "", 0) & vbCrLf)

					sWork = ""
					FormatLogHTML_Util(sWork, st, row, 1, 2, True, "LogDateTime", sFilter, bError, bWarn)
					sWork = ""
					FormatLogHTML_Util(sWork, st, row, 1, 2, True, "LogPri", sFilter, bError, bWarn)
					If LE.LogErrorCode = 0 Then
						sWork = AddNBSP(1)
					Else
						sWork = LE.LogErrorCode.ToString
					End If
					FormatLogHTML_Util(sWork, st, row, 3, 2, False, "LogError", sFilter, bError, bWarn)
					If StringIsNullOrEmpty(LE.LogFrom) Then
						sWork = AddNBSP(1)
					Else
						sWork = AddNBSP(4) & LE.LogFrom
					End If
					If Log_Show_From Then
						FormatLogHTML_Util(sWork, st, row, 8, 2, False, "LogFrom", sFilter, bError, bWarn)
					End If
					st.Append("</tr>" & vbCrLf & vbCrLf)
					st.Append("</table>" & vbCrLf)
				End If
			End If
			' row alternates between 0 and 1 and becomes the suffix of each cell's class, so one
			' entry uses "LogPri0" and the next "LogPri1".
			row = row Xor 1

			Return st.ToString
		Catch Exc As Exception
			WriteMon("Error", "Logging error outputting HTML format (" & Erl().ToString() & "): " & Exc.Message, "", 0, "HomeSeer", 0, True, 0, 0)
			Return ""
		End Try
	End Function

	''' <summary>
	'''Outputs a single cell of a log entry or entrys data using the passed formatting entries
	'''</summary>
	'''<param name="sItem">The data in string form to be inserted into the cell</param>
	'''<param name="st">String to which the output string shoudl be appened</param>
	'''<param name="row">Row number being processed, -1 shoudln't be passed in (used to pass in the pointer value)</param>
	'''<param name="Columns">Integer value tat represents how many columns in the table this column represents</param>
	'''<param name="ALIGN">Alignment value for the cell</param>
	'''<param name="NoWrap">True if is is handled to allow a line of data to extend beyond the end of the cell (to the end </param>
	'''<param name="ClassPrefix"></param>
	'''<param name="sFilter">String containing the HTML color for this cell of data</param>
	'''<param name="bError">True if the text matches the defined HomeSeer error text (used to mark lines with errors</param>
	'''<param name="bWarn">Time if the text matches the defind HomeSeer warning text name (used to mark lines of data with warnings)</param>
	'''<remarks>Oy, so complicated.</remarks>
	Private Sub FormatLogHTML_Util(ByRef sItem As String, ByRef st As Text.StringBuilder, ByRef row As Integer, ByVal Columns As Integer, ByVal ALIGN As Integer, ByVal NoWrap As Boolean, ByVal ClassPrefix As String, ByRef sFilter As String, ByRef bError As Boolean, ByRef bWarn As Boolean)
		Try
			If StringIsNullOrEmpty(sItem) Then sItem = AddNBSP(1) ' Do not let any columns be blank. always have at least one space
			If StringIsNullOrEmpty(ClassPrefix) Then ClassPrefix = ""
			If StringIsNullOrEmpty(sFilter) Then sFilter = ""
			If bError Then ' Error Lines are Red
				st.Append(HTML_StartCell(ClassPrefix & row.ToString, Columns, ALIGN, NoWrap, 0, "", 0, 0, "") & vbCrLf)	' nowrap got zapped here... don't wrap lines of text in 'FULL' log format
				st.Append(HTML_StartFont("#FF0000") & vbCrLf)
				st.Append(sItem & vbCrLf)
				st.Append("</font>" & vbCrLf)
			ElseIf bWarn Then ' Warning Lines are Bright Orange
				st.Append(HTML_StartCell(ClassPrefix & row.ToString, Columns, ALIGN, NoWrap, 0, "", 0, 0, "") & vbCrLf)	' nowrap got zapped here... don't wrap lines of text in 'FULL' log format
				st.Append(HTML_StartFont("#D58000") & vbCrLf)
				st.Append(sItem & vbCrLf)
				st.Append("</font>" & vbCrLf)
			Else ' everything else takes its color from the defined filter
				' A value starting with "#" is a font colour. Any other value is used as the
				' cell's class name in place of ClassPrefix and row.
				If sFilter.StartsWith("#") Then
					st.Append(HTML_StartCell(ClassPrefix & row.ToString, Columns, ALIGN, NoWrap, 0, "", 0, 0, "") & vbCrLf)	' nowrap got zapped here... don't wrap lines of text in 'FULL' log format
					st.Append(HTML_StartFont(sFilter) & vbCrLf)
					st.Append(sItem & vbCrLf)
					st.Append("</font>" & vbCrLf)
				Else
					st.Append(HTML_StartCell(sFilter, Columns, ALIGN, NoWrap, 0, "", 0, 0, "") & vbCrLf)	' nowrap got zapped here... don't wrap lines of text in 'FULL' log format
					st.Append(sItem & vbCrLf)
				End If
			End If
			st.Append("</td>")
		Catch ex As Exception
			WriteMon("Error", "Exception in log format utility (" & Erl().ToString() & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Sub

#Region "Colors"

	''' <summary>
	'''Used to generate a HTML string that will set a font color based upon the passed color
	'''</summary>
	'''<param name="color">The requred color in either #xxxxxx or xxxxxx form</param>
	'''<returns>String containing the HTML required to set the text color</returns>
	'''<remarks></remarks>
	Private Function HTML_StartFont(ByVal color As String) As String
		On Error Resume Next
		' Empty or blank colours become black before CheckColor.
		If String.IsNullOrEmpty(color) Then color = "#000000"	' Default the Color to Black
		If color.Trim = "" Then color = "#000000"	'need to test for an empty string because Instr on null returns a null apparently
		color = CheckColor(color.Trim)
		Return "<Font Color=" & Chr(34) & color & Chr(34) & ">"
	End Function

	'''<summary>
	'''Returns an HTML color variable (IN the form of #XXXXXX) if the input string is the proper length and contains
	'''only HEX character values from 0-9 or A-F
	'''</summary>
	'''<param name="Color">String to be converted to an HTML color variable in the form of #XXXXXX</param>
	'''<returns>String containing '#' + 6 hex values</returns>
	'''<remarks>If any of the HEX values is incorrect returns #000000</remarks>
	Private Function CheckColor(ByVal Color As String) As String
		' Accepts six hex digits with or without a leading "#" and returns them uppercased with
		' the "#". "ff8800" gives "#FF8800", while "#12345G" or a five-character value gives
		' "#000000".
		On Error Resume Next
		Dim HexChar As String
		If Color.Length = 6 Then
			Color = "#" + Color
		ElseIf Color.Length = 7 Then
			If Left(Color, 1) <> "#" Then
				Return "#000000"
			End If
		Else
			Return "#000000"
		End If
		Color = Color.ToUpper

		For idx As Integer = 2 To 7
			HexChar = Mid(Color, idx, 1)
			Select Case HexChar
				Case "0"
				Case "1"
				Case "2"
				Case "3"
				Case "4"
				Case "5"
				Case "6"
				Case "7"
				Case "8"
				Case "9"
				Case "A"
				Case "B"
				Case "C"
				Case "D"
				Case "E"
				Case "F"
				Case Else
					Return "#000000"
			End Select
		Next
		Return Color
	End Function

#End Region

	''' <summary>
	'''Starts the proces to check the current log queue length and remove old entries till the log lenth is less then mvarMaxLen (comon value of 5000)
	'''</summary>
	'''<remarks></remarks>
	Private Sub CheckLen()
		' A new worker starts only when none exists or the last one has ended, so repeated calls
		' do not start a second thread while one is alive.
		Dim CheckThread As Boolean = False
		If CheckLenThread Is Nothing Then
			CheckThread = True
		Else
			If CheckLenThread.IsAlive = False Then CheckThread = True
		End If
		If CheckThread Then
			CheckLenThread = New Threading.Thread(AddressOf CheckLen_Proc)
			CheckLenThread.Name = "Logging Class CheckLen"
			CheckLenThread.IsBackground = True
			CheckLenThread.Start()
		End If
	End Sub

	Private Sub CheckLen_Proc()
		Try
			Do
				Try
					If colLogAdd Is Nothing Then
						colLogAdd_Real = New Queue
						colLogAdd = Queue.Synchronized(colLogAdd_Real)
					End If
					' AndAlso binds tighter than OrElse, so this reads (colLog has more than 4)
					' OrElse (colLogAdd has more than 4) OrElse ShuttingDown. Small queues are
					' left for a later pass. Once ShuttingDown is set, every pass does the work.
					' Nothing runs while gPauseSystem is set.
					If colLog IsNot Nothing AndAlso colLog.Count > 4 OrElse colLogAdd.Count > 4 OrElse ShuttingDown Then
						SyncLock CheckLenLock
							If Not (gPauseSystem) Then CheckLen_Work()
						End SyncLock
					End If
				Catch ex As Exception
					Console.WriteLine("Error in CheckLen_Proc: " & ex.Message)
				End Try
				' Polls every 2.5 seconds. The inner Try keeps one failed pass from ending the
				' thread.
				Threading.Thread.Sleep(2500)
			Loop
		Catch ex As Exception
			Console.WriteLine("Error in CheckLen_Proc, exiting thread: " & ex.Message)
		End Try

	End Sub

	''' <summary>
	'''Does the actual removing of log enteries from the start of the log to keep the size less than the mvarMaxLen (common value of 5000)
	'''</summary>
	'''<remarks></remarks>
	Private Sub CheckLen_Work()
		Dim ICurLen As Integer
		Dim le As New LogEntry
		' With nothing in memory or pending, the counters are reset and the database step is
		' skipped.
		If colLog Is Nothing Then
			mvarCurLen = 0
			mvarRecount = 0
			Exit Sub
		ElseIf colLog.Count < 1 And colLogAdd.Count < 1 Then
			mvarCurLen = 0
			mvarRecount = 0
			Exit Sub
		End If

		' Add to Log DB
		' Issue call to add all new lines to the db
		If colLogHist Is Nothing Then
			colLogHist = New List(Of AlvoTra.LogDatabase.clsAddLog)
		Else

			If Not (HSDBLog.AddLogRecords(colLogHist)) Then

				If colLogAdd.Count < 1 Then Exit Sub
			Else
				colLogHist = New List(Of AlvoTra.LogDatabase.clsAddLog)
			End If
		End If
		Dim l As AlvoTra.LogDatabase.clsAddLog = Nothing
		' Each pending entry goes into the database batch and onto the end of colLog, so the
		' in-memory view shows the entry even when the database write below fails.
		If colLogAdd.Count > 0 Then
			Dim cnt As Integer = 0
			Do While colLogAdd.Count > 0
				le = colLogAdd.Dequeue
				l = New AlvoTra.LogDatabase.clsAddLog
				l.Log_ClassColor = le.LogStyleColor
				l.Log_DateTime = le.LogTime
				l.Log_Entry = le.LogText
				l.Log_From = le.LogFrom
				l.Log_Priority = le.LogPriority
				l.Log_Type = le.LogType
				l.ErrorCode = le.LogErrorCode
				l.Log_DevID = le.LogDevID
				l.Log_EventID = le.LogEventID
				Try
					colLogHist.Add(l)
				Catch : End Try
				cnt += 1 ' this caused the web interface to throttle/pause for 8-12 secs when updating. 
				If cnt Mod 50 = 0 Then
					' Every 50 drained entries, pending Windows messages are processed before the
					' drain goes on.
					Application.DoEvents()
					cnt = 0
					Application.DoEvents()
				End If
				' add to the end of the logging array
				Try
					colLog.Enqueue(le)
				Catch ex As Exception
					' One retry after a short pause. If that also fails, the entry is missing from
					' colLog but is still in the database batch.
					Try
						Threading.Thread.Sleep(17)
						colLog.Enqueue(le)
					Catch : End Try
				End Try
			Loop
			If Not (HSDBLog Is Nothing) AndAlso Not (colLogHist Is Nothing) Then
				' A failed write ends the pass before the trimming loop and keeps the batch in
				' colLogHist for the retry above. colLog can therefore grow past mvarMaxLen until
				' a write succeeds.
				If Not (HSDBLog.AddLogRecords(colLogHist)) Then

					Exit Sub
				End If
			End If
		End If
		colLogHist = Nothing
		Try
			' Oldest entries leave from the head of colLog until the running length is within
			' mvarMaxLen. With mvarMaxLen 5000 and mvarCurLen 5150, dropping entries of 64 and 90
			' characters leaves 4996 and stops.
			Do While mvarCurLen > mvarMaxLen
				If colLog Is Nothing Then
					colLog_Real = New Queue
					colLog = Queue.Synchronized(colLog_Real)
					mvarCurLen = 0
					mvarRecount = 0
					Exit Sub
				ElseIf colLog.Count < 1 Then
					mvarCurLen = 0
					mvarRecount = 0
					Exit Sub
				End If
				mvarRecount += 1
				Try
					le = colLog.Dequeue
				Catch : le = Nothing
				End Try
				ICurLen = le.LogLength
				mvarCurLen -= ICurLen
				' mvarCurLen is an estimate, raised in Add and lowered here. A negative value
				' means it has drifted, so 99 forces the recount below.
				If mvarCurLen < 0 Then
					mvarRecount = 99
					Exit Do
				End If
			Loop

			' After more than 49 removals since the last recount, or after drift, the total is
			' rebuilt from a snapshot of colLog alone. Entries still waiting in colLogAdd are not
			' counted.
			If mvarRecount > 49 Then
				'Screw it. We'll just occasionally recount the mvarCurLen
				mvarCurLen = 0
				mvarRecount = 0
				If colLog Is Nothing Then
					colLog_Real = New Queue
					colLog = Queue.Synchronized(colLog_Real)
					Exit Sub
				ElseIf colLog.Count < 1 Then
					Exit Sub
				End If
				Dim Arr() As Object = colLog.ToArray
				For i As Integer = 0 To Arr.Length - 1
					Try
						le = Arr(i)
						mvarCurLen += le.LogLength
					Catch ex As Exception

					End Try
				Next
			End If
		Catch ex As Exception
			WriteMon("Error", "Exception checking log length (" & Erl().ToString() & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Sub

	''' <summary>
	'''A class used to hold a combination of color and filter text for making logging nicer
	'''</summary>
	'''<remarks></remarks>
	Public Class ColorPair
		''' <summary>
		''' Defaults are an empty filter and black. SaveKeys skips a pair whose filter is empty.
		''' </summary>
		Public Filter As String = ""
		Public ColorStyle As String = "#000000"
	End Class

End Class

End Namespace
