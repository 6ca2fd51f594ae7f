using System;
using Newtonsoft.Json;
using ZenmeTo.Util;
namespace ObbeRio.Model.Cameras
{
    /// <summary>
    /// The representation of a camera.
    /// </summary>
    [JsonObject]
    public class HsCamera
    {
        /// <summary>
        /// Used by Json.NET. Id and the other serialized fields are filled through their setters
        /// afterwards.
        /// </summary>
        [JsonConstructor]
        public HsCamera()
        {
        }

        /// <summary>
        /// The ID of the camera (constant within a plugin across multiple installations,
        /// but not between different plugins with cameras).
        /// </summary>
        [JsonProperty("ID")]
        public string Id { get; set;  }

        /// <summary>
        /// Constructor for HsCamera.
        /// </summary>
        /// <param name="id">The ID of the camera</param>
        public HsCamera(string id)
        {
            Id = id;
        }

        public HsCamera(string id, string name)
        {
            Id = id;
            Name = name;
        }

        /// <summary>
        /// Copy constructor.
        /// </summary>
        /// <param name="camera">HsCamera to copy.</param>
        public HsCamera(HsCamera camera)
        {
            // Copies only the serialized fields. SnapshotTimeStamp, OldId and IsSnapshotError keep
            // their defaults of DateTime.MinValue, null and false.
            Id = camera.Id;
            Name = camera.Name;
            SnapShot = camera.SnapShot;
            SupportsPanTilt = camera.SupportsPanTilt;
        }

        /// <summary>
        /// A user-configured friendly name
        /// </summary>
        [JsonProperty("Name")]
        public string Name { get; set; }

        /// <summary>
        /// A base64 encoded image that represents the current snapshot of the camera.
        /// </summary>
        [JsonProperty("SnapShot")]
        public string SnapShot { get; set; }

        /// <summary>
        /// Whether the camera supports Pan/Tilt controls.
        /// </summary>
        [JsonProperty("SupportsPanTilt")]
        public bool SupportsPanTilt { get; set; }

        /// <summary>
        /// derived timestamp of when the snapshot was last returned by a plugin.
        /// </summary>
        [JsonIgnore]
        public DateTime SnapshotTimeStamp { get; set; }

        /// <summary>
        /// For the API to keep track. Camera ID or GUID changed, old ID recorded here from NCL.
        /// </summary>
        [JsonIgnore]
        public string OldId { get; set; }

        /// <summary>
        /// A flag to note whether the plugin returned a valid image
        /// for the camera's snapshot.  If the image is empty, then
        /// the snapshot had an error or something went wrong.
        /// </summary>
        [JsonIgnore]
        public bool IsSnapshotError { get; set; } = false;

        /// <summary>
        /// Update the current camera with the information in the specified
        /// camera.
        /// </summary>
        /// <param name="camera">An object with source information for the update.</param>
        public void Update(HsCamera camera)
        {
            // A null camera throws NullReferenceException here.
            Name = camera.Name;
            SupportsPanTilt = camera.SupportsPanTilt;
            // Only a non-empty snapshot advances SnapshotTimeStamp. An empty one clears the stored
            // snapshot and sets IsSnapshotError, but leaves the previous timestamp in place.
            if (camera.SnapShot.IsNotEmpty())
            {
                this.SnapShot = camera.SnapShot;
                // Equivalent to DateTime.Now, with Kind set to Local.
                SnapshotTimeStamp = DateTime.UtcNow.ToLocalTime();
                IsSnapshotError = false;
            }
            else
            {
                this.SnapShot = "";
                IsSnapshotError = true;
            }
        }

        public bool IsNameEmpty()
        {
            // A null Name counts as empty.
            return Name?.IsEmpty() ?? true;
        }

        /// <summary>
        /// Some plugins seem to send a blank (not null) snapshot
        /// when joining the groupcast, which then stomps any snapshots saved
        /// by the user or sent earlier in time.  It is impossible to tell (by discussion)
        /// which plugins do this, so catch it.
        ///
        /// Subsequent updates to plugins should take care of this, but older plugins
        /// may suffer -- it is better to be safe!!
        /// </summary>
        public void CleanEmptySnapshot()
        {
            // A null snapshot also takes this branch through the ?? fallback. "EMPTY" is a marker
            // rather than image data, and because it is not valid base64, decoding it as an image
            // fails.
            if (this.SnapShot?.IsEmpty() ?? true)
            {
                this.SnapShot = "EMPTY";
            }
        }
    }
}
