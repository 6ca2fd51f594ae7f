Imports Scheduler
Imports System.Security.AccessControl
Imports System.Threading
Imports Newtonsoft.Json
Imports Scheduler.Classes

Namespace SyvoNia
Partial Public Class clsVR
    ''' <summary>
    ''' Every path returns an empty string. Results go out through the response object, the spoken
    ''' reply or Recognize.
    ''' </summary>
    Public Function RecognizeRaw(rawphrase As String, host As String, instance As String, quser As String, deviceid As String,
                                 source As String) As String
        ' A fresh response replaces the shared one on each call. ReplaceReminderStrings writes to
        ' gSpeech.ResponseObject, which is this same object.
        gSpeech.ResponseObject = New SpeechResponse()
        Dim response As SpeechResponse = gSpeech.ResponseObject
        response.InitialPhrase = rawphrase

        Dim Phrases As SortedList = BuildDeviceList(quser, False)

        Dim parsed_phrase As String
        Dim Commandtype As Integer = 0
        Dim Recognizing_Tokens() As String
        Dim tmp As Integer = 0

        parsed_phrase = rawphrase.Trim().ToLower()

        Console.WriteLine("Raw:" & rawphrase)
        'We call the check_vcmd2 script to do any pre-processing and substitutions that the user may want to impliment.

        If Dir(Global_Utils.FixPath(gExePath & "\scripts\check_vcmd2.vb")) <> "" Then
            Global_Utils.fDEBUG_VR("Recognize_Microphone: Running check_vcmd2.vb")
            Try
                Dim vargs(2) As Object
                vargs(0) = rawphrase
                vargs(1) = deviceid
                vargs(2) = source
                Dim Status As String
                ' check_vcmd2.vb gets the raw phrase, the device id and the source, and runs
                ' before check_vcmd.vb. A non-empty result is spoken instead and ends recognition
                ' without the not-recognized reply. A thrown error is only logged, and recognition
                ' goes on.
                Status = TriggerRunScript("check_vcmd2.vb", True, 1, host, True, "", "", -1, "", vargs, 0, True)
                If Status <> "" Then
                    ' This means it wants to do custom processing.
                    WebUIJSONPage.SpeakPhrase = Status
                    RecognizeRaw = ""
                    Exit Function
                End If
            Catch ex As Exception
                WriteMon("Error", "Running check_vcmd.vb script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End If


        'We call the check_vcmd script to do any pre-processing and substitutions that the user may want to impliment.
        If Dir(Global_Utils.FixPath(gExePath & "\scripts\check_vcmd.vb")) <> "" Then
            Global_Utils.fDEBUG_VR("Recognize_Microphone: Running check_vcmd.vb")
            Try
                Dim Status As String
                ' check_vcmd.vb gets only the raw phrase. parsed_phrase was taken before either
                ' script ran, so only a script's return value changes the flow.
                Status = TriggerRunScript("check_vcmd.vb", True, 1, host, True, "", "", -1, "", rawphrase, 0, True)
                If Status <> "" Then
                    ' This means it wants to do custom processing.
                    WebUIJSONPage.SpeakPhrase = Status
                    RecognizeRaw = ""
                    Exit Function
                End If
            Catch ex As Exception
                WriteMon("Error", "Running check_vcmd.vb script: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try
        End If

        'Strip out any punctuation. So this needs to be here as after the scripted commands.
        'Replace "%" with "percent" in case they leave it off entirely 'remove "-"
        parsed_phrase = parsed_phrase.Replace("%", " percent ")

        'Scan for double spaces and reduce to single spaces
        parsed_phrase = parsed_phrase.Replace("  ", " ")
        parsed_phrase = parsed_phrase.Replace("-", " ")
        parsed_phrase = parsed_phrase.Trim()
        WriteMon("Info", "Heard: " & parsed_phrase, "", 0, "HomeSeer", 0, True, 0, 0)
        ' Split always yields at least one element, so Recognizing_Tokens(0) below is in range
        ' even for an empty phrase. Repeated spaces, for instance where "-" stood next to a space,
        ' give empty tokens.
        Recognizing_Tokens = parsed_phrase.Split(CType(" ", Char))

        'Check for special words like yes, no, all
        If Recognizing_Tokens(0) = "yes" Then
            ' Yes and no set a command type, so the event-phrase lookup below is skipped for them.
            ' An event phrase or the word "all" still replaces it. mDoIt is cleared only when the
            ' first token is neither word.
            Commandtype = 94001
        ElseIf Recognizing_Tokens(0) = "no" Then
            Commandtype = 94002
        Else
            mDoIt = False
        End If

        'First figure out if the parsed phrase is an event command.
        If parsed_phrase.Contains("run the ") And parsed_phrase.Contains("event") Or parsed_phrase.Contains("run event") Then
            Dim allevents As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            If (Not allevents Is Nothing) AndAlso allevents.Count > 0 Then
                Commandtype = ReplaceEventNames(allevents, Recognizing_Tokens, parsed_phrase, response)

            Else

                response.ResponseType = eResponseType.EVENTS_NOT_FOUND
                Commandtype = 1

            End If

            'This section of code will get the Event to fire in the Even when the text differs between the event and the voice command
        ElseIf (parsed_phrase.Contains("cancel the event") Or parsed_phrase.Contains("cancel event")) Then

            Commandtype = CancelEvents(parsed_phrase, response, quser)

        ElseIf Recognizing_Tokens.Contains("all") Then
            ' "all" must be a whole token. Phrases containing it never reach the event phrase
            ' match below.
            Commandtype = 90051

        ElseIf Commandtype = 0 Then

            Commandtype = CheckVRMatchForEvent(parsed_phrase)

            ' Any nonzero result from CheckVRMatchForEvent counts as a match.
            If (Commandtype) Then
                Recognizing_Tokens = parsed_phrase.Split(CType(" ", Char))
                response.ResponseType = eResponseType.PHRASE_TRIGGER_SUCCESS
            End If

        End If

        ' This is processing for numbers coming in as numbers and words means numbers as well.
        For CurrentToken = 0 To Recognizing_Tokens.Count - 1
            ' Note: CurrentToken is an index.
            ' At x y this point we want to check if x is a number or word that represents a number.
            ' If y is a number then we want to check if y is part of a 12 hour time like xx.00 p.m.
            If (IsANumber(Recognizing_Tokens(CurrentToken), False) AndAlso Recognizing_Tokens.Count > (CurrentToken + 2)) Then
                ' Only the first and third tokens are tested as numbers; the middle one is used as
                ' it stands. The first token becomes WordToNumber(x) & ":" & WordToNumber(y & " "
                ' & z), the next two are emptied, and the loop index moves onto the last emptied
                ' token.
                If (IsANumber(Recognizing_Tokens(CurrentToken + 2), False) And (Not Recognizing_Tokens(CurrentToken + 1) = "at")) Then
                    ' We have two numbers that are to be concatenated. Not even checking if the concatenation will make sense. That will happen
                    ' When we take them as an integer, say 23 and 18 to make 231800 and it comes up an error converting to a date format or whatever. For now we just concantenate. Else will handle the word conversion.
                    Recognizing_Tokens(CurrentToken) = WordToNumber(Recognizing_Tokens(CurrentToken), False) & ":" & WordToNumber(Recognizing_Tokens(CurrentToken + 1) & " " & Recognizing_Tokens(CurrentToken + 2), False)
                    Recognizing_Tokens(CurrentToken + 1) = ""
                    Recognizing_Tokens(CurrentToken + 2) = ""
                    ' If the Else condition succeeded then we have to skip the CurrentToken over the next two numbers to avoid
                    ' incorrect conversions further on. For example 23 and 18 getting concantenated and noy tokenized.
                    CurrentToken += 2
                ElseIf (Recognizing_Tokens(CurrentToken + 2) = "a.m." Or Recognizing_Tokens(CurrentToken + 2) = "p.m." Or Recognizing_Tokens(CurrentToken + 2) = "o'clock") Then
                    Recognizing_Tokens(CurrentToken) = WordToNumber(Recognizing_Tokens(CurrentToken), False) & ":" & WordToNumber(Recognizing_Tokens(CurrentToken + 1), False)
                    ' Though we do not want to concatenate the final two numbers but we do want to put in the colon and make them into time.
                    Recognizing_Tokens(CurrentToken + 1) = ""
                    'Skip over the next number for the same reasons as above.
                    CurrentToken += 1
                End If
            End If

            ' This still runs after the block above has moved the index. It relies on IsANumber
            ' being False for an emptied token, or a blank would be converted.
            If (IsANumber(Recognizing_Tokens(CurrentToken), False)) Then

                ' This section will merge the numbers if they should be placed together.

                If CurrentToken + 1 < Recognizing_Tokens.Count Then
                    If IsANumber(Recognizing_Tokens(CurrentToken + 1), False) Then

                        ' This is where we make a number and if less than 12 join it together. If more than twelve it is meant to be that number.
                        tmp = WordToNumber(Recognizing_Tokens(CurrentToken) & " " & Recognizing_Tokens(CurrentToken + 1), False)
                        ' Two adjacent numbers whose combined value is 12 or less are written as
                        ' hour and minute "x:y". A larger combined value replaces both tokens with
                        ' that one number.
                        If tmp <= 12 Then
                            Recognizing_Tokens(CurrentToken) = WordToNumber(Recognizing_Tokens(CurrentToken), False) & ":" & WordToNumber(Recognizing_Tokens(CurrentToken + 1), False)
                        Else
                            Recognizing_Tokens(CurrentToken) = CStr(tmp)
                        End If
                        Recognizing_Tokens(CurrentToken + 1) = ""
                        'Skip over the next number which has been integrated into the time already (above)
                        CurrentToken += 1
                    Else
                        Recognizing_Tokens(CurrentToken) = WordToNumber(Recognizing_Tokens(CurrentToken), False)
                    End If
                Else
                    Recognizing_Tokens(CurrentToken) = WordToNumber(Recognizing_Tokens(CurrentToken), False)
                End If
            End If
        Next

        'Rebuild the phrase
        parsed_phrase = String.Join(" ", Recognizing_Tokens)

        'Remove and extra spaces
        parsed_phrase = Replace(parsed_phrase, "   ", " ")
        parsed_phrase = Replace(parsed_phrase, "  ", " ")
        parsed_phrase = parsed_phrase.Trim()

        'Re-Split the Recognized tokens with any added changes.
        Recognizing_Tokens = parsed_phrase.Split(CType(" ", Char))
        parsed_phrase = String.Join(" ", Recognizing_Tokens)

        If Commandtype = 0 Then
            'clearly not. Is the string a device command?

            'First we determine if it is a device command.  Look at the start of the string for a device name.
            'Then look at the first token to see if it's a control command.
            'It's not an obvious Device command and, so it could be lights status
            'figure out which device is mentioned at the start of the string and set the parsed_phrase
            'to just the action and the rest of the string.
            Dim lWasAction As Boolean

            If Not (Phrases Is Nothing) AndAlso Phrases.Count > 0 Then
                ReplaceDeviceNames(Phrases, parsed_phrase, lWasAction, response)
                ' Commandtype is always 0 here, so in effect this is lWasAction or a phrase
                ' mentioning a reminder.
                If lWasAction And Commandtype = 0 Or (parsed_phrase.Contains("remind") Or parsed_phrase.Contains("reminder")) Then

                    ' A phrase containing a space splits into at least two tokens, which keeps
                    ' Recognizing_Tokens(1) below in range.
                    If parsed_phrase.Contains(" ") Then
                        Recognizing_Tokens = parsed_phrase.Split(CType(" ", Char))

                        ' Get first token.
                        Dim firsttoken As String = Recognizing_Tokens(0)

                        ' Each case jumps to RunCommand, so the status checks below are tried only
                        ' when the first token matched no case. Some cases can leave Commandtype
                        ' at 0, for example "in" with no action word, and those end in the
                        ' not-recognized reply.
                        Select Case firsttoken
                            Case "cancel"
                                Commandtype = 93001 'clear reminders
                                GoTo RunCommand
                            Case "turn", "shut", "lock", "unlock", "open", "close"
                                Commandtype = 90000
                                ' Only "for" as a separate word marks a timed command.
                                If Recognizing_Tokens.Contains("for") Then
                                    Commandtype = 90021 ' Timed On
                                End If
                                GoTo RunCommand
                            Case "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"
                                Commandtype = 90001
                                GoTo RunCommand
                            Case "on", "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                                Commandtype = 90041
                                If parsed_phrase.Contains("remind") Or (parsed_phrase.Contains("reminder")) Or parsed_phrase.Contains("remind me") Then
                                    Commandtype = 91002
                                Else
                                    If Recognizing_Tokens.Contains("set") Or Recognizing_Tokens.Contains("cet") Or Recognizing_Tokens.Contains("dim") Or Recognizing_Tokens.Contains("bright") Or Recognizing_Tokens.Contains("brighten") Or Recognizing_Tokens.Contains("increase") Or Recognizing_Tokens.Contains("decrease") Or Recognizing_Tokens.Contains("raise") Or Recognizing_Tokens.Contains("lower") Then
                                        Commandtype = 90043 ' change on days
                                    End If
                                End If
                                GoTo RunCommand
                            Case "get"
                                Commandtype = 90061 'Is
                                response.StatusOnly = True
                                GoTo RunCommand
                            Case "in"
                                If parsed_phrase.Contains("remind") Or parsed_phrase.Contains("reminder") Then
                                    Commandtype = 91001
                                Else
                                    If Recognizing_Tokens.Contains("on") Or Recognizing_Tokens.Contains("off") Or Recognizing_Tokens.Contains("lock") Or Recognizing_Tokens.Contains("unlock") Or Recognizing_Tokens.Contains("open") Or Recognizing_Tokens.Contains("close") Then
                                        Commandtype = 90011 ' change at times
                                    End If
                                    ' Checked after the on/off test, so a value word wins when
                                    ' both kinds appear.
                                    If Recognizing_Tokens.Contains("set") Or Recognizing_Tokens.Contains("cet") Or Recognizing_Tokens.Contains("dim") Or Recognizing_Tokens.Contains("bright") Or Recognizing_Tokens.Contains("brighten") Or Recognizing_Tokens.Contains("increase") Or Recognizing_Tokens.Contains("decrease") Or Recognizing_Tokens.Contains("raise") Or Recognizing_Tokens.Contains("lower") Then
                                        Commandtype = 90013 'change value at time
                                    End If
                                End If
                                GoTo RunCommand
                            Case "at", "next", "today", "tomorrow", "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
                                If parsed_phrase.Contains("remind") Or parsed_phrase.Contains("reminder") Then
                                    ' A named weekday selects 91003. "at", "next", "today" or
                                    ' "tomorrow" without one selects 91000.
                                    If Recognizing_Tokens.Contains("monday") Or Recognizing_Tokens.Contains("tuesday") Or Recognizing_Tokens.Contains("wednesday") Or Recognizing_Tokens.Contains("thursday") Or Recognizing_Tokens.Contains("friday") Or Recognizing_Tokens.Contains("saturday") Or Recognizing_Tokens.Contains("sunday") Then
                                        Commandtype = 91003
                                    Else
                                        Commandtype = 91000
                                    End If
                                Else
                                    Commandtype = 90031
                                    If Recognizing_Tokens.Contains("set") Or Recognizing_Tokens.Contains("cet") Or Recognizing_Tokens.Contains("dim") Or Recognizing_Tokens.Contains("bright") Or Recognizing_Tokens.Contains("brighten") Or Recognizing_Tokens.Contains("increase") Or Recognizing_Tokens.Contains("decrease") Or Recognizing_Tokens.Contains("raise") Or Recognizing_Tokens.Contains("lower") Then
                                        Commandtype = 90033
                                    End If
                                End If
                                GoTo RunCommand
                        End Select

                        ' Here we look for the kind of state that the device should be set to
                        'for values and state:
                        '      control command
                        '      control command value
                        '      on,off
                        '      yes, no
                        '      coming on
                        '      going off
                        '      locked, unlocked
                        '      open, closed
                        'by what it does to the device. This state is figured not for vitrual binary devices like events but
                        'for real devices so here we have to get the status entry level.

                        'If none of the above has happened then
                        'we haven't identified this, so maybe it's a status
                        'request

                        'Status Commands
                        'this should only return device states and change no others.
                        Dim lastword As String
                        lastword = Recognizing_Tokens.Last()

                        If lastword = "percent" OrElse lastword = "degrees" Then
                            Commandtype = 90001

                            'Check for global status first.  Without a device name and command supplied
                        ElseIf parsed_phrase.Contains("the status ") Then
                            Commandtype = 90061 'Is
                            response.StatusOnly = True
                        Else
                            Dim tmpDevice As Scheduler.Classes.DeviceClass = Nothing
                            tmpDevice = VoiceCommandGetDevice(parsed_phrase, Commandtype, rawphrase)
                            ' Tries the first two tokens as a control, then the last token alone.
                            ' If neither matches, COMMAND_NOT_FOUND leaves Commandtype at 0.
                            If GetDeviceCAPIControlMatch(tmpDevice, Recognizing_Tokens(0), Recognizing_Tokens(1), "", "") IsNot Nothing Then
                                Commandtype = 90000
                            ElseIf GetDeviceCAPIControlMatch(tmpDevice, Recognizing_Tokens.Last(), "", "", "") IsNot Nothing Then
                                Commandtype = 90000
                            Else
                                response.ResponseType = eResponseType.COMMAND_NOT_FOUND
                            End If


                        End If
                    Else
                        response.ResponseType = eResponseType.NO_COMMAND_IN_PHRASE
                    End If

                End If


            Else
                'No Phrases defined.
                response.ResponseType = eResponseType.DEVICES_NOT_FOUND
            End If

        ElseIf response.ResponseType = eResponseType.NONE Then
            response.ResponseType = eResponseType.EVENT_TRIGGER_SUCCESS
        End If


RunCommand:
        'Now run the command.
        If Commandtype <> 0 Then
            ' Whenever a command type is set, every response type except the two HSEVENT results
            ' becomes DEVICE_TRIGGER_SUCCESS. This includes values set earlier, such as
            ' EVENTS_NOT_FOUND or EVENT_TRIGGER_SUCCESS.
            Select Case response.ResponseType
                Case eResponseType.HSEVENT_SUCCESS, eResponseType.HSEVENT_FAILED
                Case Else
                    response.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS
            End Select
            'first rebuild the parsed_phrase as it may have been modified during triggered script handling
            parsed_phrase = String.Join(" ", Recognizing_Tokens)
            'does phrase contain "remind"
            If parsed_phrase.Contains("remind") Then
                parsed_phrase = ReplaceReminderStrings(parsed_phrase)
            End If

            Recognize(rawphrase, parsed_phrase, Commandtype, host & ":" & instance)
        Else
            ' Commandtype 0 here means nothing was recognized.
            gSpeech.speakdev(0, "", False, host & ":" & instance, True, True)
        End If

        RecognizeRaw = ""
    End Function
    ''' <summary>
    ''' Acts only when the phrase contains "via email". The first reminder person whose label
    ''' appears has every occurrence of that label replaced with "IND:" plus its index in
    ''' gReminders, so index 2 gives "IND:2". The token names a position in gReminders, not the
    ''' label.
    ''' </summary>
    Private Function ReplaceReminderStrings(parsed_phrase As String) As String
        Dim value As Reminder_People = Nothing
        Dim found As Boolean = False
        'does phrase contain "via email"
        If parsed_phrase.Contains("via email") Then
            'for each reminder People. check against the Reminder label
            For index = 0 To gReminders.Count - 1

                value = gReminders.GetByIndex(index)
                ' An empty label would match every phrase, and String.Replace throws on an empty
                ' search string.
                If value.Label <> "" Then
                    ' The phrase was lowercased at the start, so the label is lowered to match.
                    If parsed_phrase.Contains(value.Label.ToLower()) Then
                        parsed_phrase = parsed_phrase.Replace(value.Label.ToLower(), "IND:" & index.ToString())
                        found = True
                        Exit For
                    End If
                End If
            Next
            ' With no match, the phrase is returned unchanged and is still passed to Recognize.
            If found = False Then
                gSpeech.ResponseObject.ResponseType = eResponseType.NO_USER_FOR_REMINDER
            End If

        End If

        Return parsed_phrase
    End Function

End Class
End Namespace
