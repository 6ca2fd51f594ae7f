// Stands in for HomeSeerAPI.dll (the maker's legacy application API): members the web-server files of 004 call.
namespace HomeSeerAPI
{
    public partial class WebPageDesc
    {
        /// <summary>Kind of page a link registers, held in JUIPageType: 0 and 1 are the Jui settings and device-config pages, 2 a plug-in feature page (RegisterFeaturePage).</summary>
        public enum JuiType
        {
            UserInterfaceTab = 2,
            MenuPage = 3,
            DeviceUtilityPage = 4
        }
    }
}
