' Turns a spoken command into either an immediate run of a HomeSeer event or a delayed action
' scheduled for a computed date and time. The event comes from an "evref:" token, and the id
' argument picks the mode: 92005 runs the event now, 92001 uses a clock time today, 92002 a
' relative "in N units" span, 92003 a month and day, and 92004 a named day. The words are first
' rewritten into tagged tokens (HR::, MN::, mnth:, day:) that later blocks read back by position,
' while the untouched tokens array drives the relative-span and day-name scans. Each stage fills
' shared locals (h, o, ap, foundday, s, t2), and a final gate hands t2 and event_id to
' CreateDelayedVoiceEventAction.
Imports System.Web
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Trigger
Imports HSDevices = HomeSeerAPI.IPlugInAPI

Namespace SyvoNia
Partial Module VR_Utilities
#Region "events voice commands"

	Public Sub VoiceCommandEventComplex(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, ByVal host As String, ByVal Phone_Line As Integer)
		' host is forwarded to Trigger.EventEnqueue, so a missing host becomes an empty string
		' before it is used.
		If host Is Nothing Then
			host = ""
		End If
		Dim tokens As String()
		Dim i, h, m, o As Integer
		Dim event_id As Integer
		Dim t2 As Date = Nothing
		Dim s As Date = Nothing
		Dim m1 As System.TimeSpan = New System.TimeSpan(0, 0, 0)
		Dim m2 As System.TimeSpan = New System.TimeSpan(0, 0, 0)
		Dim day_names As String() = GetDayNameArray(True, False)
		Dim foundday As String = ""
		Dim ii As Integer
		Dim ap As String = ""
		Dim a As String = ""
		Dim haystack As String = VCommand.ToLower
		Dim et As EventClass = Nothing
		Dim DomTrig As Boolean = False

		' process command
		tokens = Split(VCommand, " ")
		' get the event id from command
		Try
			' Only the first "evref:" token that resolves to an existing event is used; a
			' non-numeric or zero reference, or an unknown event id, logs a warning and abandons
			' the whole command.
			For i = 0 To UBound(tokens)
				If Not tokens(i) Is Nothing Then
					If tokens(i).Trim.ToLower.StartsWith("evref:") Then
						a = Replace(tokens(i).Trim.ToLower, "evref:", "")
						Try
							event_id = CInt(Val(a.Trim))
						Catch ex As Exception
							event_id = 0
						End Try
						If event_id < 1 Then
							WriteMon("Warning", "Did not find event reference in voice command """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
							Exit Sub
						Else
							Try
								et = EventManager.GetEvent(event_id)
							Catch ex As Exception
								et = Nothing
							End Try
							If Not et Is Nothing Then
								Exit For
							Else
								WriteMon("Warning", "Event reference " & event_id.ToString & " did not find event in voice command """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
								Exit Sub
							End If
						End If
					End If
				End If
			Next
		Catch ex As Exception
			WriteMon("Error", "Processing event voice command event reference: " & ex.Message & " at " & CStr(Erl()), "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		'run the event if requested
		Try
			' Runs the event immediately; the later Select Case leaves the method for 92005 before
			' anything is scheduled.
			If id = 92005 Then
				Trigger.EventEnqueue(et, "Voice Run Trigger (" & et.Name & ")", Now, host, Phone_Line, phrase, False)
			End If
		Catch ex As Exception
			WriteMon("Error", "Processing event voice run command: " & ex.Message & " at " & CStr(Erl()), "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		' Rewrites spoken time and date words in place so that later searches can find fixed tags,
		' for example "seven p.m." becomes "HR::7 PM".
		Dim words As String() = VCommand.Split(" "c)
		For i = 0 To words.Count - 1
			Select Case words(i).ToLower
				Case "one"
					words(i) = "1"
				Case "a.m."
					' Only a bare hour word is tagged; a preceding "7:30" is left for the Case
					' Else branch, which splits it into hour and minute tags.
					If Not words(i - 1).Contains(":") Then words(i - 1) = "HR::" & WordToNumber(words(i - 1), False)
					words(i) = "AM"
				Case "p.m."
					If Not words(i - 1).Contains(":") Then words(i - 1) = "HR::" & WordToNumber(words(i - 1), False)
					words(i) = "PM"
				' If "o'clock" is the first word, reading the previous word fails and the Try
				' leaves both words unchanged.
				Case "o'clock"
					Try
						words(i - 1) = "HR::" & WordToNumber(words(i - 1), False)
						words(i) = ""
					Catch ex As Exception
					End Try

				' Month names become their eMonth value, and the following words become a day tag,
				' for example "june the fifth" gives "mnth:N day:5" with the spent words blanked.
				Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
					words(i) = "mnth:" & CInt(CType([Enum].Parse(GetType(eMonth), words(i).ToLower), eMonth))
					Try
						If words(i + 1) = "the" Then
							If i + 3 < words.Count() AndAlso IsANumber(words(i + 3), True) Then
								' Two number words after "the" are added together, as with a tens
								' word followed by an ordinal.
								words(i + 1) = "day:" & (WordToNumber(words(i + 2), True) + WordToNumber(words(i + 3), True))
								words(i + 2) = ""
								words(i + 3) = ""
							Else
								words(i + 1) = "day:" & WordToNumber(words(i + 2), True)
								words(i + 2) = ""
							End If
						Else
							If i + 2 < words.Count() AndAlso IsANumber(words(i + 2), True) Then
								words(i + 1) = "day:" & (WordToNumber(words(i + 1), False) + WordToNumber(words(i + 2), True))
								words(i + 2) = ""
							Else
								words(i + 1) = "day:" & WordToNumber(words(i + 1), True)
							End If
						End If
					Catch ex As Exception
					End Try

				Case Else
					' Any other word that contains a colon and is not already a reference or day
					' tag is treated as hours:minutes.
					If Not (words(i).Contains("EVREF") Or words(i).Contains("day:")) And words(i).Contains(":") Then
						Try
							Dim tc As String() = Split(words(i), ":")
							words(i) = "HR::" & WordToNumber(tc(0), False) & " MN::" & WordToNumber(tc(1), False)
						Catch ex As Exception
						End Try
					End If
			End Select
		Next
		' Blanked words leave runs of spaces, and these replacements collapse them before the
		' positional reads below.
		VCommand = String.Join(" ", words) 'reassemble vcmd string
		VCommand = VCommand.Replace("   ", " ")
		VCommand = VCommand.Replace("  ", " ")
		VCommand = VCommand.Trim
		haystack = VCommand.ToLower

		'for future month
		Try
			If id = 92003 Then
				Dim m9 As Int32 = -1
				Dim dd As Integer = -1
				Dim yy As Integer = Year(Now)
				If haystack.Contains("mnth:") Then
					' Reads two characters after the tag, so "mnth:12" gives 12 and "mnth:3 day:5"
					' gives "3 ", which Val turns into 3. A leading "+" means next month and "0"
					' the current month.
					a = Mid(VCommand, InStr(haystack, "mnth:") + 5, 2)
					If Left(a, 1) = "+" Then m9 = Month(Now) + 1 'word to month number: next, previous, this, etc,
					If Left(a, 1) = "0" Then m9 = DateAndTime.Month(Now) 'word to month number: next, previous, this, etc,
					If m9 = -1 Then m9 = CInt(Val(a.Trim))
					' Month 13 wraps to January of the next year. A month earlier than the current
					' one is also pushed to next year: in March, "january" means January of next
					' year.
					If m9 = 13 Then
						m9 = 1
						yy += 1
					ElseIf Month(Now) > m9 Then
						yy += 1
					End If
					If m9 = -1 Then
						WriteMon("Warning", "Could not get month from """ & a & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
						Exit Try
					End If
				End If
				If haystack.Contains("day:") Then
					a = Mid(VCommand, InStr(haystack, "day:") + 4, 2)
					dd = CInt(Val(a.Trim))
					If dd < 1 Or dd > 31 Then
						WriteMon("Warning", "Could not get day of the month from """ & a & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
						Exit Try
					End If
					' For the current month a day already past rolls to next year, so on March 10
					' "march the fifth" gives March 5 of next year.
					Dim ff As Boolean = (Month(Now) = m9) And (Year(Now) = yy)
					If ff And (Now.Day > dd) Then yy += 1
				End If
				' With no month tag m9 stays -1 and DaysInMonth throws, which the Catch logs.
				' Checking the day here rejects dates such as February 30.
				If DateTime.DaysInMonth(yy, m9) < dd Then
					WriteMon("Warning", "There is no day " & dd.ToString & " in the month of " & MonthName(m9) & " of " & yy.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
					Exit Try
				End If
				s = New Date(yy, m9, dd)
			End If

		Catch ex As Exception
			WriteMon("Error", "Processing future month event voice command: " & ex.Message & " at " & CStr(Erl()), "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		'for the time clause
		Try
			If VCommand.ToLower.Contains("mn::") Then
				' Like the month tag, only two characters after the tag are read, so "HR::10
				' MN::05" gives h = 10 and o = 5. Without tags both stay 0.
				a = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
				o = CInt(Val(a.Trim))
			End If
			If VCommand.ToLower.Contains("hr::") Then
				a = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
				h = CInt(Val(a.Trim))
			End If
		Catch ex As Exception
		End Try

		'do "in x min"
		DomTrig = False
		' Scans the original split words, not the rewritten ones, so a phrase like "in five
		' minutes" still holds its number word here.
		For i = 0 To UBound(tokens)
			Try
				' When "in" is the last word, reading the next word fails and the Catch skips the
				' relative-span check for that word.
				If tokens(i).Trim.ToLower = "in" And tokens(i + 1).Trim.ToLower <> "the" Then
					If UBound(tokens) < i + 2 Then Continue For
					' With m = 10 and "minutes", t2 becomes now plus 10 minutes. A zero or
					' negative count or an unlisted unit leaves t2 unchanged.
					If IsANumber(tokens(i + 1).Trim, False) And (tokens(i + 2).ToLower.Contains("second") Or tokens(i + 2).ToLower.Contains("minute") Or tokens(i + 2).ToLower.Contains("hour") Or tokens(i + 2).ToLower.Contains("day")) Then
						tokens(i + 1) = WordToNumber(tokens(i + 1), False)
						m = CInt(Val(tokens(i + 1).Trim))
						If m < 1 Then Continue For
						Select Case tokens(i + 2).Trim.ToLower
							Case "seconds", "second"
								m1 = New TimeSpan(0, 0, m)
								t2 = Now.Add(m1)
							Case "minutes", "minute"
								m1 = New TimeSpan(0, m, 0)
								t2 = Now.Add(m1)
							Case "hours", "hour"
								m1 = New TimeSpan(m, 0, 0)
								t2 = Now.Add(m1)
							Case "days", "day"
								m1 = New TimeSpan(m, 0, 0, 0)
								t2 = Now.Add(m1)
							Case Else
								Continue For
						End Select
					End If
				End If
			Catch ex As Exception
			End Try

			'Get day reference
			Select Case tokens(i).Trim.ToLower
				Case "today", "tomorrow"
					foundday = tokens(i).Trim.ToLower
				Case day_names(0), day_names(1), day_names(2), day_names(3), day_names(4), day_names(5), day_names(6)
					foundday = tokens(i).Trim.ToLower
					' "next" before a day name sets DomTrig.
					If i > 0 Then
						If tokens(i - 1).Trim.ToLower = "next" Then
							DomTrig = True
						End If
					End If
				Case "am", "a.m."
					ap = "AM"
				Case "pm", "p.m."
					ap = "PM"
			End Select
		Next

		'get future day
		Dim t1 As New TimeSpan
		Dim ThisDay As Boolean = False
		Try
			If id = 92004 Then
				' Without both AM/PM and an hour, a named-day command is dropped silently.
				If ap = "" Or h = 0 Then Exit Sub
				If foundday.Trim = "" Then
					ThisDay = True
					foundday = "today"
				End If
				' Builds a time suffix with a two-digit minute, for example h = 7, o = 5 and ap =
				' "PM" give " 7:05 PM".
				Dim dstr As String = " " & h.ToString & ":" & IIf(Len(o.ToString) = 1, "0" & o.ToString, o.ToString) & " " & ap.ToUpper
				If foundday = "today" Then
					t2 = Date.Parse(Now.ToLongDateString & dstr)
					' With no day spoken, a time that has already passed today moves to tomorrow.
					' An explicit "today" keeps the past time.
					If ThisDay Then
						If t2 < Now Then
							t1 = New TimeSpan(1, 0, 0, 0)
							t2 = Now.Add(t1)
							t2 = Date.Parse(t2.ToLongDateString & dstr)
						End If
					End If
				ElseIf foundday = "tomorrow" Then
					t1 = New TimeSpan(1, 0, 0, 0)
					t2 = Now.Add(t1)
					t2 = Date.Parse(t2.ToLongDateString & dstr)
				Else
					' Finds today's position in day_names, then counts forward to the spoken day.
					' From Monday, "wednesday" gives ii = 2, and naming today's own weekday loops
					' the full week to ii = 7.
					Dim p As Integer
					i = 0
					Do
						If day_names(Now.DayOfWeek) = day_names(i) Then
							p = i
							Exit Do
						End If
						i += 1
					Loop While i <= 6
					ii = 1
					i = p + 1
					If i > 6 Then i = 0
					Do Until (day_names(i) = foundday)
						ii += 1
						i += 1
						If i > 6 Then i = 0
					Loop
					If ii = 0 And DomTrig = True Then ii = 7
					t1 = New TimeSpan(ii, 0, 0, 0)
					t2 = Now.Add(t1)
					t2 = Date.Parse(t2.ToLongDateString & dstr)
				End If
			End If
		Catch ex As Exception
			WriteMon("Error", "Processing future day event voice command: " & ex.Message & " at " & CStr(Erl()), "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		'for future and today minimum time due
		Try
			If id = 92001 Or id = 92003 Then
				Dim dstr As String = " " & h.ToString & ":" & IIf(Len(o.ToString) = 1, "0" & o.ToString, o.ToString) & " " & ap.ToUpper
				' For 92003 only the time of day is taken from here; the date is replaced by s
				' further down.
				t2 = Date.Parse(Now.ToLongDateString & dstr)
			End If

		Catch ex As Exception
			WriteMon("Error", "Processing future time event voice command: " & ex.Message & " at " & CStr(Erl()), "", 0, "HomeSeer", 0, True, 0, 0)
		End Try

		' Drops the command when its mode produced no date. 92002 depends only on the "in N units"
		' scan having set t2.
		Select Case id
			Case 92001
				' today event
				If t2 = Nothing Then Exit Sub
			Case 92002
				' future timed event
				If t2 = Nothing Then Exit Sub
			Case 92003
				'month event
				If s = Nothing Then Exit Sub
			Case 92004
				' next day event
				If t2 = Nothing Then Exit Sub
			Case 92005
				'event run
				Exit Sub
		End Select

		' setup the new event
		' events that reference x seconds from now

		If t2 = Nothing Then t2 = Now
		' Joins the month-mode date with the time of day, for example June 5 and 7:05 PM.
		If s <> Nothing Then t2 = Date.Parse(s.ToLongDateString & " " & t2.ToLongTimeString)
		Try
			' Nothing for a Date is its minimum value, so this holds for any real date and time
			' that was computed.
			If t2 > Nothing Then
				CreateDelayedVoiceEventAction(t2, event_id)
			End If
		Catch ex As Exception
			WriteMon("Error", "Executing future period reminder voice command: " & ex.Message & " at " & CStr(Erl()), "", 0, "HomeSeer", 0, True, 0, 0)
		End Try
	End Sub

#End Region

End Module
End Namespace
