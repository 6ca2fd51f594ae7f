// Stands in for the SDK's device enums HomeSeer.PluginSdk.Devices.EProperty / EMiscFlag / EPollResponse (members the callers name).
using System;

namespace HomeSeer.PluginSdk.Devices
{
    /// <summary>The properties of a device or feature, as keys of the change cache and of property look-ups.</summary>
    [Serializable]
    public enum EProperty
    {
        Invalid = 0,
        Address,
        AdditionalStatusData,
        AssociatedDevices,
        AssociatedDevices_New,
        AssociatedDevices_VSPair,
        Attention,
        ControlString,
        DeviceType,
        DisplayIndex,
        DisplayType,
        DisplayedStatus,
        FeaturePriority,
        Image,
        Interface,
        InterfaceInstance,
        LastChange,
        Last_Change = LastChange,
        Location,
        Location2,
        Misc,
        Name,
        PlugExtraData,
        Relationship,
        Status,
        StatusControls,
        StatusGraphics,
        StatusString,
        UserNote,
        UserRoles,
        Value,
        Version,
        VoiceCommand
    }

    /// <summary>Bits of a device's Misc flags.</summary>
    [Serializable]
    [Flags]
    public enum EMiscFlag : uint
    {
        None = 0
    }

    /// <summary>What a plug-in answers to a poll for a device's status.</summary>
    [Serializable]
    public enum EPollResponse
    {
        Unknown = 0,
        Ok = 1
    }
}
