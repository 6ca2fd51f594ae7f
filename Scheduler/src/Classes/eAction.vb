Namespace Classes
  ''' <summary>
  ''' Type of action configured in an event
  ''' </summary>
  <Serializable()> _
  Public Enum ACTION_TYPE As Integer
    ACTION_DEVICE = 1
    ACTION_TIMER = 2
    ACTION_COUNTER = 3
    ACTION_PHONE = 4
    ACTION_SPEAK = 5
    ACTION_WAVE_FILE = 6
    ACTION_SEND_EMAIL = 7
    ACTION_WAIT = 8
    ACTION_RUN_EVENT = 9
    ACTION_SCRIPT = 10
    ACTION_EMAIL_COMMAND = 11
    ACTION_LAUNCH_APP = 12
    ACTION_GLOBAL_ACTIONS = 13
    ACTION_CANCEL_EVENT = 14
    ACTION_REMOVE_DELAYED_DV = 15
    ACTION_REMOVE_DELAYED_EV = 16
    ACTION_CHANGE_AUDIO = 17
    ACTION_RECORD_VIDEO = 18
    ''' <summary>
    ''' No member has 19 through 27.
    ''' </summary>
    ACTION_END_EVENT = 28
    ACTION_NOTIFICATION = 29
    ACTION_PLUGIN = 99
    control_device = ACTION_DEVICE
    device = ACTION_DEVICE
    DEVICE_ACTION = ACTION_DEVICE
    timer = ACTION_TIMER
    TIMER_ACTION = ACTION_TIMER
    counter = ACTION_COUNTER
    COUNTER_ACTION = ACTION_COUNTER
    PHONE_CALL = ACTION_PHONE
    speak_it = ACTION_SPEAK
    speak = ACTION_SPEAK
    SPEAK_ACTION = ACTION_SPEAK
    wave_file = ACTION_WAVE_FILE
    wav = ACTION_WAVE_FILE
    PLAY_AUDIO_FILE = ACTION_WAVE_FILE
    send_email = ACTION_SEND_EMAIL
    wait = ACTION_WAIT
    WAIT_ACTION = ACTION_WAIT
    run_event = ACTION_RUN_EVENT
    run_script = ACTION_SCRIPT
    Script = ACTION_SCRIPT
    ExecuteScript = ACTION_SCRIPT
    EXECUTEPROG = ACTION_SCRIPT
    eMail_Command = ACTION_EMAIL_COMMAND
    REMOTE_CONTROL = ACTION_EMAIL_COMMAND
    launch_app = ACTION_LAUNCH_APP
    global_action = ACTION_GLOBAL_ACTIONS
    GlobalAction = ACTION_GLOBAL_ACTIONS
    action_globalaction = ACTION_GLOBAL_ACTIONS
    eTagGlobal = ACTION_GLOBAL_ACTIONS
    cancel_event = ACTION_CANCEL_EVENT
    event_control = ACTION_CANCEL_EVENT
    Remove_Delayed_Device = ACTION_REMOVE_DELAYED_DV
    delete_device = ACTION_REMOVE_DELAYED_DV
    Remove_Delayed_Event = ACTION_REMOVE_DELAYED_EV
    REMOVE_EVENT = ACTION_REMOVE_DELAYED_EV
    change_audio = ACTION_CHANGE_AUDIO
    Sound_Volume_Change_Master = ACTION_CHANGE_AUDIO
    CHANGE_AUDIO_SETTING = ACTION_CHANGE_AUDIO
    RecordVideo = ACTION_RECORD_VIDEO
    RECORD_VIDEO = ACTION_RECORD_VIDEO
    action_endevent = ACTION_END_EVENT
    Push_Notification = ACTION_NOTIFICATION
    SEND_NOTIFICATION = ACTION_NOTIFICATION
    PlugIn = ACTION_PLUGIN
    PLUGIN_ACT = ACTION_PLUGIN
    PLUGIN_ACTION = ACTION_PLUGIN
    Plug_In_ = ACTION_PLUGIN
    fromPlugin = ACTION_PLUGIN
    ' Types the callers name that this program has no action for: numbers no member holds.
    if_then_else = 100
    AUDIO_RECORD = 101
    DMX = 102
    HTTP_URL = 103
    IR = 104
    LOG_EVENT = 105
    SET_VOLUME = 106
    WOL = 107
    CONTROL_MEDIA_DEVICE = 108
    ADVANCED_REPEAT = 109
    DEVICE_LASTCHANGE_DURATION = 110
    SET_INSTEON_SCENE = 111
    BROADCAST = 112
    ENABLE_EVENT = 113
    DISABLE_EVENT = 114
    RUN_EVENT_ACTIONS_ONLY = 115
    RUN_EVENT_TRIGGERS_ONLY = 116
    TRIGGER = 117
    REMOTE_REPLY = 118
    TILE_CONTROL = 119
    IFTHEN_TEST = if_then_else
  End Enum

  ''' <summary>
  ''' Miscelaneous constants used for every action
  ''' </summary>
  <Serializable()> _
  Public Enum PHONE_ACTION_VALUES As Integer
    ''' <summary>
    ''' Counts from 0: NO_ACTION 0 through RING_INTERNAL_PHONES 4.
    ''' </summary>
    NO_ACTION
    SET_RINGS_TO_ANSWER
    SET_DEFAULT_GREETING
    DIAL_NUMBER
    RING_INTERNAL_PHONES
  End Enum

  ''' <summary>
  ''' Values for rest of bytes for action phone
  ''' </summary>
  <Serializable()> _
  Public Enum PH_ACTION As Integer
    ''' <summary>
    ''' Every value from 1 to 14 fits in the single ID byte that each layout below begins with.
    ''' </summary>
    RINGS_E = 1         '1 byte ID +Rings + '\0' + '\0'
    RINGS = 2           '1 byte ID +Rings '\0'!
    RINGS_LINE = 3      '1 byte ID + Line +Rings + '\0' + '\0'
    GREETING_E = 4      '1 byte ID +Greeting + '\0' +  '\0'
    GREETING = 5        '1 bytes ID +Greeting + '\0'!
    DIAL_E = 6          '1 byte ID_ + « + Dial_Number + '\0'  + '\0'
    DIAL = 7            '1 byte ID_ + « + Dial_Number + '\0'
    SPEAK = 8           '1 byte ID_ + « + Speak_String + '\0'
    DIAL_LINE = 9       '1 byte ID + Line + «+ Dial_Number + '\0'
    RING_E = 10         '1 byte ID + Ext. + '\0' + '\0'
    '11 byte ID + Rings + '\0'
    RING_MAX_TIME = 11
    'Speak string
    RING_SPEAK = 12
    'Turn on the internal phones
    RING_ON = 13
    'Turn off the internal phones
    RING_OFF = 14
  End Enum

  Public Enum Reminder_Type As Integer
    ''' <summary>
    ''' Starts at 1, so an unset value of 0 names no reminder type.
    ''' </summary>
    Speaker = 1
    Email = 2
    Phone = 3
    audio = Speaker
  End Enum
End Namespace
