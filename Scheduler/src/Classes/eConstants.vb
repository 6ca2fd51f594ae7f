' Shared numeric codes: device address limits, database save and delete requests, device list
' requests, global variable types, and device commands with their unit settings. Many members are
' aliases that hold another member's number, so comparisons go by value and an alias cannot be
' told apart from its base member.
Namespace Classes
<Serializable()> _
Public Enum Device_Constants As Integer
    ''' <summary>
    ''' FIRST_HC is the character code of "A", 65.
    ''' </summary>
    FIRST_HC = Asc("A")
    MAX_DEVICE_CODES = 999    'Max device codes as defined in state RS232 IO manual
    MAX_HOUSE_CODES = 26      'Default max number of used house codes
    dv_Letter_MAX = MAX_HOUSE_CODES
    dv_Unit_MAX = MAX_DEVICE_CODES
End Enum

<Serializable()> _
Public Enum DBDoWhat As Integer
    SaveEverything = 0
    SaveDevice = 1
    SaveDeviceStates = 2
    SaveEvents = 3
    SaveEventGroup = 4
    SaveEventGroups = 5
    SaveEventTypes = 6
    SaveCounter = 7
    SaveTimer = 8
    DeleteDevice = 9
    DeleteEvent = 10
    DeleteEventGroup = 11
    DeleteCounter = 12
    DeleteTimer = 13
    Vacuum = 14
    ' Names the JSON store uses: the aliases name members above; DBSaveItem to DBResetTimer take numbers no member holds.
    DBSaveEverything = SaveEverything
    DBUpdateDevices = SaveDevice
    DBUpdateEvents = SaveEvents
    DBUpdateEventGroup = SaveEventGroup
    DBUpdateCounters = SaveCounter
    DBUpdateTimers = SaveTimer
    DBDeleteItem = DeleteEvent
    DBDeleteEventGroup = DeleteEventGroup
    DBSaveItem = 15
    DBUpdateItem = 16
    DBdeleteAllItems = 17
    DBUpdateTimes = 18
    DBResetCounters = 19
    DBResetTimer = 20
    ''' <summary>
    ''' From here on each alias resolves to a base member, so Update and CreateNewEvent both equal
    ''' SaveEvents, 3.
    ''' </summary>
    kDevUpdate = SaveDevice
    eUpdate = SaveDevice
    DB_Update = SaveDevice
    DevicesFull = SaveDevice
    Update_Device_In_DB = SaveDevice
    DeleteRecord = DeleteDevice
    SaveEvent = SaveEvents
    EventSingle = SaveEvents
    EventsFull = SaveEvents
    add_modify = SaveEvents
    Update = SaveEvents
    Add_Item = SaveEvents
    DBUpdateORadd = SaveEvents
    CreateNewEvent = SaveEvents
    ConfiguredTemporaryEvent = SaveEvents
    EventGroupSingle = SaveEventGroup
    Update_Item = SaveEventGroup
    EventDelete = DeleteEvent
    delete = DeleteEvent
    Delete_Item = DeleteEvent
    DBDelete = DeleteEvent
    RemovedTemporaryEvents = DeleteEvent
    EventGroupDelete = DeleteEventGroup
    WRITETHISDB = SaveEverything
End Enum

'Constants used to perform action to the main device tables
Public Enum DeviceList_Request
    ''' <summary>
    ''' Unset members count on from 1: Add_Device 2, Delete_Device 3, Get_Enumerator_User 4.
    ''' </summary>
    Get_Enumerator = 1
    Add_Device
    Delete_Device
    Get_Enumerator_User
    z_Clear_Device_List = 99
    ALLDEVICES_DATA = Get_Enumerator
    All = Get_Enumerator
    AllDevices = Get_Enumerator
    DEVICES = Get_Enumerator
    GetDevices = Get_Enumerator
    Get_All_Devices = Get_Enumerator
    LIST_ALL = Get_Enumerator
    AddNewDevice = Add_Device
    NewDevice = Add_Device
    eCreateDevice = Add_Device
    kAdd = Add_Device
    RemoveDevice = Delete_Device
    ''' <summary>
    ''' DeleteAll equals 99; the three codes after it take 100 to 102.
    ''' </summary>
    DeleteAll = z_Clear_Device_List
    LDV_Complete_Refresh = 100
    LDV_Load_Phase_1 = 101
    Dev_Type_Subset_Request = 102
    Reporting_Devices = Get_Enumerator
    Voice_Allow = Get_Enumerator
End Enum

<Serializable()> _
Public Enum GlobalVariableTypes
    t_Unknown = 0   'Variant = 0
    t_Boolean = 1
    t_Date = 2
    t_Object = 3
    t_String = 4
    ''' <summary>
    ''' Numeric types start at 10, leaving 5 to 9 unused.
    ''' </summary>
    t_SByte = 10
    t_Byte = 11
    t_Short = 12
    t_UShort = 13
    t_Integer = 14
    t_UInteger = 15
    t_Long = 16
    t_ULong = 17
    t_Single = 18
    t_Double = 19
    t_Decimal = 20
End Enum

'Commands to the device interfaces
<Serializable()> _
Public Enum DEVICE_COMMAND
    ''' <summary>
    ''' No_Cmd and Stat_Unknown share 17, so a stored 17 reads as both.
    ''' </summary>
    No_Cmd = 17
    Stat_Unknown = 17
    UOn = 2
    UOff = 3
    UDim = 4
    ''' <summary>
    ''' Members after Any_Cmd (18) count on: Value_Set is 19, and so on through Value_Decrement at
    ''' 24.
    ''' </summary>
    Any_Cmd = 18
    Value_Set
    Value_Increment
    Set_On
    Set_Off
    Set_Any
    Value_Decrement
    ''' <summary>
    ''' z_HIGHEST_ENUM repeats 24, Value_Decrement's number and the largest command value.
    ''' </summary>
    z_HIGHEST_ENUM = 24
    INC = Value_Increment
    DEC = Value_Decrement
End Enum

<Serializable()> _
Public Enum DEVICE_COMMAND_SETTING As Integer
    ''' <summary>
    ''' NOT_SET is 0, the value of an unassigned field; the short names alias the four settings.
    ''' </summary>
    NOT_SET
    ABSOLUTE
    RELATIVE
    DEGREE
    PERCENT
    ABS = ABSOLUTE
    REL = RELATIVE
    UNIT_PCT = PERCENT
    UNIT_TEMP = DEGREE
End Enum

End Namespace
