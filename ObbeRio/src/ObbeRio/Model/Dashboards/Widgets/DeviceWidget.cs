/*
 * Dashboard widget bound to a device reference, carrying visibility flags, colors and font sizes
 * held as strings, per-feature settings keyed by string, and a list of hidden feature refs. It is
 * built either from a bare reference, which JSON uses, or from a device, which decides whether
 * related devices show and whether the widget acts as a toggle. The copy constructor deep-copies
 * the feature settings and the hidden list, so the copy and its source never share those
 * collections. ThermostatWidget reuses the protected constructors to pass its own widget type.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ObbeRio.Model.Dashboards.Widgets
{
    [JsonObject]
    public class DeviceWidget : Widget
    {
        
        /// <summary>
        /// When we are using a device as a toggle we create a temporary device store to handle
        /// sharing all changes to the temporary toggle device to the actual device referenced by
        /// DeviceRef
        /// </summary>
        private string _primaryDeviceRef;
        
        [JsonProperty("ShowLocation1")]
        public bool ShowLocation1 { get; set; } = true;
        
        [JsonProperty("ShowLocation2")]
        public bool ShowLocation2 { get; set; } = true;
        
        [JsonProperty("ShowStatusText")]
        public bool ShowStatusText { get; set; } = true;

        [JsonProperty("ShowControls")]
        public bool ShowControls { get; set; } = true;

        [JsonProperty("ShowRelatedDevices")]
        public bool ShowRelatedDevices { get; set; } = true;

        [JsonProperty("ShowLocation")]
        public bool ShowLocation { get; set; } = true;
        
        [JsonProperty("ShowLastChange")]
        public bool ShowLastChange { get; set; } = false;
        
        [JsonProperty("LastChangeColor")]
        public string LastChangeColor { get; set; } = "#000000";
        
        [JsonProperty("LastChangeSize")]
        public string LastChangeSize { get; set; } = "12";
        
        [JsonProperty("LocationColor")]
        public string LocationColor { get; set; } = "#000000";
        
        [JsonProperty("LocationSize")]
        public string LocationSize { get; set; } = "14";
        
        [JsonProperty("FeatureNameColor")]
        public string FeatureNameColor { get; set; } = "#004069";
        
        [JsonProperty("FeatureNameSize")]
        public string FeatureNameSize { get; set; } = "14";
        
        [JsonProperty("FeatureStatusColor")]
        public string FeatureStatusColor { get; set; } = "#000000";
        
        [JsonProperty("FeatureStatusSize")]
        public string FeatureStatusSize { get; set; } = "14";

        [JsonProperty("ShowFeatureBar")]
        public bool ShowFeatureBar { get; set; } = true;

        /// <summary>
        /// A class that contains feature specific properties.
        /// </summary>
        [JsonObject]
        public class FeatureProperties
        {
            public int Ref { get; set; } = 0;

            public int Order { get; set; } = 0;

            public bool ShowFeature { get; set; } = true;
            public bool ShowName { get; set; } = true;
            public bool ShowStatusImage { get; set; } = true;
            public bool ShowStatusText { get; set; } = true;
            public bool ShowControls { get; set; } = true;
        }

        [JsonProperty("DeviceRef")]
        public string DeviceRef { get; set; }

        /// <summary>
        /// JsonIgnore keeps this value out of saved files, so it is lost on every save and load.
        /// </summary>
        [JsonIgnore]
        public string DeviceRefTemp { get; set; }

        /// <summary>
        /// Returns reference to original widget device if widget uses a copy as a toggle widget.
        /// </summary>
        [JsonProperty("PrimaryDeviceRef")] 
        public string PrimaryDeviceRef {
            get => _primaryDeviceRef;
            set => _primaryDeviceRef = value;
        }

        /// <summary>
        /// The C# name is AllFeatures, but the JSON key is "FeatureProperties"; renaming the
        /// attribute would orphan existing saved data.
        /// </summary>
        [JsonProperty("FeatureProperties")]
        public Dictionary<string, FeatureProperties> AllFeatures { get; set; } = new Dictionary<string, FeatureProperties>();
        
        /// <summary>
        /// Excluded from JSON and starts as null rather than an empty list, so readers must check
        /// for null.
        /// </summary>
        [JsonIgnore]
        public List<FeatureProperties> AllFeaturesTemp { get; set; } = null;
      
        /// <summary>
        /// The attribute makes Json.NET read and write this private field under "HiddenFeatures";
        /// in code it changes only through HideFeature and ShowFeature.
        /// </summary>
        [JsonProperty("HiddenFeatures")] 
        private List<string> _hidden_features = new List<string>();
        /// <summary>
        /// Adds only when absent, so hiding the same ref twice leaves one entry.
        /// </summary>
        public void HideFeature(string feature_ref) 
        {
            if (!_hidden_features.Contains(feature_ref))
                _hidden_features.Add(feature_ref);
        }
        /// <summary>
        /// A ref that is not hidden is ignored; because HideFeature never adds duplicates, one
        /// Remove clears it fully.
        /// </summary>
        public void ShowFeature(string feature_ref)
        {
            if (_hidden_features.Contains(feature_ref))
                _hidden_features.Remove(feature_ref);
        }

        [JsonProperty("UseAsToggle")]
        public bool UseAsToggle { get; set; }

        /// <summary>
        /// True only for a non-empty ref that is neither "-1" nor "DO_NOT_USE"; for example "-1" or
        /// null give false, "12" gives true.
        /// </summary>
        [JsonIgnore]
        public bool IsPrimaryDeviceSet => !string.IsNullOrEmpty(PrimaryDeviceRef) 
                                          && PrimaryDeviceRef != "-1" && PrimaryDeviceRef != "DO_NOT_USE";
        
        /// <summary>
        /// Json.NET feeds the "DeviceRef" value to the deviceRef parameter, then sets the remaining
        /// properties.
        /// </summary>
        [JsonConstructor]
        public DeviceWidget(string deviceRef) : this(deviceRef, EWidgetType.Device)
        {
        }

        /// <summary>
        /// Every reference-based widget starts at 2 columns by 2 rows; subclasses pass their own
        /// widget type here.
        /// </summary>
        protected DeviceWidget(string deviceRef, EWidgetType widgetType) : base(widgetType)
        {
            DeviceRef = deviceRef;
            ColumnSpan = 2;
            RowSpan = 2;
        }

        public DeviceWidget(Devices.HsDevice device) : this(device, EWidgetType.Device)
        {
        }
        
        /// <summary>
        /// ShowRelatedDevices follows IsParentDevice, replacing the true default. UseAsToggle
        /// becomes true only for a toggle-capable non-thermostat, so a thermostat device leaves it
        /// false.
        /// </summary>
        protected DeviceWidget(Devices.HsDevice device, EWidgetType widgetType) : base(widgetType)
        {
            Name = device.Name;
            ColumnSpan = 2;
            RowSpan = 2;
            DeviceRef = device.Ref;
            ShowRelatedDevices = device.IsParentDevice;
            // Toggles only allowed for non-thermostats
            if (!device.IsThermostat && device.IsToggleCapable())
                UseAsToggle = true;
        }

        public DeviceWidget(DeviceWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            DeviceRef = widget.DeviceRef;
            CopyFrom(widget);
        }

        /// <summary>
        /// Private and non-virtual, so a subclass's own CopyFrom runs in addition to this one,
        /// never instead of it.
        /// </summary>
        private void CopyFrom(DeviceWidget widget)
        {
            PrimaryDeviceRef = widget.PrimaryDeviceRef;
            ShowLocation1 = widget.ShowLocation1;
            ShowLocation2 = widget.ShowLocation2;
            ShowStatusText = widget.ShowStatusText;
            ShowControls = widget.ShowControls;
            ShowRelatedDevices = widget.ShowRelatedDevices;
            UseAsToggle = widget.UseAsToggle;
            ConfirmBeforeControl = widget.ConfirmBeforeControl;
            ShowFeatureBar = widget.ShowFeatureBar;
            ShowLocation = widget.ShowLocation;
            ShowStatusText = widget.ShowStatusText;
            ShowLastChange = widget.ShowLastChange;
            LocationColor = widget.LocationColor;
            LocationSize = widget.LocationSize;
            FeatureNameColor = widget.FeatureNameColor;
            FeatureNameSize = widget.FeatureNameSize;
            FeatureStatusColor = widget.FeatureStatusColor;
            FeatureStatusSize = widget.FeatureStatusSize;
            // Builds new FeatureProperties objects so that editing the copy's feature settings
            // cannot change the source; null entries stay null, and a null source dictionary gives
            // an empty one.
            AllFeatures = new Dictionary<string, FeatureProperties>();
            if (widget.AllFeatures != null)
            {
                foreach (var entry in widget.AllFeatures)
                {
                    var source = entry.Value;
                    AllFeatures[entry.Key] = source == null ? null : new FeatureProperties
                    {
                        Ref = source.Ref,
                        Order = source.Order,
                        ShowFeature = source.ShowFeature,
                        ShowName = source.ShowName,
                        ShowStatusImage = source.ShowStatusImage,
                        ShowStatusText = source.ShowStatusText,
                        ShowControls = source.ShowControls
                    };
                }
            }
            // A fresh list, or an empty one when the source's list is null, so HideFeature on the
            // copy never affects the source.
            _hidden_features = widget._hidden_features != null
                ? new List<string>(widget._hidden_features)
                : new List<string>();
        }

        /// <summary>
        /// Only the base comparison and DeviceRef count; display settings and feature dictionaries
        /// are ignored.
        /// </summary>
        protected bool Equals(DeviceWidget other)
        {
            return base.Equals(other) && DeviceRef == other.DeviceRef;
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;
            // The exact runtime type must match, so a DeviceWidget never equals a ThermostatWidget
            // with the same DeviceRef.
            if (obj.GetType() != GetType())
                return false;

            return Equals((DeviceWidget) obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Mirrors Equals by mixing only DeviceRef into the base hash, times 397, where a
                // null ref contributes 0.
                return (base.GetHashCode() * 397) ^ (DeviceRef != null ? DeviceRef.GetHashCode() : 0);
            }
        }
    }
}
