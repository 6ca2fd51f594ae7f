Namespace Classes
<Serializable()> _
Public Enum Device_Constants As Integer
    ''' <summary>
    ''' Asc("A") is 65, so with MAX_HOUSE_CODES at 26 the house codes run from 65 to 90, "A" to "Z".
    ''' </summary>
    FIRST_HC = Asc("A")
    MAX_DEVICE_CODES = 999    'Max device codes as defined in state RS232 IO manual
    MAX_HOUSE_CODES = 26      'Default max number of used house codes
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
End Enum

'Constants used to perform action to the main device tables
Public Enum DeviceList_Request
    Get_Enumerator = 1
    Add_Device
    Delete_Device
    Get_Enumerator_User
    z_Clear_Device_List = 99
End Enum

<Serializable()> _
Public Enum GlobalVariableTypes
    t_Unknown = 0   'Variant = 0
    t_Boolean = 1
    t_Date = 2
    t_Object = 3
    t_String = 4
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
    ''' No_Cmd and Stat_Unknown share 17, so they compare equal and are interchangeable once stored.
    ''' </summary>
    No_Cmd = 17
    Stat_Unknown = 17
    UOn = 2
    UOff = 3
    UDim = 4
    Any_Cmd = 18
    Value_Set
    Value_Increment
    Set_On
    Set_Off
    Set_Any
    Value_Decrement
    ''' <summary>
    ''' The unnumbered members count up from Any_Cmd = 18, so Value_Decrement is 24 and equals this
    ''' value. A member added after it would be 25.
    ''' </summary>
    z_HIGHEST_ENUM = 24
End Enum

<Serializable()> _
Public Enum DEVICE_COMMAND_SETTING As Integer
    NOT_SET
    ABSOLUTE
    RELATIVE
    DEGREE
    PERCENT
End Enum

End Namespace
