' Turns a spoken reminder command into a scheduled reminder. VoiceCommandReminder pulls out the
' text to be recalled and, when an IND: token is present, the person it is for, then works out
' when it should fire. The time is found in stages: words are rewritten into tagged tokens (HR::,
' MN::, mnth:, day:), the tags are read back into a date and clock time, and the original word
' list supplies relative delays, weekdays, today/tomorrow and AM/PM, before everything is combined
' and passed to CreateDelayedVoiceRemindAction. VoiceCommandGetReminderText repeats only the text
' extraction and returns the text. Problems go to WriteMon, and most stages catch their own
' exceptions, so a failed stage leaves its defaults for the later ones.
Namespace SyvoNia
Partial Module VR_Utilities

#If False Then ' second copy of eMonth: the callers use the one in VR_Utilities.DelayedActions.vb
    Enum eMonth
        january = 1
        february = 2
        march = 3
        april = 4
        may = 5
        june = 6
        july = 7
        august = 8
        september = 9
        october = 10
        november = 11
        december = 12
    End Enum
#End If
    ''' <summary>
    ''' Parses VCommand and schedules one reminder; id and phrase are not read here, and host is not
    ''' used. The reminder text is cut from the untouched command, while the time comes from a
    ''' rewritten copy, so time words stay inside the reminder text.
    ''' </summary>
    Public Sub VoiceCommandReminder(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "")

        Dim FutureTime As Date = DateTime.MinValue
        Dim FutureDate As Date = DateTime.MinValue
        Dim DelayTotal As TimeSpan = New TimeSpan(0, 0, 0)
        Dim DelayUnits As Integer
        Dim FutureHour As Integer
        Dim FutureMinute As Integer
        Dim tmpstr As String
        Dim n As Integer
        Dim VoicePhraseTag As String
        ' Tokens are lower-cased before they are compared with these names, so only entries that
        ' are lower case can match.
        Dim DaysOfWeek() As String = GetDayNameArray(True, False)
        Dim FutureDay As String = ""
        Dim ReminderTime As String = ""
        Dim B() As String
        Dim PIndex As Integer
        Dim rs As String = VCommand.ToLower
        Dim [rem] As String = ""
        Dim Person As Reminder_People = Nothing
        Dim FoundRIND As Boolean = False
        Dim rind As Integer
        Dim IsTheNext As Boolean = False
        Dim TimeStr As String

        'take reminder command apart then put back togeter with known formats for parser
        'to be able to read and setup the reminder command
        B = Split(VCommand, " ")
        Try
            ' When several IND: tokens appear, the last one decides the text and the person.
            For n = 0 To UBound(B)
                If B(n) Is Nothing Then B(n) = ""
                If B(n).Trim.ToUpper.StartsWith("IND:") Then
                    FoundRIND = True
                    VoicePhraseTag = Mid((B(n).Trim), 5)
                    PIndex = InStr(VCommand, B(n).Trim)
                    ' Everything after the IND: token is the reminder text; InStr finds the
                    ' token's first occurrence in the original command.
                    [rem] = Mid(VCommand, PIndex + Len(B(n).Trim)).Trim
                    ' Val reads only the leading digits, so "IND:3x" gives index 3; a lookup that
                    ' throws leaves Person as Nothing, which the check below turns into a warning.
                    rind = CInt(Val(VoicePhraseTag.Trim))
                    Try
                        Person = gReminders.GetByIndex(rind)
                    Catch ex As Exception
                        Person = Nothing
                    End Try
                End If
            Next

            'must use Reminder in the command before the reminder itself
            If Not FoundRIND Then
                ' "reminder" is looked for before "remind me", so a command containing both keeps
                ' the text after "reminder".
                PIndex = InStr(rs, "reminder")
                If PIndex Then
                    ' "reminder" is 8 characters, so +9 also skips the following space: in "set a
                    ' reminder to call" the match is at 7 and the text starts at 16, giving "to
                    ' call".
                    [rem] = Mid(VCommand, PIndex + 9)
                Else
                    PIndex = InStr(rs, "remind me")
                    If PIndex Then
                        [rem] = Mid(VCommand, PIndex + 10) 'set rem = remind me [that] remind text *** 10 chars **
                    End If
                End If
            End If

            'instead of comparing to the capture rind vs Personn just see if the reminder is not ""
            If [rem].Trim = "" Then
                WriteMon("Warning", "Could not get reminder from """ & VCommand, "", 0, "HubServer", 0, True, 0, 0)
                Exit Sub
            End If

            ' An index was given but no person was found, so the reminder is dropped rather than
            ' sent to nobody.
            If FoundRIND And Person Is Nothing Then
                WriteMon("Warning", "Could not get reminder person label from """ & VCommand, "", 0, "HubServer", 0, True, 0, 0)
                Exit Sub
            End If

            ' "to " is removed before "that ", so "to that x" loses both but "that to x" keeps
            ' "to".
            [rem] = [rem].Trim
            If [rem].ToLower.StartsWith("to ") Then
                [rem] = Mid([rem], 4)
            End If
            If [rem].ToLower.StartsWith("that ") Then
                [rem] = Mid([rem], 6)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing reminder voice command reminder text: " & ex.Message & " at " & Erl.ToString, "", 0, "HubServer", 0, True, 0, 0)
        End Try

        'format known reminder patterns before parsing
        Dim Words() As String = VCommand.Split(" ")
        ' Entries are rewritten in place and the index never skips ahead, so tags written into
        ' later entries are met again and must fall through the Else branch without change.
        For n = 0 To Words.Count - 1
            Select Case Words(n).ToLower
                Case "one"
                    Words(n) = "1"
                Case "a.m.", "am"   '12 pm
                    ' A number before AM/PM becomes an hour tag; a "5:30" already became "HR::5
                    ' MN::30" and holds a colon, so it is not tagged twice.
                    If Not Words(n - 1).Contains(":") AndAlso IsANumber(Words(n - 1)) Then
                        Words(n - 1) = "HR::" & WordToNumber(Words(n - 1), False)
                    End If
                    Words(n) = "AM"
                Case "p.m.", "pm"   '12 pm
                    If Not Words(n - 1).Contains(":") AndAlso IsANumber(Words(n - 1)) Then
                        Words(n - 1) = "HR::" & WordToNumber(Words(n - 1), False)
                    End If
                    Words(n) = "PM"
                ' Any failure while converting the word before "o'clock" is ignored, leaving both
                ' words unchanged.
                Case "o'clock"
                    Try
                        Words(n - 1) = "HR::" & WordToNumber(Words(n - 1), False)
                        Words(n) = ""
                    Catch ex As Exception
                    End Try
                Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                    ' Month names become their number, e.g. "march" gives "mnth:3", using eMonth
                    ' from the other file since the copy above is excluded.
                    Words(n) = "mnth:" & CStr(CInt([Enum].Parse(GetType(eMonth), Words(n).ToLower)))
                    ' With "the" after the month, the next one or two words become the day; two
                    ' numeric words are added, e.g. "march the 2 1" would give day 3.
                    If n + 2 < Words.Count AndAlso Words(n + 1) = "the" Then
                        If n + 3 < Words.Count AndAlso IsANumber(Words(n + 3), True) Then
                            Words(n + 1) = "day:" & (WordToNumber(Words(n + 2), True) + WordToNumber(Words(n + 3), True))
                            Words(n + 2) = ""
                            Words(n + 3) = ""
                        Else
                            Words(n + 1) = "day:" & WordToNumber(Words(n + 2), True)
                            Words(n + 2) = "" 'only day # number used 
                        End If
                    ElseIf n + 1 < Words.Count Then
                        ' Without "the", the word after the month is the day, plus the next word's
                        ' value when that one is numeric too.
                        If n + 2 < Words.Count AndAlso IsANumber(Words(n + 2), True) Then
                            Words(n + 1) = "day:" & (WordToNumber(Words(n + 1), False) + WordToNumber(Words(n + 2), True))
                            Words(n + 2) = "" 'only day # number used 
                        Else
                            Words(n + 1) = "day:" & WordToNumber(Words(n + 1), True)
                        End If
                    End If


                Case Else
                    If Words(n).Contains(":") Then
                        ' Tokens already tagged by the month or IND: handling are skipped; any
                        ' other "h:m" token is split into hour and minute tags.
                        If Not (Words(n).Contains("IND:") Or Words(n).Contains("day:") Or Words(n).Contains("mnth:")) Then
                            Try
                                Dim TimeS() = Split(Words(n), ":")
                                Words(n) = "HR::" & WordToNumber(TimeS(0), False) & " MN::" & WordToNumber(TimeS(1), False)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
            End Select
        Next

        ' Blanked entries leave double spaces after the join; the replaces below shrink those runs
        ' to one space.
        VCommand = String.Join(" ", Words)
        VCommand = VCommand.Replace("   ", " ")
        VCommand = VCommand.Replace("  ", " ")
        VCommand = VCommand.Trim()
        rs = VCommand.ToLower

        Try
            ' -1 marks month and day as not given; the year starts as the current one and may move
            ' forward below.
            Dim rMonth As Integer = -1
            Dim rDay As Integer = -1
            Dim rYear As Integer = Year(Now)

            If rs.Contains("mnth:") Then
                ' Only two characters after the tag are read, so months 1 to 12 fit, e.g. "mnth:3
                ' " gives "3 " and Val gives 3.
                tmpstr = Mid(VCommand, InStr(rs, "mnth:") + 5, 2)


                ' A leading "+" means next month and "0" means this month; anything else is read
                ' as a number.
                If Left(tmpstr, 1) = "+" Then
                    rMonth = Month(Now) + 1 'next month
                End If

                If Left(tmpstr, 1) = "0" Then rMonth = Month(Now)
                ' Val of "+" or "0" would give 0, which is why those two cases are settled before
                ' this line.
                If rMonth = -1 Then rMonth = Val(tmpstr.Trim)

                ' 13 rolls into January of the next year; an earlier month than now also moves to
                ' next year, e.g. month 3 asked for in October means March of next year.
                If rMonth = 13 Then
                    rMonth = 1
                    rYear += 1
                Else
                    If Month(Now) > rMonth Then rYear += 1
                End If

                If rMonth = -1 Then
                    WriteMon("Warning", "Could not get month from """ & tmpstr & """ of """ & VCommand, "", 0, "HubServer", 0, True, 0, 0)
                    Exit Try
                End If

            End If

            If rs.Contains("day:") Then
                ' Only two characters after the tag are read, so "day:21" gives 21.
                tmpstr = Mid(VCommand, InStr(rs, "day:") + 4, 2)
                rDay = Val(tmpstr.Trim)
                If rDay < 1 Or rDay > 31 Then
                    WriteMon("Warning", "Could not get day of the month from """ & tmpstr & """ of """ & VCommand, "", 0, "HubServer", 0, True, 0, 0)
                    Exit Try
                End If
                ' Within the current month, a day already gone moves the date one year on, as the
                ' same month next year is the next time that date comes.
                If Month(Now) = rMonth And Year(Now) = rYear Then
                    If Now.Day > rDay Then
                        rYear += 1 'if the current year has past the workable day of the month
                    End If
                End If
            End If

            ' With no month tag rMonth is still -1, which DaysInMonth rejects; the catch below
            ' logs it and FutureDate keeps MinValue, so only the later stages decide the date.
            If DateTime.DaysInMonth(rYear, rMonth) < rDay Then
                WriteMon("Warning", "There is no day " & rDay.ToString & " in the month of " & MonthName(rMonth, False) & " of " & rYear.ToString, "", 0, "HubServer", 0, True, 0, 0)
                Exit Try
            End If
            ' A month without a day leaves rDay at -1, so this constructor throws and FutureDate
            ' also stays MinValue.
            FutureDate = New Date(rYear, rMonth, rDay)

        Catch ex As Exception
            WriteMon("Error", "Processing future month device voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HubServer", 0, True, 0, 0)
        End Try

        Try
            ' Only the first MN:: and HR:: tags count, each read as two characters; if either is
            ' missing its value stays 0.
            If VCommand.ToLower.Contains("mn::") Then
                tmpstr = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
                FutureMinute = Val(tmpstr.Trim)
            End If
            If VCommand.ToLower.Contains("hr::") Then
                tmpstr = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
                FutureHour = Val(tmpstr.Trim)
            End If
        Catch ex As Exception
        End Try

        IsTheNext = False
        'cycle through all the words to get values we want
        For n = 0 To UBound(B)
            Try
                ' "in <number> <unit>" sets an absolute time from now, e.g. "in 10 minutes"; the
                ' check runs on the unconverted words, so the count must be written as digits.
                If B(n).Trim.ToLower = "in" And B(n + 1).Trim.ToLower <> "the" Then
                    If UBound(B) >= (n + 2) AndAlso IsNumeric(B(n + 1).Trim) And (B(n + 2).ToLower.Contains("second") Or B(n + 2).ToLower.Contains("minute") Or B(n + 2).ToLower.Contains("hour") Or B(n + 2).ToLower.Contains("day")) Then
                        DelayUnits = CInt(Val(B(n + 1).Trim))
                        ' Continue For skips the weekday and AM/PM check for this word; an index
                        ' past the end inside the Try is swallowed.
                        If DelayUnits < 1 Then Continue For
                        Select Case B(n + 2).Trim.ToLower
                            Case "seconds", "second"
                                DelayTotal = New TimeSpan(0, 0, DelayUnits)
                                FutureTime = Now.Add(DelayTotal)
                            Case "minutes", "minute"
                                DelayTotal = New TimeSpan(0, DelayUnits, 0)
                                FutureTime = Now.Add(DelayTotal)
                            Case "hours", "hour"
                                DelayTotal = New TimeSpan(DelayUnits, 0, 0)
                                FutureTime = Now.Add(DelayTotal)
                            Case "days", "day"
                                DelayTotal = New TimeSpan(DelayUnits, 0, 0, 0)
                                FutureTime = Now.Add(DelayTotal)
                            Case Else
                                Continue For
                        End Select
                    End If
                End If

            Catch ex As Exception
            End Try
            ' Only the last weekday or today/tomorrow word is kept, and only the last AM or PM
            ' that follows a number or clock time.
            Select Case B(n).Trim.ToLower
                Case "today", "tomorrow"
                    FutureDay = B(n).Trim.ToLower
                Case DaysOfWeek(0), DaysOfWeek(1), DaysOfWeek(2), DaysOfWeek(3), DaysOfWeek(4), DaysOfWeek(5), DaysOfWeek(6)
                    FutureDay = B(n).Trim.ToLower

                    ' IsTheNext records a "next" before the weekday; the day count below is at
                    ' least 1, so it does not change the result.
                    If n > 0 AndAlso B(n - 1).Trim.ToLower = "next" Then
                        IsTheNext = True
                    End If
                Case "am", "a.m."
                    ' Taken only after a number or a clock time, so the "am" of "I am" sets no time.
                    If n > 0 AndAlso (B(n - 1).Contains(":") Or IsANumber(B(n - 1))) Then ReminderTime = "AM"
                Case "pm", "p.m."
                    If n > 0 AndAlso (B(n - 1).Contains(":") Or IsANumber(B(n - 1))) Then ReminderTime = "PM"
            End Select
        Next

        TimeStr = ""
        Try
            ' An unset Date equals Nothing, so clock parsing runs only when no "in ..." delay set
            ' FutureTime.
            If FutureTime = Nothing Then
                ' The minute is padded to two digits, e.g. hour 5, minute 0, PM gives " 5:00 PM";
                ' with no hour the string is " 0:00 ", which parses as midnight today.
                TimeStr = " " & FutureHour.ToString & ":" & IIf(Len(FutureMinute.ToString) = 1, "0" & FutureMinute.ToString, FutureMinute.ToString) & " " & ReminderTime.ToUpper
                FutureTime = Date.Parse(Now.ToLongDateString & TimeStr)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future time reminder voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HubServer", 0, True, 0, 0)
        End Try

        'add days in because of day of the week
        Try
            If FutureDay.Trim = "" Then FutureDay = "today"
            If FutureDay <> "today" Then
                If FutureDay = "tomorrow" Then
                    FutureTime = DateAdd(DateInterval.Day, 1, FutureTime)
                Else
                    ' today ends up as the index whose name matches Now.DayOfWeek.
                    Dim today As Integer
                    For n = 0 To 6
                        If DaysOfWeek(Now.DayOfWeek) = DaysOfWeek(n) Then
                            today = n
                            Exit For
                        End If
                    Next
                    ' Counts days forward from tomorrow until the named weekday: on a Monday,
                    ' "friday" gives 4, and the same weekday as today gives 7, never 0.
                    Dim comingDay As Integer = 1
                    n = today + 1
                    If n = 7 Then n = 0
                    ' FutureDay was taken from DaysOfWeek itself, so this loop stops within seven
                    ' steps.
                    While DaysOfWeek(n) <> FutureDay
                        comingDay += 1
                        n += 1
                        If n = 7 Then n = 0
                    End While

                    If comingDay = 0 And IsTheNext Then
                        comingDay = 7
                    End If

                    Dim DelayWeeks As TimeSpan = New TimeSpan(comingDay, 0, 0, 0)

                    FutureTime = DateAdd(DateInterval.Day, comingDay, FutureTime)
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future day reminder voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HubServer", 0, True, 0, 0)
        End Try

        ' A clock time already gone today moves to tomorrow, e.g. "5 pm" said at 6 PM fires the
        ' next day at 5 PM.
        If FutureTime < Now Then 'if time set has already past, just add a day
            FutureTime = DateAdd(DateInterval.Day, 1, FutureTime)
        End If

        ' An explicit date replaces the day worked out above and keeps only its clock time; it
        ' runs after the past-time check, so that check never moves the explicit date.
        If FutureDate <> DateTime.MinValue Then
            FutureTime = Date.Parse(FutureDate.ToLongDateString & " " & FutureTime.ToLongTimeString)
        End If

        Try
            ' FutureTime is still MinValue only if every stage above failed to set it; the chosen
            ' person goes with the text.
            If FutureTime > DateTime.MinValue Then
                CreateDelayedVoiceRemindAction(FutureTime, [rem], Person)
            End If
        Catch ex As Exception
            WriteMon("Error", "Executing future period reminder voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HubServer", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats the text extraction of VoiceCommandReminder without a person lookup or time parsing;
    ''' id and phrase are not read.
    ''' </summary>
    Public Function VoiceCommandGetReminderText(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As String
        Dim rs As String = VCommand.ToLower
        Dim PIndex As Integer
        Dim rr As String = ""
        Dim n As Integer
        Dim B() As String
        Dim i As Boolean = False
        Dim VoicePhraseTag As String

        'take reminder command apart then put back togeter with known formats for parser
        'to be able to read and setup the reminder command
        B = Split(VCommand, " ")
        Try
            ' The last IND: token in the command decides where the text starts.
            For n = 0 To UBound(B)
                If B(n) Is Nothing Then B(n) = ""
                If B(n).Trim.ToUpper.StartsWith("IND:") Then
                    i = True
                    VoicePhraseTag = Mid((B(n).Trim), 5)
                    PIndex = InStr(VCommand, B(n).Trim)
                    rr = Mid(VCommand, PIndex + Len(B(n).Trim)).Trim

                End If
            Next

            'must use Reminder in the command before the reminder itself
            If Not i Then
                ' Offsets 9 and 10 skip the keyword and one space, as in VoiceCommandReminder;
                ' with neither keyword nor IND: token the result is an empty string.
                PIndex = InStr(rs, "reminder")
                If PIndex Then
                    rr = Mid(VCommand, PIndex + 9)
                Else
                    PIndex = InStr(rs, "remind me")
                    If PIndex Then
                        rr = Mid(VCommand, PIndex + 10) 'set rem = remind me [that] remind text *** 10 chars **
                    End If
                End If
            End If

            ' Leading "to " and then "that " are removed in the same order as in
            ' VoiceCommandReminder, so both methods return the same text for the same command.
            rr = rr.Trim
            If rr.ToLower.StartsWith("to ") Then
                rr = Mid(rr, 4)
            End If
            If rr.ToLower.StartsWith("that ") Then
                rr = Mid(rr, 6)
            End If

        Catch ex As Exception
            ' Any exception is logged and yields an empty string, which callers cannot tell apart
            ' from a command holding no reminder text.
            WriteMon("Error", "Processing reminder voice command reminder text: " & ex.Message & " at " & Erl.ToString, "", 0, "HubServer", 0, True, 0, 0)
            VoiceCommandGetReminderText = ""
            Exit Function
        End Try

        Return rr
    End Function

End Module
End Namespace
