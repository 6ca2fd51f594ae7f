// Stands in for HomeSeerAPI.dll (the maker's legacy application API): members the events helper's 004 files call.
namespace HomeSeerAPI.DeviceTypeInfo_m
{
    public partial class DeviceTypeInfo
    {
        /// <summary>The API as text, e.g. "Plug In" (shown on the device utility page).</summary>
        public string Device_API_Description => Device_API.ToString().Replace("_", " ");

        /// <summary>The type as text: the energy type's name for the energy API, else its number.</summary>
        public string Device_Type_Description =>
            Device_API == eDeviceAPI.Energy && System.Enum.IsDefined(typeof(eDeviceType_Energy), Device_Type)
                ? ((eDeviceType_Energy)Device_Type).ToString().Replace("_", " ")
                : Device_Type.ToString();
    }
}
