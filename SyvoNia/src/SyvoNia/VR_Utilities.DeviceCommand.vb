' Turns a recognized voice command into device actions, with the numeric id choosing the branch.
' Each branch finds the target device or devices, matches spoken words to a device control through
' the GetDeviceCAPIControl helpers, and either runs that control at once through
' Exec.ControlDevice or passes a start or restore time to CreateDelayedVoiceDeviceAction. Results
' go back through fields on the object taken from gSpeech.ResponseObject, and the returned string
' carries speech only for status queries. The timed branch first rewrites spoken times, months and
' days into HR::, MN::, mnth: and day: markers, and later steps read those markers back by
' position.
#If Not MONO Then
Imports System.Management

#End If
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Web
Imports Scheduler
Imports System.Net.Mail
Imports RssToolkit.Rss
Imports System.Security.Cryptography
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.Jui.Views
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module VR_Utilities

    ''' <summary>
    ''' The result is an empty string unless the status branch fills sSpokenResponse. Every other
    ''' outcome, including device-not-found, is reported by setting ResponseType, Errored or
    ''' CustomResponse on response.
    ''' </summary>
    Public Function VoiceCommandDevice(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "") As String

        Dim ii, i2, i3 As Integer
        Dim sS() As String
        Dim ndx As Integer
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim sAdjustedCommandText As String = ""
        Dim NextDay As Boolean = False
        Dim setValue As Double
        Dim command As Scheduler.Classes.DEVICE_COMMAND
        Dim devcommand_found As Boolean = False
        ' Branches write their outcome here. The check at the end only falls back to
        ' COMMAND_NOT_FOUND when no branch set CommandFound and no branch set Errored.
        Dim response As SpeechResponse = gSpeech.ResponseObject
        Dim sSpokenResponse As String = ""
        ' CommandFound drives that final fallback. DeviceCommandSent records that a control has
        ' already run immediately, so the run-now path of the timed branch does not run it a
        ' second time.
        Dim CommandFound As Boolean = False
        Dim DeviceCommandSent As Boolean = False
        Dim ctrl As HomeSeerAPI.CAPI.CAPIControl = Nothing
        ' tDeviceSetting takes ABS from "to" or "set" and REL from "by". tDeviceTime takes the
        ' unit setting, UNIT_TEMP or UNIT_PCT, and holds no time.
        Dim tDeviceSetting As New Scheduler.Classes.DEVICE_COMMAND_SETTING
        Dim tDeviceTime As New Scheduler.Classes.DEVICE_COMMAND_SETTING
        Dim UnitName As String = ""
        ' DateTime.MinValue, which is what Nothing gives here, means "not set". The dispatch at
        ' the end of the timed branch compares the start and stop times against it to choose
        ' between running now, scheduling, or both.
        Dim activityTime As DateTime = Nothing
        Dim activityTime_Stop As DateTime = Nothing
        ' Holds only a calendar date built from the mnth: and day: markers. The time of day is
        ' merged into it later.
        Dim activityTime_Future As DateTime = Nothing
        Dim timeSpan As New TimeSpan(0, 0, 0)
        ' The stop duration is kept apart from activityTime_Stop so the stop time can be rebuilt
        ' whenever the start time moves.
        Dim timeSpan_Stop As New TimeSpan(0, 0, 0)
        Dim deviceAction As String = ""
        ' When no am or pm word is spoken, the clock time is read as AM.
        Dim ampm As String = "AM"
        ' Despite its name, this is reused as scratch space for the two-character slices taken
        ' after every marker, not just month markers.
        Dim futureMonth As String = ""

        Select Case id

            Case 90000
                fDEBUG_VR("Handling DV_VC_ON_OFF, command: " & VCommand)
                Try
                    ' Tokens are scanned left to right. The first token, or token pair, that
                    ' resolves to a control wins, and Exit For stops the scan after that single
                    ' control has run.
                    sS = Split(VCommand, " ")

                    dv = Nothing
                    Try
                        ' Any exception from the lookup is treated the same as not finding the
                        ' device.
                        dv = VoiceCommandGetDevice(VCommand, id, phrase)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If dv Is Nothing Then
                        response.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        response.Errored = True
                        fDEBUG_VR("Exiting VoiceCommandDevice, dv is nothing, device not found.")
                        ' Exit Select leaves the whole id switch. The final check then sees
                        ' Errored already set and leaves DEVICE_NOT_FOUND in place.
                        Exit Select
                    End If
                    fDEBUG_VR("DV=" & dv.HSRef.ToString)

                    For ndx = 0 To UBound(sS)
                        Select Case sS(ndx)
                            Case "on"
                                ctrl = Nothing
                                Try
                                    ctrl = GetDeviceCAPIControlMatch(dv, "on", "", "", "")
                                Catch ex As Exception
                                    ctrl = Nothing
                                End Try
                                If ctrl IsNot Nothing Then
                                    ' The device's NO_LOG flag both suppresses this monitor entry
                                    ' and is passed to ControlDevice. The other run-now paths in
                                    ' this method follow the same pattern.
                                    If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                    Exec.ControlDevice(ctrl, dv.dvMISC_Check(Enums.dvMISC.NO_LOG))
                                    CommandFound = True
                                    DeviceCommandSent = True
                                    Exit For
                                End If
                            Case "off"
                                ctrl = Nothing
                                Try
                                    ctrl = GetDeviceCAPIControlMatch(dv, "off", "", "", "")
                                Catch ex As Exception
                                    ctrl = Nothing
                                End Try
                                If ctrl IsNot Nothing Then
                                    If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                    Exec.ControlDevice(ctrl, dv.dvMISC_Check(Enums.dvMISC.NO_LOG))
                                    CommandFound = True
                                    DeviceCommandSent = True
                                    Exit For
                                End If
                            Case Else
                                ctrl = Nothing
                                Try
                                    ' Any word other than on or off is tried together with the
                                    ' word after it, so two-word control labels can match. The
                                    ' last token is tried alone because no next word exists.
                                    If ndx = sS.GetUpperBound(0) Then
                                        ctrl = GetDeviceCAPIControlMatch(dv, sS(ndx), "", "", "")
                                    Else
                                        ctrl = GetDeviceCAPIControlMatch(dv, sS(ndx), sS(ndx + 1), "", "")
                                    End If
                                Catch ex As Exception
                                    ctrl = Nothing
                                End Try
                                If ctrl IsNot Nothing Then
                                    If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                    Exec.ControlDevice(ctrl, dv.dvMISC_Check(Enums.dvMISC.NO_LOG))
                                    DeviceCommandSent = True
                                    CommandFound = True
                                    Exit For
                                End If
                        End Select
                    Next

                Catch ex As Exception
                    ' Any unexpected failure is logged and does not set Errored. CommandFound
                    ' stays false, so the caller ends up with COMMAND_NOT_FOUND.
                    WriteMon("Error", "Handling device voice command type " & id.ToString & ", exception: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try

            Case 90001, 90011, 90012, 90013, 90021, 90022, 90023, 90031, 90032, 90033, 90041, 90042, 90043

                ' The weekday search further down treats dts(Now.DayOfWeek) as today's name. The
                ' keyword Select compares lowercased tokens against these entries.
                Dim dts() As String = GetDayNameArray(True, False)
                Dim dtMonth, dtDay, dtYear As Integer
                Dim dtHour, dtMinute As Integer

                ' sS keeps the raw spoken tokens, and only words is normalized below. The keyword
                ' scan therefore still sees raw forms such as "p.m.", "one" and the original
                ' number words, while marker reads and the device lookup use the rejoined
                ' VCommand.
                sS = Split(VCommand, " ")

                ' This is the starting level. It is also the fallback used below whenever a parsed
                ' number comes out negative.
                setValue = 20
                Dim words As String() = VCommand.Split(" "c)

                ' Each word is rewritten in place. For example, "7 p.m." becomes an HR:: marker
                ' carrying WordToNumber of "7", followed by "PM".
                For i As Integer = 0 To words.Count() - 1
                    Select Case words(i).ToLower
                        Case "one"
                            words(i) = "1"
                        Case "a.m."
                            ' A clock form such as "7:30" sits before the am/pm word, so the Case
                            ' Else has already rewritten it into "HR::… MN::…". Its colon then
                            ' keeps it from being tagged as an hour a second time.
                            If words(i - 1).Contains(":") = False Then
                                words(i - 1) = "HR::" & WordToNumber(words(i - 1), False)
                            End If
                            words(i) = "AM"
                        Case "p.m."
                            If words(i - 1).Contains(":") = False Then
                                words(i - 1) = "HR::" & WordToNumber(words(i - 1), False)
                            End If
                            words(i) = "PM"
                        ' The word before "o'clock" is the hour. The emptied token leaves extra
                        ' spaces that are collapsed after the rejoin. At index 0, the empty Catch
                        ' absorbs the read of the missing previous word.
                        Case "o'clock"
                            Try
                                words(i - 1) = "HR::" & WordToNumber(words(i - 1), False)
                                words(i) = ""
                            Catch ex As Exception

                            End Try
                        Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                            ' The token is lowered to match the eMonth member names. The marker
                            ' carries the enum's value as text, and the date block reads only its
                            ' first two characters.
                            words(i) = "mnth:" & CType([Enum].Parse(GetType(eMonth), words(i).ToLower), eMonth)
                            ' Handles both "june the fifth" and "june fifth". A day spoken as two
                            ' words is stored as the sum of both converted words, and
                            ' the emptied tokens are collapsed when the command is rejoined.
                            If i + 1 >= words.Count() Then
                                ' No day follows the month.
                            ElseIf words(i + 1) = "the" Then
                                ' The two-word day is only tried when the third word after "the"
                                ' tests as a number, as in "june the twenty first". Otherwise the
                                ' single word after "the" is converted as the day.
                                If i + 3 < words.Count() AndAlso IsANumber(words(i + 3), True) Then
                                    words(i + 1) = "day:" & (CInt(WordToNumber(words(i + 2), True)) + CInt(WordToNumber(words(i + 3), True)))
                                    words(i + 2) = ""
                                    words(i + 3) = ""
                                ElseIf i + 2 < words.Count() Then
                                    words(i + 1) = "day:" & WordToNumber(words(i + 2), True)
                                    words(i + 2) = ""
                                End If
                            Else
                                ' Without "the", the two words right after the month are summed
                                ' when the second one tests as a number. Otherwise the word right
                                ' after the month alone is the day.
                                If i + 2 < words.Count() AndAlso IsANumber(words(i + 2), True) Then
                                    words(i + 1) = "day:" & (CInt(WordToNumber(words(i + 1), False)) + CInt(WordToNumber(words(i + 2), True)))
                                    words(i + 2) = ""
                                Else
                                    words(i + 1) = "day:" & WordToNumber(words(i + 1), True)
                                End If

                            End If

                        Case Else
                            ' The exclusions matter because day: markers are written ahead of the
                            ' loop position. When the loop reaches them, their colon would
                            ' otherwise split them again. DVREF tokens also contain a colon and
                            ' are left untouched.
                            If words(i).Contains(":") = True AndAlso Not (words(i).Contains("DVREF") Or words(i).Contains("day:") Or words(i).Contains("mnth:")) Then
                                Try
                                    Dim parts() As String = Split(words(i), ":")
                                    ' The result is one array entry that contains a space, for
                                    ' example "HR::7 MN::30" from "7:30". After the rejoin it
                                    ' reads as two separate markers.
                                    words(i) = "HR::" & WordToNumber(parts(0), False) & " MN::" & WordToNumber(parts(1), False)
                                Catch ex As Exception

                                End Try
                            End If
                    End Select
                Next
                ' Emptied entries become runs of two or three spaces after the join. The
                ' triple-space pass runs before the double-space pass, so both sizes collapse to a
                ' single space.
                VCommand = String.Join(" ", words)
                VCommand = VCommand.Replace("   ", " ")
                VCommand = VCommand.Replace("  ", " ")
                VCommand = VCommand.Trim
                dv = Nothing
                Try
                    ' The lookup now receives the marker-normalized text rather than the raw
                    ' phrase.
                    dv = VoiceCommandGetDevice(VCommand, id, phrase)
                Catch ex As Exception
                    dv = Nothing
                End Try

                If dv Is Nothing Then
                    response.ResponseType = eResponseType.DEVICE_NOT_FOUND
                    response.Errored = True
                    Exit Select
                End If

                Try
                    ' Only ids 90041 to 90043 build a calendar date. The year starts at the
                    ' current year and moves forward when the spoken date has already passed.
                    If id >= 90041 And id <= 90043 Then
                        dtDay = -1
                        dtMonth = -1
                        dtYear = Year(Now)
                        If VCommand.ToLower.Contains("mnth:") Then
                            ' Two characters are read after the marker, so a one-digit month
                            ' arrives with a trailing space that Trim removes before Val. A first
                            ' character of "+" means next month, and "0" means the current month.
                            futureMonth = Mid(VCommand, InStr(VCommand.ToLower, "mnth:") + 5, 2)
                            If Left(futureMonth, 1) = "+" Then
                                dtMonth = Month(Now) + 1
                            End If
                            If Left(futureMonth, 1) = "0" Then
                                dtMonth = Month(Now)
                            End If
                            If dtMonth = -1 Then
                                dtMonth = Convert.ToInt32(Val(futureMonth.Trim))
                            End If
                            ' Worked cases: in December, "+" yields 13, which becomes January of
                            ' next year. In October, a spoken March (3) is earlier than the
                            ' current month, so it also moves to next year.
                            If dtMonth = 13 Then
                                dtMonth = 1
                                dtYear += 1
                            ElseIf Month(Now) > dtMonth Then
                                dtYear += 1
                            End If
                            If dtMonth = -1 Then
                                WriteMon("Warning", "Could not get month from """ & futureMonth & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                                GoTo future_date_time
                            End If
                        End If
                        If VCommand.ToLower.Contains("day:") Then
                            ' The day marker is read the same two-character way. Valid days 1 to
                            ' 31 always fit in two characters; for example "day:5 " yields 5.
                            futureMonth = Mid(VCommand, InStr(VCommand.ToLower, "day:") + 4, 2)
                            dtDay = Convert.ToInt32(Val(futureMonth.Trim))
                            If dtDay < 1 Or dtDay > 31 Then
                                WriteMon("Warning", "Could not get day of the month from """ & futureMonth & """ of """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                                GoTo future_date_time
                            End If
                            ' A day earlier in the current month moves to next year. For example,
                            ' on June 20, "june fifth" gives June 5 of next year.
                            If Month(Now) = dtMonth And Year(Now) = dtYear And Now.Day > dtDay Then
                                dtYear += 1
                            End If
                        End If
                        ' This catches dates such as February 30. Date failures jump past the
                        ' construction, which leaves activityTime_Future unset. A month or day
                        ' that never appeared leaves -1 in place, and the resulting exception is
                        ' logged by the Catch below.
                        If DateTime.DaysInMonth(dtYear, dtMonth) < dtDay Then
                            WriteMon("Warning", "There is no day " & dtDay.ToString & " in the month of " & MonthName(dtMonth) & " of " & dtYear.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                            GoTo future_date_time
                        End If
                        ' Only the date is stored here, at midnight. The spoken time of day is
                        ' merged in later, in the date-shifting block.
                        activityTime_Future = New DateTime(dtYear, dtMonth, dtDay)
                    End If

                Catch ex As Exception
                    WriteMon("Error", "Processing future month device voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try
' Every date failure jumps here, as does the normal path. The hour and minute are read for every
' id in this group, not just the dated ones.
future_date_time:

                Try
                    ' Each marker is again sliced at two characters: "HR::7 MN::30" gives hour 7
                    ' and minute 30. A missing marker leaves the value at 0, so a command with no
                    ' spoken time builds the clock time 0:00.
                    If VCommand.ToLower.Contains("mn::") Then
                        futureMonth = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
                        dtMinute = Convert.ToInt32(Val(futureMonth.Trim))
                    End If
                    If VCommand.ToLower.Contains("hr::") Then
                        futureMonth = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
                        dtHour = Convert.ToInt32(Val(futureMonth.Trim))
                    End If
                Catch ex As Exception
                End Try

                NextDay = False
                ' After a normal finish, ii equals UBound(sS) + 1. After an Exit For, ii holds the
                ' index of the token whose control ran. The ABS and REL value reading below
                ' depends on ii through sS(ii - 1).
                For ii = 0 To UBound(sS)
                    Try

                        ' And evaluates both operands, so at the last token the read of sS(ii + 1)
                        ' raises, and the empty Catch below absorbs it. "in the" is excluded so
                        ' that a location phrase after "in" is not taken for a delay.
                        If sS(ii).Trim.ToLower = "in" And sS(ii + 1).Trim.ToLower <> "the" Then
                            'If this is the last word, exit
                            If UBound(sS) < ii + 2 Then Continue For
                            'Make sure the next token is a number or integer expressed as a word
                            If IsANumber(sS(ii + 1).Trim, False) Then
                                sS(ii + 1) = WordToNumber(sS(ii + 1), False)
                                ' The Contains test only prefilters; the exact Select below
                                ' decides.
                                If sS(ii + 2).ToLower.Contains("second") Or sS(ii + 2).ToLower.Contains("minute") Or sS(ii + 2).ToLower.Contains("hour") Or sS(ii + 2).ToLower.Contains("day") Then
                                    'Make sure the next token is a valid period
                                    'Make sure a value greater then zero
                                    Dim delayDelay As Integer = Convert.ToInt32(Val(sS(ii + 1).Trim))
                                    ' Continue For also skips the keyword Select for this token.
                                    ' That costs nothing, because "in" has an empty case there.
                                    If delayDelay < 1 Then Continue For
                                    'We will act on this in a bit
                                    Select Case sS(ii + 2).Trim.ToLower
                                        Case "seconds", "second"
                                            timeSpan = New TimeSpan(0, 0, delayDelay)
                                            ' For example, "in 10 minutes" sets timeSpan to 10
                                            ' minutes and activityTime to Now plus that span. A
                                            ' later "in" phrase would overwrite both.
                                            activityTime = Now.Add(timeSpan)
                                        Case "minutes", "minute"
                                            timeSpan = New TimeSpan(0, delayDelay, 0)
                                            activityTime = Now.Add(timeSpan)
                                        Case "hours", "hour"
                                            timeSpan = New TimeSpan(delayDelay, 0, 0)
                                            activityTime = Now.Add(timeSpan)
                                        Case "days", "day"
                                            timeSpan = New TimeSpan(delayDelay, 0, 0, 0)
                                            activityTime = Now.Add(timeSpan)
                                        Case Else
                                            Continue For
                                    End Select
                                End If
                            End If
                        End If
                    Catch
                        'Shouldn't happen, but we have protected ourselves from stupid here
                    End Try

                    Try
                        ' The "for" phrase sets only the stop time and its duration. The device is
                        ' switched by the keyword scan or the dispatch at the end.
                        If sS(ii).Trim.ToLower = "for" Then
                            'If this is the last word, exit
                            If UBound(sS) < ii + 2 Then Continue For
                            'Make sure the next token is a integer 
                            If IsANumber(sS(ii + 1).Trim, False) And (sS(ii + 2).ToLower.Contains("second") Or sS(ii + 2).ToLower.Contains("minute") Or sS(ii + 2).ToLower.Contains("hour") Or sS(ii + 2).ToLower.Contains("day")) Then
                                sS(ii + 1) = WordToNumber(sS(ii + 1), False)
                                'Make sure the next token is a valid period
                                'Make sure a value greater then zero
                                Dim delayDelay As Integer = Convert.ToInt32(Val(sS(ii + 1).Trim))
                                If delayDelay < 1 Then Continue For
                                'We will act on this in a bit
                                Select Case sS(ii + 2).Trim.ToLower
                                    Case "seconds", "second"
                                        timeSpan_Stop = New TimeSpan(0, 0, delayDelay)
                                        ' The stop time is measured from a start already set by an
                                        ' earlier "in" phrase, otherwise from Now. For example,
                                        ' "in 10 minutes for 1 hour" stops 70 minutes from now.
                                        ' Ids 90031 and above rebuild this value after the start
                                        ' time is finalized.
                                        If activityTime > DateTime.MinValue Then
                                            activityTime_Stop = activityTime.Add(timeSpan_Stop)
                                        Else
                                            activityTime_Stop = Now.Add(timeSpan_Stop)
                                        End If
                                    Case "minutes", "minute"
                                        timeSpan_Stop = New TimeSpan(0, delayDelay, 0)
                                        If activityTime > DateTime.MinValue Then
                                            activityTime_Stop = activityTime.Add(timeSpan_Stop)
                                        Else
                                            activityTime_Stop = Now.Add(timeSpan_Stop)
                                        End If
                                    Case "hours", "hour"
                                        timeSpan_Stop = New TimeSpan(delayDelay, 0, 0)
                                        If activityTime > DateTime.MinValue Then
                                            activityTime_Stop = activityTime.Add(timeSpan_Stop)
                                        Else
                                            activityTime_Stop = Now.Add(timeSpan_Stop)
                                        End If
                                    Case "days", "day"
                                        timeSpan_Stop = New TimeSpan(delayDelay, 0, 0, 0)
                                        If activityTime > DateTime.MinValue Then
                                            activityTime_Stop = activityTime.Add(timeSpan_Stop)
                                        Else
                                            activityTime_Stop = Now.Add(timeSpan_Stop)
                                        End If
                                    Case Else
                                        Continue For
                                End Select
                            End If
                        End If
                    Catch
                        'Shouldn't happen, but we have protected ourselves from stupid here
                    End Try


                    ' Most keywords only record settings for later steps. Only the Case Else runs
                    ' a control immediately.
                    Select Case sS(ii).Trim.ToLower
                        Case "on", "lock", "open"
                            ctrl = Nothing
                            Try
                                ' The spoken word is passed along so that lock, open and on can
                                ' select different controls of the same use. The control is not
                                ' run here; its label is kept for scheduling, and ctrl is kept for
                                ' the run-now dispatch.
                                ctrl = GetDeviceCAPIControlMatchByUse(dv, EControlUse.[On], sS(ii).Trim.ToLower)
                            Catch ex As Exception
                                ctrl = Nothing
                            End Try
                            ' setValue becomes 100 for on and 0 for off. The dispatch later uses
                            ' these values to choose the (On) or (Off) log text.
                            setValue = 100
                            If ctrl IsNot Nothing Then
                                sAdjustedCommandText = ctrl.Label
                            End If

                        Case "off", "unlock", "close"
                            ctrl = Nothing
                            Try
                                ctrl = GetDeviceCAPIControlMatchByUse(dv, EControlUse.Off, sS(ii).Trim.ToLower)
                            Catch ex As Exception
                                ctrl = Nothing
                            End Try
                            setValue = 0
                            If ctrl IsNot Nothing Then
                                sAdjustedCommandText = ctrl.Label
                            End If
                        ' INC and DEC are only read in the REL branch. Under ABS the direction
                        ' words are ignored.
                        Case "dim", "decrease", "lower", "less"
                            command = Scheduler.Classes.DEVICE_COMMAND.DEC
                        Case "bright", "brighten", "increase", "raise", "more"
                            command = Scheduler.Classes.DEVICE_COMMAND.INC
                        Case "to", "set"
                            tDeviceSetting = Scheduler.Classes.DEVICE_COMMAND_SETTING.ABS
                        Case "by"
                            tDeviceSetting = Scheduler.Classes.DEVICE_COMMAND_SETTING.REL
                        Case "degrees"
                            tDeviceTime = Scheduler.Classes.DEVICE_COMMAND_SETTING.UNIT_TEMP
                        Case "percent"
                            tDeviceTime = Scheduler.Classes.DEVICE_COMMAND_SETTING.UNIT_PCT
                            ' A numeric word right before "percent" fixes the value and sets
                            ' devcommand_found, so the ABS and REL branches skip their own
                            ' reading. A number given in words is left for those branches to read.
                            If IsNumeric(sS(ii - 1).Trim) Then
                                setValue = Convert.ToInt32(Val(sS(ii - 1).Trim))
                                devcommand_found = True
                            End If
                        Case "today", "tomorrow"
                            UnitName = sS(ii).Trim.ToLower
                        ' A weekday name becomes the target day. "next friday" also sets NextDay.
                        Case dts(0), dts(1), dts(2), dts(3), dts(4), dts(5), dts(6)
                            UnitName = sS(ii).Trim.ToLower
                            If ii > 0 AndAlso sS(ii - 1).Trim.ToLower = "next" Then
                                NextDay = True
                            End If
                        Case "at"
                        Case "am", "a.m."
                            ampm = "AM"
                        Case "pm", "p.m."
                            ampm = "PM"
                        Case "in"
                        ' Any other token is tried with up to three following tokens as a control
                        ' match. A hit runs immediately, and the Exit For ends keyword collection,
                        ' so later words are not scanned.
                        Case Else
                            ctrl = Nothing
                            Try
                                If ii = sS.GetUpperBound(0) Then
                                    ctrl = GetDeviceCAPIControlMatch(dv, sS(ii).ToString, "", "", "")
                                ElseIf ii + 3 <= sS.GetUpperBound(0) Then
                                    ctrl = GetDeviceCAPIControlMatch(dv, sS(ii), sS(ii + 1), sS(ii + 2), sS(ii + 3))
                                ElseIf ii + 2 <= sS.GetUpperBound(0) Then
                                    ctrl = GetDeviceCAPIControlMatch(dv, sS(ii), sS(ii + 1), sS(ii + 2), "")
                                Else
                                    ctrl = GetDeviceCAPIControlMatch(dv, sS(ii), sS(ii + 1), "", "")
                                End If
                            Catch ex As Exception
                                ctrl = Nothing
                            End Try
                            ' The DeviceCommandSent guard keeps one spoken command from running
                            ' more than one control in this loop.
                            If ctrl IsNot Nothing And Not DeviceCommandSent Then
                                If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                                DeviceCommandSent = True
                                Exec.ControlDevice(ctrl, dv.dvMISC_Check(Enums.dvMISC.NO_LOG))
                                CommandFound = True
                                Exit For
                            End If
                    End Select


                Next

                If dv Is Nothing Then
                    response.ResponseType = eResponseType.DEVICE_NOT_FOUND
                    Exit Select
                End If

                ' ABS sets the level to the spoken number. REL adds or subtracts it from the
                ' device's current value.
                Select Case tDeviceSetting


                    Case Scheduler.Classes.DEVICE_COMMAND_SETTING.ABS
                        If Not devcommand_found Then
                            ' When the loop finished normally, sS(ii - 1) is the last spoken word,
                            ' so "set kitchen light to 50" reads 50. When the last word is not
                            ' digits, a number formed by the last two words, such as "forty five",
                            ' is tried first.
                            If IsNumeric(sS(ii - 1).Trim) Then
                                setValue = Convert.ToInt32(Val(sS(ii - 1).Trim))
                                If setValue < 0 Then setValue = 20
                            Else
                                If IsANumber(sS(ii - 2), False) Then
                                    setValue = WordToNumber(sS(ii - 2) & " " & sS(ii - 1), False)
                                Else
                                    setValue = WordToNumber(sS(ii - 1), False)
                                End If
                            End If
                        End If

                        ctrl = Nothing
                        Try
                            ' Worked case: setValue 100 with no control at 100 tries 99 and then
                            ' 98. For any other value without a match, the ControlValue assignment
                            ' on Nothing raises, and the Catch leaves ctrl Nothing.
                            ctrl = GetDeviceCAPIControlDimMatch(dv, setValue)
                            If ctrl Is Nothing And setValue = 100 Then
                                ctrl = GetDeviceCAPIControlDimMatch(dv, 99)
                                If ctrl Is Nothing Then
                                    ctrl = GetDeviceCAPIControlDimMatch(dv, 98)
                                End If
                            Else
                                ctrl.ControlValue = setValue
                            End If
                        Catch ex As Exception
                            ctrl = Nothing
                        End Try
                        If ctrl IsNot Nothing Then
                            sAdjustedCommandText = ctrl.Label
                        End If
                    Case Scheduler.Classes.DEVICE_COMMAND_SETTING.REL

                        If Not devcommand_found Then
                            If IsNumeric(sS(ii - 1).Trim) Then
                                setValue = Convert.ToInt32(Val(sS(ii - 1).Trim))
                                If setValue < 0 Then setValue = 20
                            Else
                                If IsANumber(sS(ii - 2), False) Then
                                    setValue = WordToNumber(sS(ii - 2) & " " & sS(ii - 1), False)
                                Else
                                    setValue = WordToNumber(sS(ii - 1), False)
                                End If
                            End If
                        End If
                        ' The relative amount starts from the device's current value. With
                        ' percent, it is scaled to a share of that value.
                        Dim CurrentValue As Double = dv.HSdevValue
                        If tDeviceTime = Scheduler.Classes.DEVICE_COMMAND_SETTING.UNIT_PCT Then
                            ' For example, with a current value of 60, "increase by 50 percent"
                            ' gives 0.6 × 50 = 30, so CurrentValue becomes 90.
                            setValue = ((CurrentValue / 100) * setValue)
                        End If
                        Select Case command
                            Case Scheduler.Classes.DEVICE_COMMAND.INC
                                CurrentValue += setValue
                            Case Scheduler.Classes.DEVICE_COMMAND.DEC
                                CurrentValue -= setValue
                        End Select
                        ' The result is clamped to 0 to 100 before a control is searched.
                        If CurrentValue > 100 Then CurrentValue = 100
                        If CurrentValue < 0 Then CurrentValue = 0

                        ctrl = Nothing
                        Try
' Retry loop: a target of 100 with no matching control tries 99 and then 98. If neither matches,
' the value drops to 97 and no retry follows, so ctrl stays Nothing. A target such as 50 with no
' match is not retried at all.
Increase_Decrease:
                            ctrl = GetDeviceCAPIControlDimMatch(dv, CurrentValue)
                            If ctrl Is Nothing Then
                                CurrentValue -= 1
                                Select Case CurrentValue
                                    Case 99, 98
                                        GoTo Increase_Decrease
                                End Select
                            Else
                                setValue = CurrentValue
                            End If
                            ' setValue only takes the new value when a control matched. That is
                            ' the case where ControlValue is assigned.
                            If setValue = CurrentValue Then
                                ctrl.ControlValue = setValue
                            End If
                        Catch ex As Exception
                            ctrl = Nothing
                        End Try
                        If ctrl IsNot Nothing Then
                            sAdjustedCommandText = ctrl.Label
                        End If
                End Select

                Dim deviceSetText As String = ""
                Dim timeSpanFlag As Boolean = False

                ' Determine if future processing should be performed
                If id >= 90031 And id <= 90043 Then
                    'Build specific time for future device
                    Try

                        ' timeSpanFlag marks that no day was spoken. Only in that case may a time
                        ' that has already passed roll over to tomorrow.
                        If UnitName = "" Then
                            timeSpanFlag = True
                            UnitName = "today"
                        End If
                        ' For dated ids, "today" only serves to build a time of day here. The date
                        ' itself comes from activityTime_Future further down.
                        If id >= 90041 And id <= 90043 Then
                            UnitName = "today"
                        End If
                        ' Example: hour 7, minute 5 and PM give " 7:05 PM". The minute is padded
                        ' to two digits, and the string is appended to a long-date string before
                        ' being parsed.
                        Dim possibleActivityTime As String = dtHour.ToString & ":" & IIf(Len(dtMinute.ToString) = 1, "0" & dtMinute.ToString, dtMinute.ToString) & " " & ampm.ToUpper
                        possibleActivityTime = " " & possibleActivityTime.ToUpper
                        If UnitName = "today" Then
                            ' This overwrites any start time set by an "in" phrase. For example,
                            ' at 8 PM a spoken "7 PM" with no day becomes 7 PM tomorrow. Times
                            ' given with "today", "tomorrow" or a weekday never roll over.
                            activityTime = DateTime.Parse(Now.ToLongDateString & possibleActivityTime)
                            If timeSpanFlag And activityTime < Now Then
                                'Change the day to tomorrow
                                timeSpan = New TimeSpan(1, 0, 0, 0)
                                activityTime = DateTime.Parse(Now.Add(timeSpan).ToLongDateString & possibleActivityTime)
                            End If
                        ElseIf UnitName = "tomorrow" Then
                            timeSpan = New TimeSpan(1, 0, 0, 0)
                            activityTime = DateTime.Parse(Now.Add(timeSpan).ToLongDateString & possibleActivityTime)
                        Else
                            ' This finds today's index in dts by comparing names, so the search
                            ' below can start from tomorrow.
                            For ndx = 0 To 6
                                If dts(Now.DayOfWeek) = dts(ndx) Then
                                    i2 = ndx
                                    Exit For
                                End If
                            Next
                            ' i3 counts days ahead, starting at 1 for tomorrow and wrapping after
                            ' index 6. For example, "friday" spoken on a Monday gives 4, and
                            ' today's own weekday name gives 7, one week ahead.
                            i3 = 1
                            ndx = i2 + 1
                            If ndx > 6 Then ndx = 0
                            Do
                                If dts(ndx) = UnitName Then
                                    Exit Do
                                Else
                                    i3 += 1
                                End If
                                ndx += 1
                                If ndx > 6 Then ndx = 0
                            Loop
                            If i3 = 0 And NextDay Then i3 = 7
                            timeSpan = New TimeSpan(i3, 0, 0, 0)
                            activityTime = DateTime.Parse(Now.Add(timeSpan).ToLongDateString & possibleActivityTime)
                        End If
                        ' The stop time is rebuilt from the final start time plus the spoken
                        ' duration, so "for" phrases stay relative to the scheduled start.
                        If activityTime_Stop > DateTime.MinValue Then activityTime_Stop = activityTime.Add(timeSpan_Stop)
                    Catch ex As Exception
                        WriteMon("Error", "Processing future day device voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                End If

                'Actually going to process all the dates and times here
                If id >= 90041 And id <= 90043 Then
                    ' This block keeps the spoken clock times but moves them onto the spoken
                    ' calendar date. The start and stop keep the same number of days between them.
                    Dim deviceSetOffDayDiff As Integer = 0
                    Dim possibleActivityTime As DateTime
                    Dim possibleActivityTime_Stop As DateTime
                    Dim possibleActivityTimeText As String = ""
                    'Find the OFF/ON condition first
                    If activityTime = DateTime.MinValue Then
                        activityTime = Now
                    End If
                    If activityTime <> DateTime.MinValue And activityTime_Stop <> DateTime.MinValue Then
                        possibleActivityTimeText = activityTime.ToLongDateString
                        Dim possibleActivityTime_StopText = activityTime_Stop.ToLongDateString
                        ' Anchoring both dates at 11:00 AM counts whole calendar days only. For
                        ' example, a start at 10 PM and a stop at 2 AM the next day give 1 day,
                        ' whereas subtracting the actual times would give 0.
                        possibleActivityTime = DateTime.Parse(possibleActivityTimeText & " " & "11:00 AM")
                        possibleActivityTime_Stop = DateTime.Parse(possibleActivityTime_StopText & " " & "11:00 AM")

                        deviceSetOffDayDiff = Math.Abs(possibleActivityTime_Stop.Subtract(possibleActivityTime).Days)
                    End If
                    'Now figure out the base date, and change that
                    If activityTime <> DateTime.MinValue Then
                        ' The start keeps its time of day but takes the date of
                        ' activityTime_Future.
                        possibleActivityTimeText = activityTime_Future.ToLongDateString & " " & activityTime.ToLongTimeString
                        activityTime = DateTime.Parse(possibleActivityTimeText)
                    End If
                    If activityTime_Stop <> DateTime.MinValue Then
                        ' The stop is placed the same number of days after the future date. In the
                        ' earlier example, a future date of March 5 puts the stop at 2:00 AM on
                        ' March 6.
                        activityTime_Future = activityTime_Future.AddDays(deviceSetOffDayDiff)
                        activityTime_Stop = DateTime.Parse(activityTime_Future.ToLongDateString & " " & activityTime_Stop.ToLongTimeString)

                    End If
                End If

                ' We have these items:
                ' - activityTime or NOTHING from above indicating that this is a future time event, or it is for right now
                ' - activityTime_Stop or NOTHING from above indicating that the device event stops at a time

                Try

                    Dim val2 As Integer

                    If activityTime = DateTime.MinValue And activityTime_Stop = DateTime.MinValue Then

                        ' This is a normal device action command, do it now. 
                        If ctrl IsNot Nothing And Not DeviceCommandSent Then
                            If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                            CommandFound = True
                            Exec.ControlDevice(ctrl, dv.dvMISC_Check(Enums.dvMISC.NO_LOG))
                        End If

                    ElseIf activityTime > DateTime.MinValue And activityTime_Stop > DateTime.MinValue Then
                        ' The start is scheduled by control label. sAdjustedCommandText stays
                        ' empty when the on/off or dim matching found no control.
                        deviceAction = CreateDelayedVoiceDeviceAction(dv, activityTime, sAdjustedCommandText)
                        If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command scheduled: " & phrase & " [" & deviceAction & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                        ' The value 0 maps to (Off), and 99, 100 or 255 map to (On). Any other
                        ' value appears as a dim percentage in the log line for the stop action.
                        If setValue = 0 Then
                            deviceSetText = " (Off) "
                        Else
                            If setValue = 99 Or setValue = 100 Or setValue = 255 Then
                                deviceSetText = " (On) "
                            Else
                                deviceSetText = " (Dim " & setValue.ToString & "%) "
                            End If
                        End If
                        'Now do the Stop command here
                        setValue = dv.HSdevValue
                        ' The restore action uses the control that matches the device's value at
                        ' this moment. A device that was off before a timed "on" is therefore
                        ' scheduled to go back off.
                        ctrl = GetDeviceCAPIControlDimMatch(dv, setValue)
                        If ctrl IsNot Nothing Then
                            deviceAction = CreateDelayedVoiceDeviceAction(dv, activityTime_Stop, ctrl.Label)
                            If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command" & deviceSetText & "scheduled: " & phrase & " [" & deviceAction & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                            CommandFound = True
                        End If

                    ElseIf activityTime > DateTime.MinValue Then
                        ' Only a start time is set, so nothing runs now; the single action is
                        ' scheduled.
                        deviceAction = CreateDelayedVoiceDeviceAction(dv, activityTime, sAdjustedCommandText)
                        If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command scheduled: " & phrase & " [" & deviceAction & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                        CommandFound = True


                    ElseIf activityTime_Stop > DateTime.MinValue Then
                        ' Only a stop time is set. The current value is captured before the
                        ' change, the new level runs now, and a return to the captured value is
                        ' scheduled. For example, "on for 10 minutes" runs the control for 100 and
                        ' restores the old level 10 minutes later.
                        val2 = dv.HSdevValue
                        ctrl = GetDeviceCAPIControlDimMatch(dv, setValue)
                        If ctrl IsNot Nothing Then
                            If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                            Exec.ControlDevice(ctrl, dv.dvMISC_Check(Enums.dvMISC.NO_LOG))
                            CommandFound = True
                        End If
                        ctrl = GetDeviceCAPIControlDimMatch(dv, val2)
                        If ctrl IsNot Nothing Then
                            deviceAction = CreateDelayedVoiceDeviceAction(dv, activityTime_Stop, ctrl.Label)
                            If Not dv.dvMISC_Check(Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command" & deviceSetText & "scheduled: " & phrase & " [" & deviceAction & "]", "", 0, "HomeSeer", 0, True, 0, 0)
                            CommandFound = True
                        End If

                    End If
                Catch ex As Exception
                    WriteMon("Error", "Executing future/time period device voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try

            ' The status query reads the device's current status text and reports it rather than
            ' changing anything.
            Case 90061, 90062, 90063 'Status of
                Try
                    sS = Split(VCommand, " ")
                    dv = Nothing
                    dv = VoiceCommandGetDevice(VCommand, id, phrase)

                    If dv Is Nothing Then
                        response.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        response.Errored = True
                        Exit Select
                    End If


                    Dim cstatus As HomeSeerAPI.CAPI.CAPIStatus = CAPICode.CAPIGetStatus(dv)
                    response.ResponseType = eResponseType.CUSTOM
                    ' The status text is HTML-decoded and stripped of markup. The same sentence
                    ' goes into the custom response and into the returned speech string.
                    response.CustomResponse = "The status of " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " is " & stripHTMLutil(System.Web.HttpUtility.HtmlDecode(cstatus.Status))
                    sSpokenResponse = "The status of " & Scheduler.Global_Utils.DeviceName(dv, False, False, False) & " is " & stripHTMLutil(System.Web.HttpUtility.HtmlDecode(cstatus.Status))

                    CommandFound = True

                Catch ex As Exception
                    WriteMon("Error", "Executing device status voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
                End Try

            ' This group targets every matching device by location instead of a single named
            ' device, and can schedule start and end actions taken from the spoken start and end
            ' times.
            Case 90051 To 90058

                Dim deviceSetText As String = ""
                Dim phrase_raw As String = ""

                Dim DevicesToAdjust As DateTimeClass = Nothing
                ' The parsed start and end values use DateTime.MinValue to mean "absent". Their
                ' spoken phrases are removed so that only the action and location words remain.
                DevicesToAdjust = Build_Start_And_End_Data(VCommand)

                Try
                    ctrl = Nothing
                    Dim activityText As String = ""
                    phrase_raw = VCommand.Trim.ToLower
                    If DevicesToAdjust IsNot Nothing Then
                        'Strip out the starting date/time
                        If DevicesToAdjust.StartingValue <> DateTime.MinValue Then
                            phrase_raw = Replace(phrase_raw, DevicesToAdjust.StartingPhrase, "")
                        End If

                        'Strip out the ending date/time
                        If DevicesToAdjust.EndingValue <> DateTime.MinValue Then
                            phrase_raw = Replace(phrase_raw, DevicesToAdjust.EndingPhrase, "")
                        End If
                    End If
                    ' Compound fillers such as "the lights" and "of the" are removed before their
                    ' single words, and the lone "the" goes last. "all" becomes a space so its
                    ' neighbours stay apart.
                    phrase_raw = Regex.Replace(phrase_raw, "\bturn\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bshut\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\ball\b", " ")
                    phrase_raw = Regex.Replace(phrase_raw, "\bthe lights\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\blights\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bthe doors\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bdoors\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bthe lamps\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\blamps\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bof the\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bon the\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bin the\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bthe\b", "")
                    phrase_raw = Regex.Replace(phrase_raw, "\bto\b", "")
                    phrase_raw = Replace(phrase_raw, "    ", " ")
                    phrase_raw = Replace(phrase_raw, "   ", " ")
                    phrase_raw = Replace(phrase_raw, "  ", " ")
                    phrase_raw = phrase_raw.Trim
                    ' Padding with spaces lets the word-bounded action checks below also match at
                    ' the start and end of the phrase.
                    phrase_raw = " " & phrase_raw & " "
                    Dim LocationMatch As Boolean
                    ' Only the first action found, in the listed order, is used. A phrase
                    ' containing both "on" and "off" is treated as "on".
                    Select Case True
                        Case phrase_raw.Contains(" on ")
                            activityText = "on"
                        Case phrase_raw.Contains(" off ")
                            activityText = "off"
                        Case phrase_raw.Contains(" unlock ")
                            activityText = "unlock"
                        Case phrase_raw.Contains(" lock ")
                            activityText = "lock"
                        Case phrase_raw.Contains(" dim ") Or phrase_raw.Contains(" set ")
                            activityText = "dim/set"
                            'Now get what to set it to
                            sS = Split(phrase_raw, " ")
                            ' The number and its unit word are read, then removed from the text.
                            ' This keeps them out of the location text that is matched against
                            ' device locations.
                            For ndx = 0 To UBound(sS)
                                Select Case sS(ndx)
                                    Case "percent", "degrees"
                                        If IsNumeric(sS(ndx - 1).Trim) Then
                                            setValue = Convert.ToInt32(Val(sS(ndx - 1).Trim))
                                            If setValue < 0 Then setValue = 20
                                        Else
                                            If IsANumber(sS(ndx - 2), False) Then
                                                setValue = WordToNumber(sS(ndx - 2) & " " & sS(ndx - 1), False)
                                            Else
                                                setValue = WordToNumber(sS(ndx - 1), False)
                                            End If
                                        End If
                                        phrase_raw = Replace(phrase_raw, sS(ndx - 1), "")
                                        phrase_raw = Replace(phrase_raw, sS(ndx), "")
                                        Exit For
                                End Select
                            Next
                    End Select
                    Try
                        ' What remains after the action words are removed is taken as the
                        ' location. For example, "turn on the kitchen lights" ends as "kitchen".
                        phrase_raw = Replace(phrase_raw, " on ", "")
                        phrase_raw = Replace(phrase_raw, " off ", "")
                        phrase_raw = Replace(phrase_raw, " unlock ", "")
                        phrase_raw = Replace(phrase_raw, " lock ", "")
                        phrase_raw = Replace(phrase_raw, " dim ", "")
                        phrase_raw = Replace(phrase_raw, " set ", "")
                        phrase_raw = Replace(phrase_raw, "    ", " ")
                        phrase_raw = Replace(phrase_raw, "   ", " ")
                        phrase_raw = Replace(phrase_raw, "  ", " ")
                        phrase_raw = phrase_raw.Trim
                    Catch ex As Exception
                        phrase_raw = ""
                    End Try
                    ' An empty location is flagged as an error, but the device scan still runs.
                    If phrase_raw = "" Then
                        response.ResponseType = eResponseType.NO_LOCATION_FOUND
                        response.Errored = True
                    End If
                    'Develop the target list here
                    Dim deviceListing As Scheduler.Classes.clsDeviceEnumeration = DV_Request(Scheduler.Classes.DeviceList_Request.Voice_Allow, "")
                    If deviceListing Is Nothing Then
                        ' Nothing was found
                        Exit Select
                    End If
                    Do Until deviceListing.Finished
                        ' Evaluate next device
                        dv = deviceListing.GetNext
                        If dv IsNot Nothing Then

                            ' Status-only devices are skipped, and only devices with
                            ' AUTO_VOICE_COMMAND set are considered. Lock and unlock need "door"
                            ' or "lock" in the name; every other action needs "light" or "lamp".
                            If dv.dvMISC_Check(Enums.dvMISC.STATUS_ONLY) Then Continue Do
                            If dv.dvMISC_Check(Enums.dvMISC.AUTO_VOICE_COMMAND) Then
                                If activityText = "lock" Or activityText = "unlock" Then
                                    If dv.HSName.ToLower.Contains("door") = False And dv.HSName.ToLower.Contains("lock") = False Then Continue Do
                                Else
                                    If dv.HSName.ToLower.Contains("light") = False And dv.HSName.ToLower.Contains("lamp") = False Then Continue Do
                                End If
                                LocationMatch = False
                                ' Missing locations are replaced with empty strings on the device
                                ' object itself, so the comparisons below cannot hit Nothing.
                                If dv.HSLocation Is Nothing Then dv.HSLocation = ""
                                If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
                                ' A device with locations "First Floor" and "Kitchen" matches
                                ' "kitchen", "first floor", "first floor kitchen" or "kitchen
                                ' first floor".
                                Select Case True
                                    Case phrase_raw = dv.HSLocation.Trim.ToLower
                                        LocationMatch = True
                                    Case phrase_raw = dv.HSLocation2.Trim.ToLower
                                        LocationMatch = True
                                    Case phrase_raw = (dv.HSLocation & " " & dv.HSLocation2).Trim.ToLower
                                        LocationMatch = True
                                    Case phrase_raw = (dv.HSLocation2 & " " & dv.HSLocation).Trim.ToLower
                                        LocationMatch = True
                                End Select

                                If LocationMatch Then
                                    'We have a match
                                    ctrl = Nothing
                                    Try
                                        If activityText = "dim/set" Then
                                            Try
                                                If DevicesToAdjust IsNot Nothing Then
                                                    ' When start or end data exists, the label of the
                                                    ' control matching the current value is kept as the
                                                    ' restore target. If no control matches, the .Label
                                                    ' read raises and this device is skipped through the
                                                    ' Catch.
                                                    ctrl = GetDeviceCAPIControlDimMatch(dv, dv.HSdevValue)
                                                    deviceSetText = ctrl.Label
                                                End If
                                                ' Same fallback as the single-device ABS path: 100
                                                ' tries 99 and then 98, and any other unmatched
                                                ' value ends in the Catch with ctrl Nothing.
                                                ctrl = GetDeviceCAPIControlDimMatch(dv, setValue)
                                                If ctrl Is Nothing And setValue = 100 Then
                                                    ctrl = GetDeviceCAPIControlDimMatch(dv, 99)
                                                    If ctrl Is Nothing Then
                                                        ctrl = GetDeviceCAPIControlDimMatch(dv, 98)
                                                    End If
                                                Else
                                                    ctrl.ControlValue = setValue
                                                End If

                                            Catch ex As Exception
                                                ctrl = Nothing
                                            End Try
                                        Else
                                            If DevicesToAdjust IsNot Nothing Then
                                                ' For on, off, lock and unlock, the current state is
                                                ' captured the same way before the action control is
                                                ' chosen by its spoken word.
                                                ctrl = GetDeviceCAPIControlMatch(dv, dv.HSdevValue)
                                                deviceSetText = ctrl.Label
                                            End If
                                            ctrl = GetDeviceCAPIControlMatchByUse(dv, EControlUse.NotSpecified, activityText)
                                        End If

                                    Catch ex As Exception
                                        ctrl = Nothing
                                    End Try
                                    If ctrl IsNot Nothing Then
                                        If DevicesToAdjust Is Nothing Then
                                            ' Here True is passed to ControlDevice where the other
                                            ' branches pass the device's NO_LOG flag.
                                            Exec.ControlDevice(ctrl, True)
                                        Else
                                            Select Case True
                                                ' Start only: the action is scheduled and nothing
                                                ' runs now.
                                                Case DevicesToAdjust.StartingValue <> DateTime.MinValue And DevicesToAdjust.EndingValue = DateTime.MinValue

                                                    'Schedule the command
                                                    CreateDelayedVoiceDeviceAction(dv, DevicesToAdjust.StartingValue, ctrl.Label)

                                                ' End only: the action runs now, and a return to the
                                                ' captured state is scheduled.
                                                Case DevicesToAdjust.StartingValue = DateTime.MinValue And DevicesToAdjust.EndingValue <> DateTime.MinValue

                                                    'drop through with the defined command
                                                    Exec.ControlDevice(ctrl, True)
                                                    'Schedule the command to return to the previous state
                                                    CreateDelayedVoiceDeviceAction(dv, DevicesToAdjust.EndingValue, deviceSetText)
                                                ' This case covers both times being set, as well as
                                                ' any combination not matched above. Both the action
                                                ' and the restore are scheduled.
                                                Case Else
                                                    'Schedule the command
                                                    CreateDelayedVoiceDeviceAction(dv, DevicesToAdjust.StartingValue, ctrl.Label)
                                                    'Schedule the command to return to the previous state
                                                    CreateDelayedVoiceDeviceAction(dv, DevicesToAdjust.EndingValue, deviceSetText)
                                            End Select
                                        End If


                                        ' The loop does not stop after the first match. Every
                                        ' device whose location and name fit receives the same
                                        ' action.
                                        CommandFound = True
                                        response.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
                                    End If
                                End If

                            End If
                        End If
                    Loop
                Catch ex As Exception
                    ' A failure here, unlike in the other branches, marks the response as errored.
                    ' The exception text is also placed in CustomResponse.
                    WriteMon("Error", "Device voice command, " & Erl.ToString & " = " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    response.Errored = True
                    response.ResponseType = eResponseType.[ERROR]
                    response.CustomResponse = "in the Device Voice Command process. " & ex.Message
                End Try

        End Select

        ' Branches that found nothing and reported no error leave CommandFound false and reach
        ' this fallback.
        If CommandFound = False And response.Errored = False Then
            'If no command was found
            response.ResponseType = eResponseType.COMMAND_NOT_FOUND
        End If
        ' Only the status branch sets this string, so other commands return an empty string.
        Return sSpokenResponse

    End Function

End Module
End Namespace
