// Stands in for the SDK's control enums HomeSeer.PluginSdk.Devices.Controls.EControlType / EControlUse (members the callers name).
using System;

namespace HomeSeer.PluginSdk.Devices.Controls
{
    /// <summary>How a control is drawn. The numbers are those of the legacy API's control types, which callers cast to and from.</summary>
    [Serializable]
    public enum EControlType
    {
        Button = 5
    }

    /// <summary>What a control or status is for. The numbers are those of the legacy API's pair control uses, which callers cast to and from;
    /// uses above 1000 are status-only uses.</summary>
    [Serializable]
    public enum EControlUse
    {
        NotSet = 0,
        NotSpecified = NotSet,
        On = 1,
        Off = 2,
        Dim = 3,
        OnAlternate = 4,
        HeatSetPoint = 5,
        CoolSetPoint = 6,
        ThermModeOff = 7,
        ThermModeHeat = 8,
        ThermModeCool = 9,
        ThermModeAuto = 10,
        ThermFanAuto = 11,
        ThermFanOn = 12,
        ColorControl = 13,
        DimFan = 14,
        Volume = 15,
        Position = 16,
        ColorTemperature = 17,
        ThermostatCoolSetpointUp = 18,
        ThermostatCoolSetpointDown = 19,
        ThermostatHeatSetpointUp = 27,
        ThermostatHeatSetpointDown = 28
    }
}
