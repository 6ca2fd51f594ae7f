namespace ZenmeTo.Devices
{
    using HomeSeerAPI;
    using HomeSeerAPI.VSVGPairs;
    using HomeSeer.PluginSdk.Devices;
    using HomeSeer.PluginSdk.Devices.Identification;

    /// <summary>
    /// Implementation of an <see cref="IHsDevice"/> that represents a <see cref="ERelationship.Device"/>.
    /// </summary>
    public class CoreDevice : CoreDeviceItem
    {
        public CoreDevice() : base()
        {
            // The relationship is fixed in both constructors, so every CoreDevice reports itself
            // as a Device.
            _relationship = ERelationship.Device;
        }

        public CoreDevice(int uniqueRef) : base(uniqueRef)
        {
            _relationship = ERelationship.Device;
        }
    }
}
