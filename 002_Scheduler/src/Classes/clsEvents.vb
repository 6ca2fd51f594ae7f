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
  End Enum

End Namespace
