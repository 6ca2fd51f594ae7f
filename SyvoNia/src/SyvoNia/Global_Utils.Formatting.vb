' Helpers for formatting, text conversion and logging that the rest of the program calls directly.
' They report whether an event or device reference is still free, turn dates, intervals and second
' counts into display text and back, build an HTML drop-down, and hex-encode strings.
' EncodeHexUTF8 output is read back by DecodeHex, which also hands strings carrying a fixed marker
' prefix to DecodeHexW. The hex routines swap the thread culture and put it back afterwards. All
' logging goes through the string overload of WriteMon, which reads the global debug, startup and
' log-system flags.
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module Global_Utils

	''' <summary>
	''' Returns True when no event exists for ref. When the event manager is empty, GetEvent is not
	''' called, so the result is True.
	''' </summary>
	Function CheckEvRefUnused(ByRef ref As Integer) As Boolean
		Dim e As New Scheduler.Classes.EventClass
		e = Nothing
		If Scheduler.Global_Vars2.EventManager.Count > 0 Then
			e = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
		End If
		If e Is Nothing Then
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Devices are looked up under the key "K" plus the reference. Under On Error Resume Next a
	''' failed lookup leaves d as Nothing, so the reference counts as unused.
	''' </summary>
	Function CheckDvRefUnused(ByRef ref As Integer) As Boolean
		Dim d As Scheduler.Classes.DeviceClass = Nothing
		On Error Resume Next
		d = Nothing
		d = DeviceListSync.Item("K" & ref.ToString)
		If d Is Nothing Then
			Return True
		Else
			Return False
		End If
	End Function
	Function GetSystemUpTime() As String
		GetSystemUpTime = FormatInterval(gProgStartTime, Now)
	End Function

	''' <summary>
	''' DateDiff gives Today minus dt in days, so past dates are positive. A date 3 days away in
	''' either direction returns its weekday name, while 7 or more days away returns an empty
	''' string.
	''' </summary>
	Public Function GetDatePrefix(ByVal dt As Date) As String
		Dim c As Globalization.Calendar = Globalization.CultureInfo.InvariantCulture.Calendar
		If dt.Date = Today Then
			Return "Today"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = 1 Then
			Return "Yesterday"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = -1 Then
			Return "Tomorrow"
		ElseIf Math.Abs(DateDiff(DateInterval.Day, dt.Date, Today)) < 7 Then
			Return c.GetDayOfWeek(dt).ToString
		End If
		Return ""
	End Function

	Public Function FormatDate(ByVal dt As Date, Optional ByVal secs As Boolean = False) As String
		' return the date/time string for use in the UI
		Dim s As String

		' Both the default Date value and the OLE Automation zero date count as "no date" and give
		' an empty string.
		If dt = Nothing Or dt = Date.FromOADate(0) Then Return ""

		If dt.Date = Today Then
			s = "Today"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = 1 Then
			s = "Yesterday"
		ElseIf DateDiff(DateInterval.Day, dt.Date, Today) = -1 Then
			s = "Tomorrow"
		Else
			' return the actual date
			s = dt.ToShortDateString
		End If

		' The long time string includes seconds; the short one usually omits them.
		If secs = True Then
			s = s & " " & dt.ToLongTimeString
		Else
			s = s & " " & dt.ToShortTimeString
		End If

		Return s
	End Function

	''' <summary>
	''' Builds one HTML select element. The option whose index equals selected is marked selected;
	''' an out-of-range index leaves nothing marked. When OnChange is set, the form is submitted
	''' whenever the choice changes.
	''' </summary>
	Public Function FormDropDown(ByRef label As String, ByRef Field_Name As String, ByRef options() As Pair, ByRef option_count As Integer, ByRef selected As Integer, Optional ByRef OnChange As Boolean = False, Optional ByRef Disabled As Boolean = False) As String

		Dim s As New StringBuilder
		Dim i As Integer
		Dim mk As String = ""
		Dim br As String = ""
		Dim dis As String = ""

		On Error Resume Next

		' The line break is added only when a label is present, so an empty label adds no blank
		' line.
		If label <> "" Then br = "<br>"
		If Disabled = True Then dis = "DISABLED "

		s.Append(label & br)

		If OnChange = True Then
			s.Append("<select class=""formdropdown"" name=""" & Field_Name & """ " & dis & "size=""1"" onchange=""submit();"">" & vbCrLf)
		Else
			s.Append("<select class=""formdropdown"" name=""" & Field_Name & """ " & dis & "size=""1"">" & vbCrLf)
		End If

		' Only the first option_count entries are written. Under On Error Resume Next, a failing
		' append is skipped and the loop continues.
		For i = 0 To option_count - 1
			If i = selected Then
				mk = "selected "
			Else
				mk = ""
			End If
			s.Append("<option " & mk & "value=""" & options(i).Value & """>" & options(i).Name & "</option>" & vbCrLf)
		Next

		s.Append("</select>" & vbCrLf)

		Return s.ToString

	End Function
	''' <summary>
	''' Splits the span between the two times into components and formats them by strFormat. The "D
	''' ..." formats show hours left over after whole days, the "H ..." formats show total hours,
	''' and "M S" and "M:SS" show total minutes. An unknown format gives an empty string.
	''' </summary>
	Function FormatInterval(ByVal dtmStart As DateTime, ByVal datend As DateTime, Optional ByVal strFormat As String = "D H M S") As String

		Dim TmpMinutes As Single
		Dim TmpHours As Single
		Dim TmpDays As Single
		Dim Days As Integer
		Dim Hrs As Integer
		Dim Mins As Integer
		Dim Sec As Integer
		Dim RoundHrs As Integer
		Dim RoundMins As Integer
		Dim DispDay As String = ""
		Dim DispHour As String = ""
		Dim DispMin As String = ""
		Dim DispSec As String = ""
		Dim StrResult As String = ""
		Dim RDays As Integer
		Dim rHours As Integer
		Dim rMins As Integer
		Dim strColon As String = ""

		strColon = ":"

		Dim tspTime As TimeSpan = datend.Subtract(dtmStart)
		' Convert.ToInt32 rounds the span to whole seconds first, so fractional seconds never
		' reach the output.
		TmpMinutes = Convert.ToInt32(tspTime.TotalSeconds) / 60
		TmpHours = TmpMinutes / 60
		TmpDays = TmpHours / 24

		' Int floors each total. For 90061 seconds this gives RDays 1, rHours 25 and rMins 1501.
		RDays = Int(TmpDays)
		rHours = Int(TmpHours)
		rMins = Int(TmpMinutes)

		' Each remainder comes from the fraction of the next larger unit. For 90061 seconds, Hrs,
		' Mins and Sec all come out as 1. Sec uses CShort, which rounds instead of flooring.
		Hrs = Int((TmpDays - RDays) * 24)
		Mins = Int((TmpHours - rHours) * 60)
		Sec = CShort((TmpMinutes - rMins) * 60)

		Days = RDays
		' A Boolean True converts to -1, so subtracting it adds one. With Hrs 2 and Mins 45,
		' RoundHrs is 3; with Mins 30 or fewer, it stays 2.
		RoundHrs = Hrs - (Mins > 30)
		RoundMins = Mins - (Sec > 30)

		DispDay = "Days"
		DispHour = "Hours"
		DispMin = "Minutes"
		DispSec = "Seconds"

		' Only the day label is made singular here; each format picks its own singular labels
		' below.
		If Days = 1 Then DispDay = "Day"

		Select Case strFormat
			Case "D H"
				If RoundHrs = 1 Then DispHour = "Hour"
				StrResult = Days & " " & DispDay & " " & RoundHrs & " " & DispHour
			Case "D H M"
				If Hrs = 1 Then DispHour = "Hour"
				If RoundMins = 1 Then DispMin = "Minute"
				StrResult = Days & " " & DispDay & " " & Hrs & " " & DispHour & " " & RoundMins & " " & DispMin
			Case "D H M S"
				If Hrs = 1 Then DispHour = "Hour"
				If Mins = 1 Then DispMin = "Minute"
				If Sec = 1 Then DispSec = "Second"
				StrResult = Days & " " & DispDay & " " & Hrs & " " & DispHour & " " & Mins & " " & DispMin & " " & Sec _
		  & " " & DispSec
			Case "D H:MM"
				StrResult = Days & " " & DispDay & " " & Hrs & strColon & Format(RoundMins, "00")
			Case "D HH:MM"
				StrResult = Days & " " & DispDay & " " & (Format(Hrs, "00")) & strColon & Format(RoundMins, "00")
			Case "D HH:MM:SS"
				StrResult = Days & " " & DispDay & " " & (Format(Hrs, "00")) & strColon & (Format(Mins, "00")) & strColon & _
		   Format(Sec, "00")
			Case "H M"
				If rHours = 1 Then DispHour = "Hour"
				If RoundMins = 1 Then DispMin = "Minute"
				StrResult = rHours & " " & DispHour & " " & RoundMins & " " & DispMin
			Case "H:MM"
				StrResult = rHours & strColon & Format(RoundMins, "00")
			Case "H:MM:SS"
				StrResult = rHours & strColon & Format(Mins, "00") & strColon & Format(Sec, "00")
			Case "M S"
				If rMins = 1 Then DispMin = "Minute"
				If Sec = 1 Then DispSec = "Second"
				StrResult = rMins & " " & DispMin & " " & Sec & " " & DispSec
			Case "M:SS"
				StrResult = rMins & strColon & Format(Sec, "00")
			Case Else
				StrResult = ""
		End Select

		Return StrResult

	End Function

	''' <summary>
	''' Produces "h:mm:ss" when the span is at least an hour (3725 gives "1:02:05") and "m:ss" when
	''' it is at least a minute (125 gives "2:05"). Values under 60 come back as a plain number.
	''' </summary>
	Function SecondsToTimeString(secs As Integer) As String
		Dim sec As String = ""
		Dim T As TimeSpan
		If secs < 60 Then
			Return Math.Abs(secs).ToString
		Else
			T = New TimeSpan(0, 0, Math.Abs(secs))
			If T.TotalHours >= 1 Then
				' Hours are not capped at 24, so 90000 seconds gives "25:00:00".
				sec = CInt(Math.Floor(T.TotalHours)).ToString & ":"
				sec = sec & IIf(Len(T.Minutes.ToString) = 1, "0" & T.Minutes.ToString, T.Minutes.ToString) & ":"
				sec = sec & IIf(Len(T.Seconds.ToString) = 1, "0" & T.Seconds.ToString, T.Seconds.ToString)
			ElseIf T.Minutes > 0 Then
				sec = T.Minutes.ToString & ":"
				sec = sec & IIf(Len(T.Seconds.ToString) = 1, "0" & T.Seconds.ToString, T.Seconds.ToString)
			Else
				sec = T.Seconds.ToString
			End If
			Return sec
		End If
	End Function

	''' <summary>
	''' Reverses SecondsToTimeString. A string without a colon is read as plain seconds, so "90"
	''' gives 90. Otherwise the parts are read as h:m:s, m:s or s, so "1:02:05" gives 3725.
	''' </summary>
	Function TimeStringToSeconds(TString As String) As Integer
		Dim seconds As Integer = 0 : Dim minutes As Integer = 0 : Dim hours As Integer = 0
		If TString Is Nothing Then Return 0
		If TString.Trim = "" Then Return 0
		If Not TString.Contains(":") Then
			Return Val(TString.Trim)
		End If
		Dim X() As String = Split(TString.Trim, ":")
		Dim i As Integer
		Dim UB As Integer = UBound(X)
		For i = 0 To UB
			' Empty parts become zero, so ":30" is read as 0 minutes and 30 seconds.
			If X(i) Is Nothing Then X(i) = "0"
			If X(i).Trim = "" Then X(i) = "0"
		Next
		Select Case UB
			Case 2
				hours = Val(X(0).Trim)
				minutes = Val(X(1).Trim)
				seconds = Val(X(2).Trim)
			Case 1
				minutes = Val(X(0).Trim)
				seconds = Val(X(1).Trim)
			Case 0
				seconds = Val(X(0).Trim)
			' With more than three parts, only the last three are used as hours, minutes and
			' seconds.
			Case Else
				hours = Val(X(UB - 2).Trim)
				minutes = Val(X(UB - 1).Trim)
				seconds = Val(X(UB).Trim)
		End Select
		' TimeSpan normalises overflowing parts, so "0:90" gives 90 seconds.
		Dim T As New TimeSpan(hours, minutes, seconds)
		Return T.TotalSeconds
	End Function
	''' <summary>
	''' Each new search starts one character after the previous match, so overlapping matches count.
	''' Searching "aaa" for "aa" gives 2.
	''' </summary>
	Function NumChars(ByRef st As String, ByRef ch As String)
		Dim start As Integer = 1
		Dim i As Integer
		Do
			start = InStr(start, st, ch)
			If start = 0 Then Exit Do
			start = start + 1
			i = i + 1
		Loop
		NumChars = i
	End Function

	''' <summary>
	''' If the call throws, the error is logged and the function falls through, returning the
	''' Integer default of 0.
	''' </summary>
	Function NumModulesReal() As Integer
		Try
			Return Process.GetCurrentProcess().Modules.Count
		Catch ex As Exception
			WriteMon("Error", "NumModules error " & ex.Message)
		End Try
	End Function
	Function NumThreadsReal() As Integer
		Try
			Return Process.GetCurrentProcess().Threads.Count
		Catch ex As Exception
			WriteMon("Error", "NumThreads error " & ex.Message)
		End Try
	End Function
	''' <summary>
	''' Only the first character is tested. It passes when it is an ASCII digit, letter, space or
	''' hyphen. For an empty string, Asc fails and the error is skipped, so char_num stays 0 and the
	''' result is False.
	''' </summary>
	Function IsAlpha(ByRef ch As String) As Boolean
		On Error Resume Next
		Dim char_num As Integer
		char_num = Microsoft.VisualBasic.Asc(ch)
		If char_num >= 48 And char_num <= 57 Then Return True
		If char_num >= 97 And char_num <= 122 Then Return True
		If char_num >= 65 And char_num <= 90 Then Return True
		If char_num = 32 Or char_num = 45 Then Return True
		Return False
	End Function

	''' <summary>
	''' Returns the file version as "major.minor.build.private", or "N/A" when the version cannot be
	''' read for any reason.
	''' </summary>
	Function GetVersionInfo(ByVal sFile As String) As String
		Dim s As String = ""
		Try
			Dim vi As FileVersionInfo = FileVersionInfo.GetVersionInfo(sFile)
			s = vi.FileMajorPart.ToString & "."
			s = s & vi.FileMinorPart.ToString & "."
			s = s & vi.FileBuildPart.ToString & "."
			s = s & vi.FilePrivatePart.ToString
		Catch ex As Exception
			Return "N/A"
		End Try
		Return s
	End Function

	''' <summary>
	''' Converts string to hex equivalent (Exclusively ASCII as UTF_16/Unicode strings have not been used)
	''' </summary>
	''' <param name="txt"></param>
	''' <remarks></remarks>
	Public Function EncodeHex(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
		' Each character becomes two hex digits. Any character above 255 is clamped to FF, so such
		' text cannot be decoded back to the original.
		Dim s As New Scheduler.Classes.clsString
		Dim i As Integer
		Dim orig As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
		If Not IsNothing(culture) Then
			Threading.Thread.CurrentThread.CurrentCulture = culture
		End If
		For Each a As Char In txt.ToCharArray
			i = Convert.ToInt32(a)
			If i > 255 Then i = 255
			s.Add(Hex(i).PadLeft(2, "0"c))
		Next
		Threading.Thread.CurrentThread.CurrentCulture = orig
		Return s.value
	End Function
	''' <summary>
	''' Encode a UTF-16 string into utf-8 equivalent in Hex (Not ASCII)
	''' </summary>
	''' <param name="txt"></param>
	''' <param name="culture"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function EncodeHexUTF8(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
		Dim orig As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
		If String.IsNullOrEmpty(txt) Then Return ""
		If Not IsNothing(culture) Then
			Threading.Thread.CurrentThread.CurrentCulture = culture
		End If

		Dim sBuild As New Text.StringBuilder
		Dim b As Byte
		'build the start of the file identifying it as utf8
		For Each b In Encoding.UTF8.GetPreamble()
			sBuild.Append(Hex(b).PadLeft(2, "0"c))
		Next
		'encode as UTF-8 and then hex that 
		For Each b In Encoding.UTF8.GetBytes(txt)
			sBuild.Append(Hex(b).PadLeft(2, "0"c))
		Next
		Threading.Thread.CurrentThread.CurrentCulture = orig
		Return sBuild.ToString
	End Function


	''' <summary>
	''' Convert hex equivalent back to ASCII string. Handles UTF-8, ASCII and the previous invalid UFT_16 (500 series) 
	''' </summary>
	''' <param name="txt"></param>
	''' <remarks></remarks>
	Public Function DecodeHex(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
		Dim s As String = ""
		Dim orig As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
		Try
			If String.IsNullOrEmpty(txt) Then Return ""
			If Strings.Len(txt) > 15 Then
				' Strings starting with this 16-character marker hold four hex digits per
				' character and are decoded by DecodeHexW.
				If Strings.Left(txt, 16) = "FF00FF11FF22FFAA" Then
					Return DecodeHexW(txt, culture)
				End If
			End If
			' The upper bound of (length − 2) / 2 gives one byte per pair of hex digits. For
			' "414243" the bounds are 0 to 2, holding three bytes.
			Dim barr(CInt((Strings.Len(txt) - 2) / 2)) As Byte
			Dim i As Integer
			If Not IsNothing(culture) Then
				Threading.Thread.CurrentThread.CurrentCulture = culture
			End If
			For i = 1 To Strings.Len(txt) - 1 Step 2
				barr(CInt((i - 1) / 2)) = Convert.ToByte(Mid(txt, i, 2), 16)
			Next
			' A leading UTF-8 preamble means the text came from EncodeHexUTF8. The preamble is
			' skipped and the rest is decoded as UTF-8. Otherwise the bytes are read with the
			' system default encoding.
			If barr.Length > 2 AndAlso
			   barr(0) = Encoding.UTF8.GetPreamble()(0) AndAlso
			   barr(1) = Encoding.UTF8.GetPreamble()(1) AndAlso
			   barr(2) = Encoding.UTF8.GetPreamble()(2) Then
				'encoded as UTF-8
				s = Encoding.UTF8.GetString(barr, 3, barr.Length - 3)
			Else
				s = Encoding.Default.GetString(barr, 0, barr.Length)
			End If
			Threading.Thread.CurrentThread.CurrentCulture = orig
		Catch ex As Exception
			Threading.Thread.CurrentThread.CurrentCulture = orig
			Return txt
		End Try
		Return s
	End Function

	''' <summary>
	''' used to convert any previous post 491 hs2 strings encoded with EncodeHex()
	''' </summary>
	''' <param name="txt"></param>
	''' <param name="culture"></param>
	''' <returns></returns>
	Private Function DecodeHexW(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
		Dim s As New Scheduler.Classes.clsString
		Dim i As Integer
		Dim C As Integer
		Dim orig As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
		If Not IsNothing(culture) Then
			Threading.Thread.CurrentThread.CurrentCulture = culture
		End If
		Try
			If txt Is Nothing Then
				Throw New System.ArgumentException("Invalid (null) value passed", "txt")
			End If
			'Check it is a correctly encoded string
			If Strings.Left(txt, 16) <> "FF00FF11FF22FFAA" Then
				Throw New System.ArgumentException("Invalid Encoding", "txt")
			End If
			'Check the contents are of correct length
			If Strings.Len(txt) Mod 4 <> 0 Then
				Throw New System.ArgumentException("Invalid encoded string length", "txt")
			End If
			' Reading starts at position 17, just past the marker. Each four-digit group is one
			' UTF-16 code unit, so "0041" gives "A".
			For i = 17 To Strings.Len(txt) - 1 Step 4
				C = Convert.ToInt32(Strings.Mid(txt, i, 4), 16)
				s.Add(Strings.ChrW(C).ToString)
			Next
		Finally
			' The culture is restored here even when a check throws. The exception itself still
			' reaches the caller.
			Threading.Thread.CurrentThread.CurrentCulture = orig
		End Try
		Return s.value
	End Function
	''' <summary>
	''' Formats as 12-hour time: 0:05 gives "12:05 AM", 12:30 gives "12:30 PM" and 14:05 gives "2:05
	''' PM". Input that is not a date gives "12:00 AM".
	''' </summary>
	Function TimePart(ByRef dtInput) As String
		Dim h As Integer : Dim m As Integer : Dim ms As String = ""
		On Error Resume Next
		If Not IsDate(dtInput) Then Return "12:00 AM"
		Dim dt As DateTime = dtInput
		h = Hour(dt)
		m = Minute(dt)
		If m < 10 Then
			ms = "0" & Convert.ToString(m)
		Else
			ms = Convert.ToString(m)
		End If
		If h < 12 Then
			If h = 0 Then h = 12
			TimePart = Convert.ToString(h) & ":" & ms & " AM"
		Else
			If h > 12 Then h = h - 12
			TimePart = Convert.ToString(h) & ":" & ms & " PM"
		End If
	End Function

	''' <summary>
	''' The log type's enum name becomes the message type and source becomes the sender, passed
	''' through to the main overload.
	''' </summary>
	Public Sub WriteMon(ByVal mType As HomeSeer.PluginSdk.Logging.ELogType, ByVal source As String, ByVal msg As String)
		WriteMon(System.Enum.GetName(GetType(HomeSeer.PluginSdk.Logging.ELogType), mType), msg, , , source)
	End Sub

	Public Sub WriteMon(ByVal mType As HomeSeer.PluginSdk.Logging.ELogType, ByVal source As String, ByVal msg As String, ByVal DeviceID As Integer, ByVal EventID As Integer)
		WriteMon(System.Enum.GetName(GetType(HomeSeer.PluginSdk.Logging.ELogType), mType), msg, , , source, , True, DeviceID, EventID)
	End Sub

	Public Sub WriteMon(ByVal mtype As String, ByVal msg As String, Optional ByVal color As String = "", Optional ByVal Pri As Integer = 0, Optional ByVal sFrom As String = "HomeSeer", Optional ErrorCode As Integer = 0, Optional ByVal DoSetEvent As Boolean = True, Optional ByVal DeviceID As Integer = 0, Optional ByVal EventID As Integer = 0)
		' Writes to the log
		Dim sLine As String = ""
		Dim dmsg As String = ""
		Dim dtype As String

		' Console output happens before any checks, so it appears even when logging is disabled or
		' shutting down.
		If LogToConsole = True Then Console.WriteLine(Format(Now, "hh:mm:ss:ffff") & ":" & "[" & mtype & "]->" & msg)

		Try
			' The debug log is written before the enabled check, so debug output continues while
			' normal logging is off.
			If gDebug > 0 Then
				WriteDebugLog(String.Format("{0}~{1}~{2}~{3}", DateTime.Now.ToString(), sFrom, mtype, msg), 1073741824, False, False, False, False, False)
			End If

			If Not gLogEnabled Then Exit Sub
			If Not gLogSystem Is Nothing Then
				If gLogSystem.ShuttingDown Then
					Exit Sub
				End If
			End If

			If StringIsNullOrEmpty(color) Then
				color = ""
			End If
			If StringIsNullOrEmpty(msg) Then
				msg = ""
			End If
			If StringIsNullOrEmpty(mtype) Then
				mtype = ""
			End If
			If StringIsNullOrEmpty(sFrom) Then
				sFrom = ""
			End If

			' rawmsg and dtype keep the text before HTML decoding; gLogSystem.Add receives those,
			' while the event and startup line get the decoded versions.
			Dim rawmsg As String = msg
			If rawmsg Is Nothing Then rawmsg = ""
			If Not StringIsNullOrEmpty(msg) Then
				msg = System.Web.HttpUtility.HtmlDecode(msg)
			End If
			dtype = mtype
			If dtype Is Nothing Then dtype = ""
			If Not StringIsNullOrEmpty(mtype) Then
				mtype = System.Web.HttpUtility.HtmlDecode(mtype)
			End If

			' A sender left empty by the steps above is replaced by the current thread's name.
			If StringIsNullOrEmpty(sFrom) Then
				sFrom = System.Threading.Thread.CurrentThread.Name
			End If
			dmsg = msg
			' Line breaks are removed so each entry stays on one "~!~"-separated line.
			dmsg = Replace(dmsg, vbCrLf, "")

			sLine = String.Format("{0} {1}~!~{2}~!~{3}{4}", DateTime.Now.ToString(), sFrom, mtype, dmsg, vbCrLf)
			' During startup, the line goes to the startup log and is also kept in gLogTempData,
			' and the log event is not raised.
			If gStartingUp Then
				Try
					WriteStartupLog(sLine)
				Catch
				End Try
			End If
			If gStartingUp Then
				gLogTempData &= (sLine)
			End If
			If (Not gStartingUp) And DoSetEvent Then
				SetLogEvent(Now, mtype, dmsg, color, Pri, sFrom, ErrorCode)
			End If
			If Not gLogSystem Is Nothing Then
				gLogSystem.Add(Now, dtype, rawmsg, color, Pri, sFrom, ErrorCode, DeviceID, EventID)
			End If

		Catch ex As Exception
		End Try
	End Sub
End Module
End Namespace
