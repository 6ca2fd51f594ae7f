' Processes one recognized microphone phrase and returns the next engine state ("ATTENTION",
' "COMMAND", "CONFIRM" or empty). IDs 410000-419999 are matched against each voice event's tag,
' and the matches are queued on RecognitionQueue and DupeQueue for later passes. Other phrases are
' first tested against the voice triggers of enabled events, then handled by Phrase_ID range: IDs
' below 90000 are events, and 90000 and up are built-in device, reminder, time-event, status and
' cancel commands. Confirmation takes two calls that share mDoIt, mLastCommand, mLastCommandID,
' mLastDeviceVR and mLastEventName: the first saves them and returns CONFIRM, and the next call's
' reply runs the saved command or cancels it. Unless a confirmation is pending, one waiting
' DupeQueue record is requeued, and the state is sent to the speaker app for the host.
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Global_Utils
Imports Scheduler.Global_Vars2
Imports VR_Utilities

Namespace SyvoNia
Partial Public Class clsVR

    'Returns the new VR state (ATTENTION, COMMAND, CONFIRM)
    Private Function Recognize_Microphone(ByRef vData As RecognitionInfo) As String
        ' Stays empty on any path that never reaches a state assignment. Every early Return also
        ' skips the SetVRState call at the end.
        Dim NewState As String = ""      'state of the VR engine (ATTENTION, LISTENING, etc...)
        Dim sDeviceName As String = ""   'device name
        Dim sCondition As String = ""    'state description
        Dim sEventName As String = ""       'Event name
        Dim EventNameVR As String = ""

        ' Set either by the trigger branch, which then jumps straight to verifyevent, or by the
        ' Phrase_ID range checks in the no-confirmation-pending branch. It decides between asking
        ' for confirmation and executing at verifyevent.
        Dim DoVerifyEvent As Boolean = False


        ' Saved as mLastCommand when a confirmation is requested. For Phrase_ID 92005 it is
        ' rewritten to the EVREF: form further down.
        Dim ResultPhrase As String = ""        'this is the parsed phrase (leading and following text removed)
        ResultPhrase = vData.Parsed_Phrase
        ' Recorded before any return, so even unmatched phrases update it. It fills {phrase} in
        ' confirmation prompts, is spoken back before built-in commands run, and becomes
        ' mLastDeviceVR when a built-in command is confirmed.
        mLastVRPhrase = vData.Raw_Phrase
        gLegacyVR.SetLastVR(vData.Raw_Phrase, vData.Parsed_Phrase, 0, vData.Host, "")

        fDEBUG_VR("Recognize_Microphone: vData.Phrase_ID=" & vData.Phrase_ID.ToString & ", Raw=" & vData.Raw_Phrase & ", Parsed=" & vData.Parsed_Phrase)

        Dim tRecord As RecognitionInfo

        ' Phrase_ID 0 means no rule matched. The reply is spoken and the function returns before
        ' the state update and the DupeQueue handling.
        If vData.Phrase_ID = 0 Then
            gSpeech.speakdev(100, "I don't understand", True, vData.Host, True, True)
            Return ""
        End If

        ' The ID is compared directly with each event's Voice_Rec_Tag. Each matching event
        ' produces a record whose Phrase_ID is that event's evRef, so the queued records come back
        ' through this function later as event IDs.
        If vData.Phrase_ID >= 410000 AndAlso vData.Phrase_ID <= 419999 Then
            'Ok, this is an event with an EVREF: id
            Dim SRT_Events As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigVoiceRecog)

            ' With no voice events nothing is queued, and MREV_Rec is not signalled.
            If SRT_Events Is Nothing Then Return ""
            If SRT_Events.Count < 1 Then Return ""

            ' DupeTriggered flips once the first record is queued. SkipAnyTrigs latches for the
            ' rest of the scan once any trigger with subtype above 3 is seen, so it only reaches
            ' the first record if such a trigger was met before that record was built.
            Dim DupeTriggered As Boolean = False
            Dim SkipAnyTrigs As Boolean = False

            For Each SRT_Event As EventClass In SRT_Events
                If SRT_Event IsNot Nothing Then
                    Dim EvTrigs As List(Of EvTrig_BASE) = SRT_Event.Triggers.GetAllOf(TRIGGER_TYPE.trigVoiceRecog)

                    If EvTrigs IsNot Nothing Then
                        If EvTrigs.Count >= 1 Then

                            For Each Ev_Trig As EvTrig_BASE In EvTrigs
                                If Ev_Trig IsNot Nothing Then
                                    ' Triggers with subtype above 3 never match here. Continue
                                    ' moves to the next trigger of the same event, so a later
                                    ' trigger of that event can still match.
                                    If Ev_Trig.TriggerSubType > 3 Then
                                        SkipAnyTrigs = True
                                        Continue For
                                    End If


                                    ' The match test sits inside the trigger loop, which is left
                                    ' once the event is queued, so it is queued once. Only the
                                    ' first record of the whole scan goes to RecognitionQueue; the
                                    ' rest wait in DupeQueue.
                                    If SRT_Event.Voice_Rec_Tag = vData.Phrase_ID Then
                                        ' The record copies the host and phrases from vData and
                                        ' swaps the phrase ID for the event's evRef. For example,
                                        ' tag 410005 matching an event with evRef 37 queues a
                                        ' record with Phrase_ID 37.
                                        tRecord = New RecognitionInfo
                                        tRecord.Host = vData.Host
                                        tRecord.Parsed_Phrase = vData.Parsed_Phrase
                                        tRecord.Phrase_ID = SRT_Event.evRef
                                        tRecord.Raw_Phrase = vData.Raw_Phrase
                                        tRecord.DupeAfterFirst = DupeTriggered

                                        If DupeTriggered = False Then
                                            'first one
                                            If SkipAnyTrigs Then
                                                tRecord.SkipAnyTrigs = True
                                            End If

                                            DupeTriggered = True
                                            RecognitionQueue.Enqueue(tRecord)
                                        Else
                                            'additional triggers after the first one only run commands, not additional triggers
                                            tRecord.SkipAnyTrigs = True
                                            DupeQueue.Enqueue(tRecord)
                                        End If

                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            ' Signalled once after the whole scan, whether or not any record was queued.
            MREV_Rec.Set()

            Return ""
        End If

        Try
            ' Records created by the fan-out above with SkipAnyTrigs set go straight to the ID
            ' dispatch below.
            If vData.SkipAnyTrigs = False Then

                'This code handles event triggers 
                Dim SRT_Events As List(Of EventClass) = Nothing
                Dim Ev_Triggers() As EvTrig_BASE
                Dim tSRT As EvTrig_VOICE_REC = Nothing

                SRT_Events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigVoiceRecog)
                If SRT_Events IsNot Nothing AndAlso SRT_Events.Count > 0 Then
                    Dim SRT_Event As EventClass
                    For Each SRT_Event In SRT_Events
                        If SRT_Event IsNot Nothing Then

                            ' Disabled events are never tested against the phrase.
                            If SRT_Event.MiscCheck(evMISC.IsDisabled) Then
                                Continue For
                            End If

                            ' GetAllMains returns every main trigger. Only those whose TriggerType
                            ' is voice recognition are tested below.
                            Ev_Triggers = SRT_Event.Triggers.GetAllMains
                            If Ev_Triggers IsNot Nothing AndAlso Ev_Triggers.Count >= 1 Then
                                Dim Ev_Trig As EvTrig_BASE
                                For Each Ev_Trig In Ev_Triggers
                                    If Ev_Trig Is Nothing = False AndAlso Ev_Trig.TriggerType = TRIGGER_TYPE.trigVoiceRecog Then
                                        ' A trigger that cannot be cast to EvTrig_VOICE_REC leaves
                                        ' tSRT as Nothing and is skipped.
                                        Try
                                            tSRT = CType(Ev_Trig, EvTrig_VOICE_REC)
                                        Catch ex As Exception
                                            tSRT = Nothing
                                        End Try

                                        If tSRT IsNot Nothing AndAlso tSRT.TriggerConfigured Then
                                            Dim VarP As String = vData.Parsed_Phrase
                                            Dim VarR As String = vData.Raw_Phrase

                                            ' While a confirmation is pending, the current phrase
                                            ' is only the reply, so the trigger is re-tested
                                            ' against the saved command. That lets the trigger
                                            ' that asked for confirmation match again on the
                                            ' "yes".
                                            If mDoIt Then
                                                VarP = mLastCommand
                                                VarR = mLastCommand
                                            End If

                                            If tSRT.TriggerTrue(VarP, VarR, 0, vData.Host, clsEventTriggerEval_VOICEREC.enumFrom.RecogThread, 0) Then
                                                ' On a first pass, a matching trigger with the
                                                ' NoVRConfirm flag jumps to verifyevent with the
                                                ' event prompt, skipping every ID range check. The
                                                ' prompt saves the phrase and returns CONFIRM.
                                                ' Because this test is a non-short-circuit And, the
                                                ' flag is read even while a confirmation is pending.
                                                If mDoIt = False And tSRT.Misc(EvTrigMISC.NoVRConfirm) Then
                                                    DoVerifyEvent = True
                                                    EventNameVR = Global_Vars.gEventVRConfirm
                                                    GoTo verifyevent
                                                Else
                                                    ' The event runs when the reply is "yes", or when no
                                                    ' confirmation was pending. Example: a flagged
                                                    ' trigger asks first, then the reply "no" re-matches
                                                    ' through mLastCommand with mDoIt True, so the code
                                                    ' reaches this test and speaks "cancelled".
                                                    If ResultPhrase = "yes" Or mDoIt = False Then
                                                        gSpeech.speakdev(100, Replace(gEventVREx, "{event}", SRT_Event.Name), True, vData.Host, True, True)
                                                        ' The evaluation is queued with RecID 0 and the
                                                        ' (possibly saved) raw text as Voice_CMD. The first
                                                        ' matching trigger ends the whole function, so later
                                                        ' events are not tested.
                                                        Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_VOICEREC() With {.TimeVal = Now, .Voice_CMD = VarR, .Host = vData.Host, .Phrase = VarP, .RecID = 0, .VRFrom = clsEventTriggerEval_VOICEREC.enumFrom.RecogThread}, False)
                                                    Else
                                                        gSpeech.speakdev(100, "cancelled", True, vData.Host, True, True)
                                                    End If

                                                    ' Leaving here skips the state update at the end.
                                                    ' The speaker VR state stays as it was, mDoIt is
                                                    ' cleared, and the caller gets an empty string.
                                                    mDoIt = False
                                                    Exit Function
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If

            ' While custom commands are active, recognized IDs are not dispatched. Triggers above
            ' have already been evaluated, and both the state update and the DupeQueue requeue are
            ' skipped.
            If gCustomCommandsActive Then
                fDEBUG_VR("Recognize_Microphone: Custom commands active, exiting.")
                Return ""
            End If

            If vData.Phrase_ID = 0 Then
                'No matching rule id
                WriteMon("Warning", "Voice vData.Phrase_ID zero for recognized voice command: " & vData.Raw_Phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                fDEBUG_VR("Recognize_Microphone: vData.Phrase_ID=0, Exiting")
                Return ""
            End If

            'This is a standard non-sphinx, original event-based VR command
            If vData.Phrase_ID < 90000 And vData.Phrase_ID > 0 Then
                fDEBUG_VR("Recognize_Microphone: Event (DV_VC_BASE)")
                'Ok, this is an event
                Try
                    ' A failed lookup, or a Nothing result whose .Name access throws, lands in the
                    ' Catch. That speaks the event-not-found response and returns early.
                    Dim tmp As EventClass = Nothing
                    tmp = EventManager.GetEvent(vData.Phrase_ID)
                    gLastCommandSelected = tmp.Name
                    gLegacyVR.gLastCommandSelected = gLastCommandSelected
                Catch ex As Exception
                    gSpeech.ResponseObject.ResponseType = eResponseType.EVENT_NOT_FOUND
                    gSpeech.speakdev(0, "", False, vData.Host, True, True)
                    Return ""
                End Try
            End If

            ' Filled only by the cancel-device and on/off paths, which both look up a device from
            ' the command text.
            Dim dMsg As Scheduler.Classes.DeviceClass = Nothing

            ' When mDoIt is True, this phrase is the answer to a confirmation prompt. The command
            ' is rebuilt from the saved mLast* fields, not from vData.
            If mDoIt Then
                fDEBUG_VR("Recognize_Microphone: DoIt=True")
                'The user just said "yes"
                If ResultPhrase = "yes" Then
                    fDEBUG_VR("Recognize_Microphone: mLastCommandID=" & mLastCommandID.ToString & ", CMD=" & mLastCommand & ", VR=" & mLastDeviceVR)
                    ' Saved IDs of 90000 and above are built-in commands and are dispatched by
                    ' range. Lower IDs are events, handled in the Else below.
                    If mLastCommandID >= 90000 Then
                        'And we requested a verify on the command just sent
                        If mLastCommandID >= 91000 And mLastCommandID <= 91003 Then
                            fDEBUG_VR("Recognize_Microphone: Reminder 1-4")
                            sDeviceName = VoiceCommandGetReminderText(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If Not sDeviceName Is Nothing AndAlso sDeviceName.Trim <> "" Then
                                gSpeech.speakdev(100, gRemindEx & " " & sDeviceName, True, vData.Host, True, True)
                                VoiceCommandReminder(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                            End If
                        ElseIf mLastCommandID >= 92001 And mLastCommandID <= 92004 Then
                            fDEBUG_VR("Recognize_Microphone: Event 1-4")
                            sEventName = VoiceCommandGetTimeEventName(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If Not sEventName Is Nothing AndAlso sEventName.Trim <> "" Then
                                ' IDs 92001-92002 use the "in" prompt templates and 92003-92004
                                ' the plain ones. Within each pair, a saved command containing
                                ' "run event" selects the name-based template.
                                If mLastCommandID >= 92001 And mLastCommandID <= 92002 Then
                                    If mLastCommand.ToLower.Contains("run event") Then
                                        gSpeech.speakdev(100, Replace(gEventInNameEx, "{event}", sEventName), True, vData.Host, True, True)
                                    Else
                                        gSpeech.speakdev(100, Replace(gEventInVREx, "{event}", sEventName), True, vData.Host, True, True)
                                    End If
                                Else
                                    If mLastCommand.ToLower.Contains("run event") Then
                                        gSpeech.speakdev(100, Replace(gEventNameEx, "{event}", sEventName), True, vData.Host, True, True)
                                    Else
                                        gSpeech.speakdev(100, Replace(gEventVREx, "{event}", sEventName), True, vData.Host, True, True)
                                    End If
                                End If

                                VoiceCommandEventComplex(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host, 0)
                            End If
                        ElseIf mLastCommandID = 93001 Then
                            fDEBUG_VR("Recognize_Microphone: Cancel Device")
                            ' If the device cannot be found, only the warning is spoken, and
                            ' VoiceCommandDeviceCancel is not called.
                            dMsg = VoiceCommandGetDevice(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If dMsg Is Nothing Then
                                gSpeech.speakdev(100, "The device was not found. The delayed actions may not be removed.", True, vData.Host, True, True)
                            Else
                                gSpeech.speakdev(100, Replace(gRemoveDelayDeviceEx, "{device}", DeviceName(dMsg, False, False, False)), True, vData.Host, True, True)
                                VoiceCommandDeviceCancel(mLastCommand, mLastCommandID, mLastDeviceVR, "")
                            End If
                        ElseIf mLastCommandID >= 93011 And mLastCommandID <= 93012 Then
                            fDEBUG_VR("Recognize_Microphone: Cancel Event")
                            ' Unlike the device case, VoiceCommandEventCancel is called whether or
                            ' not the event was found. Only the spoken message differs.
                            Dim cancelEvent As EventClass = VoiceCommandGetEvent(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If cancelEvent IsNot Nothing Then
                                gSpeech.speakdev(100, Replace(gRemoveDelayEventEx, "{event}", cancelEvent.Name), True, vData.Host, True, True)
                            Else
                                gSpeech.speakdev(100, "The event was not found. The event actions may not be removed.", True, vData.Host, True, True)
                            End If
                            VoiceCommandEventCancel(mLastCommand, mLastCommandID, mLastDeviceVR, "")
                        ElseIf mLastCommandID = 92005 Then
                            'Complex event
                            fDEBUG_VR("Recognize_Microphone: Event 5")
                            sEventName = VoiceCommandGetTimeEventName(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If Not sEventName Is Nothing AndAlso sEventName.Trim <> "" Then
                                If mLastCommand.Trim.ToLower.Contains("run event") Then
                                    gSpeech.speakdev(100, Replace(gEventNameEx, "{event}", sEventName), True, vData.Host, True, True)
                                Else
                                    gSpeech.speakdev(100, Replace(gEventVREx, "{event}", sEventName), True, vData.Host, True, True)
                                End If
                                VoiceCommandEventComplex(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host, 0)
                            End If
                        ElseIf mLastCommandID >= 90061 And mLastCommandID <= 90063 Then
                            fDEBUG_VR("Recognize_Microphone: Stat 1-3")
                            ' Status IDs: the string returned by VoiceCommandDevice is spoken as
                            ' is, and a blank result says nothing.
                            sCondition = VoiceCommandDevice(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                            If Not sCondition Is Nothing AndAlso sCondition.Trim <> "" Then
                                If mLastCommandID >= 90011 And mLastCommandID <= 90013 Then
                                    gSpeech.speakdev(100, sCondition, True, vData.Host, True, True)
                                Else
                                    gSpeech.speakdev(100, sCondition, True, vData.Host, True, True)
                                End If
                            End If

                        Else
                            fDEBUG_VR("Recognize_Microphone: Device Default, mLastCommandID: " & mLastCommandID.ToString & "->mLastDeviceVR: " & mLastDeviceVR)
                            ' Default device command: VoiceCommandDevice performs it, but its
                            ' returned condition is not spoken. A template filled with the saved
                            ' device phrase is spoken instead, and IDs 90011-90013 get the "in"
                            ' variant.
                            sCondition = VoiceCommandDevice(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                            'Posed as "you want to do what?"
                            If mLastCommandID >= 90011 And mLastCommandID <= 90013 Then
                                gSpeech.speakdev(100, Replace(gDeviceVRInEx, "{phrase}", mLastDeviceVR), True, vData.Host, True, True)
                            Else
                                gSpeech.speakdev(100, Replace(gDeviceVREx, "{phrase}", mLastDeviceVR), True, vData.Host, True, True)
                            End If
                        End If
                    Else
                        'we checked an event rather than an individual device
                        fDEBUG_VR("Recognize_Microphone: Event Default")
                        ' Confirmed event: the saved event name is announced, and the evaluation
                        ' is queued with the saved ID as RecID. Any exception from queuing is
                        ' swallowed.
                        gSpeech.speakdev(100, Replace(gEventVREx, "{event}", mLastEventName), True, vData.Host, True, True)
                        Try
                            Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_VOICEREC() With {.TimeVal = Now, .Voice_CMD = mLastCommand, .Host = vData.Host, .Phrase = mLastVRPhrase, .RecID = mLastCommandID, .VRFrom = clsEventTriggerEval_VOICEREC.enumFrom.RecogThread}, False)
                        Catch ex As Exception
                        End Try

                    End If
                Else
                    'we checked an action (ie "turn off the living lights") and it was not confirmed (ie not "yes")
                    fDEBUG_VR("Recognize_Microphone: Command Cancelled")
                    gSpeech.speakdev(100, "cancelled", True, vData.Host, True, True)
                End If
                ' mDoIt is cleared whatever the reply, so one reply always ends the confirmation.
                ' The next state depends only on whether mIgnoreString is empty.
                mDoIt = False
                If mIgnoreString = "" Then
                    NewState = "ATTENTION"
                Else
                    NewState = "COMMAND"
                End If
            Else

                'see if we should ask for confim
                '================================
                fDEBUG_VR("Recognize_Microphone: DoIt=False, Checking to see if it should be confirmed.")
                'Check a command precondition
                If vData.Phrase_ID <= 0 Then
                    fDEBUG_VR("Recognize_Microphone: Confirm: vData.Phrase_ID <= 0")
                ElseIf vData.Phrase_ID < 90000 And vData.Phrase_ID > 0 Then 'a event
                    ' An event asks for confirmation when its VoiceRecConfirm flag is set. Lookup
                    ' errors are logged, and the event then runs without confirmation.
                    fDEBUG_VR("Recognize_Microphone: Confirm: VC Base")
                    Dim tmp As EventClass = Nothing

                    Try
                        tmp = EventManager.GetEvent(vData.Phrase_ID)
                        Try
                            If tmp.VoiceRecConfirm Then
                                DoVerifyEvent = True
                                EventNameVR = Global_Vars.gEventVRConfirm
                            End If
                        Catch ex As Exception
                        End Try
                    Catch ex As Exception
                        WriteMon("Warning", "Error in Recognize, accessing EventList: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                ElseIf vData.Phrase_ID = 92005 Then
                    'Complex event
                    fDEBUG_VR("Recognize_Microphone: Confirm: Event 5")
                    'check for direct name hit before EvRef reference 
                    If vData.Parsed_Phrase.Contains("EVREF:") = False Then
                        Dim SortEvents As List(Of EventClass)
                        SortEvents = EventManager.GetEvents("All Groups", "All Types")
                        If Not SortEvents Is Nothing AndAlso SortEvents.Count > 0 Then
                            For Each Ev As EventClass In SortEvents
                                If vData.Parsed_Phrase.Contains(Ev.Name.ToLower) Then
                                    vData.Parsed_Phrase = vData.Parsed_Phrase.Replace(Ev.Name.ToLower, "EVREF:" & Ev.evRef.ToString)
                                    ' ResultPhrase must carry the EVREF form, because it is what
                                    ' gets saved as mLastCommand or passed to
                                    ' VoiceCommandEventComplex.
                                    ResultPhrase = vData.Parsed_Phrase 'change this global back so the event will trigger correctly
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    Dim tmp As EventClass = Nothing

                    Try
                        tmp = VoiceCommandGetEvent(vData.Parsed_Phrase, vData.Phrase_ID, vData.Raw_Phrase)
                    Catch ex As Exception
                        tmp = Nothing
                    End Try

                    ' Confirmation is asked only when the complex event resolves. Otherwise
                    ' DoVerifyEvent stays False and the command runs directly in the 92001-92005
                    ' execute branch.
                    If tmp IsNot Nothing Then
                        DoVerifyEvent = True
                        EventNameVR = Global_Vars.gEventNameConfirm
                    End If
                Else
                    ' we can check for specific confirmations here
                    DoVerifyEvent = False
                    'check for Device all state commands
                    If vData.Phrase_ID >= 90051 And vData.Phrase_ID <= 90058 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: VC_ALL_1/VC_ALL_21B")
                        DoVerifyEvent = Global_Vars.gVerifyAllCommands
                        EventNameVR = Global_Vars.gDeviceVRConfirm
                    ElseIf vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91003 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: REMINDER 1-2")
                        DoVerifyEvent = True
                        If vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91001 Then
                            EventNameVR = Global_Vars.gRemindInVRConfirm
                        Else
                            EventNameVR = Global_Vars.gRemindVRConfirm
                        End If
                    ElseIf vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92004 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: EVENT 1-4")
                        ' For time-event IDs 92001-92004, confirmation follows
                        ' gVerifyDateTimeCommands.
                        DoVerifyEvent = Global_Vars.gVerifyDateTimeCommands
                        If vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92002 Then
                            EventNameVR = Global_Vars.gEventInVRConfirm
                        Else
                            EventNameVR = Global_Vars.gEventVRConfirm
                        End If
                    ElseIf vData.Phrase_ID = 93001 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: CANCEL DEVICE")
                        EventNameVR = Global_Vars.gRemoveDelayDeviceConfirm
                        DoVerifyEvent = True
                    ElseIf vData.Phrase_ID >= 93011 And vData.Phrase_ID <= 93012 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: CANCEL EVENT")
                        ' The cancel-event prompt is chosen, but DoVerifyEvent is False, so these
                        ' IDs run straight away.
                        EventNameVR = Global_Vars.gRemoveDelayEventConfirm
                        DoVerifyEvent = False
                    ElseIf vData.Phrase_ID = 90000 Or vData.Phrase_ID = 90001 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: DV ON/OFF/DIM")
                        dMsg = Nothing
                        dMsg = VoiceCommandGetDevice(vData.Parsed_Phrase, vData.Phrase_ID, vData.Raw_Phrase)
                        If dMsg Is Nothing Then
                            WriteMon("Warning", "In Recognize, could not access DeviceList (Index=" & mLastCommandID.ToString & ", V=" & mLastCommand & ")", "", 0, "HomeSeer", 0, True, 0, 0)
                        Else
                            ' Confirmation is asked only when the device's Misc field has the 1024
                            ' bit set. Example: Misc 1028 gives 1028 And 1024 = 1024, so it
                            ' confirms, while Misc 4 gives 0, so it does not.
                            If (dMsg.Misc And 1024UI) = 1024UI Then
                                DoVerifyEvent = True
                            End If
                        End If
                        EventNameVR = Global_Vars.gDeviceVRConfirm
                    End If
                End If

                'check for global device command confirmation override, Global_Vars.gVerifyDateTimeCommands
                If DoVerifyEvent = False Then
                    fDEBUG_VR("Recognize_Microphone: Command is NOT going to be confirmed, check for global confirm override for some device commands.")
                    If vData.Phrase_ID >= 90011 And vData.Phrase_ID <= 90043 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: VC_IN_1 TO VC_CAL_3")
                        If Global_Vars.gVerifyDateTimeCommands = True Then
                            DoVerifyEvent = True
                            If vData.Phrase_ID >= 90011 And vData.Phrase_ID <= 90012 Then
                                EventNameVR = Global_Vars.gDeviceVRInConfirm
                            Else
                                EventNameVR = Global_Vars.gDeviceVRConfirm
                            End If
                        Else
                            EventNameVR = Global_Vars.gDeviceVRConfirm
                        End If
                    End If
                End If

                'Status commands are never confirmed
                If vData.Phrase_ID >= 90061 And vData.Phrase_ID <= 90063 And DoVerifyEvent = True Then
                    fDEBUG_VR("Recognize_Microphone: Confirm: STAT_1 TO STAT_3, NO ACK")
                    DoVerifyEvent = False
                End If

' Also reached by the GoTo from the trigger branch, in which case DoVerifyEvent is already True
' and EventNameVR holds the event prompt.
verifyevent:
                If DoVerifyEvent = True Then
                    fDEBUG_VR("Recognize_Microphone: Confirming Command")
                    ' The prompt is the chosen template with {phrase} replaced by the raw phrase
                    ' and a "?" appended.
                    gSpeech.speakdev(100, Replace(EventNameVR, "{phrase}", mLastVRPhrase) & "?", True, vData.Host, True, True)
                    ' These saves are what the "yes" branch reads back: event IDs save the event
                    ' name, and built-in IDs save the raw phrase as mLastDeviceVR.
                    If vData.Phrase_ID > 0 Then
                        If vData.Phrase_ID < 90000 And vData.Phrase_ID > 0 Then
                            Dim tmp As EventClass = EventManager.GetEvent(vData.Phrase_ID)
                            Try
                                mLastEventName = tmp.Name
                            Catch ex As Exception
                            End Try
                        Else
                            mLastDeviceVR = mLastVRPhrase
                        End If
                    End If
                    ' Together with mDoIt, these fields define the pending confirmation. Listening
                    ' restarts so the reply comes back into this function with mDoIt True.
                    mLastCommand = ResultPhrase
                    mLastCommandID = vData.Phrase_ID
                    mDoIt = True
                    NewState = "CONFIRM"
                    gSpeech.StartListening(vData.Host)
                Else
                    'we do not want to confirm this one, go ahead and do it
                    fDEBUG_VR("Recognize_Microphone: Executing Command!")
                    ' Built-in commands run without confirmation: the raw phrase is spoken back
                    ' first, and then the handler is chosen by range. Complex event 92005 falls in
                    ' the 92001-92005 range.
                    If vData.Phrase_ID >= 90000 Then
                        If vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91003 Then
                            fDEBUG_VR("Recognize_Microphone: Executing: Reminder")
                            gSpeech.speakdev(100, mLastVRPhrase, True, vData.Host, True, True)
                            VoiceCommandReminder(ResultPhrase, vData.Phrase_ID, mLastVRPhrase, vData.Host)
                        ElseIf vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92005 Then
                            fDEBUG_VR("Recognize_Microphone: Executing: Complex Event")
                            gSpeech.speakdev(100, mLastVRPhrase, True, vData.Host, True, True)
                            VoiceCommandEventComplex(ResultPhrase, vData.Phrase_ID, mLastVRPhrase, vData.Host, 0)
                        ElseIf vData.Phrase_ID >= 93011 And vData.Phrase_ID <= 93012 Then
                            fDEBUG_VR("Recognize_Microphone: Executing: Cancel Event")
                            gSpeech.speakdev(100, mLastVRPhrase, True, vData.Host, True, True)
                            VoiceCommandEventCancel(ResultPhrase, vData.Phrase_ID, mLastVRPhrase, "")
                        Else 'Original VR:
                            fDEBUG_VR("Recognize_Microphone: Executing: Device")
                            sCondition = VoiceCommandDevice(ResultPhrase, vData.Phrase_ID, mLastVRPhrase, vData.Host)

                            ' Unless the device handler reports DEVICE_TRIGGER_SUCCESS, its
                            ' returned condition text is spoken. On success, the acknowledgement
                            ' template with the raw phrase is spoken instead.
                            If gSpeech.ResponseObject.ResponseType <> eResponseType.DEVICE_TRIGGER_SUCCESS Then
                                gSpeech.speakdev(100, sCondition, True, vData.Host, True, True)
                            Else
                                gSpeech.speakdev(100, Replace(gDeviceVREx, "{phrase}", mLastVRPhrase), True, vData.Host, True, True)
                            End If
                        End If
                    Else
                        'we do not want to confirm this one, go ahead and do it
                        fDEBUG_VR("Recognize_Microphone: Executing: Event")
                        Try
                            ' Events below 90000 run by queuing a trigger evaluation whose RecID
                            ' is the phrase ID. Any exception from queuing is swallowed.
                            Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_VOICEREC() With {.TimeVal = Now, .Voice_CMD = ResultPhrase, .Host = vData.Host, .Phrase = mLastVRPhrase, .RecID = vData.Phrase_ID, .VRFrom = clsEventTriggerEval_VOICEREC.enumFrom.RecogThread}, False)
                        Catch ex As Exception
                        End Try

                    End If
                    If mIgnoreString = "" Then
                        NewState = "ATTENTION"
                    Else
                        NewState = "COMMAND"
                    End If
                End If
            End If

            ' While a confirmation is pending, duplicate records stay queued. Otherwise, at most
            ' one record is moved to RecognitionQueue per call, so duplicates are handled one
            ' after another as each pass finishes.
            If NewState <> "CONFIRM" Then
                If Not DupeQueue Is Nothing Then
                    If DupeQueue.Count > 0 Then
                        Dim nR As RecognitionInfo = Nothing
                        Do
                            ' Nothing entries are discarded until a record is found or the queue
                            ' is empty.
                            nR = CType(DupeQueue.Dequeue, RecognitionInfo)
                        Loop Until nR Is Nothing = False Or DupeQueue.Count = 0
                        If nR Is Nothing = False Then
                            ' ATTENTION is raised to COMMAND when a duplicate is about to be
                            ' processed.
                            If NewState = "ATTENTION" Then NewState = "COMMAND"

                            RecognitionQueue.Enqueue(nR)
                            MREV_Rec.Set()
                        End If
                    End If
                End If
            End If

        Catch ex As Exception

            ' The exception is logged, and execution falls through to the state update. NewState
            ' keeps whatever value it had when the exception was thrown.
            WriteMon("Warning", "In recognize: " & ex.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            fDEBUG_VR("Recognize_Microphone: EXCEPTION: " & ex.Message)

        End Try

        fDEBUG_VR("Recognize_Microphone: Exiting, setting speaker app VR state to: " & NewState)
        ' The same state is sent to the speaker app for this host and returned to the caller.
        gSpeech.REMSpeech.SetVRState(NewState, vData.Host)

        Return NewState


    End Function

End Class
End Namespace
