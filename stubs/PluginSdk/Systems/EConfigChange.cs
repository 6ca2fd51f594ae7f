// Stands in for the SDK's HomeSeer.PluginSdk.Systems EConfigChangeTarget / EConfigChangeAction: what part of the configuration changed, and how (members the callers name).
using System;

namespace HomeSeer.PluginSdk.Systems
{
    [Serializable]
    public enum EConfigChangeTarget
    {
        Device = 0,
        Devices = Device,
        Event = 1,
        kEvent = Event,
        Group = 2,
        ConditionalEvent = 3
    }

    [Serializable]
    public enum EConfigChangeAction
    {
        Unknown = 0,
        Added = 1,
        Create = Added,
        Deleted = 2,
        Delete = Deleted,
        Changed = 3,
        Change = Changed,
        Modified = Changed,
        Edit = Changed,
        Renamed = 4,
        kAction = 5
    }
}
