// Stands in for the SDK's HomeSeer.PluginSdk.Constants: HSEvent, enumEnergyDevice and editions. The numbers are those of the legacy API's enums, which callers cast to and from.
using System;

namespace HomeSeer.PluginSdk.Constants
{
    /// <summary>Kinds of system event a plug-in can ask to be called back on.</summary>
    [Serializable]
    public enum HSEvent
    {
        VALUE_CHANGE = 1024, GENERIC = 0x8000
    }

    /// <summary>What an energy device does (numbers of the legacy API).</summary>
    [Serializable]
    public enum enumEnergyDevice
    {
    }

    /// <summary>Edition of the server (numbers of the legacy API).</summary>
    [Serializable]
    public enum editions
    {
    }
}
