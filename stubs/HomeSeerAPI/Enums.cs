// Stands in for the enumerations of the maker's legacy application API (HomeSeerAPI.dll): HomeSeerAPI.Enums and the root enums.
using System;

namespace HomeSeerAPI.Enums
{
    // Numeric values of CAPIControlType must equal HomeSeer.PluginSdk.Devices.Controls.EControlType's: 001 casts between them.
    [Serializable]
    public enum CAPIControlType
    {
        Not_Specified = 1, Values = 2, Single_Text_from_List = 3, List_Text_from_List = 4, Button = 5, ValuesRange = 6,
        ValuesRangeSlider = 7, TextList = 8, TextBox_Number = 9, TextBox_String = 10, Radio_Option = 11, Button_Script = 12,
        Color_Picker = 13, ColorPicker = Color_Picker
    }

    [Serializable]
    public enum RecurringTriggerTypes { tstRecurring = 1, EveryHourRefTop = 2, OncePerHourStartingAt = 3 }

    public enum ConfigDevicePostReturn { DoneAndSave = 1, DoneAndCancel = 2, DoneAndCancelAndStay = 3, CallbackOnce = 4, CallbackTimer = 5, Other = 6 }

    [Serializable]
    public enum HSEvent
    {
        // The event numbers 004's Global_Utils senders raise (each puts its number in Parms(0); config change puts 32).
        LOG = 2, AUDIO = 8, CONFIG_CHANGE = 32, STRING_CHANGE = 64, SPEAKER_CONNECT = 128, BACKUP = 512,
        VALUE_CHANGE = 1024, VALUE_SET = 2048, VOICE_REC = 4096, SETUP_CHANGE = 8192, RUN_SCRIPT_SPECIAL = 16384, GENERIC = 0x8000
    }

    [Serializable]
    public enum REGISTRATION_MODES
    {
        REG_UNREGISTERED = 1, REG_TRIAL = 2, REG_REGISTERED = 3, REG_READ_FROM_PLUGIN = 4, REG_UNREG = REG_UNREGISTERED,
        REG_READY_TO_REGISTER = 6, full_reg = 7, jo_reg = 8, Off = 9, TRIAL = REG_TRIAL, REGISTERED = REG_REGISTERED, UNREGISTERED_EXPIRED = 12,
        STANDARD = 13, Lifetime = 14, LICENSED_5_0 = 15, FREE = 16, DISABLED_NOLICENSE = 17,
        // The names the callers use for one state (the licence store returns REG_*) share its value.
        REGISTRATION_MODE_REQUIRE_LICENSE = REG_READY_TO_REGISTER, REGISTRATION_MODE_SINGLE = REG_REGISTERED, REGISTRATION_MODE_TRIAL = REG_TRIAL,
        REGISTRATION_MODE_UNLICENSED = REG_UNREGISTERED, UNREGISTERED = REG_UNREGISTERED
    }

    // Bit flags kept in a device's MISC word.
    [Flags, Serializable]
    public enum dvMISC
    {
        NO_LOG = 0x1, STATUS_ONLY = 0x2, HIDDEN = 0x4, NO_STATUS_DISPLAY = 0x8, INCLUDE_POWERFAIL = 0x10, PFAIL = INCLUDE_POWERFAIL,
        SHOW_VALUES = 0x20, AUTO_VOICE_COMMAND = 0x40, VOICE_CONTROL = AUTO_VOICE_COMMAND, VOICE_COMMAND_CONFIRM = 0x80,
        NO_GRAPHICS_DISPLAY = 0x100, NO_STATUS_GRAPHICS = NO_GRAPHICS_DISPLAY, SET_DOES_NOT_CHANGE_LAST_CHANGE = 0x200,
        IS_LIGHT = 0x400, CONTROL_POPUP = 0x800, POPUP = CONTROL_POPUP, NO_CONTROL_POPUP = 0x1000, HIDE_IN_MOBILE = 0x2000,
        SHOW_IN_MAIN = 0x4000, NO_EDIT = 0x8000, NO_TRIGGER = 0x10000, NO_GD = 0x20000, AUDIO = 0x40000,
        HTML_CONTROL_DEVICE = 0x80000, STATUS_GRAPHICS_PAIRS_HIDDEN = 0x100000, SHOW_CONTROL = SHOW_VALUES, // one flag: new devices get SHOW_VALUES, CAPI lists controls on SHOW_CONTROL
        SHOW_NO_IMAGE = 0x400000, DONT_LOG_HISTORY = 0x800000, BATTERY_OPERATED = 0x1000000, ECHODISCOVERABLE = 0x2000000,
        ECHOSH = 0x4000000, GOOGLE = 0x8000000
    }

    [Serializable]
    public enum eRelationship { Not_Set = 0, Indeterminate = 1, Parent_Root = 2, Standalone = 3, Child = 4, Feature = Child }

    [Serializable]
    public enum eWebPermission { Guest = 1, Normal_User = 2, Admin = 4 }

    // Numeric values must equal HomeSeer.PluginSdk.Constants.editions': 001 casts between them.
    [Serializable]
    public enum editions
    {
        Standard = 0, ESTANDARD = 1, EPROFESSIONAL = 2, EMEDIACENTER = 3, PROFESSIONAL_STD = 4, EXPRESSPLUS_STD = 5,
        HS4STANDARD = 6, HS4PRO = 7, HS4ZEES2_PIHUB = 8
    }

