using System.Collections.Generic;
using Newtonsoft.Json;

namespace ObbeRio.Model.Devices
{
    /// <summary>
    /// The devices.json of a session: the devices last read from the server.
    /// </summary>
    [JsonObject]
    public class DevicesFile
    {
        private List<HsDevice> _devices = new List<HsDevice>();

        [JsonProperty("Devices")]
        public List<HsDevice> Devices
        {
            get => _devices;
            set => _devices = value ?? new List<HsDevice>();
        }
    }
}
