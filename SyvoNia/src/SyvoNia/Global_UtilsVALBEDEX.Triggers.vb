' Shared helpers that let the event editor read event triggers and actions. Each public function
' finds a trigger or action by event reference, index and group, converts it to the concrete class
' it needs, and returns one property, a time span split into parts, a UI fragment or a list of
' NameValue entries for a dropdown. Trigger lookups go through EventManager.GetTrigger, where the
' two Boolean flags pick group-condition or action-condition slots. The two private functions
' build the trigger-type dropdown: GetFullTriggerList asks Util_TriggerNameUIStart for each
' trigger type's entries and marks the current one. Failures are swallowed and come back as empty
' strings, Nothing, False, zero or an empty list.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports Scriban
Imports Scriban.Runtime
Imports System.Web
Imports HSCF
Imports HSCF.HSScript
Imports HSCF.Scripting.Parser.Parsers

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX

    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' Lists the sub-trigger choices of one trigger as NameValue entries whose Value is the
        ''' 1-based sub-trigger number, and marks the entry equal to TriggerSubType. Sub-triggers
        ''' with an empty name are left out, so values can skip numbers.
        ''' </summary>
        Public Shared Function sub_trigger_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer, ByVal isgroupcond As Boolean, ByVal isactcond As Boolean) As List(Of NameValue)
            ' Declared outside the Try so that the final Return hands back whatever was collected
            ' before an exception, or an empty list when the trigger is not found.
            Dim NL As New List(Of NameValue)
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupindex, isgroupcond, isactcond)
                If (Not TRIG Is Nothing) AndAlso (Not TRIG Is Nothing) Then
                    If TRIG.SubTriggerCount > 0 Then
                        ' Sub-trigger numbers run from 1 to SubTriggerCount inclusive, not from
                        ' zero.
                        For i As Integer = 1 To TRIG.SubTriggerCount
                            Dim sub_trig_name As String = TRIG.SubTriggerName(i)
                            If sub_trig_name <> "" Then
                                Dim nv As New NameValue
                                nv.Name = sub_trig_name
                                nv.Value = i
                                If i = TRIG.TriggerSubType Then nv.Selected = True
                                If TRIG.TriggerType = TRIGGER_TYPE.TriggerTime Then
                                    ' For time triggers, sub-trigger 16 is moved to the fourth
                                    ' position (list index 3) instead of the end. If fewer than
                                    ' three entries are already in the list, Insert throws and the
                                    ' catch returns the entries gathered so far.
                                    If nv.Value = 16 Then
                                        NL.Insert(3, nv)
                                    Else
                                        NL.Add(nv)
                                    End If
                                Else
                                    NL.Add(nv)
                                End If
                            End If
                        Next
                    End If

                    Return NL
                End If
            Catch ex As Exception
            End Try
            Return NL
        End Function

        ''' <summary>
        ''' Returns the device trigger's own formatted time-span text, or an empty string when the
        ''' event, the trigger or the class conversion is missing. Unlike the functions below, it
        ''' reads the trigger straight from the event's Triggers collection by index and group,
        ''' without the condition flags.
        ''' </summary>
        Public Shared Function trigger_format_device_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As String
            Try
                Dim TE As EventClass = EventManager.GetEvent(ref)
                If TE Is Nothing Then Return ""
                Dim TRIG As EvTrig_BASE = TE.Triggers.GetOne(index, groupid)
                If TRIG Is Nothing Then Return ""
                ' With Option Strict Off, this assignment is an implicit conversion to the derived
                ' class. A trigger of another class throws here, and the catch turns that into the
                ' default return, so the Nothing test after it only guards a null result.
                Dim TRIG2 As EvTrig_DEVICE_VALUE = TRIG
                If TRIG2 Is Nothing Then Return ""
                Return TRIG2.DeviceTimeSpanFormatted()
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Same lookup as trigger_format_device_timespan but for recurring triggers, returning
        ''' their formatted interval text.
        ''' </summary>
        Public Shared Function trigger_format_recurring_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As String
            Try
                Dim TE As EventClass = EventManager.GetEvent(ref)
                If TE Is Nothing Then Return ""
                Dim TRIG As EvTrig_BASE = TE.Triggers.GetOne(index, groupid)
                If TRIG Is Nothing Then Return ""
                Dim TRIG2 As EvTrig_RECURRING = TRIG
                If TRIG2 Is Nothing Then Return ""
                Return TRIG2.RecurringimeSpanFormatted()
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Splits the device trigger's time span into day, hour, minute and second parts for
        ''' separate input fields. For example, a span of 1 day 2:03:04 gives days 1, hours 2,
        ''' minutes 3, seconds 4. Milliseconds are dropped, and a missing or non-device trigger
        ''' yields a timespanvalues left as constructed.
        ''' </summary>
        Public Shared Function trigger_device_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As timespanvalues
            Dim tsv As New timespanvalues
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return tsv
                Dim TRIG2 As EvTrig_DEVICE_VALUE = TRIG
                If TRIG2 Is Nothing Then Return tsv
                ' GetDeviceTimeSpan is called once per component, so each part comes from a
                ' separate call on the trigger.
                tsv.days = TRIG2.GetDeviceTimeSpan().Days
                tsv.hours = TRIG2.GetDeviceTimeSpan().Hours
                tsv.minutes = TRIG2.GetDeviceTimeSpan().Minutes
                tsv.seconds = TRIG2.GetDeviceTimeSpan().Seconds
            Catch ex As Exception
            End Try
            Return tsv
        End Function

        ''' <summary>
        ''' Recurring-trigger counterpart of trigger_device_timespan, splitting GetRecurringInterval
        ''' into days, hours, minutes and seconds in the same way.
        ''' </summary>
        Public Shared Function trigger_recurring_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As timespanvalues
            Dim tsv As New timespanvalues
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return tsv
                Dim TRIG2 As EvTrig_RECURRING = TRIG
                If TRIG2 Is Nothing Then Return tsv
                tsv.days = TRIG2.GetRecurringInterval().Days
                tsv.hours = TRIG2.GetRecurringInterval().Hours
                tsv.minutes = TRIG2.GetRecurringInterval().Minutes
                tsv.seconds = TRIG2.GetRecurringInterval().Seconds
            Catch ex As Exception
            End Try
            Return tsv
        End Function

        ''' <summary>
        ''' Delegates to the device trigger's BuildValueSelectionUI, passing allow_any through, and
        ''' returns Nothing when the trigger is absent or not a device-value trigger.
        ''' </summary>
        Public Shared Function trigger_build_value_ui(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal allow_any As Boolean, ByVal grpcond As Boolean, ByVal actcond As Boolean) As EvTrig_DEVICE_VALUE.ui_layout
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return Nothing
                Dim TRIG2 As EvTrig_DEVICE_VALUE = TRIG
                If TRIG2 Is Nothing Then Return Nothing
                Return TRIG2.BuildValueSelectionUI(allow_any)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the counter name stored on a counter trigger, or Nothing when the trigger is
        ''' missing or of another class.
        ''' </summary>
        Public Shared Function trigger_counter_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return Nothing
                Dim TRIG2 As EvTrig_COUNTER = TRIG
                If TRIG2 Is Nothing Then Return Nothing
                Return TRIG2.mvarCounterName
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns Value_Trigger of a counter trigger. Nothing converts to 0 in a Double function,
        ''' so a missing trigger and a stored value of zero return the same result.
        ''' </summary>
        Public Shared Function trigger_counter_value(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Double
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return Nothing
                Dim TRIG2 As EvTrig_COUNTER = TRIG
                If TRIG2 Is Nothing Then Return Nothing
                Return TRIG2.Value_Trigger
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the timer name of a timer trigger, or Nothing when the trigger is missing or of
        ''' another class.
        ''' </summary>
        Public Shared Function trigger_timer_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return Nothing
                Dim TRIG2 As EvTrig_TIMER = TRIG
                If TRIG2 Is Nothing Then Return Nothing
                Return TRIG2.TimerName
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Splits the timer trigger's span into days, hours, minutes and seconds the same way as
        ''' the device and recurring variants.
        ''' </summary>
        Public Shared Function trigger_timer_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As timespanvalues
            Dim tsv As New timespanvalues
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return tsv
                Dim TRIG2 As EvTrig_TIMER = TRIG
                If TRIG2 Is Nothing Then Return tsv
                tsv.days = TRIG2.GetTimerTimespan().Days
                tsv.hours = TRIG2.GetTimerTimespan().Hours
                tsv.minutes = TRIG2.GetTimerTimespan().Minutes
                tsv.seconds = TRIG2.GetTimerTimespan().Seconds
            Catch ex As Exception
            End Try
            Return tsv
        End Function

        ''' <summary>
        ''' Asks a voice-recognition trigger whether the given host and instance pair is among its
        ''' selected speakers. Nothing in a Boolean function becomes False, so every failure path
        ''' returns False.
        ''' </summary>
        Public Shared Function trigger_vr_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Boolean
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return Nothing
                Dim TRIG2 As EvTrig_VOICE_REC = TRIG
                If TRIG2 Is Nothing Then Return Nothing
                Return TRIG2.IsSpeakerSelected(speaker_host, speaker_instance)
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns the voice command phrase of a voice-recognition trigger, or an empty string.
        ''' </summary>
        Public Shared Function trigger_vr_phrase(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return ""
                Dim TRIG2 As EvTrig_VOICE_REC = TRIG
                If TRIG2 Is Nothing Then Return ""
                Return TRIG2.VoiceCommand
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Returns the trigger's VRConfirm result, with False for a missing or non-voice trigger.
        ''' </summary>
        Public Shared Function trigger_vr_confirm(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Boolean
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return False
                Dim TRIG2 As EvTrig_VOICE_REC = TRIG
                If TRIG2 Is Nothing Then Return False
                Return TRIG2.VRConfirm()
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Builds the trigger's editor markup with a control-name suffix that keeps fields unique
        ''' per event, group and slot. Action conditions use the groupid argument and a "_C" marker,
        ''' for example "_12_G3_C2" for event 12, group 3, index 2. Ordinary triggers use the
        ''' trigger's own TriggerGroupID and a "_T" marker instead.
        ''' </summary>
        Public Shared Function trigger_build_ui(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
            Try
                Dim TRIG As EvTrig_BASE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If TRIG Is Nothing Then Return ""
                If actcond Then
                    Return TRIG.BuildUI("_" & TRIG.evRef.ToString & "_G" & groupid & "_C" & index.ToString)
                Else
                    Return TRIG.BuildUI("_" & TRIG.evRef.ToString & "_G" & TRIG.TriggerGroupID.ToString & "_T" & index.ToString)
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Builds the full trigger-type dropdown. Entries come from Util_TriggerNameUIStart for
        ''' every defined TRIGGER_TYPE, and the one matching eTT is marked Selected. When eTT is not
        ''' a defined type, a placeholder entry with value "-1" goes first.
        ''' </summary>
        Private Shared Function GetFullTriggerList(ByVal eTT As TRIGGER_TYPE, ByRef Trig As EvTrig_BASE, ByVal ConditionsOnly As Boolean, ByVal AllowGlobalCond As Boolean) As List(Of NameValue)
            Dim trigger_found As Boolean = False
            Dim valid_trigger As Boolean = False

            ' JavaScript triggers count as a valid current selection only when global conditions
            ' are allowed. Any other defined enum value is valid, and an undefined value is not.
            If eTT = TRIGGER_TYPE.TriggerJavaScript Then
                If AllowGlobalCond = True Then
                    valid_trigger = True
                Else
                    valid_trigger = False ' Global condition js only allowed in global condition group
                End If
            ElseIf [Enum].IsDefined(GetType(TRIGGER_TYPE), eTT) Then
                valid_trigger = True
            Else
                valid_trigger = False
            End If

            Dim _nvl As New List(Of NameValue)

            If Not [Enum].IsDefined(GetType(TRIGGER_TYPE), eTT) Then
                Dim nvnone As New NameValue
                If ConditionsOnly = True Then
                    nvnone.Name = "(Choose a Condition)"
                Else
                    nvnone.Name = "(Choose a Trigger)"
                End If
                nvnone.Value = "-1"
                _nvl.Add(nvnone)
            End If

            Dim structTNUI_array() As structTNUI
            Dim _mystructTNUI As structTNUI
            ' Distinct makes each enum value be queried once even if several enum names share that
            ' value.
            For Each eTTX As Integer In [Enum].GetValues(GetType(TRIGGER_TYPE)).Cast(Of TRIGGER_TYPE)().Distinct()
                structTNUI_array = Util_TriggerNameUIStart(eTTX, ConditionsOnly, AllowGlobalCond)
                If structTNUI_array Is Nothing Then Continue For
                If structTNUI_array.Length < 1 Then Continue For
                For Each _mystructTNUI In structTNUI_array
                    trigger_found = False
                    If _mystructTNUI.Text Is Nothing OrElse String.IsNullOrEmpty(_mystructTNUI.Text.Trim) Then Continue For
                    Dim nv As New NameValue
                    nv.Name = _mystructTNUI.Text
                    If StringIsNullOrEmpty(nv.Name) Then Continue For
                    If _mystructTNUI.Trigger = TRIGGER_TYPE.TriggerPlugIn Then
                        If _mystructTNUI.PlugIn Is Nothing Then _mystructTNUI.PlugIn = ""
                        If _mystructTNUI.PlugInInst Is Nothing Then _mystructTNUI.PlugInInst = ""
                        ' Plug-in entries encode plug-in, instance and trigger number, for example
                        ' plug-in "P", empty instance and trigger 3 give "P:_3". Built-in types
                        ' use their integer enum value as text.
                        nv.Value = _mystructTNUI.PlugIn.Trim & ":" & _mystructTNUI.PlugInInst.Trim & "_" & _mystructTNUI.Plug_Trigger.ToString
                    Else
                        nv.Value = Convert.ToInt32(_mystructTNUI.Trigger).ToString
                    End If

                    If valid_trigger = True Then
                        ' A plug-in selection is matched by comparing the current trigger's
                        ' plug-in trigger name with the entry text, ignoring case and outer
                        ' spaces. Every entry of one plug-in shares the same type, so the type
                        ' alone cannot tell them apart.
                        If eTT = TRIGGER_TYPE.TriggerPlugIn Then
                            If Not Trig Is Nothing Then
                                If Trig.TriggerType = TRIGGER_TYPE.TriggerPlugIn Then
                                    Dim pt As EvTrig_PLUGIN = Trig
                                    If pt.PlugTriggerName(pt.mvarTI.TANumber).Trim.ToLower = nv.Name.Trim.ToLower Then
                                        trigger_found = True
                                    End If
                                End If
                            End If
                        Else
                            If eTT = _mystructTNUI.Trigger Then
                                trigger_found = True
                            End If
                        End If
                    Else
                        ' Without a valid selection, only an entry whose type value is -1 would be
                        ' marked.
                        If Convert.ToInt32(_mystructTNUI.Trigger) = -1 Then trigger_found = True
                    End If

                    If trigger_found = True Then nv.Selected = True
                    _nvl.Add(nv)

                Next
            Next

            Return _nvl
        End Function

        ''' <summary>
        ''' Returns the dropdown entries one trigger type contributes: none for undefined types, for
        ''' JavaScript outside global conditions, or when a probe instance cannot be created.
        ''' Plug-in types give one entry per plug-in trigger, and every other type gives at most one
        ''' entry named after the probe trigger.
        ''' </summary>
        Private Shared Function Util_TriggerNameUIStart(ByVal TT As TRIGGER_TYPE, ByVal ConditionsOnly As Boolean, ByVal GlobalCond As Boolean) As structTNUI()
            Dim _struct As structTNUI
            Dim _list As New List(Of structTNUI)

            If Not [Enum].IsDefined(GetType(TRIGGER_TYPE), TT) Then
                Return _list.ToArray
            End If

            If TT = TRIGGER_TYPE.TriggerJavaScript And GlobalCond = False Then
                Return _list.ToArray
            End If

            Dim ET As EvTrig_BASE = Nothing
            Try
                ' A throwaway trigger is created only to read HasConditions, HasTriggers and
                ' TriggerName. A creation failure is treated like a type with no entries.
                ET = EventManager.CreateTrigger(TT)
            Catch ex As Exception
                ET = Nothing
            End Try

            If ET Is Nothing Then Return _list.ToArray

            If TT = TRIGGER_TYPE.TriggerPlugIn Then

                If gHSPI Is Nothing Then Return _list.ToArray
                Dim plugincount As Integer = 0

                If PluginUtil.IOobjs Is Nothing Then Return _list.ToArray
                If PluginUtil.IOobjs.Count < 1 Then Return _list.ToArray
                Dim IOobj As AbstractPluginHolder = Nothing

                ' Holders that are null or report no interface are skipped. In trigger mode,
                ' plug-ins without triggers are skipped as a whole, and in condition mode each
                ' trigger number is checked with HasConditions.
                For i As Integer = 0 To PluginUtil.IOobjs.Count - 1
                    IOobj = PluginUtil.IOobjs.Values(i)
                    If IOobj Is Nothing Then Continue For
                    If IOobj.HasNoInterface = True Then Continue For
                    plugincount = plugincount + 1
                    Try
                        If ConditionsOnly = False Then
                            If IOobj.HasTriggers = False Then Continue For
                        End If
                        Try
                            ' Plug-in trigger numbers are 1-based. An exception inside this loop
                            ' abandons the rest of that plug-in's triggers, but the outer loop
                            ' goes on with the next plug-in.
                            For e As Integer = 1 To IOobj.TriggerCount
                                If ConditionsOnly = True Then
                                    If IOobj.HasConditions(e) = False Then Continue For
                                End If
                                _struct = New structTNUI
                                Try
                                    _struct.Text = IOobj.TriggerName(e)
                                    ' PluginId is preferred as the identifier, and PluginName is
                                    ' used only when the id is empty.
                                    If IOobj.PluginId <> "" Then
                                        _struct.PlugIn = IOobj.PluginId
                                    Else
                                        _struct.PlugIn = IOobj.PluginName
                                    End If
                                    ' A null instance name is replaced by an empty string on the
                                    ' holder itself, so the change outlives this call.
                                    If IOobj.InstanceName Is Nothing Then IOobj.InstanceName = ""
                                    _struct.PlugInInst = IOobj.InstanceName
                                    _struct.Trigger = Convert.ToInt32(TT)
                                    _struct.Plug_Trigger = e
                                    _struct.SubTrigger = 0
                                Catch ex As Exception
                                    ' Clearing Text on failure makes the checks below drop this
                                    ' half-filled entry.
                                    _struct.Text = Nothing
                                End Try
                                If _struct.Text Is Nothing Then Continue For
                                If String.IsNullOrEmpty(_struct.Text.Trim) Then Continue For
                                _list.Add(_struct)
                            Next 'over trigger index
                        Catch ex As Exception

                        End Try
                    Catch ex As Exception

                    End Try

                Next ' over plugin array

                Return _list.ToArray

            End If

            ' Condition mode asks the probe with condition index 0, trigger mode uses HasTriggers.
            ' A type failing its check contributes no entry.
            If ConditionsOnly Then
                If ET.HasConditions(0) = True Then
                Else
                    Return _list.ToArray
                End If
            Else
                If ET.HasTriggers = True Then
                Else
                    Return _list.ToArray
                End If
            End If

            _struct = New structTNUI
            _struct.Text = ET.TriggerName
            _struct.Trigger = Convert.ToInt32(TT)
            _struct.SubTrigger = 0
            _list.Add(_struct)

            Return _list.ToArray
        End Function

        ''' <summary>
        ''' Reports whether a conditional action should open for editing: true when it carries the
        ''' THEN_EVENT flag or is not configured yet. An index past the end throws and yields False.
        ''' </summary>
        Public Shared Function action_then_edit(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As Boolean
            Try
                Dim TE As EventClass = EventManager.GetEvent(ref)
                If TE Is Nothing Then Return False
                Dim actions As EvAct_BASE() = TE.ConditionalActions(groupIndex).GetAll
                If actions.Count > 0 Then
                    If actions(index).MiscCheck(evActMISC.THEN_EVENT) Or Not actions(index).ActionConfigured Then
                        Return True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Fetches one conditional action from the event's group. A missing event returns Nothing,
        ''' and a bad group index ends in the catch.
        ''' </summary>
        Public Shared Function action_by_index(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As EvAct_BASE
            Try
                Dim TE As EventClass = EventManager.GetEvent(ref)
                If TE Is Nothing Then Return Nothing
                Return TE.ConditionalActions(groupIndex).GetOne(index)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Group-level version of action_then_edit using the event group's global actions. A
        ''' missing group or action throws inside the Try and returns False.
        ''' </summary>
        Public Shared Function group_action_then_edit(ByVal ref As Integer, ByVal index As Integer) As Boolean
            Try
                Dim action As EvAct_BASE = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                If action.MiscCheck(evActMISC.THEN_EVENT) Or Not action.ActionConfigured Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' True only when the event exists and has the AdvMode misc flag set.
        ''' </summary>
        Public Shared Function advanced_mode_enabled(ByVal evref As Integer) As Boolean
            Try
                Dim TE As EventClass = EventManager.GetEvent(evref)
                If TE Is Nothing Then Return False
                If TE.MiscCheck(evMISC.AdvMode) = True Then Return True
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Builds the action-type dropdown for one conditional action. The last flag is true only
        ''' when the group has conditions and the action is the last one. For example, with three
        ''' actions and one condition, index 2 gives True and index 1 gives False. An empty group
        ''' passes -1 and Nothing, with the flag true whenever conditions exist.
        ''' </summary>
        Public Shared Function action_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As List(Of NameValue)
            Try
                Dim TE As EventClass = EventManager.GetEvent(ref)
                If TE Is Nothing Then Return New List(Of NameValue)
                Dim actions As EvAct_BASE() = TE.ConditionalActions(groupIndex).GetAll
                Dim _ConditionsCount = TE.ConditionalActions(groupIndex).GetAllConditions.Count
                If actions.Count > 0 Then
                    Dim _action As EvAct_BASE = actions(index)
                    ' Sets ActionAdvancedMode on the stored action object itself before the list
                    ' is built, so the change stays after this call returns.
                    _action.ActionAdvancedMode = True
                    Return GetFullActionList(_action.Action_Type, _action, True, ((_ConditionsCount > 0) AndAlso index = actions.Count - 1))
                Else
                    Dim _action As EvAct_BASE = Nothing
                    Return GetFullActionList(-1, _action, True, (_ConditionsCount > 0))
                End If
            Catch ex As Exception
            End Try
            Return New List(Of NameValue)
        End Function

        ''' <summary>
        ''' Group-level dropdown built from the event group's global actions, with both Boolean
        ''' arguments always False.
        ''' </summary>
        Public Shared Function group_action_list(ByVal ref As Integer, ByVal index As Integer) As List(Of NameValue)
            Try
                Dim EG As EventGroup = EventManager.GetEvGroup(ref)
                If EG Is Nothing Then Return New List(Of NameValue)
                Dim actions As EvAct_BASE() = EG.GlobalActions.GetAll
                If actions.Count > 0 Then
                    Dim _action As EvAct_BASE = actions(index)
                    Return GetFullActionList(_action.Action_Type, _action, False, False)
                Else
                    Dim _action As EvAct_BASE = Nothing
                    Return GetFullActionList(-1, _action, False, False)
                End If
            Catch ex As Exception
            End Try
            Return New List(Of NameValue)
        End Function

        ''' <summary>
        ''' Checks whether a speak action has the given speaker selected. grpact picks the event
        ''' group's global actions over the event's conditional actions. A non-speak action throws
        ''' on conversion, and every failure returns False.
        ''' </summary>
        Public Shared Function action_speak_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpact As Boolean) As Boolean
            Try
                Dim AC As EvAct_BASE
                If grpact Then
                    AC = EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                Else
                    AC = EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                End If

                If AC Is Nothing Then Return Nothing
                Dim AC2 As EvACT_SPEAK = AC
                If AC2 Is Nothing Then Return Nothing
                Return AC2.IsSpeakerSelected(speaker_host, speaker_instance)
            Catch ex As Exception
            End Try
            Return False
        End Function

    End Class

End Module
End Namespace
