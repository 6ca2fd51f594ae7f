// Stands in for HomeSeerAPI.DeviceTypeInfo_m of the maker's legacy application API (HomeSeerAPI.dll): a legacy device's type.
using System;

namespace HomeSeerAPI.DeviceTypeInfo_m
{
    /// <summary>Which API a device belongs to, its type and subtype within that API.</summary>
    [Serializable]
    public partial class DeviceTypeInfo
    {
        [Serializable]
        public enum eDeviceAPI
        {
            No_API = 0, Plug_In = 4, Thermostat = 16, Media = 32, Security = 8, SourceSwitch = 64, Script = 128, Energy = 256,
            U10 = 1, X10 = 2, Z_Wave = 3, IP_XML = 5, Visonic = 6, Y10 = 7, Jpb = 9
        }

        [Serializable]
        public enum eDeviceType_Energy
        {
            Energy_Monitor = 1, Rainforest_Eagle = 2, Sense_Energy_Device = 3, Sense_Energy_Clone = 4
        }

        public eDeviceAPI Device_API { get; set; } = eDeviceAPI.No_API;
        public int Device_Type { get; set; }
        public int Device_SubType { get; set; }
        public string Device_SubType_Description { get; set; } = "";

        /// <summary>The API as text, e.g. "Plug In" (shown on the device utility page).</summary>
        public string Device_API_Description => Device_API.ToString().Replace("_", " ");

        /// <summary>The type as text: the energy type's name for the energy API, else its number.</summary>
        public string Device_Type_Description =>
            Device_API == eDeviceAPI.Energy && Enum.IsDefined(typeof(eDeviceType_Energy), Device_Type)
                ? ((eDeviceType_Energy)Device_Type).ToString().Replace("_", " ")
                : Device_Type.ToString();

        /// <summary>The API name, type and subtype as text, e.g. "Plug_In 0 0".</summary>
        public override string ToString()
        {
            return Device_API.ToString() + " " + Device_Type.ToString() + " " + Device_SubType.ToString()
                + (string.IsNullOrEmpty(Device_SubType_Description) ? "" : " " + Device_SubType_Description);
        }
    }
}
