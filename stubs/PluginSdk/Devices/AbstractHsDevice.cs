// Stands in for the SDK's HomeSeer.PluginSdk.Devices.AbstractHsDevice: the properties a device and a feature share, and the cache of changed properties keyed by EProperty.
using System;
using System.Collections.Generic;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HomeSeer.PluginSdk.Devices
{
    [Serializable]
    public abstract class AbstractHsDevice
    {
        /// <summary>While true, every property set is also written to <see cref="Changes"/>.</summary>
        protected bool _cacheChanges = true;
        protected double _value;
        protected ERelationship _relationship = ERelationship.NotSet;

        private readonly Dictionary<EProperty, object> _changes = new Dictionary<EProperty, object>();
        private int _ref;
        private string _name = "";
        private string _status = "";
        private string _address = "";
        private string _location = "";
        private string _location2 = "";
        private string _interface = "";
        private string _userNote = "";
        private string _userAccess = "";
        private string _voiceCommand = "";
        private string _displayedStatus = "";
        private string _image = "";
        private uint _misc;
        private DateTime _lastChange = DateTime.MinValue;
        private bool _isValueInvalid;
        private double _version;
        private HashSet<int> _associatedDevices = new HashSet<int>();
        private TypeInfo _typeInfo = new TypeInfo();
        private PlugExtraData _plugExtraData = new PlugExtraData();

        protected AbstractHsDevice()
        {
        }

        protected AbstractHsDevice(int featRef)
        {
            _ref = featRef;
        }

        /// <summary>The properties set since the object was loaded or since <see cref="RevertChanges"/>, with their new values.</summary>
        public Dictionary<EProperty, object> Changes => _changes;

        public int Ref => _ref;

        public string Name { get => _name; set => Set(ref _name, value, EProperty.Name); }
        public double Value { get => _value; set => Set(ref _value, value, EProperty.Value); }
        public string Status { get => _status; set => Set(ref _status, value, EProperty.Status); }
        public string StatusString { get => _status; set => Set(ref _status, value, EProperty.StatusString); }
        public string Address { get => _address; set => Set(ref _address, value, EProperty.Address); }
        public string Location { get => _location; set => Set(ref _location, value, EProperty.Location); }
        public string Location2 { get => _location2; set => Set(ref _location2, value, EProperty.Location2); }
        public string Interface { get => _interface; set => Set(ref _interface, value, EProperty.Interface); }
        public string UserNote { get => _userNote; set => Set(ref _userNote, value, EProperty.UserNote); }
        public string UserAccess { get => _userAccess; set => Set(ref _userAccess, value, EProperty.UserRoles); }
        public string VoiceCommand { get => _voiceCommand; set => Set(ref _voiceCommand, value, EProperty.VoiceCommand); }
        public string DisplayedStatus { get => _displayedStatus; set => Set(ref _displayedStatus, value, EProperty.DisplayedStatus); }
        public string Image { get => _image; set => Set(ref _image, value, EProperty.Image); }
        public uint Misc { get => _misc; set => Set(ref _misc, value, EProperty.Misc); }
        public DateTime LastChange { get => _lastChange; set => Set(ref _lastChange, value, EProperty.LastChange); }
        public bool IsValueInvalid { get => _isValueInvalid; set => Set(ref _isValueInvalid, value, EProperty.Invalid); }
        public double Version { get => _version; set => Set(ref _version, value, EProperty.Version); }
        public ERelationship Relationship { get => _relationship; set => Set(ref _relationship, value, EProperty.Relationship); }
        public HashSet<int> AssociatedDevices { get => _associatedDevices; set => Set(ref _associatedDevices, value ?? new HashSet<int>(), EProperty.AssociatedDevices); }
        public TypeInfo TypeInfo { get => _typeInfo; set => Set(ref _typeInfo, value ?? new TypeInfo(), EProperty.DeviceType); }
        public PlugExtraData PlugExtraData { get => _plugExtraData; set => Set(ref _plugExtraData, value ?? new PlugExtraData(), EProperty.PlugExtraData); }

        /// <summary>Whether the current value is one the device knows; overridden where controls and graphics decide it.</summary>
        protected virtual bool IsValueValid()
        {
            return !_isValueInvalid;
        }

        /// <summary>Forgets the cached changes: what the object holds now counts as its loaded state.</summary>
        public void RevertChanges()
        {
            _changes.Clear();
        }

        protected void Set<T>(ref T field, T value, EProperty property)
        {
            field = value;
            if (_cacheChanges) _changes[property] = value;
        }
    }
}
