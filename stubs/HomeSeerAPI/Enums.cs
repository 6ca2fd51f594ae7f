// Stands in for the enumerations of the maker's legacy application API (HomeSeerAPI.dll): HomeSeerAPI.Enums and the root enums.
using System;

namespace HomeSeerAPI.Enums
{
    // Numeric values of CAPIControlType must equal HomeSeer.PluginSdk.Devices.Controls.EControlType's: ObbeRio casts between them.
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
        // The event numbers SyvoNia's Global_Utils senders raise (each puts its number in Parms(0); config change puts 32).
        LOG = 2, AUDIO = 8, CONFIG_CHANGE = 32, STRING_CHANGE = 64, SPEAKER_CONNECT = 128, BACKUP = 512,
        VALUE_CHANGE = 1024, VALUE_SET = 2048, VOICE_REC = 4096, SETUP_CHANGE = 8192, RUN_SCRIPT_SPECIAL = 16384, GENERIC = 0x8000
    }

    [Serializable]
    public enum REGISTRATION_MODES
    {
        REG_UNREGISTERED = 1, REG_TRIAL = 2, REG_REGISTERED = 3, REG_READ_FROM_PLUGIN = 4, REG_UNREG = REG_UNREGISTERED,
        REG_READY_TO_REGISTER = 6, full_reg = 7, jo_reg = 8, Off = 9, TRIAL = REG_TRIAL, REGISTERED = REG_REGISTERED,
        STANDARD = 13, Lifetime = 14, LICENSED_5_0 = 15, FREE = 16,
        // The names the callers use for one state (the licence store returns REG_*) share its value.
        REGISTRATION_MODE_REQUIRE_LICENSE = REG_READY_TO_REGISTER, REGISTRATION_MODE_SINGLE = REG_REGISTERED, REGISTRATION_MODE_TRIAL = REG_TRIAL,
        REGISTRATION_MODE_UNLICENSED = REG_UNREGISTERED, UNREGISTERED = REG_UNREGISTERED,
        // clsRegister.GetRegistrationStatus reports an expired trial, and a licensed plug-in whose trial is over, as
        // REG_UNREGISTERED: SC_Main's startup-script and start checks and the plug-in page's enable read them under these names.
        UNREGISTERED_EXPIRED = REG_UNREGISTERED, DISABLED_NOLICENSE = REG_UNREGISTERED
    }

    // Bit flags kept in a device's MISC word. The bits are those the callers test, set and post by number: Scheduler
    // CAPICode (256 lists controls, 16 blocks them, 262144 drops the image, 524288 the status text), Device_Code (16),
    // DeviceUtilityPageBuilder.DeviceConfig's check boxes, Web_UI_BootstrapDefault.BulkEdit's bulk edits and .DevpropPost's device page (8, 32, 128,
    // 512, 1024, 4096, 8192, 1048576, 2097152, 4194304 Google, 8388608 Alexa), clsVR.Microphone/.DeviceRules (512, 1024). 2048 (ConnectionInfo)
    // and 16384 (DeviceExtensions, Attention) have no name; the names no caller gives a number take bits none uses.
    [Flags, Serializable]
    public enum dvMISC
    {
        NO_LOG = 0x8, STATUS_ONLY = 0x10, HIDDEN = 0x20, INCLUDE_POWERFAIL = 0x80, PFAIL = INCLUDE_POWERFAIL,
        // every new device gets SHOW_VALUES (DeviceClass.New); Scheduler and SyvoNia CAPIGetAllControls list controls on this bit
        SHOW_VALUES = 0x100, SHOW_CONTROL = SHOW_VALUES,
        AUTO_VOICE_COMMAND = 0x200, VOICE_CONTROL = AUTO_VOICE_COMMAND, VOICE_COMMAND_CONFIRM = 0x400,
        SET_DOES_NOT_CHANGE_LAST_CHANGE = 0x1000, IS_LIGHT = 0x2000,
        // SyvoNia CAPICode drops the image on SHOW_NO_IMAGE where Scheduler CAPICode and Status drop it on 262144 / NO_GRAPHICS_DISPLAY
        NO_GRAPHICS_DISPLAY = 0x40000, NO_STATUS_GRAPHICS = NO_GRAPHICS_DISPLAY, NO_GD = NO_GRAPHICS_DISPLAY, SHOW_NO_IMAGE = NO_GRAPHICS_DISPLAY,
        NO_STATUS_DISPLAY = 0x80000, CONTROL_POPUP = 0x100000, POPUP = CONTROL_POPUP, HIDE_IN_MOBILE = 0x200000,
        GOOGLE = 0x400000, ECHOSH = 0x800000,
        NO_CONTROL_POPUP = 0x1, SHOW_IN_MAIN = 0x2, NO_EDIT = 0x4, AUDIO = 0x40, NO_TRIGGER = 0x8000, HTML_CONTROL_DEVICE = 0x10000,
        STATUS_GRAPHICS_PAIRS_HIDDEN = 0x20000, DONT_LOG_HISTORY = 0x1000000, BATTERY_OPERATED = 0x2000000, ECHODISCOVERABLE = 0x4000000
    }

    [Serializable]
    public enum eRelationship { Not_Set = 0, Indeterminate = 1, Parent_Root = 2, Standalone = 3, Child = 4, Feature = Child }

    [Serializable]
    public enum eWebPermission { Guest = 1, Normal_User = 2, Admin = 4 }

    // hsapplication.GetHSEdition hands on clsRegister.editions by number, so the numbers and names are clsRegister's.
    // Numeric values must equal HomeSeer.PluginSdk.Constants.editions': ObbeRio casts between them.
    [Serializable]
    public enum editions
    {
        HS4STANDARD = 8, HS4PRO = 9, HS4ZEES2_PIHUB = 10, EMEDIACENTER = 11, Standard = HS4STANDARD, ESTANDARD = HS4STANDARD,
        EPROFESSIONAL = HS4PRO, PROFESSIONAL_STD = HS4STANDARD, EXPRESSPLUS_STD = HS4ZEES2_PIHUB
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
        Image, ImageLarge, Image_Large = ImageLarge,
        Interface, InterfaceName, // each its own: hsapplication.DeviceProperties' DeviceProperty_String sets the interface under both
        InterfaceInstance,
        Interface_Instance = InterfaceInstance, Last_Change, LinkedDevice, Linked_Device = LinkedDevice, Location, Location2,
        MISC_Clear, Misc_Clear = MISC_Clear, MISC_Set, Misc_Set = MISC_Set, Name, OLD_Values, Old_Values = OLD_Values,
        PlugExtraData, RealDeviceType_AsString, Ref, Relationship, ScaleText, Scale_Text = ScaleText, ScriptFile,
        ScriptName = ScriptFile, ScriptFunc, ScriptFunction = ScriptFunc, Status, StatusGraphics, Status_Support,
        StringSelected, UserAccess, User_Access = UserAccess, UserData1, UserNote, User_Note = UserNote, VoiceCommand
    }

    /// <summary>What started a script run; passed as TriggerRunScript's line/context number (Web_UI_BootstrapDefault.ToolPosts "run_script_command").</summary>
    public enum eTriggerType
    {
        OtherTrigger = 0
    }

    /// <summary>What changed on a script device; passed to its script as the second parameter (Exec.vb).</summary>
    [Serializable]
    public enum DeviceScriptChange { DevValue = 1, DevString = 2, Both = 3 }

    /// <summary>What a plug-in reports from Capabilities(); the value is the plug-in capability bit for general IO.</summary>
    public enum eCapabilities { CA_IO = 4 }

    /// <summary>
    /// A thermostat feature's Device_Type (clsJSON). The numbers are those of the SDK feature types the same features
    /// carry (ToModernType keeps Type/SubType; HSTServer reads 17 as thermostat control, 16 as thermostat status).
    /// </summary>
    public enum eDeviceType
    {
        Thermostat = 17,
        Mode = 16
    }

    public static class eDeviceSubtype
    {
        /// <summary>Device_SubType of a thermostat control feature, as HSTServer.GetHeatSet / GetCoolSet read it: heat 1, cool 2.</summary>
        public enum Thermostat
        {
            Heat_Set_Point = 1,
            Cool_Set_Point = 2
        }
    }
}

namespace HomeSeerAPI
{
    [Serializable]
    public enum ePairStatusControl { Status = 1, Control = 2, Both = 3 }

    // Numeric values must equal HomeSeer.PluginSdk.Devices.Controls.EControlUse's: ObbeRio casts between them.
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
