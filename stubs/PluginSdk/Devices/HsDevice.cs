// Stands in for the SDK's HomeSeer.PluginSdk.Devices.HsDevice: a device and the features it owns.
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HomeSeer.PluginSdk.Devices
{
    [Serializable]
    public class HsDevice : AbstractHsDevice
    {
        private List<int> _featureDisplayPriority = new List<int>();

        public HsDevice()
        {
            _relationship = ERelationship.Device;
        }

        public HsDevice(int deviceRef) : base(deviceRef)
        {
            _relationship = ERelationship.Device;
        }

        /// <summary>The features of the device, when it was fetched with them.</summary>
        public List<HsFeature> Features { get; } = new List<HsFeature>();

        /// <summary>The refs of the features in the order they are shown.</summary>
        public List<int> FeatureDisplayPriority
        {
            get => _featureDisplayPriority;
            set => Set(ref _featureDisplayPriority, value ?? new List<int>(), EProperty.FeaturePriority);
        }
    }
}