    [Serializable]
    public enum enumVCMDType { Both = 0, Local = 1, Phone = 2 }

    [Serializable]
    public enum eBackupChangeEvent { start = 1, stop = 2 }

    [Serializable]
    public enum eDeviceProperty
    {
        AdditionalDisplayData, Address, AssociatedDevices_Add, AssociatedDevices_ClearAll, AssociatedDevices_Remove, Attention,
        Attention_Location, Buttons, CanDim, Can_Dim = CanDim, Code, DeviceType, Device_Type = DeviceType, Device_Type_String,
        Image, ImageLarge, Image_Large = ImageLarge, Interface, InterfaceName = Interface, InterfaceInstance,
        Interface_Instance = InterfaceInstance, Last_Change, LinkedDevice, Linked_Device = LinkedDevice, Location, Location2,
        MISC_Clear, Misc_Clear = MISC_Clear, MISC_Set, Misc_Set = MISC_Set, Name, OLD_Values, Old_Values = OLD_Values,
        PlugExtraData, RealDeviceType_AsString, Ref, Relationship, ScaleText, Scale_Text = ScaleText, ScriptFile,
        ScriptName = ScriptFile, ScriptFunc, ScriptFunction = ScriptFunc, Status, StatusGraphics, Status_Support,
        StringSelected, UserAccess, User_Access = UserAccess, UserData1, UserNote, User_Note = UserNote, VoiceCommand
    }
}

namespace HomeSeerAPI
{
    [Serializable]
    public enum ePairStatusControl { Status = 1, Control = 2, Both = 3 }

    // Numeric values must equal HomeSeer.PluginSdk.Devices.Controls.EControlUse's: 001 casts between them.
    [Serializable]
    public enum ePairControlUse
    {
        Not_Specified = 0, _Not_Specified = Not_Specified, _On = 1, _Off = 2, _Dim = 3, Dim = _Dim, _On_Alternate = 4,
        On_Alternate = _On_Alternate, _HeatSetPoint = 5, Heat_Setpoint = _HeatSetPoint, _CoolSetPoint = 6,
        Cool_Setpoint = _CoolSetPoint, _ThermModeOff = 7, Thermostat_Energy_Off = _ThermModeOff, _ThermModeHeat = 8,
        Thermostat_Energy_Heat = _ThermModeHeat, _ThermModeCool = 9, Thermostat_Energy_Cool = _ThermModeCool,
        _ThermModeAuto = 10, Thermostat_Energy_Auto = _ThermModeAuto, _ThermFanAuto = 11, Fan_Auto = _ThermFanAuto,
        _ThermFanOn = 12, Fan_On = _ThermFanOn, ColorControl = 13, Door_Lock = 20, Door_Unlock = 21, Fan = 22,
        MotionActive = 23, MotionInActive = 24, Contact_Active = 25, Contact_InActive = 26
    }

    [Serializable]
    public enum ePairCommand
    {
        No_Cmd = 0, Single_On = 1, Single_Off = 2, Single_Dim = 3, Repeating_On = 4, Repeating_Off = 5, Repeating_Any_Command = 6,
        Any_Command = 7, Value_Set = 8, Value_Increment = 9, Value_Decrement = 10
    }

    [Serializable]
    public enum CD_DAY_EvenOdd { Even = 0, Odd = 1 }

    [Serializable]
    public enum CD_DAY_IS_TYPE { First = 1, Second = 2, Third = 3, Fourth = 4, Last = 5 }

    [Serializable]
    public enum eOSType { Windows = 0, Linux = 1 }

    [Serializable]
    public enum eVolumeDirection { Both = 0, volume_up = 1, volume_down = 2, volume_absolute = 3 }

    [Serializable]
    public enum mute_modes { eUnMuted = 0, unmuted = eUnMuted, eMuted = 1, muted = eMuted }

    [Serializable]
    public enum repeat_modes { eNoRepeat = 0, eRepeatOne = 1, eRepeatAll = 2 }

    [Serializable]
    public enum shuffle_modes { eUnShuffled = 0, eShuffled = 1 }

    [Serializable]
    public enum player_state_values { playing = 1, stopped = 2, paused = 3, forwarding = 4, rewinding = 5 }

    [Serializable]
    public enum eLib_Media_Type { eMedia_Track = 0, eMedia_Video = 1, eMedia_Other = 2 }

    [Serializable]
    public enum eQRDataType { Track_Name = 1, Artist = 2, Album = 3, Genre = 4, Playlist = 5 }

    [Serializable]
    public enum media_operation_values
    {
        MEDIAFILE = 1, MEDIASPECIFIC = 2, MEDIA_OP_STOP = 3, MEDIA_OP_PAUSE = 4, MEDIA_OP_UNPAUSE = 5, MEDIA_OP_MUTE = 6,
        MEDIA_OP_UNMUTE = 7, MEDIA_OP_SET_VOL = 8, MEDIA_OP_GET_VOL = 9, MEDIA_OP_isPLAYING = 10, MEDIA_OP_getLASTMEDIA = 11,
        CLEAR_MEDIA_LIST = 12
    }

    [Serializable]
    public enum speak_type_values
    {
        st_speak = 1, Speak = st_speak, st_playwavefile = 2, Wave = st_playwavefile, st_sendmessage = 3, Message = st_sendmessage,
        st_speakdev = st_speak
    }

    [Serializable]
    public enum speak_error_values { se_ok = 0, OK = se_ok, se_muted = 1, speech_error = 2, Invalid_Host_Name = 3 }
}
