' Gives HTML-rendering code access to events, event groups and their triggers, conditions and
' actions. Every method looks up its target again through Scheduler.Global_Vars2.EventManager
' using an event or group reference. It then narrows down to one item by index, group index or
' action order. Exceptions are swallowed and replaced by defaults: Nothing for arrays, an empty
' list for lists, an empty string for formatters and False for predicates, so callers must accept
' these. Not every method only reads: the *_if_edit functions and trigger_set_condition change the
' Condition flag and new-item marker on the objects they find, and speaker_clients overwrites a
' shared setting.
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.Scs.Communication.Messages
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Server
Imports System.Collections.Generic

Imports System.Web.HttpUtility

Imports System.Text.RegularExpressions
Imports Scheduler.Classes.Utils.TypedVariables
Imports Scheduler.Classes.Utils

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
    Partial Public NotInheritable Class functions


        ''' <summary>
        ''' Collects the name of every event group in the order the manager enumerates them. The
        ''' result is assigned through the function name, so if the enumeration throws, the names
        ''' already added are still returned.
        ''' </summary>
        Public Shared Function event_groups() As List(Of String)

            event_groups = New List(Of String)
            Try
                ' Whatever GetAllEvGroups returns is only enumerated here, and each element is
                ' treated as an EventGroup.
                Dim Map = Scheduler.Global_Vars2.EventManager.GetAllEvGroups()

                For Each g As EventGroup In Map
                    event_groups.Add(g.Group)
                Next g
            Catch ex As Exception

            End Try

        End Function

        ''' <summary>
        ''' Returns the group for the reference, or Nothing if the lookup throws.
        ''' </summary>
        Public Shared Function event_group(ByVal groupref As Integer) As EventGroup
            event_group = Nothing
            Try
                event_group = Scheduler.Global_Vars2.EventManager.GetEvGroup(groupref)
            Catch ex As Exception

            End Try

        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty array, both when the event is missing and when the lookup
        ''' fails, so callers must check for Nothing before looping.
        ''' </summary>
        Public Shared Function event_actions(ByVal ref As Integer) As EvAct_BASE()
            ' returns the actions of the event
            Try
                Dim Ev As EventClass = Nothing

                Ev = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                ' The "Is Nothing = False" form is a plain not-null test.
                If Ev Is Nothing = False Then Return Ev.GetEventActions

            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' groupIndex selects one if/when block of the event. An index the ConditionalActions
        ''' indexer does not accept throws, and that lands in the catch, giving Nothing.
        ''' </summary>
        Public Shared Function event_actions_for_group(ByVal ref As Integer, ByVal groupIndex As Integer) As EvAct_BASE()
            ' returns all actions of an if/when group of the event
            Try
                Dim Ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Ev IsNot Nothing Then
                    Return Ev.ConditionalActions(groupIndex).GetAll
                End If

            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Like event_actions_for_group, but returns the conditions of the selected if/when block
        ''' instead of its actions.
        ''' </summary>
        Public Shared Function event_conditions_for_group(ByVal ref As Integer, ByVal groupIndex As Integer) As List(Of EvTrig_BASE)
            ' returns all conditions in an if/when group
            Try
                Dim Ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Ev IsNot Nothing Then
                    Return Ev.ConditionalActions(groupIndex).GetAllConditions()
                End If

            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' There is no null check on the group lookup. A missing group or a failing call ends up in
        ''' the catch, and the caller gets Nothing.
        ''' </summary>
        Public Shared Function group_actions(ByVal ref As Integer) As EvAct_BASE()
            ' returns global actions of the event group
            Try
                Return Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetAll
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike group_actions, this checks the group for Nothing before use. The result is still
        ''' Nothing both for a missing group and for a failure.
        ''' </summary>
        Public Shared Function group_conditions(ByVal ref As Integer) As EvTrig_BASE()
            ' returns global conditions of the event group
            Try
                Dim grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
                If grp Is Nothing = False Then
                    Return grp.GlobalConditions.GetAll()
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        Public Shared Function event_triggers(ByVal ref As Integer) As EvTrig_BASE()
            ' returns all triggers of the event
            Try
                Dim Ev As EventClass = Nothing
                Ev = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Ev Is Nothing = False Then
                    Return Ev.Triggers.GetAll
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' GetOne needs both the trigger's index and the id of the group it belongs to; the same
        ''' index can point to different triggers in different groups.
        ''' </summary>
        Public Shared Function event_trigger_by_index_and_groupid(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As EvTrig_BASE
            Try
                Dim Ev As EventClass = Nothing
                Dim trig As EvTrig_BASE
                Ev = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Ev Is Nothing = False Then
                    trig = Ev.Triggers.GetOne(index, groupid)
                    If Not trig Is Nothing Then
                        Return trig
                    End If
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Uses the shared FormatDate with False as the second argument. If formatting throws, an
        ''' empty string is returned instead.
        ''' </summary>
        Public Shared Function format_date(ByVal dt As DateTime) As String
            Try
                Return FormatDate(dt, False)
            Catch e As Exception
            End Try
            Return ""
        End Function


        ''' <summary>
        ''' Finds the action by its Action_Order value, not by its position in the list. It scans
        ''' the if/when block given by groupIndex and returns the FormatUIBS text of the first
        ''' matching action.
        ''' </summary>
        Public Shared Function event_action_format(ByVal ref As Integer, ByVal order As Integer, ByVal groupIndex As Integer) As String
            Try
                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If ev Is Nothing Then Return ""
                For Each ac As EvAct_BASE In ev.ConditionalActions(groupIndex).GetAll
                    ' If no action in the block has this order, the loop ends and an empty string
                    ' is returned below.
                    If ac.Action_Order = order Then
                        Return ac.FormatUIBS
                    End If
                Next
                Return ""
            Catch ex As Exception
                Return ""
            End Try

        End Function
        ''' <summary>
        ''' Here order goes straight to GlobalActions.GetOne. A missing group or action raises
        ''' inside the Try, and the caller gets an empty string.
        ''' </summary>
        Public Shared Function group_action_format(ByVal ref As Integer, ByVal order As Integer) As String
            Try
                Dim act = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(order)
                Return act.FormatUIBS
            Catch ex As Exception
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Wraps the FormatUI text of one global condition of the group in a span element. If the
        ''' condition is not found, reading FormatUI on Nothing throws, and an empty string is
        ''' returned.
        ''' </summary>
        Public Shared Function gcond_format(ByVal ref As Integer, ByVal index As Integer, groupindex As Integer) As String
            Try

                Dim eg = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
                If eg Is Nothing = False Then
                    Dim cond As EvTrig_BASE = eg.GlobalConditions.GetOne(index, groupindex)
                    Return "<span>" & cond.FormatUI & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function


        ''' <summary>
        ''' Same span wrapping as gcond_format, but for a trigger of the event chosen by index and
        ''' group index.
        ''' </summary>
        Public Shared Function event_trigger_format(ByVal ref As Integer, ByVal index As Integer, groupindex As Integer) As String
            Try

                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, groupindex)
                    Return "<span>" & trig.FormatUI & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function


        ''' <summary>
        ''' Formats a condition inside an if/when action block. Here the condition is chosen by
        ''' index alone within the block picked by groupIndex.
        ''' </summary>
        Public Shared Function action_condition_format(ByVal ref As Integer, ByVal index As Integer, groupIndex As Integer) As String
            Try

                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim trig = ev.ConditionalActions(groupIndex).GetOneCondition(index)
                    Return "<span>" & trig.FormatUI & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns True only when the group exists and has at least one global condition. A missing
        ''' group, an empty collection or an exception all give False.
        ''' </summary>
        Public Shared Function global_conditions_in_use(GroupRef As Integer) As Boolean
            Try
                Dim evGroup As EventGroup = Nothing

                evGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)

                If evGroup Is Nothing = False Then
                    If evGroup.GlobalConditions.Count > 0 Then Return True
                Else
                    Return False
                End If

            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Same rule as global_conditions_in_use, but counts the group's global actions.
        ''' </summary>
        Public Shared Function global_actions_in_use(GroupRef As Integer) As Boolean
            Try
                Dim evGroup As EventGroup = Nothing

                evGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)

                If evGroup Is Nothing = False Then
                    If evGroup.GlobalActions.Count > 0 Then Return True
                Else
                    Return False
                End If

            Catch ex As Exception
            End Try
            Return False
        End Function


        ''' <summary>
        ''' Reports whether a trigger should open in edit mode as a new item. Calling it has side
        ''' effects on the trigger.
        ''' </summary>
        Public Shared Function trig_if_edit(ByVal ref As Integer, ByVal index As Integer, groupindex As Integer) As Boolean

            Try
                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, groupindex)
                    If Not trig Is Nothing Then
                        ' Only plugin triggers after index 0 are forced into condition mode; the
                        ' entry at index 0 keeps its current Condition value. A setter that throws
                        ' is ignored, so the edit check still runs.
                        If (index > 0) AndAlso (trig.TriggerType = TRIGGER_TYPE.ttPlugin) Then
                            Try
                                trig.Condition = True
                            Catch
                            End Try
                        End If
                        ' An unconfigured trigger is marked as a new item here. The check below
                        ' then returns True both for one marked just now and for one marked
                        ' earlier.
                        If trig.TriggerConfigured = False Then trig.Misc_Set(evTrigMISC.trigmNewItem)
                        If trig.Misc(evTrigMISC.trigmNewItem) Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ' indicates that condition is edited (if statement editing)
        Public Shared Function cond_if_edit(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As Boolean
            Try
                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim cond = ev.ConditionalActions(groupIndex).GetOneCondition(index)
                    If Not cond Is Nothing Then
                        Try
                            cond.Condition = True
                        Catch
                        End Try
                        If cond.TriggerConfigured = False Then cond.Misc_Set(evTrigMISC.trigmNewItem)
                        If cond.Misc(evTrigMISC.trigmNewItem) Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Global conditions only get the new-item marking; their Condition flag is not changed
        ''' here. The result is True when the marker is set.
        ''' </summary>
        Public Shared Function gcond_if_edit(ByVal ref As Integer, ByVal index As Integer, groupindex As Integer) As Boolean
            Try
                Dim eg = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
                If eg Is Nothing = False Then
                    Dim cond As EvTrig_BASE = eg.GlobalConditions.GetOne(index, groupindex)
                    If Not cond Is Nothing Then
                        If cond.TriggerConfigured = False Then cond.Misc_Set(evTrigMISC.trigmNewItem)
                        If cond.Misc(evTrigMISC.trigmNewItem) Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns True only for a plugin trigger that reports IsJUIPlugin. A missing event or
        ''' trigger gives False.
        ''' </summary>
        Public Shared Function is_trig_jui_plugin(ByVal ref As Integer, ByVal index As Integer, groupindex As Integer) As Boolean
            Try

                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim tr As EvTrig_BASE = ev.Triggers.GetOne(index, groupindex)
                    If Not tr Is Nothing Then

                        If tr.TriggerType = TRIGGER_TYPE.ttPlugin Then
                            ' This assignment narrows the base type to EvTrig_PLUGIN. The
                            ' TriggerType check above is what protects it, and a failed conversion
                            ' is caught and gives False.
                            Dim pt As EvTrig_PLUGIN = tr
                            If pt.IsJUIPlugin Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Same test as is_trig_jui_plugin, applied to a global condition of an event group.
        ''' </summary>
        Public Shared Function is_group_condition_jui_plugin(ByVal ref As Integer, ByVal index As Integer, groupIndex As Integer) As Boolean
            Try

                Dim eg = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
                If Not eg Is Nothing Then
                    Dim tr As EvTrig_BASE = eg.GlobalConditions.GetOne(index, groupIndex)
                    If Not tr Is Nothing Then

                        If tr.TriggerType = TRIGGER_TYPE.ttPlugin Then
                            Dim pt As EvTrig_PLUGIN = tr
                            If pt.IsJUIPlugin Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Same test, applied to a condition inside the if/when block given by groupIndex.
        ''' </summary>
        Public Shared Function is_action_condition_jui_plugin(ByVal ref As Integer, ByVal index As Integer, groupIndex As Integer) As Boolean
            Try

                Dim Ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not Ev Is Nothing Then
                    Dim tr As EvTrig_BASE = Ev.ConditionalActions(groupIndex).GetOneCondition(index)
                    If Not tr Is Nothing Then

                        If tr.TriggerType = TRIGGER_TYPE.ttPlugin Then
                            Dim pt As EvTrig_PLUGIN = tr
                            If pt.IsJUIPlugin Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function


        ''' <summary>
        ''' Applies the plugin test to an action. Here the action is found with GetOne by position
        ''' in the block, not by Action_Order as event_action_format does.
        ''' </summary>
        Public Shared Function is_act_jui_plugin(ByVal ref As Integer, ByVal index As Integer, groupIndex As Integer) As Boolean
            Try

                Dim Ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not Ev Is Nothing Then
                    Dim ac As EvAct_BASE = Ev.ConditionalActions(groupIndex).GetOne(index)
                    If Not ac Is Nothing Then

                        If ac.Action_Type = ACTION_TYPE.plugin Then
                            ' The narrowing to EvACT_PLUGIN is only tried after the Action_Type
                            ' check passes.
                            Dim pa As EvACT_PLUGIN = ac
                            If pa.IsJUIPlugin Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' There is no null check on the group. A missing group throws inside the Try, and the
        ''' caller gets False.
        ''' </summary>
        Public Shared Function is_group_act_jui_plugin(ByVal ref As Integer, ByVal index As Integer) As Boolean
            Try

                Dim gac As EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                If Not gac Is Nothing Then
                    If gac.Action_Type = ACTION_TYPE.plugin Then
                        Dim pa As EvACT_PLUGIN = gac
                        If pa.IsJUIPlugin Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function


        ''' <summary>
        ''' Parses the text with Convert.ToDateTime using the current culture and renders it with
        ''' the "t" (short time) format specifier, so the date part is dropped.
        ''' </summary>
        Public Shared Function to_time(ByVal date_time As String) As String
            Try
                Return Convert.ToDateTime(date_time).ToString("t")
            Catch
            End Try
        End Function


        ''' <summary>
        ''' Starts from the live list returned by GetSpeakerClientList and adds the entries from the
        ''' gDefaultSpeakerClients config setting that are not already in it. The setting is stored
        ''' in the shared gDefaultSpeakerClients variable, so each call overwrites that variable.
        ''' </summary>
        Public Shared Function speaker_clients() As List(Of clsSpeakerClientInfo)

            Speaker_clients = GetSpeakerClientList()

            gDefaultSpeakerClients = Scheduler.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gDefaultSpeakerClients", "").Trim()

            If gDefaultSpeakerClients <> "" Then
                Dim DefaultSC() As String
                ' Entries are separated by commas and are not trimmed one by one. Each entry has
                ' the form host or host:instance.
                DefaultSC = gDefaultSpeakerClients.Split(","c)
                Dim S As String
                Dim A As String
                Dim Bnew As Boolean
                For Each thesc As String In DefaultSC
                    S = ""
                    A = ""
                    ' Only the first two parts separated by colons are used. For example,
                    ' "pc1:a:b" gives host "pc1" and instance "a".
                    If thesc.Contains(":") Then
                        S = thesc.Split(":"c)(0)
                        A = thesc.Split(":"c)(1)
                    Else
                        S = thesc
                        A = ""
                    End If
                    Bnew = True
                    ' An entry with an empty host part, such as one made by a trailing comma or
                    ' ":x", is skipped.
                    If S <> "" Then
                        ' make sure this client isn't already in the list
                        For Each thescinfo As clsSpeakerClientInfo In Speaker_clients
                            ' The comparison ignores case and uses the whole configured entry. For
                            ' example, "PC1:Main" matches a client with host "pc1" and instance
                            ' "main".
                            If thescinfo.Host.ToLower & ":" & thescinfo.Instance.ToLower = thesc.ToLower Then
                                ' already in list
                                Bnew = False
                                Exit For
                            End If
                        Next
                        If Bnew Then
                            ' wasn't already in the list so add it
                            Dim newInfo As New clsSpeakerClientInfo
                            ' Entries that are added only carry Host and Instance; no other
                            ' clsSpeakerClientInfo fields are set here.
                            newInfo.Host = S
                            newInfo.Instance = A
                            Speaker_clients.Add(newInfo)
                        End If
                    End If
                Next
            End If

        End Function

        ''' <summary>
        ''' Checks one day against the trigger's day-of-week bit mask. Days 1 to 7 (Monday to
        ''' Sunday) map to bits 1, 2, 4, 8, 16, 32 and 64. For example, with a mask of 65 (Monday
        ''' plus Sunday), day 7 gives 65 And 64 = 64, so the result is True, while day 2 gives 65
        ''' And 2 = 0, so the result is False.
        ''' </summary>
        Public Shared Function trigger_day_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal day As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Boolean
            Try
                ' The grpcond and actcond flags tell GetTrigger which collection to search. The
                ' result is assigned to EvTrig_DATE_DAY, so an item of another type fails the
                ' conversion and ends up in the catch.
                Dim trig As EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If trig IsNot Nothing Then
                    Dim dow As Integer = trig.GetDOW
                    Select Case day
                        Case 7 ' sunday 64
                            If (dow And 64) <> 0 Then Return True
                        Case 6 ' saturday 32
                            If (dow And 32) <> 0 Then Return True
                        Case 5 ' friday 16
                            If (dow And 16) <> 0 Then Return True
                        Case 4 ' thursday 8
                            If (dow And 8) <> 0 Then Return True
                        Case 3 ' wed 4
                            If (dow And 4) <> 0 Then Return True
                        Case 2 ' tues 2
                            If (dow And 2) <> 0 Then Return True
                        Case 1 ' mon 1
                            If (dow And 1) <> 0 Then Return True
                        Case 9 ' weekdays
                            ' Day 9 returns True only when all seven day bits (127) are set.
                            If (dow And 127) <> 127 Then Exit Select
                            Return True
                        Case 8 ' weekends
                            ' Day 8 returns True only when the lowest five bits (31) are all set.
                            If (dow And 31) <> 31 Then Exit Select
                            Return True
                        ' Day 10 and any day not listed fall out of the Select and return False.
                        Case 10 ' every day

                    End Select
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the trigger's specific dates from GetDates. If the trigger is missing or the
        ''' lookup fails, a new empty list is returned, so callers can always loop over the result.
        ''' </summary>
        Public Shared Function trigger_get_dates(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As List(Of String)
            Try
                Dim trig As EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If trig IsNot Nothing Then
                    Return trig.GetDates
                End If
            Catch ex As Exception
            End Try
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Sets the Condition flag of a trigger in the event's trigger list. A missing event or
        ''' trigger, or a setter that throws, is ignored without notice.
        ''' </summary>
        Public Shared Sub trigger_set_condition(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal condition As Boolean)
            Try
                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, groupid)
                    If trig IsNot Nothing Then
                        If condition = True Then
                            trig.Condition = True
                        Else
                            trig.Condition = False
                        End If
                    End If

                End If
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Builds the selectable entries for a trigger editor using the trigger's own type. The
        ''' caller's iscondition flag and True are passed through. A missing trigger gives an empty
        ''' list.
        ''' </summary>
        Public Shared Function trigger_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal iscondition As Boolean) As List(Of NameValue)
            Try
                Dim Ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not Ev Is Nothing Then
                    Dim trig As EvTrig_BASE = Ev.Triggers.GetOne(index, groupid)
                    If Not trig Is Nothing Then
                        Return GetFullTriggerList(trig.TriggerType, trig, iscondition, True)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New List(Of NameValue)
        End Function

        Public Shared Function global_condition_list(ByVal ref As Integer, ByVal index As Integer, groupindex As Integer) As List(Of NameValue)
            Try

                Dim gcond As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupindex)
                ' A missing global condition is passed as Nothing together with
                ' TRIGGER_TYPE.ttInvalid instead of ending the call. Unlike the other two list
                ' builders, the last argument is False here.
                Return GetFullTriggerList(If(gcond Is Nothing, TRIGGER_TYPE.ttInvalid, gcond.TriggerType), gcond, True, False)
            Catch ex As Exception
                Return New List(Of NameValue)
            End Try
        End Function

        ''' <summary>
        ''' Conditions inside an if/when block are always listed as conditions, so True is passed
        ''' for both flags. A missing event, block item or failed lookup gives an empty list.
        ''' </summary>
        Public Shared Function action_condition_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As List(Of NameValue)
            Try

                Dim ev As EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim trig As EvTrig_BASE = ev.ConditionalActions(groupIndex).GetOneCondition(index)
                    If Not trig Is Nothing Then
                        Return GetFullTriggerList(trig.TriggerType, trig, True, True)
                    End If
                End If
                Return New List(Of NameValue)
            Catch ex As Exception
                Return New List(Of NameValue)
            End Try
        End Function
    End Class
End Module
End Namespace
