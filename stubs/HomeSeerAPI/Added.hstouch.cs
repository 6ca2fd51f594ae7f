// Stands in for HomeSeerAPI.dll (the maker's legacy application API): members the touch-server (HSPI_HSTOUCH) files call.
namespace HomeSeerAPI.Enums
{
    /// <summary>What a plug-in reports from Capabilities(); the value is the plug-in capability bit for general IO.</summary>
    public enum eCapabilities { CA_IO = 4 }
}
