' Helpers for the events web page. Collapse and expand queue sliding-tab commands for every event
' in a group and then refresh that group's slider. Util_CreateNewEvent builds a default event
' inside a shared "New Group". Util_Get_Control_Info splits underscore-delimited control IDs into
' a structure, and other helpers build the action, trigger and type drop lists, count events,
' render the heading, and decide whether a group may be removed. NewEventRef and TopGroupRef are
' shared by every instance and are written only by Util_CreateNewEvent.
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.clsJQuery
Imports Scheduler.PageBuilderAndMenu
Imports System.Web

Imports SyvoNia.eventsPageBuilder

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

#Region "Global Variables"
    ''' <summary>
    ''' Assigned only after EventManager.AddEvent returns, so if creation throws earlier it keeps
    ''' the previous event's ref.
    ''' </summary>
    Friend Shared NewEventRef As Integer
    ''' <summary>
    ''' Assigned before the event is saved, so it can change even when the later AddEvent step
    ''' fails.
    ''' </summary>
    Friend Shared TopGroupRef As Integer
#End Region

#Region "Utility Routines"

    ''' <summary>
    ''' Marks every event in the group as collapsed and queues one close command per event. It then
    ''' redraws the group's slider, which needs the group's name as well as its ref.
    ''' </summary>
    Private Sub Util_Collapse_Group_Events_Slider(ByVal GroupRef As Integer, ByVal UserName As String)

        ' Refs below 1 are treated as no group, so nothing is queued.
        If GroupRef < 1 Then Exit Sub
        If UserName Is Nothing Then UserName = ""
        Dim EVList As List(Of EventClass)

        ' A throwing lookup is handled like an empty result: the method simply returns without
        ' queuing anything.
        Try
            EVList = EventManager.GetEvents(GroupRef, "All Types")
        Catch ex As Exception
            EVList = Nothing
        End Try
        If EVList Is Nothing Then Exit Sub
        If EVList.Count < 1 Then Exit Sub

        Try

            For Each EV As EventClass In EVList
                If EV IsNot Nothing Then
                    ' The tab ID is the prefix plus the event ref, e.g. ref 42 gives
                    ' "EventTab_42". The collapsed state is also stored on the event object
                    ' itself.
                    pageCommands.Add("slidingtabclose", "EventTab_" & EV.evRef.ToString)
                    EV.UIExpanded = False
                End If
            Next

            ' The group is fetched again by ref only to obtain its name for the slider refresh. If
            ' that lookup fails, the close commands stay queued but no refresh is issued.
            Dim EVGRP As EventGroup = Nothing
            Try
                EVGRP = EventManager.GetEvGroup(GroupRef)
            Catch ex As Exception
                EVGRP = Nothing
            End Try

            If EVGRP IsNot Nothing Then
                DIV_Refresh_Events_Slider_Selected(EVGRP.Group, EVGRP.Ref)
            End If

        Catch ex As Exception

        End Try


    End Sub

	''' <summary>
	''' Creates a disabled-or-enabled default event with a single in-use time trigger and places it
	''' in the group named "New Group". Every exception is swallowed, so a failure leaves
	''' NewEventRef unchanged.
	''' </summary>
	Private Sub Util_CreateNewEvent()
		Dim nEV As EventClass = Nothing

		Try
			'Create the New Event object.
			nEV = New EventClass()
			' The ref is taken before the group is resolved, so the triggers collection below can
			' be keyed to it.
			nEV.evRef = EventManager.GenEvRef
			nEV.Name = "New Event"

			Dim NewEVG As EventGroup = Nothing
			Try
				' Groups are looked up by name. Repeated calls therefore reuse one "New Group",
				' and a new group is created only when the lookup returns Nothing or throws.
				NewEVG = EventManager.GetEvGroup("New Group")
			Catch ex As Exception
				NewEVG = Nothing
			End Try
			If NewEVG Is Nothing Then
				NewEVG = New EventGroup
				NewEVG.Group = "New Group"
				EventManager.AddGroup(NewEVG)
			End If


			' The event is linked to its group by ref, not by name.
			nEV.SetEvGroup = NewEVG.Ref

			TopGroupRef = NewEVG.Ref
			nEV.sType = ""
			nEV.Misc_Clear(evMISC.Slow_To_Top_Row)

			' The global flag decides whether new events start disabled.
			If gNewEventDisabled Then
				nEV.Misc_Set(evMISC.Disabled)
			End If

			' The triggers collection is created only if the event lacks one, and it is keyed to
			' the event's ref.
			If nEV.Triggers Is Nothing Then
				nEV.Triggers = New clsTriggersInEvent(nEV.evRef)
			End If

			Dim ETT As New EvTrig_TIME
			'don't set a time, as important to avoid condition where compiled events will have the same hour/minute
			ETT.Misc_Set(evTrigMISC.In_Use)
			ETT.Misc_Clear(evTrigMISC.Cond_Exclude)
			nEV.Triggers.Add(ETT, -1)

			'save the modified event
			EventManager.AddEvent(nEV, True)
			' Reached only when AddEvent did not throw.
			NewEventRef = nEV.evRef
		Catch exb As Exception
		End Try
	End Sub

    ''' <summary>
    ''' Mirror of the collapse routine. Each event's expanded flag is set and an open command is
    ''' queued, then the group slider is refreshed by name and ref.
    ''' </summary>
    Private Sub Util_Expand_Group_Events_Slider(ByVal GroupRef As Integer, ByVal UserName As String)

        If GroupRef < 1 Then Exit Sub
        If UserName Is Nothing Then UserName = ""


        Dim EVList As List(Of EventClass)
        Try
            EVList = EventManager.GetEvents(GroupRef, "All Types")
        Catch ex As Exception
            EVList = Nothing
        End Try
        ' A Nothing or empty list, including one from a failed lookup, ends the method before any
        ' command is queued.
        If EVList Is Nothing Then Exit Sub
        If EVList.Count < 1 Then Exit Sub


        Try

            For Each EV As EventClass In EVList
                If EV IsNot Nothing Then
                    EV.UIExpanded = True
                    pageCommands.Add("slidingtabopen", "EventTab_" & EV.evRef.ToString)
                End If
            Next

            Dim EVG As EventGroup = Nothing
            Try
                EVG = EventManager.GetEvGroup(GroupRef)
            Catch ex As Exception
                EVG = Nothing
            End Try
            If EVG IsNot Nothing Then
                DIV_Refresh_Events_Slider_Selected(EVG.Group, EVG.Ref)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Splits a control ID on underscores into a structure. For example, "ev_L3_G2_T5_17" yields
    ''' Name_or_ID "ev", GroupID 3, EventTriggerGroupID 2, TriggerORActionID 5 and EvRef 17, with
    ''' TrigActGroup Trigger because the last tagged segment wins.
    ''' </summary>
    Friend Shared Function Util_Get_Control_Info(ByVal sIN As String) As EventWebControlInfo

        Dim result As EventWebControlInfo
        Dim st As String

        ' The defaults of -1, empty and Unknown let callers tell which parts were absent from the
        ' ID.
        result.EventTriggerGroupID = -1
        result.GroupID = -1
        result.EvRef = -1
        result.Name_or_ID = ""
        result.TriggerORActionID = -1
        result.Decoded = False
        result.Additional = ""
        result.TrigActGroup = enumTAG.Unknown

        If StringIsNullOrEmpty(sIN) Then
            Return result
        End If

        ' An input with no underscore returns the undecoded defaults, so a bare name is not
        ' decoded.
        If sIN.Contains("_") = False Then
            Return result
        End If

        Dim split() As String = sIN.Split("_"c)
        If split Is Nothing Then
            Return result
        End If

        If (split.Length < 1) Then
            Return result
        End If

        If split.Length = 1 Then
            result.Name_or_ID = split(0).Trim
            result.Decoded = True
            Return result
        End If

        For i As Integer = 0 To split.Length - 1
            ' Empty segments, such as the middle of "a__b", are skipped.
            If Not StringIsNullOrEmpty(split(i)) Then
                ' The first segment is always taken as the name or ID, even if it starts with a
                ' tag letter.
                If i = 0 Then 'might be name or an ID.
                    result.Name_or_ID = split(0).Trim
                    Continue For
                End If
                ' A literal "ID" segment carries no value.
                If split(i).Trim = "ID" Then
                    Continue For
                End If
                ' The prefix tests run in the order G, L, T, C, A, Z/P, and the first match wins.
                ' A segment that starts with one of these letters but has a non-numeric remainder
                ' is dropped, not added to Additional: "Living" starts with L and is discarded.
                If split(i).Trim.StartsWith("G") Then
                    'This is a trigger group
                    st = split(i).Substring(1).Trim
                    If IsNumeric(st) Then
                        result.EventTriggerGroupID = Convert.ToInt32(Val(st))
                        result.TrigActGroup = enumTAG.Trigger
                    End If
                    Continue For
                End If
                If split(i).Trim.StartsWith("L") Then
                    'This is an event group
                    st = split(i).Substring(1).Trim
                    If IsNumeric(st) Then
                        result.GroupID = Convert.ToInt32(Val(st))
                        result.TrigActGroup = enumTAG.Group
                    End If
                    Continue For
                End If
                If split(i).Trim.StartsWith("T") Then
                    'This is a Trigger
                    st = split(i).Substring(1).Trim
                    If IsNumeric(st) Then
                        result.TriggerORActionID = Convert.ToInt32(Val(st))
                        result.TrigActGroup = enumTAG.Trigger
                    End If
                    Continue For
                End If
                If split(i).Trim.StartsWith("C") Then
                    'This is an Action Condition
                    st = split(i).Substring(1).Trim
                    If IsNumeric(st) Then
                        result.TriggerORActionID = Convert.ToInt32(Val(st))
                        result.TrigActGroup = enumTAG.ActionCondition
                    End If
                    Continue For
                End If
                If split(i).Trim.StartsWith("A") Then
                    'This is an Action
                    st = split(i).Substring(1).Trim
                    If IsNumeric(st) Then
                        result.TriggerORActionID = Convert.ToInt32(Val(st))
                        result.TrigActGroup = enumTAG.Action
                    End If
                    Continue For
                End If
                ' Z and P segments are recognised only so that they are not treated as names or
                ' numbers.
                If split(i).Trim.StartsWith("Z") OrElse split(i).Trim.StartsWith("P") Then
                    'this is the event index within the current group (Z###)
                    'this is the parent event ref so the sub event can nav back to it (called P####)
                    Continue For
                End If

                ' A bare number becomes EvRef, and a later number overwrites an earlier one. Other
                ' text is joined with "_" into Additional, so "x_my_name" gives Name_or_ID "x" and
                ' Additional "my_name".
                If IsNumeric(split(i).Trim) Then
                    'And last, but not least, the state of the event.
                    result.EvRef = Convert.ToInt32(Val(split(i).Trim))
                Else
                    'might be a name!
                    If String.IsNullOrEmpty(result.Additional) Then
                        result.Additional = split(i).Trim
                    Else
                        result.Additional &= "_" & split(i).Trim
                    End If
                End If
            End If
        Next

        ' Set whenever parsing reaches the end, even if no segment matched a tag.
        result.Decoded = True
        Return result

    End Function


    ''' <summary>
    ''' Resolves a device from the request's name/value pairs, then from the raw string, then from
    ''' the cached gDVRef. It returns a page with a title bar and either an invalid-reference
    ''' message or a placeholder message.
    ''' </summary>
    Friend Shared Function Util_GetDeviceReferenceEvents(ByRef confPage As Web_Server.confPageBuilder, ByRef state As StateObject, ByVal strdvRef As String) As String
        Dim sb As New clsString
        Dim tempstring As String = ""
        Dim length As Integer = 0
        Dim iDVRef As Integer
        Dim devRef As DeviceClass = Nothing
        Dim i As Short
        Dim GotGroup As Boolean = False

        ' With On Error Resume Next, any failing statement is skipped instead of aborting page
        ' generation.
        On Error Resume Next

        If state.tPair Is Nothing Then
            'Don't Blank Group (May be set else wise in state)
        Else
            length = state.tPair.Length
            If length > 0 Then
                For i = 0 To length - 1
                    ' Devices are keyed by "K" plus the ref, e.g. dvRef 15 looks up "K15". Pairs
                    ' are processed in order, so a later "group" pair overwrites the "(Device
                    ' Reference)" selection.
                    If state.tPair(i).Name = "dvRef" Then
                        iDVRef = Val(state.tPair(i).Value.Trim)
                        If iDVRef > 0 Then
                            devRef = DeviceListSL("K" & iDVRef.ToString)
                            If devRef IsNot Nothing Then
                                gSelectedGroupWeb = "(Device Reference)"
                            End If
                        End If
                    Else
                        If state.tPair(i).Name = "group" Then
                            gSelectedGroupWeb = state.tPair(i).Value
                            GotGroup = True
                        End If
                    End If
                Next
            End If
        End If

        If devRef Is Nothing Then
            ' Fallback scan of the raw string: find "DVREF" case-insensitively, skip it plus one
            ' character, and stop at the next "&". For "page?dvref=23&x=1" this yields "23".
            If InStr(strdvRef.ToUpper, "DVREF") > 0 Then
                tempstring = Mid(strdvRef, InStr(strdvRef.ToUpper, "DVREF") + 6)
                If InStr(tempstring, "&") = 0 Then
                    strdvRef = tempstring.Trim
                Else
                    strdvRef = Left(tempstring, InStr(tempstring, "&") - 1)
                End If
                If IsNumeric(strdvRef) Then
                    If Val(strdvRef) > 0 Then
                        devRef = DeviceListSL("K" & strdvRef)
                        If devRef IsNot Nothing Then
                            gSelectedGroupWeb = "(Device Reference)"
                        End If
                    End If
                End If
            End If
        End If

        'if we have nothing, then check the last one cached, we might have it still!
        If devRef Is Nothing Then
            ' A device from an earlier request is used when neither source supplied a valid one.
            If gDVRef IsNot Nothing Then
                devRef = gDVRef
            End If
        End If

        sb.Add(confPage.AddTitleBar("Events References", state.UserName, False))

        If devRef Is Nothing Then
            sb.Add("<p><b>The device reference ID passed to this page was invalid.</b></p>")
        Else
            sb.Add("Call to GetDeviceReferenceEvents has not been updated to go to the new Events page yet!")
        End If

        ' The body is attached before BuildPage assembles the final HTML.
        confPage.AddBody(sb.value)
        'done

        Return confPage.BuildPage
    End Function
#End Region

#Region "Buttons"

    ''' <summary>
    ''' Builds a drop list of every action type. Plugin actions appear once per plugin action with
    ''' the value "plugin:instance_sub", and other actions use their integer type as the value.
    ''' Global actions are omitted unless IncludeGlobalAction is set, and "(Choose an Action)" is
    ''' prepended when nothing matched.
    ''' </summary>
    Private Shared Function Util_GetFullActionList(ByVal Act As ACTION_TYPE, ByRef Action As EvAct_BASE, sName As String, DivUpdateOnChange As String, IncludeGlobalAction As Boolean) As jqDropList

        If StringIsNullOrEmpty(sName) Then sName = "GetActionList"
        Dim TL As New jqDropList(sName, "Events", True)
        Dim bSelected As Boolean = False
        Dim IsValid As Boolean = [Enum].IsDefined(GetType(ACTION_TYPE), Act)
        Dim pb As New List(Of Pair)
        Dim anui As structANUI()
        Dim EAType As ACTION_TYPE
        Dim pinam As EvACT_PLUGIN = Nothing
        Dim actfound As Boolean = False


        ' Distinct stops enum aliases that share a value from producing duplicate entries.
        For Each EAType In [Enum].GetValues(GetType(ACTION_TYPE)).Cast(Of ACTION_TYPE)().Distinct()
            If EAType = ACTION_TYPE.plugin Then
                'Special Case for plugin actions
                anui = Util_ActionNameUIStart(EAType)
                If anui Is Nothing Then Continue For
                If anui.Count < 1 Then Continue For
                For Each MN As structANUI In anui
                    bSelected = False

                    If MN.Text Is Nothing Then Continue For
                    If String.IsNullOrEmpty(MN.Text.Trim) Then Continue For

                    ' A plugin entry is selected only when the plugin name and instance match
                    ' case-insensitively after trimming, and the action's TANumber equals the
                    ' entry's Action_Sub.
                    If Not Action Is Nothing Then
                        If Action.Action_Type = ACTION_TYPE.plugin Then
                            pinam = Nothing
                            Try
                                pinam = CType(Action, EvACT_PLUGIN)
                            Catch exd As Exception
                                pinam = Nothing
                            End Try
                            If pinam IsNot Nothing Then
                                'need to test for the plugin name and ID
                                'Then test for the Action Clicked.
                                If MN.PlugInInst Is Nothing Then MN.PlugInInst = ""
                                ' Empty strings replace Nothing so that the Trim and ToLower calls
                                ' below cannot fail.
                                If MN.PlugIn Is Nothing Then MN.PlugIn = ""
                                If pinam.pi_Name.Trim.ToLower = MN.PlugIn.Trim.ToLower Then
                                    If pinam.pi_Instance.Trim.ToLower = MN.PlugInInst.Trim.ToLower Then
                                        If pinam.mvarAI.TANumber = MN.Action_Sub Then
                                            actfound = True
                                            bSelected = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If MN.PlugInInst Is Nothing Then MN.PlugInInst = ""
                    If MN.PlugIn Is Nothing Then MN.PlugIn = ""
                    ' For example, plugin "P" with an empty instance and sub 3 gives the value
                    ' "P:_3".
                    TL.AddItem(MN.Text, MN.PlugIn.Trim & ":" & MN.PlugInInst.Trim & "_" & MN.Action_Sub.ToString, bSelected)
                    Continue For

                Next
                Continue For
            End If

            ' actfound is set before the global-action skip, so an Act of GlobalAction suppresses
            ' the placeholder even when those entries are left out.
            If EAType = Act Then actfound = True
            bSelected = False
            If EAType = Act Then bSelected = True

            'Need a check here to determine if the WebPage is for a Global Action UI (or an
            'event action UI. If the page being built is for a normal event, then skip the
            'global actions, otherwise skip the normal actions
            If EAType = ACTION_TYPE.GlobalAction And Not IncludeGlobalAction Then
                'skip
                Continue For
            End If

            anui = Util_ActionNameUIStart(EAType)
            If anui Is Nothing Then Continue For
            If anui.Count < 1 Then Continue For

            For Each MN As structANUI In anui
                If MN.Text Is Nothing Then Continue For
                If String.IsNullOrEmpty(MN.Text.Trim) Then Continue For

                ' Every entry of the matching non-plugin type is marked selected.
                TL.AddItem(MN.Text, Convert.ToInt32(MN.Action), bSelected)
            Next
        Next

        If Not actfound Then
            Dim p As New Pair
            p.Name = "(Choose an Action)"
            p.Value = "-1"
            ' The placeholder is inserted directly at index 0 and made the selected index.
            TL.items.Insert(0, p)
            TL.selectedItemIndex = 0
        End If

        Return TL

    End Function

    ''' <summary>
    ''' Builds the trigger or condition drop list. An undefined type first gets a "(Choose …)"
    ''' placeholder with the value -1. Type 24 counts as valid only with AllowGlobalCond. Type 22
    ''' selects the plugin entry whose text matches the trigger's plugin name, and an invalid type
    ''' selects the entries whose Trigger is -1.
    ''' </summary>
    Private Shared Function Util_GetFullTriggerList(eTT As TRIGGER_TYPE, ByRef Trig As EvTrig_BASE, sName As String, DivUpdateOnChange As String, ConditionsOnly As Boolean, AllowGlobalCond As Boolean) As jqDropList

        If StringIsNullOrEmpty(sName) Then sName = "GetTriggerList"
        Dim TL As New jqDropList(sName, "Events", True)
        ' The element ID is "ID_" plus the list name, e.g. "ID_GetTriggerList".
        TL.id = "ID_" & sName
        Dim bSelected As Boolean = False

        Dim IsValid As Boolean = False
        ' Type 24 is tested before IsDefined, so being defined is not enough for 24; it also needs
        ' AllowGlobalCond.
        If eTT = 24 Then
            If AllowGlobalCond Then
                IsValid = True 'group name is less than zero (should only happen in the Condition Group
            Else
                IsValid = False
            End If
        ElseIf [Enum].IsDefined(GetType(TRIGGER_TYPE), eTT) Then
            IsValid = True
        Else
            IsValid = False
        End If


        Dim pb As New List(Of Pair)

        If Not [Enum].IsDefined(GetType(TRIGGER_TYPE), eTT) Then
            Dim etint As Integer = Convert.ToInt32(eTT)
            Dim p As Pair
            p = New Pair
            ' Values below -1 show the condition-only prompt, and -1 or other undefined values
            ' show the combined prompt.
            If etint < -1 Then
                p.Name = "(Choose a Condition)"
            Else 'etint = -1 then is the TriggerType 'Choose a Trigger or Condition' else - less than Zero then a Conditional group.
                p.Name = "(Choose a Trigger or Condition)"
            End If

            p.Value = "-1"
            pb.Add(p)
            TL.AddItem(p.Name, p.Value, False)
        End If

        'Find the selected trigger in the trigger collection
        For Each TrigType As TRIGGER_TYPE In [Enum].GetValues(GetType(TRIGGER_TYPE)).Cast(Of TRIGGER_TYPE)().Distinct()
            'Loop thru the enumerated TRIGGER_TYPE...and build a list based on the entries

            Dim tnui As structTNUI() = Util_TriggerNameUIStart(TrigType, ConditionsOnly, AllowGlobalCond)
            If tnui Is Nothing Then Continue For
            If tnui.Length < 1 Then Continue For

            For Each TN As structTNUI In tnui


                bSelected = False
                If TN.Text Is Nothing Then Continue For
                If String.IsNullOrEmpty(TN.Text.Trim) Then Continue For

                Dim p As New Pair
                p.Name = TN.Text
                If StringIsNullOrEmpty(p.Name) Then Continue For

                If TN.Trigger = TRIGGER_TYPE.Plugin_Trigger Then
                    If TN.PlugIn Is Nothing Then TN.PlugIn = ""
                    If TN.PlugInInst Is Nothing Then TN.PlugInInst = ""
                    ' Plugin triggers use the same "plugin:instance_sub" value format as plugin
                    ' actions.
                    p.Value = TN.PlugIn.Trim & ":" & TN.PlugInInst.Trim & "_" & TN.Plug_Trigger.ToString
                Else
                    p.Value = Convert.ToInt32(TN.Trigger).ToString
                End If

                If IsValid Then

                    If eTT <> 22 Then
                        'not the check for the selected plugin trigger
                        If eTT = TN.Trigger Then
                            bSelected = True
                        End If
                    Else
                        'if the trigger is a plugin, then compare the name of the plugin trigger
                        'against that in the list.
                        If Not Trig Is Nothing Then
                            If Trig.TriggerType = 22 Then
                                Dim pin As EvTrig_PLUGIN = Trig
                                ' The trigger's plugin name is looked up by its TANumber and
                                ' compared with the entry text, case-insensitively and trimmed.
                                If pin.PlugTriggerName(pin.mvarTI.TANumber).Trim.ToLower = p.Name.Trim.ToLower Then
                                    bSelected = True
                                End If
                            End If
                        End If
                    End If

                Else
                    If Convert.ToInt32(TN.Trigger) = -1 Then
                        bSelected = True
                    End If
                End If
                TL.AddItem(p.Name, p.Value, bSelected)

            Next
        Next

        Return TL

    End Function

    ''' <summary>
    ''' Sums the sizes of the inner lists and skips any that are Nothing, e.g. 3, Nothing and 4 give
    ''' 7.
    ''' </summary>
    Private Function Util_GetPage_EventCount(ByRef colEV As List(Of List(Of EventClass))) As Integer

        If colEV Is Nothing Then Return 0
        If colEV.Count < 1 Then Return 0

        Dim EVList As List(Of EventClass)
        Dim Total As Integer = 0
        For Each EVList In colEV
            If EVList IsNot Nothing Then
                Total += EVList.Count
            End If
        Next

        Return Total

    End Function

    ''' <summary>
    ''' Renders the one-row heading table. When TotMatch differs from EventManager.Count it adds a
    ''' filter note, e.g. "showing 5 of 20 Events", and it always adds the add-group button.
    ''' </summary>
    Private Function Util_GetPage_Heading(ByVal TotMatch As Integer) As String

        Dim sb As New StringBuilder
        Try
            sb.Append(HTML_StartTable(0, 0, -1, "", "full_width_table", HTML_TableAlign.NotSet, -1, -1) & vbCrLf)
            sb.Append(HTML_StartRow("", "", HTML_Align.NotSet, "", HTML_VertAlign.NotSet) & vbCrLf)
            Dim AddBtn As jqButton
            sb.Append(HTML_StartCell("tableheader", 8, HTML_Align.Center, True, 0, "", HTML_VertAlign.NotSet, 0, "") & vbCrLf)
            If TotMatch = EventManager.Count Then
                sb.Append("Event Groups</font>" & vbCrLf)
            Else
                sb.Append("Event Groups</font>" & vbCrLf)
                sb.Append(AddNBSP(1))
                sb.Append(HTML_Font("", "", "HSFontB") & "Filtered, showing " & TotMatch.ToString & " of " & EventManager.Count.ToString & " Events.</font>" & vbCrLf)
            End If
            sb.Append(AddNBSP(4) & vbCrLf)
            AddBtn = New jqButton("AddNewGroup", "", "Events", False)
            AddBtn.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            AddBtn.toolTip = "Add a new group."
            sb.Append(AddBtn.Build())
            ' The closing tags are written by hand to match the three HTML_Start calls above.
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)
            sb.Append("</table>" & vbCrLf & vbCrLf)
            Return sb.ToString
        Catch ex As Exception
            ' On failure the message text is returned in place of HTML, so the page still renders.
            Return "Exception generating the content heading for the events page: " & ex.Message
        End Try

    End Function


#End Region

#Region "Drop Lists"
    ''' <summary>
    ''' Builds the type list. It starts with a blank entry that is always selected and, when MakeNew
    ''' is set, a "(Enter New Type Name)" entry with the value "-1-1-1". The known types follow,
    ''' matched against sType case-insensitively after trimming.
    ''' </summary>
    Private Shared Function Util_GetTypeListTypeSelected(sType As String, sName As String, MakeNew As Boolean) As jqDropList

        If StringIsNullOrEmpty(sName) Then sName = "TypeListERROR"
        Dim TL As New jqDropList(sName, "Events", True)
        TL.style = "width: 150px"
        TL.AddItem("", "", True)
        If MakeNew Then TL.AddItem("(Enter New Type Name)", "-1-1-1", False)
        Dim bSelected As Boolean = False
        Dim TypeList As Pair() = EventManager.TypeList
        If TypeList Is Nothing Then
            Return TL
        End If
        If TypeList.Count < 1 Then
            Return TL
        End If

        For Each p As Pair In TypeList
            ' Pairs with both parts empty are skipped, and a missing part is copied from the
            ' other, so the name "Lights" with an empty value becomes "Lights"/"Lights".
            If String.IsNullOrEmpty(p.Name) And String.IsNullOrEmpty(p.Value) Then Continue For
            If String.IsNullOrEmpty(p.Name) Then p.Name = p.Value
            If String.IsNullOrEmpty(p.Value) Then p.Value = p.Name
            bSelected = False
            If sType.Trim.ToLower = p.Name.Trim.ToLower Then bSelected = True
            TL.AddItem(p.Name, p.Value, bSelected)
        Next

        Return TL

    End Function

#End Region

#Region "DIV Manipulation"

    ''' <summary>
    ''' Returns True when the group may be removed: when it is Nothing, or when it has no global
    ''' actions, no global conditions and no events of any type.
    ''' </summary>
    Private Shared Function Util_NukeTheGroup(ByRef EVG As EventGroup) As Boolean

        If EVG Is Nothing Then Return True

        Dim AllowNuke As Boolean = True

        If EVG.GlobalActions IsNot Nothing Then
            If EVG.GlobalActions.Count > 0 Then AllowNuke = False
        End If

        If EVG.GlobalConditions IsNot Nothing Then
            If EVG.GlobalConditions.Count > 0 Then AllowNuke = False
        End If

        If AllowNuke Then
            Dim EvList As List(Of EventClass) = Nothing
            ' A Nothing group name is replaced with a single space on the caller's object before
            ' the event lookup.
            If EVG.Group Is Nothing Then EVG.Group = " "
            EvList = EventManager.GetEvents(EVG.Ref, "All Types")
            If (EvList IsNot Nothing) AndAlso (EvList.Count > 0) Then AllowNuke = False
        End If

        Return AllowNuke
    End Function

#End Region


End Class
End Namespace
