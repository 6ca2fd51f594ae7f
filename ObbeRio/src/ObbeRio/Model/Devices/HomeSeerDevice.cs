using System;
using Newtonsoft.Json;

namespace ObbeRio.Model.Devices
{
    /// <summary>
    /// A device as the server reports it. HsDevice adds the roles and controls worked out from it.
    /// </summary>
    [JsonObject]
    public class HomeSeerDevice
    {
        public string Ref { get; set; }

        public string name { get; set; }

        [JsonIgnore]
        public string Name => name;

        public string Location { get; set; }

        public string Location2 { get; set; }

        public double Value { get; set; }

        public string Status { get; set; }

        public DateTime LastChange { get; set; }

        public bool HideFromView { get; set; }

        public string DeviceImage { get; set; }

        public string UserNote { get; set; }

        public string StatusImage { get; set; }

        public uint Misc { get; set; }

        public int DeviceType { get; set; }

        public string DeviceTypeString { get; set; }

        /// <summary>
        /// The three parts of the device type: kind, type and sub type.
        /// </summary>
        public int Type1 { get; set; }

        public int Type2 { get; set; }

        public int Type3 { get; set; }

        public string InterfaceName { get; set; }

        public string VoiceFriendlyName { get; set; }

        public EDeviceRelationship Relationship { get; set; }

        /// <summary>
        /// Refs of the associated devices; for a child the first is its parent.
        /// </summary>
        public string[] AssociatedDevices { get; set; } = new string[0];

        public bool HasStatusPairs { get; set; }

        [JsonConstructor]
        public HomeSeerDevice()
        {
        }

        public HomeSeerDevice(HomeSeerDevice device)
        {
            Ref = device.Ref;
            name = device.name;
            Location = device.Location;
            Location2 = device.Location2;
            Value = device.Value;
            Status = device.Status;
            LastChange = device.LastChange;
            HideFromView = device.HideFromView;
            DeviceImage = device.DeviceImage;
            UserNote = device.UserNote;
            StatusImage = device.StatusImage;
            Misc = device.Misc;
            DeviceType = device.DeviceType;
            DeviceTypeString = device.DeviceTypeString;
            Type1 = device.Type1;
            Type2 = device.Type2;
            Type3 = device.Type3;
            InterfaceName = device.InterfaceName;
            VoiceFriendlyName = device.VoiceFriendlyName;
            Relationship = device.Relationship;
            AssociatedDevices = device.AssociatedDevices;
            HasStatusPairs = device.HasStatusPairs;
        }
    }
}
