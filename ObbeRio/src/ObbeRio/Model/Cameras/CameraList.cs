using System.Collections.Generic;
using Newtonsoft.Json;


namespace ObbeRio.Model.Cameras
{
    /// <summary>
    /// Contains a list of cameras with some basic information for displaying cameras to users.
    /// </summary>
    [JsonObject]
    public class CameraList
    {
        /// <summary>
        /// Cameras starts as null and stays null when the JSON has no "Cameras" key, so check for
        /// null before iterating.
        /// </summary>
        public CameraList()
        {
        }

        /// <summary>
        /// The name of the camera NVR or service.
        /// </summary>
        [JsonProperty("Name")]
        public string Name { get; set; }

        /// <summary>
        /// The version of the service for compatibility considerations.
        /// </summary>
        [JsonProperty("Version")]
        public string Version { get; set; }

        /// <summary>
        /// The cameras for display to the user.
        /// </summary>
        [JsonProperty("Cameras")]
        public List<HsCamera> Cameras { get; set; }
    }
}
