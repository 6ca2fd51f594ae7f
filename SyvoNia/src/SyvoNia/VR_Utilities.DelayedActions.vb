' Turns parsed voice commands into scheduler events. Three lookup functions scan a command for a
' dvref: or evref: token and resolve it against the device list or the EventManager. The Create
' functions build events in the "Delayed Voice Actions" group that fire at a given DateTime to
' control devices, run another event or deliver a reminder. Each new event is added to the
' EventManager, then saved through DoDBConfigItem, and its unique name (or "Error") is returned.
' MatchedVRPhrase compares a phrase with a command, also trying each variant with one adjacent
' word pair joined, and can rewrite the phrase into an EVREF: token that the event lookups read.
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia.AlvoTra

Namespace SyvoNia
Partial Module VR_Utilities

    ''' <summary>
    ''' Holds a start and an end DateTime, each with a phrase, plus a recurrence flag; the times
    ''' default to DateTime.MinValue, the phrases to empty strings and the flag to False.
    ''' </summary>
    Private Class DateTimeClass
        Public StartingValue As DateTime = DateTime.MinValue
        Public EndingValue As DateTime = DateTime.MinValue
        Public StartingPhrase As String = ""
        Public EndingPhrase As String = ""
        Public IsRecurring As Boolean = False
    End Class

    ''' <summary>
    ''' Returns the device named by the first dvref: token in a space-separated command, or Nothing.
    ''' For "turn on dvref:42" the token yields 42 and the lookup key "K42". Only the first dvref:
    ''' token counts: if it is unusable, the function logs a warning and returns Nothing without
    ''' trying later tokens.
    ''' </summary>
    Public Function VoiceCommandGetDevice(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As DeviceClass
        Dim items() As String
        Dim devStr As String = ""
        Dim i As Integer
        Dim devRef As Integer
        Dim dv As DeviceClass = Nothing

        items = Split(VCommand, " ")
        Try
            For i = 0 To items.Length - 1
                If (items(i) IsNot Nothing) Then
                    ' The prefix test is case-insensitive because the token is trimmed and
                    ' lowercased first, so "DVREF:7" also matches.
                    If (items(i).Trim().ToLower().StartsWith("dvref:")) Then
                        devStr = Replace(items(i).Trim().ToLower(), "dvref:", "")
                        Try
                            ' Val reads leading digits and stops at the first other character, so
                            ' "42x" gives 42 and "abc" gives 0. The 0 then takes the warning path
                            ' below.
                            devRef = Convert.ToInt32(Val(devStr.Trim))
                        Catch ex As Exception
                            devRef = 0
                        End Try
                        ' References below 1, including a failed conversion, count as not found.
                        If (devRef < 1) Then
                            WriteMon("Warning", "Did not find device reference in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                            Return Nothing
                        End If
                        Try
                            ' Device keys are "K" followed by the reference number. A missing key
                            ' or a failed cast is caught and treated as no device.
                            dv = CType(DeviceListSL("K" & devRef.ToString()), DeviceClass)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                        If (dv Is Nothing) Then
                            WriteMon("Warning", "Device reference " & devRef.ToString & " did not find device in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True, 0, 0)
                            Return Nothing
                        Else
                            ' Stops at the first resolved device, so any later dvref: tokens are
                            ' ignored.
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any other failure in the scan is logged here, and the function then returns whatever
            ' dv holds, normally Nothing.
            WriteMon("Error", "Processing device voice command device reference: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        If (dv Is Nothing) Then
            Return Nothing
        End If
        Return dv
    End Function

    ''' <summary>
    ''' Works like VoiceCommandGetEvent but returns the trimmed event name instead of the event. It
    ''' returns an empty string when there is no usable evref: token, the reference is below 1, or
    ''' EventManager.GetEvent finds nothing or throws.
    ''' </summary>
    Public Function VoiceCommandGetTimeEventName(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As String
        Dim items() As String
        Dim evStr As String = ""
        VCommand.ToLower()
        Dim i As Integer
        Dim evRef As Integer
        Dim ev As EventClass = Nothing

        items = Split(VCommand, " ")
        Try
            For i = 0 To items.Length - 1
                If (items(i) IsNot Nothing) Then
                    ' Matches the EVREF:n token that MatchedVRPhrase writes, because the
                    ' comparison lowercases the token first.
                    If (items(i).Trim().ToLower().StartsWith("evref:")) Then
                        evStr = Replace(items(i).Trim().ToLower(), "evref:", "")
                        Try
                            evRef = Convert.ToInt32(Val(evStr.Trim))
                        Catch ex As Exception
                            evRef = 0
                        End Try
                        If (evRef < 1) Then
                            WriteMon("Warning", "Did not find event reference in voice command """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return ""
                        End If
                        Try
                            ' A throwing lookup is treated the same as a missing event.
                            ev = EventManager.GetEvent(evRef)
                        Catch ex As Exception
                            ev = Nothing
                        End Try
                        If (ev Is Nothing) Then
                            WriteMon("Warning", "Event reference " & evRef.ToString & " did not find event in voice command """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return ""
                        Else
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Processing event voice command event reference: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        If (ev Is Nothing) Then
            Return ""
        End If
        ' Reached only with a resolved event, because every failure path above returns "" first.
        Return ev.Name.Trim()
    End Function

    ''' <summary>
    ''' Returns the EventClass for the first evref: token in the command, or Nothing. For
    ''' "EVREF:15", Val gives 15 and EventManager.GetEvent(15) is returned if it exists. As with
    ''' devices, only the first evref: token is tried.
    ''' </summary>
    Public Function VoiceCommandGetEvent(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As EventClass
        Dim items() As String
        Dim evStr As String = ""
        VCommand.ToLower()
        Dim i As Integer
        Dim evRef As Integer
        Dim ev As EventClass = Nothing

        items = Split(VCommand, " ")
        Try
            For i = 0 To items.Length - 1
                If (items(i) IsNot Nothing) Then
                    If (items(i).Trim().ToLower().StartsWith("evref:")) Then
                        evStr = Replace(items(i).Trim().ToLower(), "evref:", "")
                        Try
                            evRef = Convert.ToInt32(Val(evStr.Trim))
                        Catch ex As Exception
                            evRef = 0
                        End Try
                        If (evRef < 1) Then
                            WriteMon("Warning", "Did not find event reference in voice command """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return Nothing
                        End If
                        Try
                            ev = EventManager.GetEvent(evRef)
                        Catch ex As Exception
                            ev = Nothing
                        End Try
                        If (ev Is Nothing) Then
                            WriteMon("Warning", "Event reference " & evRef.ToString & " did not find event in voice command """ & VCommand, "", 0, "HomeSeer", 0, True, 0, 0)
                            Return Nothing
                        Else
                            Exit For
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Processing event voice command event reference: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        If (ev Is Nothing) Then
            Return Nothing
        End If
        Return ev
    End Function

    ''' <summary>
    ''' Builds one event that sets the device dv to ControlLabel at tdate, and returns the event's
    ''' unique name. It returns "Error" for a null or empty label, or when any step throws; in that
    ''' case nothing is logged beyond the WriteMon error.
    ''' </summary>
    Friend Function CreateDelayedVoiceDeviceAction(ByRef dv As DeviceClass, ByVal tdate As DateTime, ByVal ControlLabel As String) As String
        Dim ev As EventClass
        Dim vdev As EvACT_DEVICE
        Dim evTime As EvTrig_TIME = New EvTrig_TIME()
        Dim name As String = ""

        If StringIsNullOrEmpty(ControlLabel) Then Return "Error"
        Try
            ev = New EventClass()
            vdev = New EvACT_DEVICE()

            ' A fresh event reference comes from the EventManager before the action is linked,
            ' because the device action stores the same evRef.
            ev.evRef = EventManager.GenEvRef()
            evTime.TriggerSubType = 1
            evTime.ev_time = tdate
            ev.Misc_Set(evMISC.DELAY_ABS_DATE)
            ' Bit &H8 of the device's Misc value decides whether the event also gets the
            ' DELAY_DUR_SEC flag.
            If ((dv.Misc And &H8) <> 0) Then
                ev.Misc_Set(evMISC.DELAY_DUR_SEC)
            End If
            ev.Misc_Set(evMISC.DIM)
            ' While gCatchingUp is set, the event is created with NO_EXECUTION.
            If (gCatchingUp = True) Then
                ev.Misc_Set(evMISC.NO_EXECUTION)
            End If

            Dim vda As EvACT_DEVICE.clsDevAction = New EvACT_DEVICE.clsDevAction()
            vda.dvRef = dv.HSRef
            vda.ControlLabel = ControlLabel
            vdev.DVAdd(vda)
            vdev.evRef = ev.evRef
            vdev.Action_Order = 0
            ' The action goes into conditional action list 0 with order 0, so it is the event's
            ' only action.
            ev.ConditionalActions(0).Add(vdev)

            Dim g As EventGroup = Nothing
            Try
                ' Reuses the shared "Delayed Voice Actions" group when GetEvGroup finds it.
                ' Otherwise a new group gets a unique ID, and a lookup that throws also leads to a
                ' new group.
                g = EventManager.GetEvGroup("Delayed Voice Actions")
            Catch ex2 As Exception
                g = Nothing
            End Try
            If (g Is Nothing) Then
                g = New EventGroup
                g.Group = "Delayed Voice Actions"
                g.Ref = EventManager.GetUniqueEvGroupID()
            End If
            Try
                ' AddGroup is called for both found and new groups. Exceptions are swallowed, so
                ' re-adding an existing group does not stop event creation.
                EventManager.AddGroup(g)
            Catch ex2 As Exception
            End Try
            ev.SetEvGroup = g.Ref

            ' A device named "Porch" gives "Porch (Delayed Action)", and MakeNameUnique adjusts it
            ' if that name is already taken. The same string becomes both the event name and the
            ' return value.
            name = EventManager.MakeNameUnique(DeviceName(dv, False, False, False) & " (Delayed Action)")
            CreateDelayedVoiceDeviceAction = name
            ev.Name = name

            'base util obj off of ev not dv
            ev.Triggers.Add(evTime, 0)
            ' With tdate today at 18:00, only the time trigger is set. With tdate tomorrow at
            ' 07:00, a DATE_DAY trigger holding tomorrow's date is added as trigger 1 beside the
            ' time trigger 0.
            If (tdate.Date <> Now.Date) Then ' time is tomorrow, scheduler requires a date trigger
                Dim evDate As EvTrig_DATE_DAY = CType(EventManager.CreateTrigger(TRIGGER_TYPE.DATE_DAY), EvTrig_DATE_DAY)
                evDate.TriggerSubType = 1
                evDate.Condition = True
                evDate.AddSingleDate(tdate.Date)
                ev.Triggers.Add(evDate, 1)
            End If

            ' The event is registered with the EventManager first and saved through DoDBConfigItem
            ' second. A failure in either step still returns "Error".
            EventManager.AddEvent(ev, True)

            DoDBConfigItem(DBDoWhat.CreateNewEvent, ev, 0)

        Catch ex As Exception
            WriteMon("Error", "Creating delayed voice command action (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return "Error"
        End Try
        Return name
    End Function

    ''' <summary>
    ''' Array overload that creates one delayed event per device, pairing dv(i) with
    ''' ControlLabel(i). ControlLabel therefore needs at least as many entries as dv. The return
    ''' value is the name of the last event created.
    ''' </summary>
    Friend Function CreateDelayedVoiceDeviceAction(ByRef dv As DeviceClass(), ByVal tdate As DateTime, ByVal ControlLabel() As String) As String
        Dim ev As EventClass
        Dim vdev As EvACT_DEVICE = Nothing
        ' This single EvTrig_TIME is created outside the loop, so the same trigger object is added
        ' to every event the loop builds.
        Dim evTime As EvTrig_TIME = New EvTrig_TIME()
        Dim name As String = ""

        ' An empty label array returns "Error" before any event is built. A null array is not
        ' checked here.
        If (ControlLabel.Count() = 0) Then Return "Error"
        Dim i As Integer = 0
        Try
            ' Each pass repeats the single-device steps for one device, including the group lookup
            ' and the optional date trigger.
            For i = 0 To dv.GetUpperBound(0)
                ev = New EventClass()
                vdev = New EvACT_DEVICE()

                ev.evRef = EventManager.GenEvRef()
                evTime.TriggerSubType = 1
                evTime.ev_time = tdate
                ev.Misc_Set(evMISC.DELAY_ABS_DATE)
                If ((dv(i).Misc And &H8) <> 0) Then
                    ev.Misc_Set(evMISC.DELAY_DUR_SEC)
                End If
                ev.Misc_Set(evMISC.DIM)
                If (gCatchingUp = True) Then
                    ev.Misc_Set(evMISC.NO_EXECUTION)
                End If

                Dim vda As EvACT_DEVICE.clsDevAction = New EvACT_DEVICE.clsDevAction()
                vda.dvRef = dv(i).HSRef
                vda.ControlLabel = ControlLabel(i)
                vdev.DVAdd(vda)
                vdev.evRef = ev.evRef
                vdev.Action_Order = 0
                ev.ConditionalActions(0).Add(vdev)

                Dim g As EventGroup = Nothing
                Try
                    g = EventManager.GetEvGroup("Delayed Voice Actions")
                Catch ex2 As Exception
                    g = Nothing
                End Try
                If (g Is Nothing) Then
                    g = New EventGroup
                    g.Group = "Delayed Voice Actions"
                    g.Ref = EventManager.GetUniqueEvGroupID()
                End If
                Try
                    EventManager.AddGroup(g)
                Catch ex2 As Exception
                End Try
                ev.SetEvGroup = g.Ref

                name = EventManager.MakeNameUnique(DeviceName(dv(i), False, False, False) & " (Delayed Action)")
                CreateDelayedVoiceDeviceAction = name
                ev.Name = name

                'base util obj off of ev not dv
                ev.Triggers.Add(evTime, 0)
                If (tdate.Date <> Now.Date) Then ' time is tomorrow, scheduler requires a date trigger
                    Dim evDate As EvTrig_DATE_DAY = CType(EventManager.CreateTrigger(TRIGGER_TYPE.DATE_DAY), EvTrig_DATE_DAY)
                    evDate.TriggerSubType = 1
                    evDate.Condition = True
                    evDate.AddSingleDate(tdate.Date)
                    ev.Triggers.Add(evDate, 1)
                End If

                EventManager.AddEvent(ev, True)

                DoDBConfigItem(DBDoWhat.CreateNewEvent, ev, 0)
            Next
        Catch ex As Exception
            WriteMon("Error", "Creating delayed voice command action (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return "Error"
        End Try
        Return name
    End Function

    ''' <summary>
    ''' Builds an event that runs the event evRef at tdate, and returns its unique name or "Error".
    ''' Unlike the device versions, it never sets DELAY_DUR_SEC, and evRef is stored without
    ''' checking that it exists.
    ''' </summary>
    Friend Function CreateDelayedVoiceEventAction(ByVal tdate As DateTime, ByVal evRef As Integer) As String
        Dim ev As EventClass
        Dim evevent As EvACT_RUN_EVENT
        Dim name As String = ""
        Dim evTime As EvTrig_TIME = New EvTrig_TIME()

        Try
            ev = New EventClass()
            evevent = New EvACT_RUN_EVENT()

            ev.evRef = EventManager.GenEvRef()
            evTime.TriggerSubType = 1
            evTime.ev_time = tdate
            ev.Misc_Set(evMISC.DELAY_ABS_DATE)
            ev.Misc_Set(evMISC.DIM)
            If (gCatchingUp = True) Then
                ev.Misc_Set(evMISC.NO_EXECUTION)
            End If

            ' run_event_ref points at the event to run, while evRef ties the action to the new
            ' event that owns it.
            evevent.run_event_ref = evRef
            evevent.evRef = ev.evRef
            evevent.Action_Order = 0
            ev.ConditionalActions(0).Add(evevent)

            Dim g As EventGroup = Nothing
            Try
                g = EventManager.GetEvGroup("Delayed Voice Actions")
            Catch ex2 As Exception
                g = Nothing
            End Try
            If (g Is Nothing) Then
                g = New EventGroup
                g.Group = "Delayed Voice Actions"
                g.Ref = EventManager.GetUniqueEvGroupID()
            End If
            Try
                EventManager.AddGroup(g)
            Catch ex2 As Exception
            End Try
            ev.SetEvGroup = g.Ref

            ' Every event of this kind starts from the base name "Run Event (Delayed Action)", so
            ' MakeNameUnique is what keeps repeated delays apart.
            name = EventManager.MakeNameUnique("Run Event (Delayed Action)")
            ev.Name = name

            'base util obj off of ev not dv
            ev.Triggers.Add(evTime, 0)
            If (tdate.Date <> Now.Date) Then ' time is tomorrow, scheduler requires a date trigger
                Dim evDate As EvTrig_DATE_DAY = CType(EventManager.CreateTrigger(TRIGGER_TYPE.DATE_DAY), EvTrig_DATE_DAY)
                evDate.TriggerSubType = 1
                evDate.Condition = True
                evDate.AddSingleDate(tdate.Date)
                ev.Triggers.Add(evDate, 1)
            End If

            EventManager.AddEvent(ev, True)
            DoDBConfigItem(DBDoWhat.CreateNewEvent, ev, 0)

        Catch ex As Exception
            WriteMon("Error", "Creating delayed voice event action (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return "Error"
        End Try
        Return name
    End Function

    ''' <summary>
    ''' Builds an event that delivers sMessage at tdate, and returns its unique name or "Error". The
    ''' action depends on RP. With no RP the message is spoken with no destination. An audio RP
    ''' speaks it to RP.Dest_Info and waits for the audio. An email RP mails it to RP.Dest_Info with
    ''' a fixed subject.
    ''' </summary>
    Friend Function CreateDelayedVoiceRemindAction(ByVal tdate As DateTime, ByVal sMessage As String, ByRef RP As Reminder_People) As String
        Dim e As EventClass
        Dim evTime As EvTrig_TIME
        Dim Name As String = ""
        Try
            e = New EventClass
            evTime = New EvTrig_TIME

            e.evRef = EventManager.GenEvRef()
            evTime.TriggerSubType = 1
            evTime.ev_time = tdate
            Dim configured = evTime.TriggerConfigured

            ' Triggers are attached before the Misc flags here, while the other Create functions
            ' set the flags first. Either way, the event is complete before AddEvent.
            e.Triggers.Add(evTime, 0)    'base util obj off of e not dv
            If (tdate.Date <> Now.Date) Then ' time is tomorrow, schedule requires date trigger
                Dim evDate As EvTrig_DATE_DAY = CType(EventManager.CreateTrigger(TRIGGER_TYPE.DATE_DAY), EvTrig_DATE_DAY)
                evDate.TriggerSubType = 1
                evDate.Condition = True
                evDate.AddSingleDate(tdate.Date)
                e.Triggers.Add(evDate, 1)
            End If

            e.Misc_Set(evMISC.DELAY_ABS_DATE)
            e.Misc_Set(evMISC.DIM)
            If (gCatchingUp = True) Then
                e.Misc_Set(evMISC.NO_EXECUTION)
            End If

            If (RP Is Nothing) Then
                Dim ea As New EvACT_SPEAK
                ea.speak_string = sMessage
                ea.evRef = e.evRef
                ea.Action_Order = 0
                e.ConditionalActions(0).Add(ea)
            Else
                Select Case RP.Type
                    Case Reminder_Type.audio
                        Dim ea As New EvACT_SPEAK
                        ea.speak_string = sMessage
                        ' A null Dest_Info is replaced with "" on the caller's Reminder_People
                        ' object itself before it is passed to AddDestination.
                        If (RP.Dest_Info Is Nothing) Then RP.Dest_Info = ""
                        ea.AddDestination(RP.Dest_Info)
                        ea.audio_wait = True
                        ea.evRef = e.evRef
                        ea.Action_Order = 0
                        e.ConditionalActions(0).Add(ea)
                    Case Reminder_Type.email
                        Dim ea As New EvACT_SEND_EMAIL
                        ea.email_to = RP.Dest_Info
                        ea.email_subject = "HomeSeer Reminder"
                        ea.email_body = sMessage
                        ea.evRef = e.evRef
                        ea.Action_Order = 0
                        e.ConditionalActions(0).Add(ea)
                    ' An unknown reminder type only logs an error. The event is still grouped,
                    ' named, added and saved, just without an action.
                    Case Else
                        WriteMon("Error", "A reminder for: " & RP.Label & " did not contain a valid reminder type.", "", 0, "HomeSeer", 0, True, 0, 0)
                End Select
            End If

            'add or find teh group
            Dim g As EventGroup = Nothing
            Try
                g = EventManager.GetEvGroup("Delayed Voice Actions")
            Catch ex2 As Exception
                g = Nothing
            End Try
            If (g Is Nothing) Then
                g = New EventGroup
                g.Group = "Delayed Voice Actions"
                g.Ref = EventManager.GetUniqueEvGroupID()
            End If
            Try
                EventManager.AddGroup(g)
            Catch ex2 As Exception
            End Try
            e.SetEvGroup = g.Ref

            ' The name is built from a fixed base, so several reminders become distinct names
            ' through MakeNameUnique.
            Name = EventManager.MakeNameUnique("Reminder (Delayed Action)")
            e.Name = Name

            EventManager.AddEvent(e, True)
            DoDBConfigItem(DBDoWhat.CreateNewEvent, e, 0)

        Catch ex As Exception
            WriteMon("Error", "Creating delayed voice reminder action (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return "Error"
        End Try

        Return Name
    End Function

    ''' <summary>
    ''' Returns True when parsed_phrase, ignoring case, equals the normalized command or one variant
    ''' of it. Normalizing lowercases the command, turns hyphens and underscores into spaces and
    ''' trims it. Each variant joins exactly one adjacent word pair. On a match with evRef above 0,
    ''' parsed_phrase is rewritten into an EVREF: token.
    ''' </summary>
    Public Function MatchedVRPhrase(ByVal VoiceCommand As String, ByRef parsed_phrase As String, Optional evRef As Integer = 0) As Boolean
        Dim VRPhrase As String = ""
        Dim MatchPhrase As VRPhraseMatch = New VRPhraseMatch()
        Dim WordCount As Integer = 0

        ' parsed_phrase must not be Nothing, because ToLower is called on it directly.
        Dim parsed_phraseLower As String = parsed_phrase.ToLower
        VRPhrase = VoiceCommand.ToLower()
        VRPhrase = Replace(VRPhrase, "-", " ")
        VRPhrase = Replace(VRPhrase, "_", " ")
        VRPhrase = VRPhrase.Trim()
        ' Splitting on single spaces keeps empty entries, so double spaces in the command become
        ' empty words.
        Dim LorSplit() As String = VRPhrase.Split({" "c})

        Dim lastPhrase As String = VRPhrase
        ' currRange(0) is the index of the word to join to its neighbour in the next variant.
        ' currRange(1) tracks how far the scan has moved, and the loop stops when it reaches the
        ' last index.
        Dim currRange(1) As Integer
        Dim matched = False
        Dim i As Integer
        Do
            ' WordCount counts the words in the current candidate. A single-word command therefore
            ' stops after one comparison.
            WordCount = lastPhrase.Split({" "c}).Length
            ' The first candidate that equals the parsed phrase ends the loop, so the recorded
            ' match is always the first hit.
            If parsed_phraseLower = lastPhrase Then
                matched = True
                If (WordCount > MatchPhrase.WordCount) Then
                    MatchPhrase.VRPhrase = lastPhrase
                    MatchPhrase.WordCount = WordCount
                    MatchPhrase.PhraseCount = 1
                ElseIf (WordCount = MatchPhrase.WordCount) Then
                    If (lastPhrase.Length > MatchPhrase.VRPhrase.Length) Then
                        MatchPhrase.VRPhrase = lastPhrase
                        MatchPhrase.PhraseCount = 1
                    Else
                        MatchPhrase.PhraseCount += 1
                    End If
                End If
            Else
                ' For "living room lights" the candidates are "living room lights", "livingroom
                ' lights" and "living roomlights"; after the third one, currRange(1) reaches the
                ' last index and the loop ends.
                If (currRange(1) = LorSplit.GetUpperBound(0) OrElse WordCount <= 1) Then
                    Exit Do
                End If
                ' The first step only advances the right end, so the first rebuilt variant joins
                ' words 0 and 1. Later steps move both ends, so word k is joined to word k+1.
                If (currRange(0) = currRange(1)) Then
                    'Left side stays at beginning
                    currRange(1) += 1
                Else
                    currRange(0) += 1
                    currRange(1) += 1
                End If
                lastPhrase = ""
                'try rebuilding the string to iterate
                For i = 0 To LorSplit.GetUpperBound(0)
                    lastPhrase &= LorSplit(i)
                    ' Every word is followed by a space except the one at currRange(0), which
                    ' fuses it with the next word. Trim then removes the trailing space.
                    If (i <> currRange(0)) Then
                        lastPhrase &= " "
                    End If
                Next
                lastPhrase = Trim(lastPhrase)
            End If
        Loop Until matched = True
        matched = False
        ' A VRPhrase that was never set compares equal to "" in Visual Basic, so no match returns
        ' False.
        If (MatchPhrase.VRPhrase <> "") Then
            If (MatchPhrase.PhraseCount = 1) Then
                If (evRef > 0) Then
                    ' The replace ignores case, so parsed_phrase is rewritten wherever it holds
                    ' the command text. parsed_phrase changes only on a match
                    ' with evRef above 0.
                    parsed_phrase = Replace(parsed_phrase, MatchPhrase.VRPhrase, "EVREF:" & evRef, 1, -1, CompareMethod.Text)
                End If
                matched = True
            End If
        End If
        Return matched
    End Function

    ''' <summary>
    ''' Records the best phrase candidate found by MatchedVRPhrase. VRPhrase starts unset, WordCount
    ''' starts at 0 so that any match replaces it, and PhraseCount starts at 1.
    ''' </summary>
    Private Class VRPhraseMatch
        Public VRPhrase As String
        Public WordCount As Integer
        Public PhraseCount As Integer = 1
    End Class

    ''' <summary>
    ''' Month names numbered 1 to 12, the same numbering as DateTime.Month, so a value can be
    ''' converted directly to and from a month number.
    ''' </summary>
    Public Enum eMonth As Integer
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

    ''' <summary>
    ''' Holds one rule's text together with its command string and list string, each defaulting to
    ''' an empty string.
    ''' </summary>
    Friend Class VRRule
        Public Rule As String = ""
        Public RuleCommand As String = ""
        Public RuleList As String = ""
    End Class

    ''' <summary>
    ''' Like VRRule, with two more strings, ListNameTop and RuleIteration, all defaulting to empty
    ''' strings.
    ''' </summary>
    Friend Class VRList
        Public Rule As String = ""
        Public ListNameTop As String = ""
        Public RuleCommand As String = ""
        Public RuleList As String = ""
        Public RuleIteration As String = ""
    End Class

End Module
End Namespace
