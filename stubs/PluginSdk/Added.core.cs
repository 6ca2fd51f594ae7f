// Stands in for the SDK's HomeSeer.PluginSdk (PluginSdk.dll): members the core helper's 004 files call.
namespace HomeSeer.PluginSdk
{
    public partial interface IPlugin
    {
        /// <summary>True when the plug-in has settings pages (clshspi adds its "Settings" link).</summary>
        bool HasSettings { get; }
    }
}
