// Stands in for the SDK's HomeSeer.PluginSdk.Devices DeviceFactory / FeatureFactory: builders of the NewDeviceData a device is created from (members the callers name).
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HomeSeer.PluginSdk.Devices
{
    /// <summary>Collects a new device's properties and its features, then hands them over as NewDeviceData.</summary>
    public class DeviceFactory
    {
        private readonly Dictionary<EProperty, object> _device = new Dictionary<EProperty, object>();
        private readonly List<FeatureFactory> _features = new List<FeatureFactory>();

        /// <summary>A device owned by the interface (plug-in id) given; "" for none.</summary>
        public static DeviceFactory CreateDevice(string pluginId)
        {
            var f = new DeviceFactory();
            f._device[EProperty.Interface] = pluginId ?? "";
            f._device[EProperty.InterfaceInstance] = "";
            f._device[EProperty.Relationship] = ERelationship.Device;
            return f;
        }

        public DeviceFactory WithName(string name) { _device[EProperty.Name] = name ?? ""; return this; }
        public DeviceFactory WithLocation(string location) { _device[EProperty.Location] = location ?? ""; return this; }
        public DeviceFactory WithLocation2(string location2) { _device[EProperty.Location2] = location2 ?? ""; return this; }
        public DeviceFactory WithFeature(FeatureFactory feature) { if (feature != null) _features.Add(feature); return this; }

        public NewDeviceData PrepareForHs()
        {
            var data = new NewDeviceData { Device = new Dictionary<EProperty, object>(_device) };
            foreach (var f in _features) data.FeatureData.Add(f.PrepareForHs());
            return data;
        }
    }

    /// <summary>Collects a new feature's properties, its controls and its status graphics.</summary>
    public class FeatureFactory
    {
        private readonly Dictionary<EProperty, object> _feature = new Dictionary<EProperty, object>();
        private readonly StatusControlCollection _controls = new StatusControlCollection();
        private readonly StatusGraphicCollection _graphics = new StatusGraphicCollection();

        public static FeatureFactory CreateFeature(string pluginId)
        {
            var f = new FeatureFactory();
            f._feature[EProperty.Interface] = pluginId ?? "";
            f._feature[EProperty.InterfaceInstance] = "";
            f._feature[EProperty.Relationship] = ERelationship.Feature;
            return f;
        }

        public FeatureFactory WithName(string name) { _feature[EProperty.Name] = name ?? ""; return this; }
        public FeatureFactory WithLocation(string location) { _feature[EProperty.Location] = location ?? ""; return this; }
        public FeatureFactory WithLocation2(string location2) { _feature[EProperty.Location2] = location2 ?? ""; return this; }

        /// <summary>A button that sends value, shown with label at location.</summary>
        public FeatureFactory AddButton(double value, string label, ControlLocation location = null, EControlUse controlUse = EControlUse.NotSet)
        {
            _controls.Add(new StatusControl(EControlType.Button)
            {
                TargetValue = value, Label = label ?? "", Location = location ?? new ControlLocation(), ControlUse = controlUse
            });
            return this;
        }

        public FeatureFactory AddGraphicForValue(string imagePath, double targetValue, string label = "")
        {
            _graphics.Add(new StatusGraphic(imagePath, targetValue, label));
            return this;
        }

        /// <summary>The feature's properties; controls and graphics only when there are any.</summary>
        public Dictionary<EProperty, object> PrepareForHs()
        {
            var d = new Dictionary<EProperty, object>(_feature);
            if (_controls.Count > 0) d[EProperty.StatusControls] = _controls;
            if (_graphics.Count > 0) d[EProperty.StatusGraphics] = _graphics;
            return d;
        }
    }
}
