/*
 * Thermostat variant of DeviceWidget that adds flags for temperature, mode, fan-mode, heat and
 * cool controls. It reaches the protected DeviceWidget constructors with the Thermostat type, so
 * it inherits the 2 by 2 default span and device-based setup.
 */
using Newtonsoft.Json;

namespace ObbeRio.Model.Dashboards.Widgets
{
    [JsonObject]
    public class ThermostatWidget : DeviceWidget
    {

        [JsonProperty("ShowTemperature")]
        public bool ShowTemperature { get; set; } = true;
        
        [JsonProperty("ShowModeControls")]
        public bool ShowModeControls { get; set; } = true;
        
        [JsonProperty("ShowFanModeControls")]
        public bool ShowFanModeControls { get; set; } = true;
        
        [JsonProperty("ShowHeatControls")]
        public bool ShowHeatControls { get; set; } = true;
        
        [JsonProperty("ShowCoolControls")]
        public bool ShowCoolControls { get; set; } = true;

        [JsonConstructor]
        public ThermostatWidget(string deviceRef) : base(deviceRef, EWidgetType.Thermostat)
        {
        }
        
        /// <summary>
        /// The base constructor runs fully before this check, and the exception then stops a
        /// non-thermostat device from yielding an instance.
        /// </summary>
        public ThermostatWidget(Devices.HsDevice device) : base(device, EWidgetType.Thermostat)
        {
            if (!device.IsThermostat)
                throw new System.ArgumentException("Device is not a thermostat");
        }

        /// <summary>
        /// The base copy constructor runs DeviceWidget's own CopyFrom first, then this one copies
        /// the mode and fan-mode flags.
        /// </summary>
        public ThermostatWidget(ThermostatWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            CopyFrom(widget);
        }

        private void CopyFrom(ThermostatWidget widget)
        {
            ShowModeControls = widget.ShowModeControls;
            ShowFanModeControls = widget.ShowFanModeControls;
        }
    }
}
