' Finds a device or event named in a spoken phrase and acts on it, reporting each outcome through
' the ByRef SpeechResponse's ResponseType. Both routines lowercase the phrase and normalize every
' candidate name. Each then tests the name as a plain substring and, on a miss, retries with one
' pair of neighbouring words run together at a time, ranking hits by word count and then by
' length. CancelEvents settles on one device, using Qualify_The_Match to narrow duplicates or
' location phrases, then removes every scheduler event whose name contains "Delayed Action" and
' whose device action lists that device. ReplaceEventNames turns a uniquely matched event name
' into an EVREF: token in the phrase, re-splits the caller's parts and returns a response phrase
' index picked from the first word.
Namespace SyvoNia
Partial Public Class clsVR

#Region "NotImplemented"

    ''' <summary>
    ''' Returns 93011 only when at least one event was removed and 0 on every other path, so callers
    ''' tell the other outcomes apart by sro.ResponseType. That starts as DEVICE_NOT_FOUND once the
    ''' device list is non-empty and is overwritten as the match narrows.
    ''' </summary>
    Private Function CancelEvents(ByRef parsed_phrase As String, ByRef sro As SpeechResponse, ByVal quser As String) As Integer

        Dim matched As Boolean
        Dim name_2_parse As String = ""
        Dim matches As New DeviceMatch
        Dim n As Integer = 0

        Dim devicenames As DeviceNames
        Dim name_type As Integer
        Dim first_type As Integer
        Dim last_type As Integer

        Dim name_words() As String
        Dim name_2_parse_parts As String
        Dim index2arry() As Integer
        Dim i As Integer

        Dim event_preposition As String = ""
        Dim preposition_found As Boolean = False
        Dim search_removed_prepositions() As String

        ' Every containment test in the device search and the event scan below runs against this
        ' lowercased copy of the phrase.
        Dim vgp2 As String = parsed_phrase.ToLower

        Dim devices As SortedList = BuildDeviceList(quser, True)

        Dim name_devices As Boolean = False
        Dim ret As Integer = 0


        If devices.Count > 0 Then

            sro.ResponseType = eResponseType.DEVICE_NOT_FOUND

            For Each d As DictionaryEntry In devices

                devicenames = d.Value

                ' A device with a voice command is tried only under that command (form 5).
                ' Otherwise forms 0 to 4 are tried, from the fullest name field down to
                ' full_name_lowercase, and each form that hits is weighed against the best match
                ' so far.
                If devicenames.voice_command <> "" Then
                    first_type = 5
                    last_type = 5
                Else
                    first_type = 0
                    last_type = 4
                End If

                For name_type = first_type To last_type

                    Select Case name_type
                        Case 0
                            name_2_parse = devicenames.full_name_l1_l2_lowercase
                        Case 1
                            name_2_parse = devicenames.location1 & " " & devicenames.full_name_l2_lowercase
                        Case 2
                            name_2_parse = devicenames.full_name_l1_lowercase
                        Case 3
                            name_2_parse = devicenames.full_name_l2_lowercase
                        Case 4
                            name_2_parse = devicenames.full_name_lowercase
                        Case 5
                            name_2_parse = devicenames.voice_command
                    End Select

                    ' change - to space
                    name_2_parse = Replace(name_2_parse, "-", " ")
                    name_2_parse = name_2_parse.Trim()

                    name_words = name_2_parse.Split(" ")

                    name_2_parse_parts = name_2_parse

                    ' index2arry holds the word positions for the next join. It starts at {0,0},
                    ' the first miss moves it to {0,1}, and each later miss shifts both entries up
                    ' by one.
                    ReDim index2arry(1)

                    matched = False

                    ' Words are joined, not dropped. For "living room lamp" the loop tests "living
                    ' room lamp", then "livingroom lamp", then "living roomlamp", and stops once
                    ' the second index reaches the last word. The test is substring containment,
                    ' so a name also hits inside a longer word.
                    Do

                        ' n is the word count of the form being tested, so a joined form counts
                        ' one word fewer than the full name and ranks below a full-name hit.
                        n = name_2_parse_parts.Split(" ").Length

                        If vgp2.Contains(name_2_parse_parts) Then

                            ' device matched
                            matched = True

                            ' Reset on every hit so that only a duplicate or a weaker hit, as
                            ' judged below, skips the overwrite.
                            name_devices = True

                            ' More words beat fewer, and with equal word counts a longer name wins;
                            ' a weaker hit leaves the stored match alone.
                            If n < matches.WordCount OrElse (n = matches.WordCount AndAlso name_2_parse_parts.Length <= matches.Name.Length) Then
                                name_devices = False
                            End If

                            ' Counts as the same name only when the word count, combination index
                            ' and no-longer length all agree with the stored match. A better hit
                            ' replaces the stored match and resets DeviceCount to 1.
                            If n = matches.WordCount AndAlso name_2_parse_parts.Length <= matches.Name.Length AndAlso name_type = matches.ComboIndex Then

                                ' same name is also found at another location
                                matches.DeviceCount += 1
                                ' sro.DeviceName is set only on this duplicate path. The
                                ' MULTIPLE_CANCELLED_DEVICE_NAMES type stays unless a later step
                                ' overwrites it.
                                sro.DeviceName = name_2_parse_parts
                                sro.ResponseType = eResponseType.MULTIPLE_CANCELLED_DEVICE_NAMES
                                name_devices = False

                            End If

                            If name_devices Then

                                ' Only a better hit reaches here. It becomes the stored match and
                                ' records its name form in ComboIndex, so a later equal hit from
                                ' the same form counts as a duplicate.
                                matches.Name = name_2_parse_parts
                                matches.Ref = devicenames.ref
                                matches.WordCount = n
                                matches.DeviceCount = 1
                                matches.ComboIndex = name_type

                                ' Locations are copied only for the forms that include them. For a
                                ' voice-command hit (form 5) no branch runs, and the location
                                ' fields keep whatever they held before.
                                Select Case name_type
                                    Case 0, 1
                                        matches.Location1 = devicenames.location1
                                        matches.Location2 = devicenames.location2
                                    Case 2
                                        matches.Location1 = devicenames.location1
                                        matches.Location2 = ""
                                    Case 3
                                        matches.Location1 = ""
                                        matches.Location2 = devicenames.location2
                                    Case 4
                                        matches.Location1 = ""
                                        matches.Location2 = ""
                                End Select

                            End If

                        Else

                            ' The search stops once the join has reached the last word pair. For a
                            ' one-word name the upper bound is 0, so the first miss ends it.
                            If index2arry(1) = name_words.GetUpperBound(0) Then
                                ' searched all words, quit
                                Exit Do
                            End If

                            If n > 1 Then

                                If index2arry(0) = index2arry(1) Then
                                    index2arry(1) += 1
                                Else

                                    index2arry(0) += 1
                                    index2arry(1) += 1

                                End If

                                name_2_parse_parts = ""
                                For i = 0 To name_words.GetUpperBound(0)
                                    name_2_parse_parts &= name_words(i)
                                    ' Leaving out the space after the word at index2arry(0) glues
                                    ' it to the next word. The trailing space after the last word
                                    ' is removed by the Trim below.
                                    If i <> index2arry(0) Then name_2_parse_parts &= " "
                                Next

                                name_2_parse_parts = Trim(name_2_parse_parts)

                            Else
                                ' that's all the words this name has
                                Exit Do
                            End If

                        End If

                    Loop Until matched

                Next
            Next

            ' A non-empty name means at least one device hit. The word just before that name in
            ' the phrase then decides how the hit is narrowed.
            If matches.Name <> "" Then

                ' make sure one of the articles the, my, their, its, our, her, his, of, for, cancel, turn, shut off immediately precedes the device name
                Dim index As Integer = InStr(vgp2, matches.Name.ToLower)

                ' InStr is 1-based. An index of 1 or 2 means the name opens the phrase, and that
                ' case is handled as if "the" preceded it.
                If index > 2 Then

                    ' Searching back from index-2 skips the space directly before the name. In
                    ' "cancel the lamp" the name starts at 12 and the earlier space is at 7, so
                    ' Mid(…, 7, 5) gives " the ", trimmed to "the". With no earlier space, the
                    ' text from position 1 is taken.
                    Dim previous_space As Integer = InStrRev(vgp2, " ", index - 2)

                    If previous_space = 0 Then previous_space = 1

                    event_preposition = Mid(parsed_phrase, previous_space, index - previous_space)
                    event_preposition = Trim(event_preposition)
                    event_preposition = event_preposition.ToLower

                Else

                    event_preposition = "the"

                End If

                ' A listed word before the name means the phrase names the device directly. Any
                ' other word sends the match to Qualify_The_Match for narrowing.
                Select Case event_preposition

                    Case "the", "my", "our", "his", "her", "their", "your", "its", "of", "for", "cancel", "turn", "shut", "lock", "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"

                        ' The name followed by "in the", "in" or "on the" marks a location
                        ' qualifier. In that case Qualify_The_Match must confirm the device even
                        ' when only one device matched.
                        ReDim search_removed_prepositions(2)

                        search_removed_prepositions(0) = matches.Name & " in the "
                        search_removed_prepositions(2) = matches.Name & " on the "
                        search_removed_prepositions(1) = matches.Name & " in "

                        For i = 0 To 2

                            If vgp2.Contains(search_removed_prepositions(i)) Then

                                preposition_found = True

                                Exit For

                            End If
                        Next

                        If preposition_found Then

                            matched = Qualify_The_Match(devices, vgp2, matches)

                            If matched = False Then

                                sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND

                            End If

                        Else

                            ' With no location phrase, a single hit is accepted as is, while
                            ' duplicates still go through Qualify_The_Match.
                            If matches.DeviceCount > 1 Then

                                matched = Qualify_The_Match(devices, parsed_phrase, matches)

                            Else

                                matched = True

                            End If

                        End If

                    Case Else

                        ' test for any qualifiers we can use
                        ' to reduce to just one device
                        Qualify_The_Match(devices, parsed_phrase, matches)

                        ' This branch ignores the Boolean from Qualify_The_Match and reads
                        ' matches.DeviceCount after the call instead. Exactly one device accepts
                        ' the match, more than one asks which device, and zero reports it not
                        ' found.
                        If matches.DeviceCount = 1 Then

                            matched = True

                        ElseIf matches.DeviceCount > 1 Then

                            matched = False
                            sro.ResponseType = eResponseType.MULTIPLE_CANCELLED_DEVICE_NAMES

                        Else

                            sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND

                        End If

                End Select

            End If

            ' matched is reused here. It first means a device was settled on, then it is reset to
            ' mean at least one event was found to cancel.
            If matched Then

                ' Get list of all events
                Dim evs As List(Of Scheduler.Classes.EventClass) = Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
                Dim event_actions() As Scheduler.Classes.EvAct_BASE
                Dim devicedataaction As Scheduler.Classes.EventClass
                Dim action_da As Scheduler.Classes.EvACT_DEVICE = Nothing
                Dim delayed_active As New List(Of Integer)
                Dim event_ref As Integer = 0

                matched = False

                If Not evs Is Nothing AndAlso evs.Count > 0 Then

                    For Each devicedataaction In evs

                        ' find the first active device action event about this device
                        If Not devicedataaction Is Nothing AndAlso devicedataaction.Name.Contains("Delayed Action") Then

                            ' Every qualifying event is collected, not just the first. The Exit
                            ' For below only stops scanning the current event's actions once one
                            ' of them lists the device.
                            event_actions = devicedataaction.GetEventActions

                            For Each action As Scheduler.Classes.EvAct_BASE In event_actions

                                If action.Action_Type = Scheduler.Classes.ACTION_TYPE.device Then

                                    ' Device action found in this Delayed Active Event
                                    action_da = CType(action, Scheduler.Classes.EvACT_DEVICE)

                                    ' Does this action contain the device we are canceling? If so, add it to the list to cancel.
                                    If action_da.DVRefsContain(matches.Ref) Then

                                        delayed_active.Add(action_da.evRef)
                                        matched = True

                                        Exit For

                                    End If

                                End If

                            Next

                        End If

                    Next

                End If

                If Not matched Then

                    ' no device action events found
                    sro.ResponseType = eResponseType.CANCELLED_EVENT_NOT_FOUND

                Else

                    'Cancel all the delayed active device events that contain this device
                    For Each event_ref In delayed_active

                        ' Removal happens only after the whole event list has been scanned. A
                        ' device used by several delayed-action events has all of them removed.
                        Scheduler.Global_Vars2.EventManager.RemoveEvent(event_ref)

                    Next

                    sro.ResponseType = eResponseType.EVENT_CANCELLED_SUCCESS
                    ' This is the only path that returns a non-zero value.
                    ret = 93011

                End If

            End If

        Else

            sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Returns 1 unless exactly one event name wins, in which case it returns an index from 92001
    ''' to 92005. parsed_phrase and parts are rewritten only in that case. An empty list reports
    ''' EVENTS_NOT_FOUND, and a non-empty list with no hit keeps EVENT_NOT_FOUND.
    ''' </summary>
    Private Function ReplaceEventNames(ByVal Events As List(Of Scheduler.Classes.EventClass), ByRef parts() As String, ByRef parsed_phrase As String, ByRef sro As SpeechResponse) As Integer

        Dim eventclass As Scheduler.Classes.EventClass
        Dim i As Integer
        Dim Name As String = ""
        Dim matched As Boolean
        Dim matches As New EventMatch
        Dim n As Integer = 0

        Dim name_words() As String
        Dim name_2_parse_parts As String
        Dim index2arry() As Integer

        Dim vgp2 As String = parsed_phrase.ToLower

        Dim event_phrase_index As Integer = 1
        Dim event_preposition As String


        If Events.Count > 0 Then

            sro.ResponseType = eResponseType.EVENT_NOT_FOUND


            For Each eventclass In Events


                ' The voice command replaces the event name only when the flag is set and the
                ' command text is non-empty. Unlike the device search, underscores become spaces
                ' here as well as hyphens.
                If eventclass.MiscCheck(Scheduler.Classes.evMISC.HasVoiceCommand) And eventclass.VoiceCommand <> "" Then
                    Name = eventclass.VoiceCommand.ToLower
                Else
                    Name = eventclass.Name.ToLower
                End If

                ' change - or _ to space
                Name = Replace(Name, "-", " ")
                Name = Replace(Name, "_", " ")

                Name = Name.Trim

                name_words = Name.Split(" ")

                name_2_parse_parts = Name

                ReDim index2arry(1)

                matched = False

                ' This is the same adjacent-word joining search as in CancelEvents: the full name
                ' first, then one neighbouring pair run together at a time, until a form is found
                ' in the phrase or the join reaches the last word.
                Do

                    n = name_2_parse_parts.Split(" ").Length

                    If vgp2.Contains(name_2_parse_parts) Then

                        ' event matched
                        matched = True

                        ' Ranking differs from CancelEvents. More words replace the stored match,
                        ' an equal count with a longer name replaces it, and an equal count with
                        ' an equal or shorter name adds to EventCount without checking which form
                        ' hit. Fewer words are ignored. Two events both named "porch light" give
                        ' EventCount 2.
                        If n > matches.WordCount Then

                            matches.Name = name_2_parse_parts
                            matches.Ref = eventclass.evRef
                            matches.WordCount = n
                            matches.EventCount = 1

                        ElseIf n = matches.WordCount Then


                            If (name_2_parse_parts.Length > matches.Name.Length) Then

                                ' longer name matched
                                matches.Name = name_2_parse_parts
                                matches.Ref = eventclass.evRef
                                matches.EventCount = 1

                            Else

                                ' same name is also found at another location
                                matches.EventCount += 1

                            End If


                        End If


                    Else

                        If index2arry(1) = name_words.GetUpperBound(0) Then
                            ' searched all words, quit
                            Exit Do
                        ElseIf n > 1 Then

                            If index2arry(0) = index2arry(1) Then
                                index2arry(1) += 1
                            Else

                                index2arry(0) += 1
                                index2arry(1) += 1

                            End If

                            name_2_parse_parts = ""
                            For i = 0 To name_words.GetUpperBound(0)
                                name_2_parse_parts &= name_words(i)
                                If i <> index2arry(0) Then name_2_parse_parts &= " "
                            Next

                            name_2_parse_parts = Trim(name_2_parse_parts)


                        Else

                            ' that's all the words this name has
                            Exit Do
                        End If

                    End If

                Loop Until matched

            Next

            If matches.Name <> "" Then

                If matches.EventCount = 1 Then

                    ' change this event name into an EvRef specifier for the command processor
                    sro.ResponseType = eResponseType.EVENT_TRIGGER_SUCCESS
                    ' CompareMethod.Text makes the replacement case-insensitive, which is needed
                    ' because matches.Name came from the lowercased phrase while parsed_phrase
                    ' keeps its case. Every occurrence is replaced (count -1), so "trigger Porch
                    ' Light" with ref 12 becomes "trigger EVREF:12".
                    parsed_phrase = Replace(parsed_phrase, matches.Name, "EVREF:" & matches.Ref.ToString, 1, -1, CompareMethod.Text)

                    ' if this is a time based event there may be clues in the 'the' field
                    ' do a basic parse of it and change the parts() for it.
                    event_preposition = parts(0)

                    ' The index comes from the caller's first word as it was before the rewrite,
                    ' because parts is rebuilt only after this. The comparison is against
                    ' lowercase literals.
                    Select Case event_preposition
                        Case "at"
                            event_phrase_index = 92001
                        Case "in"
                            event_phrase_index = 92002
                        Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                            event_phrase_index = 92003
                        Case "next"
                            event_phrase_index = 92004
                        Case "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
                            event_phrase_index = 92004

                        Case Else
                            ' give a time phrase that will never get chosen randomly
                            event_phrase_index = 92005
                    End Select

                    ' The caller's parts array is replaced with the rewritten phrase split on
                    ' single spaces. The EVREF token becomes its own entry when the name was
                    ' bounded by spaces.
                    parts = parsed_phrase.Split(" ")

                Else

                    ' Two or more events tied on the best name leave the phrase and parts
                    ' unchanged, and the return value stays 1.
                    sro.ResponseType = eResponseType.MULTIPLE_EVENT_NAMES

                End If

            End If

        Else

            sro.ResponseType = eResponseType.EVENTS_NOT_FOUND

        End If

        Return event_phrase_index ' return the phrase index into the response file

    End Function

#End Region

End Class
End Namespace
