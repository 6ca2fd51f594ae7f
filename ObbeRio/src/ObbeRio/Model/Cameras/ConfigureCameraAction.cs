using System;
using Newtonsoft.Json;

namespace ObbeRio.Model.Cameras
{
    /// <summary>
    /// An action generated on Mobility Desktop to send to plugins
    /// that implement the plugin SDK camera interfaces
    /// </summary>
    public class ConfigureCameraAction
    {
        /// <summary>
        /// Action is pre-filled with "configurecamera", so a new instance already carries the
        /// required value.
        /// </summary>
        public ConfigureCameraAction()
        {
        }

        /// <summary>
        /// Must be "configurecamera".
        /// </summary>
        [JsonProperty("action")]
        public string Action { get; set; } = "configurecamera";

        /// <summary>
        /// The camerea ID that Desktop wishes to modify (interface is synchronous).
        /// </summary>
        [JsonProperty("camera_id")]
        public string CameraId { get; set; }

        /// <summary>
        /// A friendly name (if any) provided by the end user for the camera.
        /// </summary>
        [JsonProperty("camera_name")]
        public string CameraName { get; set; }

        /// <summary>
        /// A login username
        /// </summary>
        [JsonProperty("username")]
        public string Username { get; set; }

        /// <summary>
        /// An old login password.
        /// </summary>
        [JsonProperty("password")]
        public string Password { get; set; }

        /// <summary>
        /// A new login password.
        /// </summary>
        [JsonProperty("newpassword")]
        public string NewPassword { get; set; }

        /// <summary>
        /// The JSON key "supports_controls" differs from the property name and from the
        /// "SupportsPanTilt" key HsCamera uses. Renaming the property leaves this key unchanged.
        /// </summary>
        [JsonProperty("supports_controls")]

        public bool SupportsPanTilt { get; set; }
    }
}
