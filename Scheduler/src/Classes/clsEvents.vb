Imports Scheduler.Classes
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes

  ''' <summary>
  ''' Base interface that must be implemented in each event trigger class
  ''' </summary>
  Public Interface EvTrig_BASE

    Property TriggerGroupID As Short

    Property evRef As Integer

    ''' <summary>
    ''' JsonIgnore keeps this out of saved JSON. The value comes from the implementing class, not
    ''' from stored data.
    ''' </summary>
    <JsonIgnore()>
    ReadOnly Property TriggerType() As TRIGGER_TYPE

    Function Misc(CheckMisc As evTrigMISC) As Boolean
    Sub Misc_Set(Misc As evTrigMISC)
    Sub Misc_Clear(Misc As evTrigMISC)
    ''' <summary>
    ''' iTrigMisc is UInteger while evTrigMISC is Integer. The highest defined flag, &amp;H800000,
    ''' fits in both, so no sign bit comes into play.
    ''' </summary>
    Property iTrigMisc As UInteger

    <JsonIgnore()>
    ReadOnly Property TriggerName() As String

    Property TriggerSubType As Integer

    <JsonIgnore()>
    ReadOnly Property SubTriggerCount() As Integer

    <JsonIgnore()>
    ReadOnly Property SubTriggerName() As String
    ReadOnly Property SubTriggerName(iSubTrig As Integer) As String

    ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean

    <JsonIgnore()>
    ReadOnly Property HasTriggers() As Boolean

    <JsonIgnore()>
    ReadOnly Property TriggerConfigured() As Boolean

    Function BuildUI(sUnique As String) As String
    Function ProcessPostUI(Data As String, TriggerID As Integer) As String
    Function FormatUI() As String

    ''' <summary>
    ''' Condition has no JsonIgnore and is saved. UIMessage below is not saved.
    ''' </summary>
    Property Condition As Boolean

    <JsonIgnore()>
    Property UIMessage As String

  End Interface

  <Serializable()> _
  Public Enum evTrigMISC As Integer
    ''' <summary>
    ''' Each member is a single bit, so flags combine with Or. For example, SEND_EMAIL Or DISABLED
    ''' is &amp;H801.
    ''' </summary>
    SEND_EMAIL = &H1            'Send Email
    ALL_MAIL = &H2              'All Mail
    ''' <summary>
    ''' These placeholders occupy bits with no meaning here. Giving one a meaning changes how any
    ''' stored value with that bit set is read.
    ''' </summary>
    z_evTrigMISC_Unused_H80 = &H80
    DISABLED = &H800             'Disabled
    VOICE_CONFIRM = &H1000      'Set this flag if the user wants to confirm voice command
    z_evTrigMISC_Unused_H2000 = &H2000
    z_evTrigMISC_Unused_H4000 = &H4000
    z_evTrigMISC_Unused_H8000 = &H8000
    z_evTrigMISC_Unused_H10000 = &H10000
    ''' <summary>
    ''' These editor flags live in iTrigMisc with the others. iTrigMisc has no JsonIgnore, so any of
    ''' them set at save time is saved too.
    ''' </summary>
    EDIT_TRIGGER = &H20000
    NEW_TRIGGER = &H40000
    TRIGGER_CONFIGURED = &H80000
    z_evTrigMISC_Unused_H100000 = &H100000
    z_evTrigMISC_Unused_H200000 = &H200000
    z_evTrigMISC_Unused_H400000 = &H400000
    z_evTrigMISC_Unused_H800000 = &H800000
    ' Names the callers use: the first three, NoVRConfirm and ShowError name other members; the flags take bits no member or placeholder holds.
    trigmNewItem = NEW_TRIGGER
    Configuring = EDIT_TRIGGER
    A_EditInUI_TRIG = EDIT_TRIGGER
    CloneMainGroup = &H4
    Cond_Exclude = &H8
    EVENT_TRIG_NOTPOSTBACKED = &H10
    EVENT_TRIG_REALLY_REMOVE = &H20
    EVENT_TRIG_REFRESHED_EDITOR = &H40
    Ignore = &H100
    In_Use = &H200
    MiscCheckAll = &H400
    MiscSelected = &H1000000
    NoVRConfirm = VOICE_CONFIRM ' clsVR.Microphone prompts for confirmation when it is set, as the trigger's confirm box sets VOICE_CONFIRM
    ShowUIError = &H4000000
    TriggerActionOpen = &H8000000
    TriggerIfReference = &H10000000
    WhenTrue = &H20000000
    showAdvanced = &H40000000
    showEventBuilder = &H2000000
    ShowError = ShowUIError
  End Enum

  ''' <summary>
  ''' Trigger type configured in the Event Trigger Editor
  ''' </summary>
  <Serializable()> _
  Public Enum TRIGGER_TYPE As Integer
    'Start with the trigger types from the scheduler itself 1..99
    TYPE_TIME = 2
    ''' <summary>
    ''' The numbers are not contiguous. Casting a gap value such as 3, 5 or 21 gives a TRIGGER_TYPE
    ''' with no name.
    ''' </summary>
    TYPE_DATE_DAY = 4
    TYPE_VALUE_CHANGE = 6
    TYPE_RECURRING = 8
    TYPE_COUNTER = 10
    TYPE_TIMER = 12
    TYPE_VOICE_REC = 14
    TYPE_MOON_PHASE = 16
    TYPE_POP_MAIL = 18 'Email
    TYPE_MANUAL = 19
    TYPE_PHONE = 20     'Phone
    TYPE_PLUGIN = 22
    TYPE_NOTIFICATION = 23
    TYPE_GLOBAL_CONDITIONS = 24
    TIME = TYPE_TIME
    TIME_TRIG = TYPE_TIME
    TimeOfDay = TYPE_TIME
    TriggerTime = TYPE_TIME
    eTimer = TYPE_TIME
    Relative = TYPE_TIME
    DATE_DAY = TYPE_DATE_DAY
    DATE_TRIG = TYPE_DATE_DAY
    Trig_DATE_DAY = TYPE_DATE_DAY
    Device = TYPE_VALUE_CHANGE
    DEVICE_VALUE_TRIG = TYPE_VALUE_CHANGE
    Device_Value_Is = TYPE_VALUE_CHANGE
    State_Change = TYPE_VALUE_CHANGE
    eTrigger_Device = TYPE_VALUE_CHANGE
    RECURRING = TYPE_RECURRING
    RECURRING_TRIG = TYPE_RECURRING
    et_Recurring = TYPE_RECURRING
    COUNTER = TYPE_COUNTER
    COUNTER_TRIG = TYPE_COUNTER
    TIMER = TYPE_TIMER
    TIMER_TRIG = TYPE_TIMER
    VOICE_REC = TYPE_VOICE_REC
    VOICE_RECOGNITION = TYPE_VOICE_REC
    VOICE_RECOG_TRIG = TYPE_VOICE_REC
    trigVoiceRecog = TYPE_VOICE_REC
    EMAIL_TRIG = TYPE_POP_MAIL
    Received_Email = TYPE_POP_MAIL
    eMail_Received = TYPE_POP_MAIL
    Manual = TYPE_MANUAL
    Phone = TYPE_PHONE
    PLUGIN = TYPE_PLUGIN
    PLUGIN_TRIG = TYPE_PLUGIN
    PLUGIN_TRIGGER = TYPE_PLUGIN
    Plug_In = TYPE_PLUGIN
    EventPlugIn = TYPE_PLUGIN
    TriggerPlugIn = TYPE_PLUGIN
    pi_Trigger = TYPE_PLUGIN
    ttPlugin = TYPE_PLUGIN
    et_Plugin = TYPE_PLUGIN
    notification_queue = TYPE_NOTIFICATION
    Global_Cond = TYPE_GLOBAL_CONDITIONS
    eTagGlobal = TYPE_GLOBAL_CONDITIONS
    ' Types the callers name that this program has no trigger for: numbers no member holds.
    CONTROL = 100
    X10 = 101
    dDEVICE = 102
    [INTERFACE] = 103
    THERMOSTAT = 104
    Device_Value_Is_Delta = 105
    TriggerJavaScript = 106
    ET_MISC_CHECK = 107
    IF_THEN_TEST = 108
    undefined = 0
    ttInvalid = undefined
  End Enum

  ''' <summary>
  ''' The type of conditions that can be set for the scheduler triggers..
  ''' </summary>
  <Serializable()> _
  Public Enum enum_CONDITION_TYPE As Integer
    ''' <summary>
    ''' Starts at 0, so an unset field of this type reads as TYPE_TIME.
    ''' </summary>
    TYPE_TIME = 0
    TYPE_DEVICE = 1
    TYPE_PLUGIN = 2
    TYPE_DATE = 3
    TYPE_D_W_LEFT = 4
    TYPE_DAYS_BETWEEN = 5
    TYPE_DAY_IS = 6
    TYPE_DAY_EVEN_ODD = 7
    TYPE_MOON_IS = 8
    TYPE_DAY_OF_WEEK = 9
  End Enum

  ''' <summary>
  ''' What kind of time checks can be configured for Time and Date Triggers?
  ''' </summary>
  <Serializable()> _
  Public Enum COND_TIME As Integer
    ''' <summary>
    ''' The unnumbered members count from 0: AT is 8, BEFORE 9, AFTER 10, DAY 11 and NIGHT 12.
    ''' Inserting a member shifts every later value.
    ''' </summary>
    BEFORE_SUNSET = 0
    AFTER_SUNSET
    BEFORE_SUNRISE
    AFTER_SUNRISE
    BEFORE_SUNSET_OFFSET
    AFTER_SUNSET_OFFSET
    BEFORE_SUNRISE_OFFSET
    AFTER_SUNRISE_OFFSET
    AT
    BEFORE
    AFTER
    DAY
    NIGHT
  End Enum

  <Serializable()> _
  Public Enum COND_DEVICE As Integer
    IS_ON = 0
    IS_OFF
    HAS_BEEN_ON
    HAS_BEEN_OFF
    CHANGED_TO_ON
    CHANGED_TO_OFF
    'Changed ver 2.0.0.3, toggled on = 6, on for more 7, off for 8
    'changed to 8, 9, 10
    HAS_BEEN_ON_MORE = 8
    ''' <summary>
    ''' Counting on from 8: HAS_BEEN_OFF_MORE is 9, ANY_CMD 10, and VALUE_EQUALS 11 up to
    ''' VALUE_EXACTLY 15. No member has 6 or 7.
    ''' </summary>
    HAS_BEEN_OFF_MORE
    ANY_CMD
    VALUE_EQUALS
    VALUE_NOTEQUAL
    VALUE_RANGE
    VALUE_AT_LEAST
    VALUE_EXACTLY
  End Enum

  ''' <summary>
  ''' Enumeration to specify event misc settings
  ''' </summary>
  <Serializable()> _
  Public Enum evMISC As Integer
    ''' <summary>
    ''' Each flag enum has its own DISABLED bit: &amp;H4 here, &amp;H800 for triggers and &amp;H10
    ''' for actions. A test must use the enum that matches the field it reads.
    ''' </summary>
    SPARE = &H1             'Available..
    DEL_AFTER_TRIG = &H2       'Event is deleted after it has been executed
    DISABLED = &H4             'Disabled
    VOICE_COMMAND = &H8        'Use with time condition to specify which events are for voice commands
    EVNO_LOG = &H10            'Do not log this event if executed
    DELAYED_ACTION = &H20      'Execute action after a speciffied time
    INCLUDE_PF = &H40          'Include the problem flags in the event triggers
    PRIORITY_EVENT = &H80      'Account this event for use with the priority profile 
    SECURITY = &H100           'This event can be trigged by all users
    EDIT_ALL = &H200  'Mark all for deletion
    ADVANCED_OPTIONS = &H400
    GOOGLE_DISCOVERY_ENABLED = &H800
    AMAZON_DISCOVERY_ENABLED = &H1000
    ' Names the callers use: the aliases (MiscDisableNow too) name members above; the other flags take bits no member holds.
    DeleteAfterTrig = DEL_AFTER_TRIG
    DeleteAfterRun = DEL_AFTER_TRIG
    ace_Delete_After_Trigger = DEL_AFTER_TRIG
    IsDisabled = DISABLED
    MiscDisabled = DISABLED
    evMisc_Disabled = DISABLED
    DisabledEvent_MISC = DISABLED
    VoiceCommand = VOICE_COMMAND
    VoiceCmdEnabled = VOICE_COMMAND
    EnableVoiceCommand = VOICE_COMMAND
    HasVoiceCommand = VOICE_COMMAND
    ace_VoiceCommand = VOICE_COMMAND
    DoNotLogTrig = EVNO_LOG
    NoLog = EVNO_LOG
    Execute_NoLog = EVNO_LOG
    DelayedEvent = DELAYED_ACTION
    IncludeInPowerFail = INCLUDE_PF
    IgnorePF = INCLUDE_PF
    ace_OR_IsPreferred = INCLUDE_PF
    PriorityEvent = PRIORITY_EVENT
    Priority = PRIORITY_EVENT
    ace_Priority = PRIORITY_EVENT
    SecurityEvent = SECURITY
    IgnoreSecurity = SECURITY
    Admin_Can_Edit = SECURITY
    ShowAdvanced = ADVANCED_OPTIONS
    AdvMode = ADVANCED_OPTIONS
    GoogleDiscovery = GOOGLE_DISCOVERY_ENABLED
    Cloud_Google_Enabled = GOOGLE_DISCOVERY_ENABLED
    IsGoogleEnabled = GOOGLE_DISCOVERY_ENABLED
    AlexaDiscovery = AMAZON_DISCOVERY_ENABLED
    Cloud_Amazon_Enabled = AMAZON_DISCOVERY_ENABLED
    IsEchoEnabled = AMAZON_DISCOVERY_ENABLED
    AllowWhileRunning = &H2000
    AutoRemove = &H4000
    DELAY_ABS_DATE = &H8000
    DELAY_DUR_SEC = &H10000
    [DIM] = &H20000
    DisableAllSubEvents = &H40000
    ExecAtStartup = &H80000
    FutureEvents = &H100000
    HasConditions = &H200000
    IsRunning = &H400000
    IsTrigger_MISC = &H800000
    MiscDisableNow = DISABLED
    NO_EXECUTION = &H2000000
    NeedsStatus = &H4000000
    Slow_To_Top_Row = &H8000000
    Temporary = &H10000000
    TriggerDisabled = &H20000000
    ace_EcoMode = &H40000000
  End Enum

    ''' <summary>
    ''' Enumeration to specify action specific settings
    ''' </summary>
    <Serializable()> _
  Public Enum evActMISC As Integer
    ''' <summary>
    ''' Single-bit flags stored in the UInteger Misc of EvAct_BASE. The highest, &amp;H800000, also
    ''' fits in Integer.
    ''' </summary>
    SMART_ON = &H1
    SMART_GROUP = &H2
    SCRIPT_SINGLE_INSTANCE = &H4
    SPEAK_ASYNC = &H8
    DISABLED = &H10
    ''' <summary>
    ''' These editor flags share Misc with the others. Misc has no JsonIgnore, so they are saved
    ''' whenever they are set.
    ''' </summary>
    NEW_ACTION = &H20
    ACTION_CONFIGURED = &H40
    EDIT_ACTION = &H80
    z_evActionMISC_Unused_H100 = &H100
    z_evActionMISC_Unused_H200 = &H200
    z_evActionMISC_Unused_H400 = &H400
    z_evActionMISC_Unused_H800 = &H800
    z_evActionMISC_Unused_H1000 = &H1000
    z_evActionMISC_Unused_H2000 = &H2000
    z_evActionMISC_Unused_H4000 = &H4000
    z_evActionMISC_Unused_H8000 = &H8000
    z_evActionMISC_Unused_H10000 = &H10000
    z_evActionMISC_Unused_H20000 = &H20000
    z_evActionMISC_Unused_H40000 = &H40000
    z_evActionMISC_Unused_H80000 = &H80000
    z_evActionMISC_Unused_H100000 = &H100000
    z_evActionMISC_Unused_H200000 = &H200000
    z_evActionMISC_Unused_H400000 = &H400000
    z_evActionMISC_Unused_H800000 = &H800000
    ' Names the callers use: the first three name members above; the flags take bits no member or placeholder holds.
    EditMode_ACT = EDIT_ACTION
    Configuring = EDIT_ACTION
    DisableOnExecute = DISABLED
    A_EditInUI_ACT = &H1000000
    Autosave = &H2000000
    DataIN = &H4000000
    DataOUT = &H8000000
    EnableNever_ACT = &H10000000
    FoldOut_ACT = &H20000000
    THEN_EVENT = &H40000000
    Repeat_Delay_Satisfied = &H80000000 ' the last free bit; callers only clear it
  End Enum

End Namespace
