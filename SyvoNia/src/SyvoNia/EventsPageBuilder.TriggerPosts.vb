' Handles a postback from the events page for trigger controls: it edits an event's trigger list,
' saves it, and queues fresh markup. The method reads the posted name/value pairs twice. The first
' pass only records flags (add, delete) and any drag source and target. Then either a drag within
' one group is carried out, or a second pass applies each field to the event that its decoded
' control name points at. Triggers are moved or replaced by removing them from the event's
' Triggers collection and adding them back by group and position, with Misc flags marking editor
' state. Each event that was touched is written to the database, and the trigger markup of the
' last one is added to divToUpdate.
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Post Back Processing"

    ''' <summary>
    ''' Each key in Parts is an encoded control name that Util_Get_Control_Info decodes into an
    ''' event ref, a trigger group ID, a position in that group and a control name. Each value is
    ''' what the browser posted for that control. Data is the raw post body; it is only handed on to
    ''' a trigger's ProcessPostUI so the trigger can read its own option fields.
    ''' </summary>
    Private Sub postBackProc_EventTriggers(ByRef Parts As Collections.Specialized.NameValueCollection, ByRef Data As String)
        'called from posback processor, if the Page ID is 'events'
        'triggers page is being offered or an option is changed by the user
        'it's more complex than the actions, as each type of trigger is processed from a set of options that appear when the type is selected

        If IsNothing(Parts) = False Then
            ' An empty post returns here, before any event is fetched, saved or redrawn.
            If Parts.Count < 1 Then Exit Sub

            ' aName and aValue are reused by both passes, so they always hold the field currently
            ' being read.
            Dim aName As String = ""
            Dim aValue As String = ""
            ' AddTrigPos keeps -1 until an AddTrigger control is seen, and the add step at the end
            ' checks for that. Despite its name, it takes the control's group ID, not a position.
            Dim AddTrigPos As Integer = -1
            ' Must end up above 0 for the add step to fetch an event; the -1 start value blocks
            ' the add when no AddTrigger field carried a usable ref.
            Dim AddTrigEvRef As Integer = -1

            ' FromElements and ToElements hold the decoded drag source and drop target. The
            ' browser may post them in either order, so both branches below test for the pair
            ' being complete.
            Dim FromElements As New EventWebControlInfo
            Dim ToElements As New EventWebControlInfo
            ' When set, the drag move replaces the whole second pass, so no other trigger field in
            ' this postback is applied.
            Dim DoDragDropMove As Boolean = False
            ' doUpdateTrigs and doUpdateEvents have the same effect at the end: either one causes
            ' the save and the redraw. The add and delete paths set both.
            Dim doUpdateTrigs As Boolean = False
            Dim doUpdateEvents As Boolean = False
            ' aEvent is reused for every fetch. After the loops it holds the last event fetched,
            ' which is saved even if it never entered EventsToSave; this is how the drag and add
            ' paths get saved.
            Dim aEvent As EventClass = Nothing
            ' Only this event's trigger area is rebuilt at the end. If fields for several events
            ' arrive in one post, the last one handled wins.
            Dim SingleEventGroupToUpdate As EventClass = Nothing
            ' Each distinct event fetched in the second pass is added once and saved once at the
            ' end, whether or not its triggers actually changed.
            Dim EventsToSave As New Collections.Generic.List(Of EventClass)
            ' isAddtrigger and isDelete are set in the first pass, so the second pass sees them no
            ' matter where the AddTrigger or Delete field sits in the post. For example, a
            ' TrigIFANDIFORIF field listed before Delete is still skipped.
            Dim isAddtrigger As Boolean
            Dim isDelete As Boolean
            If Parts Is Nothing = False Then
                If Parts.Count > 0 Then
                    ' First pass: only records intent (add, delete, drag) and changes no event.
                    For aCount As Integer = 0 To Parts.Count - 1
                        aName = Parts.GetKey(aCount)
                        ' NameValueCollection.Item joins the values of a key posted more than once
                        ' with commas, so such a field would not match exact values like
                        ' "dragged".
                        aValue = Parts.Item(aName).Trim

                        If StringIsNullOrEmpty(aName) = False Then
                            Try
                                If aName.Trim = "id" Then
                                    ' The "id" key only names the page. Skipping it keeps it away
                                    ' from the control-name decoder.
                                    Continue For 'just confirming what page we are coming from
                                End If

                                ' A name that does not decode is ignored. Any exception while
                                ' reading one field is swallowed here so the remaining fields are
                                ' still scanned.
                                Dim ThisOne As EventWebControlInfo = Util_Get_Control_Info(aName.Trim)
                                If ThisOne.Decoded = True Then
                                    ' Only trigger controls are acted on in this method; action
                                    ' and group controls are passed over in both passes.
                                    If ThisOne.TrigActGroup = enumTAG.Action Or ThisOne.TrigActGroup = enumTAG.Group Then Continue For

                                    Select Case ThisOne.Name_or_ID
                                        Case "AddTrigger"
                                            isAddtrigger = True
                                        Case "Delete"
                                            ' A Delete control with negative group and position
                                            ' does not point at a single trigger, so it never sets
                                            ' isDelete and the second pass deletes nothing for it.
                                            If ThisOne.EventTriggerGroupID < 0 And ThisOne.TriggerORActionID < 0 Then
                                                'Do NOT delete an entire event or whatever
                                                Continue For
                                            End If
                                            ' Only records the request. The trigger itself is
                                            ' removed in the second pass, which also uses this
                                            ' flag to skip IF/AND IF/OR IF changes in the same
                                            ' post.
                                            isDelete = True
                                        Case "DivTrigDrag"
                                            'we are dragging a trigger from one group to another IN OR NOT IN the same event
                                            If aValue.Trim = "dragged" Then
                                                ' The source is recorded here. The move is enabled
                                                ' only once the drop target has also been seen with
                                                ' a positive event ref.
                                                FromElements = ThisOne
                                                If FromElements.EvRef > 0 And ToElements.EvRef > 0 Then
                                                    DoDragDropMove = True 'yeah!
                                                End If
                                            ElseIf aValue.Trim = "dropped" Then
                                                ' Same test as the "dragged" branch, so the pair
                                                ' completes whichever of the two fields comes last.
                                                ToElements = ThisOne
                                                If FromElements.EvRef > 0 And ToElements.EvRef > 0 Then
                                                    DoDragDropMove = True 'yeah!
                                                End If
                                            End If
                                    End Select
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                    ' A drag and drop is handled on its own. The second pass, including any add or
                    ' delete, is skipped for this postback.
                    If DoDragDropMove = True Then

                        aEvent = Nothing
                        Try
                            ' A lookup failure is treated the same as an unknown event: aEvent
                            ' stays Nothing and nothing is moved.
                            aEvent = EventManager.GetEvent(FromElements.EvRef)
                        Catch ex As Exception
                            aEvent = Nothing
                        End Try
                        ' The dragged event's trigger area is redrawn even when no move takes
                        ' place.
                        SingleEventGroupToUpdate = aEvent

                        ' A trigger is moved only when source and target share the same event and
                        ' the same group and sit at different positions. Drops into another group
                        ' or another event change nothing, but doUpdateEvents is still set below,
                        ' so the event is saved and redrawn as it is.
                        If Not aEvent Is Nothing AndAlso
                    FromElements.EvRef = ToElements.EvRef AndAlso
               (FromElements.EventTriggerGroupID = ToElements.EventTriggerGroupID AndAlso (FromElements.TriggerORActionID <> ToElements.TriggerORActionID)) AndAlso
                    Not aEvent Is Nothing Then

                            ' The dragged trigger keeps its TriggerGroupID, so the re-add below
                            ' keeps it in the same group.
                            Dim aTrigger As EvTrig_BASE = Nothing

                            ' Triggers are addressed by position first and group ID second, in
                            ' both GetOne and RemoveAt.
                            aTrigger = aEvent.Triggers.GetOne(FromElements.TriggerORActionID, FromElements.EventTriggerGroupID)
                            If Not aTrigger Is Nothing Then
                                ' The trigger is taken out before it is re-added. Example:
                                ' dragging position 2 of group 1 onto position 0 removes it from 2
                                ' and reinserts it at 0 of group 1.
                                aEvent.Triggers.RemoveAt(FromElements.TriggerORActionID, FromElements.EventTriggerGroupID)
                                aEvent.Triggers.Add(aTrigger, ToElements.TriggerORActionID)
                            End If

                        End If

                        ' Set even when the condition above failed, so a rejected drop still saves
                        ' and redraws the source event.
                        doUpdateEvents = True

                    Else
                        ' Second pass: each field with a decoded trigger control and a non-empty
                        ' value is applied to its event.
                        For aCount As Integer = 0 To Parts.Count - 1
                            aName = Parts.GetKey(aCount)

                            If StringIsNullOrEmpty(aName) = False Then
                                aValue = Parts.Item(aName).Trim

                                ' Fields that arrive with an empty value are skipped entirely,
                                ' including Delete and AddTrigger controls.
                                If StringIsNullOrEmpty(aValue) = False Then

                                    Try

                                        aValue = Parts.Item(aName).Trim

                                        If aName.Trim = "id" Then
                                            Continue For 'just confirming what page we are coming from
                                        End If

                                        Dim ThisOne As EventWebControlInfo = Util_Get_Control_Info(aName.Trim)
                                        If ThisOne.Decoded = True Then
                                            If ThisOne.TrigActGroup = enumTAG.Action Or ThisOne.TrigActGroup = enumTAG.Group Then Continue For

                                            ' Controls without a positive event ref are ignored in
                                            ' this pass.
                                            If ThisOne.EvRef > 0 Then

                                                aEvent = Nothing

                                                Try
                                                    ' Each field fetches its event again. The same event
                                                    ' can therefore be fetched several times in one
                                                    ' post, and EventsToSave keeps only one copy of it.
                                                    aEvent = EventManager.GetEvent(ThisOne.EvRef)
                                                Catch ex As Exception
                                                    aEvent = Nothing
                                                End Try
                                                If Not aEvent Is Nothing Then
                                                    ' The event joins the save list before the control
                                                    ' type is checked, so even a field that changes
                                                    ' nothing makes its event be saved.
                                                    If Not EventsToSave.Contains(aEvent) Then EventsToSave.Add(aEvent)

                                                    Select Case ThisOne.Name_or_ID
                                                        Case "TrigIFANDIFORIF"
                                                            'update the Group IF, OR IF or AND IF value in the UI
                                                            SingleEventGroupToUpdate = aEvent
                                                            ' A delete in the same post takes priority over
                                                            ' regrouping. The Delete field removes the trigger
                                                            ' and this field leaves it alone.
                                                            If isDelete = True Then Continue For

                                                            Select Case aValue.Trim
                                                                ' "if" moves the chosen trigger into group 0 at
                                                                ' position 0, ahead of the first existing IF.
                                                                Case "if"
                                                                    'change selected trigger's group to 0 if it is not already
                                                                    Dim modTrigger As EvTrig_BASE = Nothing

                                                                    ' The trigger is already the first of group 0, so
                                                                    ' there is nothing to move.
                                                                    If ThisOne.EventTriggerGroupID = 0 And ThisOne.TriggerORActionID = 0 Then Exit Select
                                                                    modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                                    If Not modTrigger Is Nothing Then
                                                                        ' Removed before its group is changed, so RemoveAt
                                                                        ' still finds it under its old group and position.
                                                                        aEvent.Triggers.RemoveAt(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                                        modTrigger.TriggerGroupID = 0
                                                                        aEvent.Triggers.Add(modTrigger, 0)
                                                                        doUpdateTrigs = True
                                                                    End If
                                                                ' "or if" moves the chosen trigger out into a group
                                                                ' of its own, taken from GetNextEmptyGroup, at
                                                                ' position 0.
                                                                Case "or if"
                                                                    'create a new group (0) and put the trigger selected there'
                                                                    'not sure what happens to groups and positions when adding a new group.
                                                                    SingleEventGroupToUpdate = aEvent
                                                                    Dim modTrigger As EvTrig_BASE = Nothing
                                                                    If ThisOne.EventTriggerGroupID = 0 And ThisOne.TriggerORActionID = 0 Then
                                                                        ' With only one trigger in group 0, moving it would
                                                                        ' leave group 0 empty, so nothing is done. Example:
                                                                        ' with three triggers in group 0, the first goes to
                                                                        ' a new group and the other two stay in group 0.
                                                                        If aEvent.Triggers.CountInGroup(0) > 1 Then
                                                                            'This one is the first in group 0. So, move it out the way first, so then the others can take its place
                                                                            modTrigger = aEvent.Triggers.GetOne(0, 0)
                                                                            If Not modTrigger Is Nothing Then

                                                                                aEvent.Triggers.RemoveAt(0, 0)
                                                                                ' GetNextEmptyGroup is read after the RemoveAt, so
                                                                                ' its result reflects the collection with this
                                                                                ' trigger already taken out.
                                                                                modTrigger.TriggerGroupID = aEvent.Triggers.GetNextEmptyGroup
                                                                                aEvent.Triggers.Add(modTrigger, 0)
                                                                                doUpdateTrigs = True

                                                                            End If
                                                                        End If
                                                                        ' Without this exit, the group 0 test below would
                                                                        ' run again for the same position 0 case.
                                                                        Exit Select
                                                                    End If
                                                                    ' A later trigger in group 0 is split off into its
                                                                    ' own new group, with no count check, because the
                                                                    ' first trigger stays in group 0.
                                                                    If ThisOne.EventTriggerGroupID = 0 And ThisOne.TriggerORActionID <> 0 Then
                                                                        modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, 0)
                                                                        If Not modTrigger Is Nothing Then

                                                                            aEvent.Triggers.RemoveAt(ThisOne.TriggerORActionID, 0)
                                                                            modTrigger.TriggerGroupID = aEvent.Triggers.GetNextEmptyGroup
                                                                            aEvent.Triggers.Add(modTrigger, 0)
                                                                            doUpdateTrigs = True

                                                                        End If
                                                                    ElseIf ThisOne.EventTriggerGroupID <> 0 And ThisOne.TriggerORActionID = 0 Then
                                                                        'this is OR IF taking an 'IF' or an 'AND IF'
                                                                        'Just moving the header, no group, no point

                                                                    ElseIf ThisOne.EventTriggerGroupID <> 0 And ThisOne.TriggerORActionID <> 0 Then

                                                                        ' A non-first trigger in another group is likewise
                                                                        ' moved out into a new empty group. The first
                                                                        ' trigger of a non-zero group is left in place by
                                                                        ' the branch above.
                                                                        modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)


                                                                        If Not modTrigger Is Nothing Then
                                                                            aEvent.Triggers.RemoveAt(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                                            modTrigger.TriggerGroupID = aEvent.Triggers.GetNextEmptyGroup
                                                                            aEvent.Triggers.Add(modTrigger, 0)
                                                                            doUpdateTrigs = True
                                                                        End If

                                                                    End If

                                                                ' "and if" joins the chosen trigger to an earlier
                                                                ' group, or moves the first IF down one place in
                                                                ' group 0.
                                                                Case "and if"
                                                                    'We need to take descisions based on what exactly is selected
                                                                    'IF the first in a group 0 (the trigger, not the header), then get it, remove it and sub the group ID
                                                                    'IF some other one in group 0
                                                                    SingleEventGroupToUpdate = aEvent
                                                                    Dim modTrigger As EvTrig_BASE = Nothing
                                                                    ' The first trigger of group 0 swaps places with the
                                                                    ' next one: it is removed and re-added at position
                                                                    ' 1, keeping group 0. As with "or if", a lone
                                                                    ' trigger in group 0 is not touched.
                                                                    If ThisOne.EventTriggerGroupID = 0 And ThisOne.TriggerORActionID = 0 Then
                                                                        If aEvent.Triggers.CountInGroup(0) > 1 Then
                                                                            'get the first in group 0
                                                                            modTrigger = aEvent.Triggers.GetOne(0, 0)

                                                                            If Not modTrigger Is Nothing Then
                                                                                aEvent.Triggers.RemoveAt(0, 0)
                                                                                aEvent.Triggers.Add(modTrigger, 1)
                                                                                doUpdateTrigs = True
                                                                            End If
                                                                        End If
                                                                        ' Stops the group-0 position-0 case from reaching
                                                                        ' the tests below.
                                                                        Exit Select
                                                                    End If
                                                                    ' A later trigger in group 0 is already an AND IF,
                                                                    ' so no change is made.
                                                                    If ThisOne.EventTriggerGroupID = 0 And ThisOne.TriggerORActionID <> 0 Then
                                                                        'I think this means taking from group ONE to ZERO.
                                                                        'We can handle this in other areas of code for if a group is removed I guess
                                                                        'AndIf: Group 1: single trigger in group 1
                                                                        'AndIf: Group 1: trigger 0 in group 1
                                                                        'AndIf: Group 1: trigger 1 in group 1
                                                                    ElseIf ThisOne.EventTriggerGroupID <> 0 And ThisOne.TriggerORActionID = 0 Then
                                                                        'Dragning to IF position from another set
                                                                        modTrigger = aEvent.Triggers.GetOne(0, ThisOne.EventTriggerGroupID)
                                                                        ' The first trigger of a non-zero group moves down
                                                                        ' into the nearest lower group that still holds
                                                                        ' triggers, or into group 0.
                                                                        If Not modTrigger Is Nothing Then
                                                                            aEvent.Triggers.RemoveAt(0, ThisOne.EventTriggerGroupID)
                                                                            ' The walk starts one group below the trigger's own
                                                                            ' group.
                                                                            Dim TGroupChanger As Integer = ThisOne.EventTriggerGroupID - 1
                                                                            Do
                                                                                ' Stops at the first lower group holding triggers,
                                                                                ' or at group 0. Example: for group 3 with group 2
                                                                                ' empty and group 1 in use, it checks 2 and then
                                                                                ' stops at 1. For a positive starting group it never
                                                                                ' goes below 0.
                                                                                If aEvent.Triggers.CountInGroup(TGroupChanger) > 0 Or TGroupChanger = 0 Then Exit Do
                                                                                TGroupChanger -= 1
                                                                            Loop
                                                                            ' A floor for the group number, so a value below 0
                                                                            ' is never assigned as the group.
                                                                            If TGroupChanger < 0 Then TGroupChanger = 0
                                                                            modTrigger.TriggerGroupID = TGroupChanger
                                                                            ' Added with position -1, the same value the
                                                                            ' add-trigger step uses. Its place in the target
                                                                            ' group is decided by Triggers.Add.
                                                                            aEvent.Triggers.Add(modTrigger, -1)
                                                                            doUpdateTrigs = True
                                                                        End If
                                                                    ElseIf ThisOne.EventTriggerGroupID <> 0 And ThisOne.TriggerORActionID <> 0 Then
                                                                        'We will be dragging to overlay an existing trigger.
                                                                    End If

                                                            End Select
                                                        ' "EditTrig" switches the trigger into editor mode:
                                                        ' it is marked as posted back and as having its
                                                        ' editor refreshed.
                                                        Case "EditTrig"
                                                            'Auto refresh page to put in trigger options
                                                            'setting is cleard if another type of trigger is selected, or the options are reset to the defaults

                                                            SingleEventGroupToUpdate = aEvent
                                                            Dim modTrigger As EvTrig_BASE = Nothing
                                                            Try
                                                                modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                modTrigger = Nothing
                                                            End Try

                                                            If Not modTrigger Is Nothing Then
                                                                ' Clearing EVENT_TRIG_NOTPOSTBACKED shows the
                                                                ' trigger has now had a postback; it is set on newly
                                                                ' created or added triggers.
                                                                modTrigger.Misc_Clear(evTrigMISC.EVENT_TRIG_NOTPOSTBACKED)
                                                                modTrigger.Misc_Set(evTrigMISC.EVENT_TRIG_REFRESHED_EDITOR)
                                                                doUpdateTrigs = True
                                                            End If
                                                        ' "SaveTrig" clears both editor flags, so the
                                                        ' trigger is no longer shown as awaiting a refresh.
                                                        Case "SaveTrig"
                                                            'a little hacky, but we still need to flag it as not needing a refresh
                                                            SingleEventGroupToUpdate = aEvent
                                                            Dim modTrigger As EvTrig_BASE = Nothing
                                                            Try
                                                                modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                modTrigger = Nothing
                                                            End Try

                                                            If Not modTrigger Is Nothing Then
                                                                modTrigger.Misc_Clear(evTrigMISC.EVENT_TRIG_NOTPOSTBACKED)
                                                                modTrigger.Misc_Clear(evTrigMISC.EVENT_TRIG_REFRESHED_EDITOR)
                                                                doUpdateTrigs = True

                                                            End If
                                                        ' "Trig" carries the selected trigger type. A
                                                        ' changed type replaces the trigger; the same type
                                                        ' passes the posted options on to the trigger
                                                        ' itself.
                                                        Case "Trig"
                                                            'Get the trigger type
                                                            SingleEventGroupToUpdate = aEvent

                                                            Dim modTrigger As EvTrig_BASE = Nothing
                                                            Try
                                                                modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                modTrigger = Nothing
                                                            End Try

                                                            ' The defaults apply to built-in types: aTrigTypeInt
                                                            ' stays 1 and the plug-in name and instance stay
                                                            ' empty.
                                                            Dim aTrigTypeInt As Integer = 1
                                                            Dim aTrigPINAme As String = ""
                                                            Dim aTrigPIInst As String = ""
                                                            Dim TrigTypeID As Integer
                                                            Try
                                                                ' A value with "_" selects a plug-in trigger. The
                                                                ' part before the first "_" holds the plug-in name,
                                                                ' with an optional instance after a ":", and the
                                                                ' part after it is the plug-in's trigger number.
                                                                ' Anything after a second "_" is ignored.
                                                                If aValue.Contains("_") Then
                                                                    Dim Ssplit() As String = Split(aValue, "_")
                                                                    If Ssplit(0).Contains(":") Then

                                                                        ' The name and instance are the pieces MidString
                                                                        ' returns for indexes 1 and 2 around ":", each
                                                                        ' trimmed. Without a ":", only the name is filled
                                                                        ' and the instance stays empty.
                                                                        aTrigPINAme = MidString(Ssplit(0), 1, ":").Trim
                                                                        aTrigPIInst = MidString(Ssplit(0), 2, ":").Trim
                                                                    Else
                                                                        aTrigPINAme = Ssplit(0).Trim
                                                                    End If
                                                                    ' Throws if the text after "_" is not a whole
                                                                    ' number, which drops into the Catch and sets -2.
                                                                    aTrigTypeInt = Convert.ToInt32(Ssplit(1))
                                                                    TrigTypeID = Convert.ToInt32(TRIGGER_TYPE.EventPlugIn)
                                                                Else
                                                                    ' A plain number is a built-in trigger type.
                                                                    ' Example: "7" gives type 7. Val reads text with no
                                                                    ' leading digits as 0, so such a value gives type 0
                                                                    ' and is not rejected.
                                                                    TrigTypeID = Convert.ToInt32(Val(aValue.Trim))
                                                                End If

                                                            Catch ex As Exception
                                                                ' -2 marks a value that could not be parsed. The
                                                                ' test below needs 0 or more, so the field then
                                                                ' changes nothing.
                                                                TrigTypeID = -2
                                                            End Try
                                                            If TrigTypeID >= 0 AndAlso Not modTrigger Is Nothing Then
                                                                ' The integer is assigned straight to the enum; any
                                                                ' number of 0 or more is accepted whether or not it
                                                                ' names a defined type.
                                                                Dim TrigType As TRIGGER_TYPE = TrigTypeID
                                                                Dim NewTrigger As Boolean = False
                                                                ' A trigger counts as new when its type differs. For
                                                                ' plug-in triggers it also counts as new when the
                                                                ' trigger number, plug-in name or instance differs,
                                                                ' so switching between two triggers of the same or
                                                                ' different plug-ins also replaces it.
                                                                If modTrigger.TriggerType <> TrigType Then NewTrigger = True
                                                                If modTrigger.TriggerType = TRIGGER_TYPE.EventPlugIn Then
                                                                    Dim Ttemp As EvTrig_PLUGIN = modTrigger
                                                                    If Ttemp.mvarTI.TANumber <> aTrigTypeInt Then NewTrigger = True
                                                                    If Ttemp.pi_Name <> aTrigPINAme Then NewTrigger = True
                                                                    If Ttemp.pi_Instance <> aTrigPIInst Then NewTrigger = True
                                                                End If
                                                                If NewTrigger = True Then
                                                                    ' The old trigger is only taken out once the new one is
                                                                    ' created, and the new one goes into the same group
                                                                    ' and position.
                                                                    modTrigger = EventManager.CreateTrigger(TrigType)
                                                                    ' If CreateTrigger returns Nothing, the old trigger
                                                                    ' stays in place.
                                                                    If Not modTrigger Is Nothing Then
                                                                        aEvent.Triggers.RemoveAt(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)

                                                                        ' The fresh trigger is marked as not yet posted back
                                                                        ' and not marked for removal. Its sub type of -1
                                                                        ' leaves it with no sub-option chosen.
                                                                        modTrigger.Misc_Set(evTrigMISC.EVENT_TRIG_NOTPOSTBACKED)
                                                                        modTrigger.Misc_Clear(evTrigMISC.EVENT_TRIG_REALLY_REMOVE)
                                                                        ' Group, position and event ref come from the
                                                                        ' decoded control, so the replacement lands where
                                                                        ' the old trigger was.
                                                                        modTrigger.TriggerGroupID = ThisOne.EventTriggerGroupID
                                                                        modTrigger.TriggerSubType = -1
                                                                        modTrigger.evRef = aEvent.evRef
                                                                        If TrigType = TRIGGER_TYPE.EventPlugIn Then
                                                                            Dim Ttemp As EvTrig_PLUGIN = modTrigger
                                                                            ' Plug-in triggers also carry the event ref, trigger
                                                                            ' number, name and instance inside their own fields,
                                                                            ' as parsed above.
                                                                            Ttemp.mvarTI.evRef = aEvent.evRef
                                                                            Ttemp.mvarTI.TANumber = aTrigTypeInt
                                                                            Ttemp.mvarPIName = aTrigPINAme
                                                                            Ttemp.mvarPIInstance = aTrigPIInst
                                                                        End If
                                                                        aEvent.Triggers.Add(modTrigger, ThisOne.TriggerORActionID)
                                                                    End If
                                                                    ' Set even if no trigger could be created, so the
                                                                    ' trigger area is still saved and redrawn.
                                                                    doUpdateTrigs = True
                                                                Else
                                                                    'we see if the trigger choices (sub-elements) have been defined, if not, we can change the trigger flag or message.
                                                                    'The javascript does not want a refresh of the main trigger page as it wipes-out anything the user may have typed.
                                                                    If modTrigger.SubTriggerCount < 1 Then
                                                                        Dim ret As String = ""
                                                                        ' ProcessPostUI receives the whole post body and the
                                                                        ' trigger's position, and reads its own option
                                                                        ' fields. Its return value is shown as the trigger's
                                                                        ' UI message, except for the "REFRESHACTIONS"
                                                                        ' signal.
                                                                        ret = modTrigger.ProcessPostUI(Data, ThisOne.TriggerORActionID)

                                                                        If StringIsNullOrEmpty(ret) Then ret = ""
                                                                        ' "REFRESHACTIONS" asks for this event's action area
                                                                        ' to be rebuilt as well; the signal itself is not
                                                                        ' shown to the user.
                                                                        If ret.Trim = "REFRESHACTIONS" Then
                                                                            ret = "" 'no msg here please!
                                                                            Dim adv As Boolean
                                                                            If Not WebUserInformation Is Nothing Then
                                                                                Try
                                                                                    ' Any failure reading the user's setting falls back
                                                                                    ' to the basic action view. With no
                                                                                    ' WebUserInformation at all, adv keeps its default
                                                                                    ' of False.
                                                                                    adv = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                                                                                Catch ex As Exception
                                                                                    adv = False
                                                                                End Try
                                                                            End If
                                                                            ' The action markup is queued under a key built from
                                                                            ' the event ref, next to the trigger markup queued
                                                                            ' at the end.
                                                                            divToUpdate.Add("EventActions_" & aEvent.evRef.ToString, Content_SingleEvent_Actions(aEvent, adv))
                                                                        End If
                                                                        doUpdateTrigs = True
                                                                        ' An empty string here clears any earlier message on
                                                                        ' the trigger.
                                                                        modTrigger.UIMessage = ret
                                                                    Else
                                                                        doUpdateTrigs = True
                                                                    End If
                                                                    ' Cleared on both paths, so after this postback the
                                                                    ' trigger no longer counts as never posted back.
                                                                    modTrigger.Misc_Clear(evTrigMISC.EVENT_TRIG_NOTPOSTBACKED)
                                                                End If
                                                            End If
                                                        ' "SubTrig" carries the sub-option chosen for a
                                                        ' trigger. It is ignored in a post that also adds a
                                                        ' trigger.
                                                        Case "SubTrig"
                                                            SingleEventGroupToUpdate = aEvent

                                                            If isAddtrigger = True Then Continue For

                                                            Dim modTrigger As EvTrig_BASE = Nothing

                                                            Try
                                                                modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                modTrigger = Nothing
                                                            End Try
                                                            Dim SubType As Integer
                                                            Try
                                                                ' Val turns non-numeric text into 0, and a
                                                                ' conversion failure gives -2. Both fall into the
                                                                ' "less than 1" branch.
                                                                SubType = Convert.ToInt32(Val(aValue.Trim))
                                                            Catch ex As Exception
                                                                SubType = -2
                                                            End Try

                                                            If Not modTrigger Is Nothing Then
                                                                ' Sub types start at 1. Anything lower resets the
                                                                ' trigger to "no sub type" (-1) without calling
                                                                ' ProcessPostUI.
                                                                If SubType < 1 Then
                                                                    modTrigger.TriggerSubType = -1
                                                                    doUpdateTrigs = True
                                                                Else
                                                                    Dim ExistSubType As Integer = modTrigger.TriggerSubType
                                                                    ' The sub type is set before ProcessPostUI so the
                                                                    ' trigger reads the option fields for the new sub
                                                                    ' type.
                                                                    modTrigger.TriggerSubType = SubType

                                                                    Dim ret As String = ""
                                                                    ' Same handling as in the "Trig" case: the result
                                                                    ' becomes the UI message, and "REFRESHACTIONS"
                                                                    ' rebuilds the action area.
                                                                    ret = modTrigger.ProcessPostUI(Data, ThisOne.TriggerORActionID)

                                                                    If StringIsNullOrEmpty(ret) Then ret = ""
                                                                    If ret.Trim = "REFRESHACTIONS" Then
                                                                        ret = "" 'no msg here please!
                                                                        Dim adv As Boolean
                                                                        If Not WebUserInformation Is Nothing Then
                                                                            Try
                                                                                adv = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                                                                            Catch ex As Exception
                                                                                adv = False
                                                                            End Try
                                                                        End If
                                                                        divToUpdate.Add("EventActions_" & aEvent.evRef.ToString, Content_SingleEvent_Actions(aEvent, adv))
                                                                    End If


                                                                    doUpdateTrigs = True
                                                                    modTrigger.UIMessage = ret

                                                                    ' In Visual Basic, And binds tighter than Or, so
                                                                    ' each line is one type-and-sub-type pair: TimeOfDay
                                                                    ' 4, or Device 2, 3, 6 or 7.
                                                                    If modTrigger.TriggerType = TRIGGER_TYPE.TimeOfDay And modTrigger.TriggerSubType = 4 _
                                                                Or modTrigger.TriggerType = TRIGGER_TYPE.Device And modTrigger.TriggerSubType = 2 _
                                                                Or modTrigger.TriggerType = TRIGGER_TYPE.Device And modTrigger.TriggerSubType = 6 _
                                                                Or modTrigger.TriggerType = TRIGGER_TYPE.Device And modTrigger.TriggerSubType = 7 _
                                                       Or modTrigger.TriggerType = TRIGGER_TYPE.Device And modTrigger.TriggerSubType = 3 Then
                                                                        ' Only these combinations are flagged for an editor
                                                                        ' refresh. Every other sub type keeps its current
                                                                        ' flag.
                                                                        modTrigger.Misc_Set(evTrigMISC.EVENT_TRIG_REFRESHED_EDITOR)
                                                                    End If
                                                                End If
                                                            End If

                                                        ' Deletion happens only if the first pass approved
                                                        ' it. A Delete control with negative group and
                                                        ' position is never acted on.
                                                        Case "Delete"
                                                            SingleEventGroupToUpdate = aEvent
                                                            If ThisOne.EventTriggerGroupID < 0 And ThisOne.TriggerORActionID < 0 Then
                                                                'Do NOT delete an entire event or whatever
                                                            ElseIf isDelete = True Then
                                                                Dim modTrigger As EvTrig_BASE = Nothing
                                                                Try
                                                                    modTrigger = aEvent.Triggers.GetOne(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                                Catch ex As Exception
                                                                    modTrigger = Nothing
                                                                End Try
                                                                If Not modTrigger Is Nothing Then
                                                                    'ok, we can delete this one :)
                                                                    'remove triggers and conditions but keep actions
                                                                    aEvent.Triggers.RemoveAt(ThisOne.TriggerORActionID, ThisOne.EventTriggerGroupID)
                                                                    doUpdateTrigs = True
                                                                    ' doUpdateEvents is also set, as in the add path,
                                                                    ' although the event is saved in either case.
                                                                    doUpdateEvents = True
                                                                End If
                                                            End If
                                                        ' Only the target event and group are recorded here.
                                                        ' The trigger is built after the loop so that
                                                        ' SubTrig fields in the same post skip their
                                                        ' changes.
                                                        Case "AddTrigger"
                                                            ' If several AddTrigger fields are posted, the last
                                                            ' one decides the event and group.
                                                            AddTrigEvRef = ThisOne.EvRef
                                                            AddTrigPos = ThisOne.EventTriggerGroupID
                                                            'This will be added when looping has compleated
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception
                                        WriteMon("Error", "Exception in post processing of the Events page: " & ex.Message & " Line:" & Err.Erl.ToString)
                                    End Try
                                End If
                            End If
                        Next
                        ' A new trigger is added only when an AddTrigger field had a non-empty
                        ' value, a positive event ref and a group ID of 0 or more.
                        If isAddtrigger = True Then
                            If AddTrigEvRef > 0 Then
                                If AddTrigPos > -1 Then
                                    'we want to add a trigger here
                                    aEvent = Nothing
                                    Try
                                        ' The event is fetched again here, so aEvent now refers to
                                        ' it and it is saved by the code below.
                                        aEvent = EventManager.GetEvent(AddTrigEvRef)
                                    Catch ex As Exception
                                        aEvent = Nothing
                                    End Try
                                    If Not aEvent Is Nothing Then 'this will add the dummy time trigger
                                        SingleEventGroupToUpdate = aEvent
                                        ' A new trigger always starts as a time trigger in the
                                        ' requested group. The user then picks the real type,
                                        ' which the "Trig" case replaces.
                                        Dim aTime As New EvTrig_TIME
                                        aTime.TriggerGroupID = AddTrigPos
                                        ' Marked as not posted back, like a trigger created by a
                                        ' type change.
                                        aTime.Misc_Set(evTrigMISC.EVENT_TRIG_NOTPOSTBACKED)
                                        ' Added with position -1; Triggers.Add decides where in
                                        ' the group it goes.
                                        aEvent.Triggers.Add(aTime, -1)
                                        doUpdateTrigs = True
                                        doUpdateEvents = True
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If

            ' Every event fetched while the fields were processed is saved, including aEvent.
            If doUpdateTrigs Or doUpdateEvents Then
                ' aEvent is added here because the drag and add paths fetch their event without
                ' putting it in EventsToSave.
                If Not aEvent Is Nothing AndAlso Not EventsToSave.Contains(aEvent) Then EventsToSave.Add(aEvent)
                For Each SaveEvent As EventClass In EventsToSave
                    ' Each event is written as a whole config item update keyed by its evRef. A
                    ' failure here is not caught in this method.
                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Update, SaveEvent, SaveEvent.evRef)
                Next
            End If
            ' Only SingleEventGroupToUpdate is redrawn, even when several events were saved.
            If (doUpdateTrigs Or doUpdateEvents) AndAlso Not SingleEventGroupToUpdate Is Nothing Then
                Try
                    ' The trigger markup is queued under a key built from the event ref, alongside
                    ' any action markup queued above.
                    divToUpdate.Add("EventTriggers_" & SingleEventGroupToUpdate.evRef.ToString, Content_SingleEvent_Triggers(SingleEventGroupToUpdate))
                    ' Refreshes the tab status of the event's group as well. Any failure in this
                    ' step or in building the markup is swallowed, so the save above still stands.
                    UpdateGroupActionsConditionsUnselectedTabStatus(SingleEventGroupToUpdate.EvGroup.Ref)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
