// Stands in for the SDK's HomeSeer.PluginSdk.Devices NewDeviceData / NewFeatureData / EventUpdateReturnData: what a plug-in hands over to create devices and to update events.
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Events;

namespace HomeSeer.PluginSdk.Devices
{
    /// <summary>A device to create: its properties and one property set per feature.</summary>
    [Serializable]
    public class NewDeviceData
    {
        public Dictionary<EProperty, object> Device { get; set; } = new Dictionary<EProperty, object>();
        public List<Dictionary<EProperty, object>> FeatureData { get; set; } = new List<Dictionary<EProperty, object>>();
    }

    /// <summary>A feature to create for an existing device.</summary>
    [Serializable]
    public class NewFeatureData
    {
        public Dictionary<EProperty, object> Feature { get; set; } = new Dictionary<EProperty, object>();
    }

    /// <summary>What a plug-in returns after a trigger or action of an event was edited.</summary>
    [Serializable]
    public class EventUpdateReturnData
    {
        public string Result { get; set; } = "";
        public byte[] DataOut { get; set; }
        public TrigActInfo TrigActInfo { get; set; }
    }
}
