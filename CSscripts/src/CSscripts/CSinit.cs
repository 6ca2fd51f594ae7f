/*
 * Static slots for the two host API objects that the script classes read when constructed.
 */
namespace CSscripts
{
    public static class CSinit
    {
        public static HomeSeerAPI.IHSApplication hsobject;
        public static HomeSeer.PluginSdk.IHsController hs4object;
    }
}
