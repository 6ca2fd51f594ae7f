/*
 * Camera widget model serialized through Newtonsoft.Json, holding a camera ID and a timestamp
 * flag. It can be copied onto another dashboard or re-pointed at a different camera, and it
 * compares equal by the base comparison plus CameraId.
 */
using Newtonsoft.Json;

namespace ObbeRio.Model.Dashboards.Widgets
{
	[JsonObject]
	public class CameraWidget : Widget
	{
        [JsonProperty("CameraId")]
        public string CameraId { get; set; } = "";
        public string CameraIdTemp { get; set; }


        [JsonProperty("ShowTimestamp")]
        public bool ShowTimestamp { get; set; }

        [JsonConstructor]
        public CameraWidget(string cameraId) : base(EWidgetType.Camera)
        {
            CameraId = cameraId;
        }

        public CameraWidget(CameraWidget widget, string dashboardId) : base(widget, dashboardId)
		{
            CameraId = widget.CameraId;
            CopyFrom(widget);
        }

		/// <summary>
		/// Chains through the copy constructor first, so every setting comes from widget on the
		/// same dashboard, then replaces only the camera.
		/// </summary>
		public CameraWidget(string newCameraId, CameraWidget widget) : this(widget, widget.DashboardId)
		{
            CameraId = newCameraId;
        }

		private void CopyFrom(CameraWidget widget)
		{
            ShowTimestamp = widget.ShowTimestamp;
        }

        /// <summary>
        /// ShowTimestamp is not compared, so two widgets that differ only in that flag are equal;
        /// GetHashCode likewise mixes in CameraId alone, multiplying by 397 under unchecked
        /// overflow.
        /// </summary>
        protected bool Equals(CameraWidget other)
        {
            return base.Equals(other) && CameraId == other.CameraId;
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;
            if (obj.GetType() != GetType())
                return false;

            return Equals((CameraWidget)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                var hashCode = base.GetHashCode();
                hashCode = (hashCode * 397) ^ (CameraId != null ? CameraId.GetHashCode() : 0);
                return hashCode;
            }
        }
    }
}
