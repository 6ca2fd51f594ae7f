// Stands in for the SDK's HomeSeer.PluginSdk.Logging.ELogType: the kind of a log entry; callers write its member name as the entry's type.
using System;

namespace HomeSeer.PluginSdk.Logging
{
    [Serializable]
    public enum ELogType
    {
        Error = 1,
        Warning = 2,
        Info = 3,
        Debug = 4,
        Trace = 5,
        ExceptionError = 6
    }
}
