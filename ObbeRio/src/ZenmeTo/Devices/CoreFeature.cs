namespace ZenmeTo.Devices
{
    using HomeSeer.PluginSdk.Devices;
    using HomeSeer.PluginSdk.Devices.Identification;

    /// <summary>
    /// Implementation of an <see cref="IHsDevice"/> that represents a <see cref="ERelationship.Feature"/>.
    /// </summary>
    public class CoreFeature : CoreDeviceItem
    {
        public CoreFeature() : base()
        {
            // Both constructors fix the relationship, so every CoreFeature reports itself as a
            // Feature.
            _relationship = ERelationship.Feature;
        }

        public CoreFeature(int uniqueRef) : base(uniqueRef)
        {
            _relationship = ERelationship.Feature;
        }
    }
}
