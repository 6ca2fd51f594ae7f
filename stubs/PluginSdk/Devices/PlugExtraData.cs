// Stands in for the SDK's HomeSeer.PluginSdk.Devices.PlugExtraData: a plug-in's named and unnamed text items stored with a device.
using System;
using System.Collections.Generic;
using System.Linq;

namespace HomeSeer.PluginSdk.Devices
{
    [Serializable]
    public class PlugExtraData
    {
        private readonly List<string> _unNamed = new List<string>();
        private readonly Dictionary<string, string> _named = new Dictionary<string, string>();

        public List<string> UnNamed => _unNamed.ToList();

        public List<string> NamedKeys => _named.Keys.ToList();

        /// <summary>The named item for a key; null when there is none. Setting adds or replaces it.</summary>
        public string this[string key]
        {
            get => key != null && _named.TryGetValue(key, out var v) ? v : null;
            set => _named[key] = value;
        }

        public int AddUnNamed(string value)
        {
            _unNamed.Add(value);
            return _unNamed.Count - 1;
        }

        /// <summary>Adds a named item; false when the key is already used.</summary>
        public bool AddNamed(string key, string value)
        {
            if (key == null || _named.ContainsKey(key)) return false;
            _named.Add(key, value);
            return true;
        }
    }
}
