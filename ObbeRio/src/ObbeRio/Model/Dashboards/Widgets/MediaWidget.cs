/*
 * Media player widget bound to a device reference, with visibility flags for location, volume,
 * player controls, status, artwork and duration, plus location and status colors and sizes held as
 * strings. It is built from a reference, which JSON uses, or copied onto another dashboard through
 * the base copy constructor followed by CopyFrom.
 */
using Newtonsoft.Json;

namespace ObbeRio.Model.Dashboards.Widgets
{
	[JsonObject]
	public class MediaWidget : Widget
	{
        /// <summary>
        /// The "0" initializer never survives construction, because both constructors assign
        /// DeviceRef afterwards.
        /// </summary>
        [JsonProperty("DeviceRef")]
        public string DeviceRef { get; set; } = "0";
        public string DeviceRefTemp { get; set; }

        [JsonProperty("ShowFeatureBar")]
        public bool ShowFeatureBar { get; set; } = true;
		
        [JsonProperty("ShowLocation1")]
        public bool ShowLocation1 { get; set; } = true;
        
        [JsonProperty("ShowLocation2")]
        public bool ShowLocation2 { get; set; } = true;
        
        [JsonProperty("LocationColor")]
        public string LocationColor { get; set; } = "#000000";
        
        [JsonProperty("LocationSize")]
        public string LocationSize { get; set; } = "14";
        
        [JsonProperty("StatusColor")]
        public string StatusColor { get; set; } = "#000000";
        
        [JsonProperty("StatusSize")]
        public string StatusSize { get; set; } = "14";

        [JsonProperty("ShowVolume")]
        public bool ShowVolume { get; set; } = true;

        [JsonProperty("ShowPlayerControls")]
        public bool ShowPlayerControls { get; set; } = true;

        [JsonProperty("ShowPlayerStatus")]
        public bool ShowPlayerStatus { get; set; } = true;

        [JsonProperty("ShowArtwork")]
        public bool ShowArtwork { get; set; } = true;

        [JsonProperty("ShowDuration")]
        public bool ShowDuration { get; set; } = true;

        /// <summary>
        /// Json.NET passes the saved "DeviceRef" value to deviceRef, then sets the remaining
        /// flagged properties.
        /// </summary>
        [JsonConstructor]
        public MediaWidget(string deviceRef) : base(EWidgetType.Media)
        {
            DeviceRef = deviceRef;
        }

        public MediaWidget(MediaWidget widget, string dashboardId) : base(widget, dashboardId)
		{
            DeviceRef = widget.DeviceRef;
            CopyFrom(widget);
        }
        /// <summary>
        /// Runs after the base copy constructor and copies the visibility flags onto the new
        /// widget.
        /// </summary>
        private void CopyFrom(MediaWidget widget)
		{
            ShowLocation1 = widget.ShowLocation1;
            ShowLocation2 = widget.ShowLocation2;
            ShowVolume = widget.ShowVolume;
            ShowPlayerControls = widget.ShowPlayerControls;
            ShowPlayerStatus = widget.ShowPlayerStatus;
            ShowArtwork = widget.ShowArtwork;
        }
    }
}
