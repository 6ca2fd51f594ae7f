// Stands in for the SDK's HomeSeer.PluginSdk.Devices.Identification: TypeInfo and the type enums (members the callers name).
using System;

namespace HomeSeer.PluginSdk.Devices.Identification
{
    /// <summary>What kind of device or feature something is: the API it belongs to, its type and subtype.</summary>
    [Serializable]
    public class TypeInfo
    {
        public EApiType ApiType { get; set; } = EApiType.NotSpecified;
        public int Type { get; set; }
        public int SubType { get; set; }
        public string SubTypeDescription { get; set; } = "";
        public string Summary { get; set; } = "";
    }

    /// <summary>The numbers below 512 are those of the legacy API's device APIs, which callers cast to and from.</summary>
    [Serializable]
    public enum EApiType
    {
        NotSpecified = 0,
        Plug_In = 4,
        Generic = 256,
        Device = 512,
        Feature = 1024
    }

    /// <summary>Where a device stands in its family: a device owning features, or a feature of one device.</summary>
    [Serializable]
    public enum ERelationship
    {
        NotSet = 0,
        Device = 2,
        Feature = 4
    }

    /// <summary>The Type of a Generic-API device.</summary>
    [Serializable]
    public enum EDeviceType
    {
        Generic = 0
    }

    /// <summary>A feature's Type. The thermostat numbers are those HSTServer's readers (HSTServer.ThermostatInfo) test: 17 control, 16 status.</summary>
    [Serializable]
    public enum EFeatureType
    {
        Generic = 0,
        Energy = 1,
        Media = 2,
        ThermostatControl = 17,
        ThermostatStatus = 16,
        Thermostat = ThermostatControl, // HSTServer.ThermostatCommands' thermostatcommand looks up control subtypes under it
        ThermModeControl = ThermostatControl,
        ThermModeStatus = ThermostatStatus
    }

    /// <summary>SubType of a thermostat control feature, as HSTServer.ThermostatInfo reads them (GetHeatSet 1 ... GetHoldMode 15).</summary>
    [Serializable]
    public enum EThermostatControlFeatureSubType
    {
        HeatingSetpoint = 1,
        CoolingSetpoint = 2,
        Mode = 3,
        FanMode = 4,
        SetpointAuto = 10, // GetHeatAutoChangeOverSet
        HoldMode = 15,
        SetpointHeat = HeatingSetpoint,
        SetpointCool = CoolingSetpoint,
        Set = Mode // Global_UtilsVALBEDEX.DeviceStatus looks up the mode control under it
    }

    /// <summary>SubType of a thermostat status feature, as HSTServer.ThermostatInfo reads them: 0 temperature (GetTemp), 6 operating mode, 7 fan.</summary>
    [Serializable]
    public enum EThermostatStatusFeatureSubType
    {
        Mode = 6,
        CurrentFanStatus = 7
    }

    [Serializable]
    public enum EMediaFeatureSubType
    {
        Generic = 0
    }

    [Serializable]
    public enum EEnergyFeatureSubType
    {
        Generic = 0,
        Watts = 1
    }

    /// <summary>Plug-in device types that old devices of other APIs are mapped to.</summary>
    [Serializable]
    public enum EPluginApiType
    {
        GeneralIO = 1,
        SMS = 2,
        Visonic = 3,
        X10 = 4
    }

    [Serializable]
    public enum EGeneralIOType
    {
        InputBoolean = 1,
        InputString = 2,
        InputRange = 3,
        Relay = 4,
        OutputBoolean = 5
    }

    [Serializable]
    public enum EVisonicType
    {
        Smoke = 1,
        Motion = 2,
        Tamper = 3,
        MiniDoor = 4,
        Fob = 5,
        Remote = 6,
        Siren = 7,
        TempAlert = 8
    }

    [Serializable]
    public enum EVisonicTemperatureType
    {
        ExternalPanel = 1,
        MotionCurrent = 2,
        MotionMinimum = 3,
        MotionMaximum = 4,
        ExternalWireless = 5,
        WirelessCurrent = 6,
        WirelessMinimum = 7,
        WirelessMaximum = 8,
        PanelCurrent = 9
    }
}
