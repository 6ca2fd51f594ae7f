' Models one scheduler event, with its triggers, an ordered list of conditional action groups, an
' optional event group, a bit-flag word and retrigger timing, plus a family of small
' trigger-evaluation records. Json.NET attributes omit default values on write and restore them on
' read. An OnDeserialized hook moves an old single action list into the first conditional group,
' and ShouldSerializeActions keeps that old list out of later output. The evRef setter pushes the
' event reference into every child collection. The group add, remove and move methods renumber
' condition group IDs so they match list positions. Each evaluation class reports one fixed
' TRIGGER_TYPE and carries a time, host, voice command and phone line, plus its own data such as
' device values, plug-in trigger info, an email entry or a counter or timer name.
Imports System.ComponentModel
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

Namespace Classes
''' <summary>
''' Marked serializable for formatter-based persistence; the Json.NET attributes on members
''' separately control the JSON form.
''' </summary>
<Serializable> _
Public Class EventClass

    ''' <summary>
    ''' Event reference, kept in step with child collections only through the evRef setter. Field
    ''' initializers below read it while it is still 0, so Triggers and Actions are built with
    ''' reference 0 until evRef is assigned.
    ''' </summary>
    Private mvarevRef As Integer
    ''' <summary>
    ''' SetEvGroup stores a value here only after checking that the group exists when EventManager
    ''' is available. Direct assignment to this public field skips that check.
    ''' </summary>
    Public mvarGroupRef As Integer ' 0 = no group, Event Group reference otherwise

    Private mvarName As String = ""
    Private mvarVoiceCommand As String = ""
    ''' <summary>
    ''' Bit flags of evMISC, read by MiscCheck, changed by Misc_Set and Misc_Clear, and persisted
    ''' through the Misc property.
    ''' </summary>
    Private mvar_evMisc As UInt32
    Private RenumberNeeded As Boolean = False

    Private mvarUserAccess As String = "Any"

    ''' <summary>
    ''' With IgnoreAndPopulate, an enabled event writes no Enabled key, and a file that lacks the
    ''' key loads as True rather than False.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    <DefaultValue(True)>
    Public Enabled As Boolean = True

    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    <DefaultValue("")>
    Public UserNote As String = ""

    ''' <summary>
    ''' Excluded from JSON, so after a JSON load it keeps its initializer value of "".
    ''' </summary>
    <JsonIgnore()> _
    Public IOMisc As String = ""

    ''' <summary>
    ''' Date.MinValue means the event has never triggered; RetriggerChkOK skips the delay test in
    ''' that case.
    ''' </summary>
    Public Last_Trigger_Time As Date = Date.MinValue
    ''' <summary>
    ''' Minimum seconds between triggers; 0 disables the check and is left out of JSON output.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> _
    <DefaultValue(0)> _
    Public Retrigger_Delay As Integer

    ''' <summary>
    ''' Runtime-only flag; it is not written to JSON and starts False after loading.
    ''' </summary>
    <JsonIgnore> _
    Public Triggered As Boolean

    ''' <summary>
    ''' Built with mvarevRef as it stands during construction, which is 0; the evRef setter corrects
    ''' it later.
    ''' </summary>
    Public Triggers As New clsTriggersInEvent(mvarevRef)

    ' Legacy action only
    Public Actions As New clsActionsInEvent(mvarevRef)

    ''' <summary>
    ''' Has no setter, so any stored value is not read back; every instance reports 1.2.
    ''' </summary>
    Public ReadOnly Property Version() As Double
        Get
            Return 1.2
        End Get
    End Property

    ''' <summary>
    ''' The constructor already adds one blank group. Replace makes the deserializer build a fresh
    ''' list instead of appending to that one, so a file with 2 groups loads as 2 groups, not 3.
    ''' </summary>
    <JsonProperty(ObjectCreationHandling:=ObjectCreationHandling.Replace)>
    Public ConditionalActions As New List(Of clsActionsInEvent)

    ' PlugExtraData handling
    Private mvarPlugExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData

#Region "VALBEDEX Display Properties"

    ' VALBEDEX Display Properties.  Must be restored to defaults after restoring the event from a saved
    ' file.
    Public ReassignGroupTextBoxMode As Boolean = False
    Public ReassignTypeTextBoxMode As Boolean = False
    Public UIExpanded As Boolean = False

#End Region

    ''' <summary>
    ''' Backing field for sType, cleaned the same way as Name.
    ''' </summary>
    Private mvarType As String = ""
    ''' <summary>
    ''' Backing field for Voice_Rec_Tag.
    ''' </summary>
    Private mvarVRTag As Integer = 0

    ''' <summary>
    ''' Guarantees that ConditionalActions(0) exists, which the upgrade hook and the UI rely on. The
    ''' blank group uses reference -1 until evRef is set.
    ''' </summary>
    Public Sub New()
        ConditionalActions.Add(New clsActionsInEvent(-1))
    End Sub

    ''' <summary>
    ''' Runs after all members are populated. If legacy Actions hold entries and no conditional data
    ''' exists, the legacy list becomes group 0. For example, 3 legacy actions with one empty
    ''' conditional group become that group's contents. If both kinds exist, only a warning is
    ''' logged. In either case Actions is replaced by an empty list.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub UpgradeActionsToConditionalActions(ByVal sc As StreamingContext)
        ' Upgrade events that were created with previous Schedule version that only allowed for a 
        ' single list of actions.
        If (Actions IsNot Nothing AndAlso Actions.Count >= 1) Then
            ' More than one group, or a non-empty first group, means conditional data was saved
            ' alongside the legacy list, so the legacy entries are not ported.
            If (ConditionalActions.Count > 1 Or ConditionalActions(0).Count > 0) Then
                ' For whatever reason there are both a legacy actions list and a conditional actions
                ' list.  The legacy action list will be ignored from here forward. 
                WriteMon("Warning", String.Format("Detected event legacy actions as well as event conditional actions for event {0}", EventName(Me)))
            Else
                ' Only legacy actions, port them to an action in the conditional actions list.
                ConditionalActions(0) = Actions
            End If

            ' Legacy action will not be used from here forward.  It must be cleared if the this event
            ' is serialized at any point.
            Actions = New clsActionsInEvent(mvarevRef)
        End If
    End Sub

    ''' <summary>
    ''' Json.NET checks a ShouldSerialize method named after a member before writing that member.
    ''' Returning False keeps the legacy Actions list out of every JSON write, so upgraded events
    ''' never carry both lists.
    ''' </summary>
    Public Function ShouldSerializeActions() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The setter writes the new value into Triggers, the legacy Actions and each conditional
    ''' group. Groups created later by the add, clear and remove methods take mvarevRef at creation,
    ''' so evRef should be set before those calls.
    ''' </summary>
    Public Property evRef() As Integer
        Get
            Return mvarevRef
        End Get
        Set(ByVal Val As Integer)
            mvarevRef = Val

            If Triggers IsNot Nothing Then Triggers.evRef = Val
            If Actions IsNot Nothing Then Actions.evRef = Val
            If ConditionalActions IsNot Nothing Then
                For Each actionGroup In ConditionalActions
                    actionGroup.evRef = Val
                Next actionGroup
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter turns a Nothing field into "". The setter passes non-empty input through
    ''' StripHTML and then removes all single and double quotes; for example, Porch "Main" Light
    ''' becomes Porch Main Light.
    ''' </summary>
    Public Property Name() As String
        Get
            If (mvarName Is Nothing) Then mvarName = ""
            Return mvarName
        End Get
        Set(ByVal Val As String)
            If String.IsNullOrEmpty(Val) = True Then
                mvarName = ""
            Else
                mvarName = StripHTML(Val).Replace("'", "").Replace("""", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no HTML or quote stripping, unlike Name. An empty value is omitted
    ''' from JSON.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    <DefaultValue("")>
    Public Property VoiceCommand() As String
        Get
            If (mvarVoiceCommand Is Nothing) Then mvarVoiceCommand = ""
            Return mvarVoiceCommand
        End Get
        Set(ByVal Val As String)
            If String.IsNullOrEmpty(Val) = True Then
                mvarVoiceCommand = ""
            Else
                mvarVoiceCommand = Val
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same cleaning rules as Name: null or empty becomes "", and other input is
    ''' HTML-stripped with quotes removed.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    <DefaultValue("")>
    Public Property sType() As String
        Get
            If (mvarType Is Nothing) Then mvarType = ""
            Return mvarType
        End Get
        Set(ByVal Val As String)
            If String.IsNullOrEmpty(Val) = True Then
                mvarType = ""
            Else
                mvarType = StripHTML(Val).Replace("'", "").Replace("""", "")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not stored. Each read resolves mvarGroupRef through EventManager, and returns Nothing when
    ''' the reference is below 1 or no manager exists.
    ''' </summary>
    <JsonIgnore()> _
    Public ReadOnly Property EvGroup() As EventGroup
        Get
            If mvarGroupRef < 1 Then
                ' Event does not have a valid Group assigned.
                EvGroup = Nothing
            Else
                ' Find the correct Event Group.
                If EventManager IsNot Nothing Then
                    EvGroup = EventManager.GetEvGroup(mvarGroupRef)
                Else
                    EvGroup = Nothing
                End If
            End If

        End Get
    End Property

    ''' <summary>
    ''' Values below 1 clear the group. Without EventManager the value is accepted unchecked.
    ''' Otherwise a missing group, or a lookup that throws, resets the reference to 0; for example,
    ''' setting 5 when no group 5 exists leaves 0.
    ''' </summary>
    WriteOnly Property SetEvGroup() As Integer
        Set(ByVal MGref As Integer)
            Dim objEventGroup As EventGroup = Nothing
            If MGref < 1 Then
                mvarGroupRef = 0
                Return
            Else
                If EventManager Is Nothing Then
                    mvarGroupRef = MGref
                    Return
                End If
                Try
                    objEventGroup = EventManager.GetEvGroup(MGref)
                Catch ex As Exception
                    objEventGroup = Nothing
                End Try
                If objEventGroup Is Nothing Then
                    mvarGroupRef = 0
                Else
                    mvarGroupRef = MGref
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' ANDs the mask with the stored flags, and any nonzero result converts to True. With flags
    ''' 0110 binary, checking 0010 gives 2 (True) and checking 1000 gives 0 (False). A multi-bit
    ''' mask is True if any one of its bits is set.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evMISC) As Boolean
        ' Returns true or false depending whether the event has the requested misc property.
        If (mvar_evMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Setting a bit that is already set leaves the flags unchanged.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evMISC)
        ' Sets the requested misc property for this event.  Use MiscCheck to test for a property.
        mvar_evMisc = mvar_evMisc Or Misc
    End Sub

    ''' <summary>
    ''' Clears only the bits in the mask; other flags are kept.
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evMISC)
        ' Clears the requested misc property for this event.
        mvar_evMisc = mvar_evMisc And (Not Misc)
    End Sub

    ''' <summary>
    ''' Exposes the raw flag word so it can be serialized; 0 is omitted from JSON and restored as 0.
    ''' </summary>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)> _
    <DefaultValue(0)> _
    Public Property Misc() As UInt32
        ' This property should not be used, use the methods above to provide misc data.
        Get
            Return mvar_evMisc
        End Get

        Set(ByVal Val As UInt32)
            mvar_evMisc = Val
        End Set

    End Property

    ''' <summary>
    ''' Created on first read, so callers never receive Nothing.
    ''' </summary>
    Public ReadOnly Property PlugExtraData() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Get
            If mvarPlugExtraData Is Nothing Then
                mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            End If
            Return mvarPlugExtraData
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing installs a new empty instance, which keeps the PlugExtraData getter
    ''' non-null.
    ''' </summary>
    Public WriteOnly Property PlugExtraDataSET() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Set(ByVal Val As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
            If Val Is Nothing Then
                mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Else
                mvarPlugExtraData = Val
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flattens the actions of every conditional group in list order, group 0 first, skipping null
    ''' groups and null actions. The legacy Actions list is not included. Returns an empty array
    ''' when there are no groups.
    ''' </summary>
    Public Function GetEventActions() As EvAct_BASE()
        Dim collection As New List(Of EvAct_BASE)

        If ConditionalActions IsNot Nothing Then
            For Each actionGroup As clsActionsInEvent In ConditionalActions
                If actionGroup IsNot Nothing Then
                    Dim actions() As EvAct_BASE = actionGroup.GetAll()
                    For Each a In actions
                        If a IsNot Nothing Then
                            collection.Add(a)
                        End If
                    Next a
                End If
            Next actionGroup
        End If

        Return collection.ToArray()
    End Function

    ''' <summary>
    ''' Global actions belong to the event's group, so an event with no resolvable group yields an
    ''' empty array.
    ''' </summary>
    Public Function GetEventGlobalActions() As EvAct_BASE()
        Dim grp As EventGroup = EvGroup
        If grp Is Nothing Then Return New EvAct_BASE() {}
        Return grp.GlobalActions.GetAll()
    End Function

    ''' <summary>
    ''' Event actions come first, followed by the group's global actions, so search and
    ''' PopulateDeviceActionControlValue cover both sets.
    ''' </summary>
    Public Function GetAllEventActionsForSearch() As EvAct_BASE()
        Return GetEventActions().Concat(GetEventGlobalActions()).ToArray()
    End Function

    ''' <summary>
    ''' Collects the conditions of every group in list order, skipping null groups, null condition
    ''' lists and null entries. GetAllConditions is called twice per group: once to test and once to
    ''' iterate.
    ''' </summary>
    Public Function GetAllActionConditions() As EvTrig_BASE()
        Dim collection As New List(Of EvTrig_BASE)

        If ConditionalActions IsNot Nothing Then
            For Each actionGroup As clsActionsInEvent In ConditionalActions
                If actionGroup?.GetAllConditions() IsNot Nothing Then
                    For Each t In actionGroup.GetAllConditions()
                        If t IsNot Nothing Then
                            collection.Add(t)
                        End If
                    Next t
                End If
            Next actionGroup
        End If

        Return collection.ToArray()
    End Function

    ''' <summary>
    ''' Empties each group's contents before dropping the groups. It then leaves a single blank
    ''' group carrying the current event reference, so index 0 stays valid.
    ''' </summary>
    Public Sub ClearAllConditionalActionGroups()
        If ConditionalActions IsNot Nothing Then
            For Each actionGroup In ConditionalActions
                actionGroup.ClearAll()
            Next actionGroup
            ConditionalActions.Clear()
            ConditionalActions.Add(New clsActionsInEvent(mvarevRef))
        End If
    End Sub

    ''' <summary>
    ''' Accepts indexes from 0 to Count, and silently ignores others. With 2 groups, index 2 appends
    ''' and index 3 does nothing. Renumbering follows because later groups shift position.
    ''' </summary>
    Public Sub AddConditionalActionGroup(ByVal index As Integer)
        If (ConditionalActions IsNot Nothing AndAlso
                index >= 0 AndAlso index <= ConditionalActions.Count) Then
            ' Allow insertion at the end of the list, so index==count is acceptable.
            ConditionalActions.Insert(index, New clsActionsInEvent(mvarevRef))
            ResetActionConditionsGroupId()
        End If
    End Sub

    ''' <summary>
    ''' The group's contents are cleared before it leaves the list. A blank group is added back if
    ''' the list becomes empty, and the remaining groups are renumbered.
    ''' </summary>
    Public Sub RemoveConditionalActionGroup(ByVal index As Integer)
        If (ConditionalActions IsNot Nothing AndAlso
                index >= 0 AndAlso index < ConditionalActions.Count) Then

            ConditionalActions(index).ClearAll()
            ConditionalActions.RemoveAt(index)
            If (ConditionalActions.Count = 0) Then
                ' Add a single, blank, action group if all were removed from the UI.
                ConditionalActions.Add(New clsActionsInEvent(mvarevRef))
            End If
            ResetActionConditionsGroupId()
        End If
    End Sub

    ''' <summary>
    ''' Swaps the group with its neighbour above or below. Moving the first group up or the last
    ''' group down changes nothing, but renumbering still runs. Lists with fewer than 2 groups are
    ''' ignored.
    ''' </summary>
    Public Sub MoveConditionalActionGroup(ByVal index As Integer, ByVal moveUp As Boolean)
        If (ConditionalActions IsNot Nothing AndAlso
                index >= 0 AndAlso index < ConditionalActions.Count AndAlso
                ConditionalActions.Count >= 2) Then

            Dim temp As clsActionsInEvent
            If (moveUp) Then
                If (index > 0) Then
                    temp = ConditionalActions(index)
                    ConditionalActions(index) = ConditionalActions(index - 1)
                    ConditionalActions(index - 1) = temp
                End If
            Else
                If (index < ConditionalActions.Count - 1) Then
                    temp = ConditionalActions(index)
                    ConditionalActions(index) = ConditionalActions(index + 1)
                    ConditionalActions(index + 1) = temp
                End If
            End If
            ResetActionConditionsGroupId()
        End If
    End Sub

    ''' <summary>
    ''' Sets each condition's TriggerGroupID to the position of its group in the list. The counter
    ''' advances even for null groups so IDs always equal list indexes. Example: moving C up in
    ''' [A,B,C] gives [A,C,B], so C's conditions get 1 and B's get 2.
    ''' </summary>
    Private Sub ResetActionConditionsGroupId()
        If (ConditionalActions IsNot Nothing) Then
            Dim id As Integer = 0
            For Each aig As clsActionsInEvent In ConditionalActions
                Dim conditions As List(Of EvTrig_BASE) = aig?.GetAllConditions()
                If (conditions IsNot Nothing) Then
                    For Each c In conditions
                        If c IsNot Nothing Then c.TriggerGroupID = id
                    Next c
                End If
                id += 1
            Next aig
        End If
    End Sub


    ''' <summary>
    ''' Walks event and group global actions, and for each device entry whose control value is
    ''' -10000 calls SetControlValueFromControlLabel. Exceptions inside one action are swallowed so
    ''' the remaining actions are still processed.
    ''' </summary>
    Public Sub PopulateDeviceActionControlValue()
        Dim col As EvAct_BASE() = GetAllEventActionsForSearch()
        If col Is Nothing OrElse col.Count = 0 Then Return

        Dim Act_temp As EvAct_BASE
        Dim dev_temp As EvACT_DEVICE
        For Each Act_temp In col

            ' We're only interested in device actions
            If Act_temp Is Nothing OrElse Not Act_temp.Action_Type = ACTION_TYPE.ACTION_DEVICE Then Continue For

            ' Try and find a valid device action
            Try
                dev_temp = Nothing
                ' Implicit narrowing assignment; an action object that is not an EvACT_DEVICE
                ' throws here, is caught, and is skipped.
                dev_temp = Act_temp
            Catch ex As Exception
                dev_temp = Nothing
            End Try

            If dev_temp Is Nothing Then Continue For

            Try

                ' Reset device action
                Dim dev_action As EvACT_DEVICE.clsDevAction = Nothing
                Dim dev_alist As EvACT_DEVICE.clsDevAction() = Nothing

                ' Get a list of all device actions
                dev_alist = dev_temp.DVGetAll()

                ' Actions with no device entries are skipped.
                If dev_alist Is Nothing OrElse Not dev_alist.Count > 0 Then Continue For

                ' Update the control value if it is -10000 ("ANY CONTROL")
                For Each dev_action In dev_alist
                    If dev_action Is Nothing Then Continue For
                    If dev_action.ControlValue = -10000 Then
                        dev_action.SetControlValueFromControlLabel()
                    End If
                Next

            Catch ex As Exception

            End Try

        Next Act_temp
    End Sub

    Public Property Voice_Rec_Tag() As Integer
        Get
            Return mvarVRTag
        End Get
        Set(ByVal Val As Integer)
            mvarVRTag = Val
        End Set
    End Property

    ''' <summary>
    ''' Scans only the event's Triggers, not action-group conditions. It returns True at the first
    ''' voice-recognition trigger whose VOICE_CONFIRM flag is set.
    ''' </summary>
    Public Function VoiceRecConfirm() As Boolean
        ' Returns TRUE if there is a voice recognition trigger with voice confirmation activated

        If Triggers Is Nothing Then Return False

        Dim Trig_temp As EvTrig_BASE
        For Each Trig_temp In Triggers.GetAll
            If Trig_temp Is Nothing Then Continue For
            If Trig_temp.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC AndAlso
                Trig_temp.Misc(evTrigMISC.VOICE_CONFIRM) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Like VoiceRecConfirm but ignores the confirm flag; any non-null voice-recognition trigger in
    ''' Triggers is enough.
    ''' </summary>
    Public Function HasVoiceTrigger() As Boolean
        If Triggers Is Nothing Then Return False
        Dim Trig_temp As EvTrig_BASE
        For Each Trig_temp In Triggers.GetAll
            If Trig_temp Is Nothing Then Continue For
            If Trig_temp.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns False only when the event has triggered before, a delay is set, and fewer than
    ''' Retrigger_Delay whole seconds separate the rounded times. With a delay of 10 and a last
    ''' trigger at 12:00:00, a check at 12:00:07 gives 7 (False) and one at 12:00:10 gives 10
    ''' (True).
    ''' </summary>
    Public Function RetriggerChkOK(ByVal dateNtime As Date) As Boolean
        ' RETRIGGER CHECK!
        ' See if RetrigBuffer is set and also if Event has triggered before.  If so, check to see if
        ' enough time has passed since the last trigger.
        Dim Retrig_OK As Boolean = False
        Try
            ' A never-triggered event, or a delay of 0, passes without any time comparison.
            If Not Last_Trigger_Time = Date.MinValue AndAlso Retrigger_Delay > 0 Then

                ' Both times are first rounded to whole seconds through DateTimeRound, so
                ' sub-second parts do not affect the count.
                If DateDiff(DateInterval.Second, DateTimeRound(Last_Trigger_Time, DateInterval.Second), DateTimeRound(dateNtime, DateInterval.Second)) < Retrigger_Delay Then
                    Retrig_OK = False
                    Return Retrig_OK 'Sorry, Time period not elapsed since last trigger.
                End If
            End If
        Catch ex As Exception
            ' A failure during the comparison is logged and treated as passing, because control
            ' falls through to the final True.
            fDEBUG_EVENTS("Exception checking Retrigger time: " & ex.Message)
        End Try

        Return True
    End Function

End Class

''' <summary>
''' Evaluation record for counter triggers; it adds a counter name to the common fields.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_COUNTER
    Implements clsEventTriggerEval_BASE

    ''' <summary>
    ''' TimeVal backing; it starts as the default Date value until set.
    ''' </summary>
    Private mvarTV As Date
    Private mvarName As String = ""
    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_COUNTER
        End Get
    End Property

    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    ''' <summary>
    ''' Both getter and setter turn null or empty into "", so callers always get a string.
    ''' </summary>
    Public Property CounterName() As String
        'the counter name is the object_name associated with the event
        Get
            If Global_Utils.StringIsNullOrEmpty(mvarName) Then
                Return ""
            Else
                Return mvarName
            End If
        End Get
        Set(ByVal Val As String)
            If StringIsNullOrEmpty(Val) Then
                mvarName = ""
            Else
                mvarName = Val
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter replaces Nothing with "", so after any assignment the getter returns a string.
    ''' </summary>
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property
End Class

''' <summary>
''' Evaluation record for date or day triggers; it holds only the common interface fields.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_DATE_DAY
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_DATE_DAY
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property
End Class

''' <summary>
''' Evaluation record for moon-phase triggers; it holds only the common interface fields.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_MOON_PHASE
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_MOON_PHASE
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property
End Class

''' <summary>
''' Evaluation record for timer triggers; TimerName follows the same null-to-empty rules as
''' CounterName.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_TIMER
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarName As String = ""
    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_TIMER
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property TimerName() As String
        'the timer name is the object_name associated with the event
        Get
            If Global_Utils.StringIsNullOrEmpty(mvarName) Then
                Return ""
            Else
                Return mvarName
            End If
        End Get
        Set(ByVal Val As String)
            If StringIsNullOrEmpty(Val) Then
                mvarName = ""
            Else
                mvarName = Val
            End If
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property
End Class

''' <summary>
''' Evaluation record for device value changes: the device reference plus old and new numeric
''' values, strings and invalid-value flags. It reports TYPE_VALUE_CHANGE.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_DEVICE
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date

    ''' <summary>
    ''' Reference of the device whose change is being evaluated.
    ''' </summary>
    Public dvRef As Integer

    Public Old_Value As Double
    Public New_Value As Double
    Public Old_String As String = ""
    Public New_String As String = ""
    ''' <summary>
    ''' Flags marking the old or new numeric value as not valid, kept apart from the values
    ''' themselves.
    ''' </summary>
    Public Old_InvalidValue As Boolean
    Public New_InvalidValue As Boolean

    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_VALUE_CHANGE
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property
End Class

''' <summary>
''' Evaluation record for mail triggers, carrying the received entry in mEntry; it reports
''' TYPE_POP_MAIL.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_EMAIL
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date

    ''' <summary>
    ''' Starts as Nothing until the caller assigns the entry.
    ''' </summary>
    Public mEntry As eMailEntry = Nothing

    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_POP_MAIL
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property
End Class

''' <summary>
''' Evaluation record for manual triggers; evRef holds an event reference.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_MANUAL
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Public evRef As Integer

    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_MANUAL
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property

End Class

''' <summary>
''' Evaluation record for plug-in triggers, carrying the plug-in name and its trigger info.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_PLUGIN
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarPlugin As String = ""
    Private mvarTrigger As IPlugInAPI.strTrigActInfo

    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_PLUGIN
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    ''' <summary>
    ''' Null or empty input is stored as "", and the getter also returns "" for those cases.
    ''' </summary>
    Public Property PlugName() As String
        Get
            If Global_Utils.StringIsNullOrEmpty(mvarPlugin) Then
                Return ""
            Else
                Return mvarPlugin
            End If
        End Get
        Set(ByVal Val As String)
            If StringIsNullOrEmpty(Val) Then
                mvarPlugin = ""
            Else
                mvarPlugin = Val
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores and returns the trigger info as assigned, with no checks.
    ''' </summary>
    Public Property PlugTrigger() As IPlugInAPI.strTrigActInfo
        Get
            Return mvarTrigger
        End Get
        Set(ByVal Val As IPlugInAPI.strTrigActInfo)
            mvarTrigger = Val
        End Set
    End Property

    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property

End Class

''' <summary>
''' Evaluation record for phone triggers; it holds only the common interface fields.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_PHONE
    Implements clsEventTriggerEval_BASE

    Private mvarTV As Date
    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            EventTriggerEvalType = TRIGGER_TYPE.TYPE_PHONE
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property

End Class

''' <summary>
''' Evaluation record for time triggers; it holds only the common interface fields.
''' </summary>
<Serializable()>
Public Class clsEventTriggerEval_TIME
    Implements clsEventTriggerEval_BASE

    ''' <summary>
    ''' Date.MinValue is also the default of an uninitialized Date, so this matches the other
    ''' records' starting TimeVal.
    ''' </summary>
    Private mvarTV As Date = Date.MinValue
    Private mvarHost As String = ""
    Private mvarVoice_CMD As String = ""
    Private mvarPhone_Line As Integer

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_TIME
        End Get
    End Property
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal Val As Date)
            mvarTV = Val
        End Set
    End Property
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Host = mvarHost
        End Get
        Set(ByVal Val As String)
            mvarHost = Val
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Voice_CMD = mvarVoice_CMD
        End Get
        Set(ByVal Val As String)
            mvarVoice_CMD = Val
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Phone_Line = mvarPhone_Line
        End Get
        Set(ByVal Val As Integer)
            mvarPhone_Line = Val
        End Set
    End Property

End Class

End Namespace
