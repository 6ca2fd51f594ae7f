/*
 * Extends the HomeSeer device record with a classification of what the device is. The
 * HomeSeerDevice constructor reads the interface name and the Type1, Type2 and Type3 codes once
 * and sets flags for notification, meter, central scene, battery and thermostat roles. The
 * expression-bodied properties then combine those flags with relationship, associated devices,
 * control pairs and status image into the checks callers use. Update and CopyLocalConfig merge a
 * fresh server copy with locally kept data. The toggle helpers read the On and Off control pairs
 * and require IsToggleCapable first. Equality follows Ref, status and control pairs.
 */
using ObbeRio.Model.Control;
using ZenmeTo.Util;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ObbeRio.Model.Devices
{
    /// <summary>
    /// Defines a generic HomeSeer Device.
    /// </summary>
    [JsonObject]

    public class HsDevice : HomeSeerDevice
    {
        /// <summary>
        /// These private flags are JsonIgnore'd and set only by InitThermostat. A device built by
        /// the parameterless or ref constructor, including one read back from JSON, has them all
        /// false. Public flags such as IsThermostat and IsSetPointDevice are serialized and survive
        /// a round trip.
        /// </summary>
        [JsonIgnore]
        private bool _isThermostatModeStatusDevice;
        [JsonIgnore]
        private bool _isTemperatureDevice;
        [JsonIgnore]
        private bool _isMainTemperatureDevice;
        [JsonIgnore]
        private bool _isHeatSetPointDevice;
        [JsonIgnore]
        private bool _isCoolSetPointDevice;
        [JsonIgnore]
        private bool _isThermostatModeControlDevice;
        [JsonIgnore]
        private bool _isThermostatFanModeControlDevice;

        [JsonIgnore]
        public byte[] ImageData { get; set; }


        /// <summary>
        /// Stored with the device. IsPrimaryDeviceSet treats both an empty value and "-1" as not
        /// set.
        /// </summary>
        public string PrimaryDeviceRef { get; set; }



        [JsonIgnore]
        public string CalculatedPrimaryDeviceRef { get; private set; }
        /// <summary>
        /// Returns the first associated ref when the device counts as a child, and null otherwise.
        /// </summary>
        [JsonIgnore]
        public string ParentDeviceRef => IsChildDevice && AssociatedDevices.Length > 0 ? AssociatedDevices[0] : null;

        [JsonIgnore]
        public bool IsTopLevelDevice => IsStandaloneDevice || IsParentDevice || IsMisconfiguredParentDevice;

        [JsonIgnore]
        public bool IsParentDevice => Relationship == EDeviceRelationship.ParentRoot;

        /// <summary>
        /// True whenever associated devices exist and the relationship is not Child, so it also
        /// covers ParentRoot and unset relationships.
        /// </summary>
        [JsonIgnore]
        public bool IsMisconfiguredParentDevice => AssociatedDevices.Length >= 1 && Relationship != EDeviceRelationship.Child;

        [JsonIgnore]
        public bool IsStandaloneDevice => Relationship == EDeviceRelationship.Standalone || !HasAssociatedDevices;

        /// <summary>
        /// A device with exactly one associated device and no recorded relationship is treated as a
        /// child. For example, Relationship NotSet with AssociatedDevices ["12"] gives true, and
        /// ParentDeviceRef returns "12".
        /// </summary>
        [JsonIgnore]
        public bool IsChildDevice => Relationship == EDeviceRelationship.Child || (HasOneAssociatedDevice && IsRelationshipNotSet);

        [JsonIgnore]
        public bool IsRelationshipNotSet => Relationship == EDeviceRelationship.NotSet || Relationship == EDeviceRelationship.Indeterminate;

        [JsonIgnore]
        public bool HasAssociatedDevices => AssociatedDevices != null && AssociatedDevices.Length > 0;

        [JsonIgnore]
        public bool HasOneAssociatedDevice => AssociatedDevices != null && AssociatedDevices.Length == 1;


        [JsonIgnore]
        public bool IsPrimaryDeviceSet => PrimaryDeviceRef.IsNotEmpty() && PrimaryDeviceRef != "-1";

        [JsonIgnore]
        public bool IsControlDevice => HasControlPairs;

        [JsonIgnore]
        public bool IsStatusDevice => !HasControlPairs && HasStatusPairs;

        /// <summary>
        /// Battery and central scene devices count as primary status devices, which is what
        /// IsSecondaryStatusDevice excludes.
        /// </summary>
        [JsonIgnore]
        public bool IsPrimaryStatusDevice => IsBatteryDevice || IsCentralSceneDevice;

        public bool IsBatteryDevice { get; set; }

        public bool IsCentralSceneDevice { get; set; }

        [JsonIgnore]
        public bool IsSecondaryStatusDevice => IsStatusDevice && !IsPrimaryStatusDevice;

        public bool IsNotificationDevice { get; set; }

        public bool IsMeterDevice { get; set; }

        public bool IsThermostat { get; set; }

        /// <summary>
        /// The mode and fan mode flags set from the type codes count only while a status image is
        /// set.
        /// </summary>
        [JsonIgnore]
        public bool IsThermostatModeStatusDevice => _isThermostatModeStatusDevice && HasStatusImage;

        /// <summary>
        /// Covers any status-only device that is not a battery, fan mode status or main temperature
        /// device.
        /// </summary>
        [JsonIgnore]
        public bool IsThermostatStatusDevice => IsStatusDevice && !IsBatteryDevice && !IsFanModeStatusDevice && !IsTemperatureDevice;

        /// <summary>
        /// True only when both the temperature and main flags are set. Examples are Type1 16 with
        /// Type2 2 and Type3 0 or 1, or Type1 513 with Type2 16 and Type3 0. Type1 513 with Type3 1
        /// or 2 sets only the temperature flag and gives false.
        /// </summary>
        [JsonIgnore]
        public bool IsTemperatureDevice => _isTemperatureDevice && _isMainTemperatureDevice;
        public bool IsSetPointDevice { get; set; }

        [JsonIgnore]
        public bool IsHeatSetPointDevice => IsSetPointDevice && _isHeatSetPointDevice;

        /// <summary>
        /// Checks control pairs rather than type codes, so it can be true even when
        /// IsHeatSetPointDevice is false.
        /// </summary>
        [JsonIgnore]
        public bool HasHeatSetPointControls => IsControlDevice && ControlPairs.Exists(c => c.ControlUse == ControlPair.EUseType.Heating_Set_Point);

        [JsonIgnore]
        public bool IsCoolSetPointDevice => IsSetPointDevice && _isCoolSetPointDevice;
        [JsonIgnore]
        public bool HasCoolSetPointControls => IsControlDevice && ControlPairs.Exists(c => c.ControlUse == ControlPair.EUseType.Cooling_Set_Point);
        
        [JsonIgnore]
        public bool IsThermostatModeControlDevice => _isThermostatModeControlDevice && HasStatusImage;
        [JsonIgnore]
        public bool IsThermostatFanModeControlDevice => _isThermostatFanModeControlDevice && HasStatusImage;
        public bool IsFanModeStatusDevice { get; set; }
        
        [JsonIgnore]
        public bool HasStatusImage => StatusImage.IsNotEmpty();
        [JsonIgnore]
        public bool IsImageNoStatus => StatusImage?.Contains("nostatus.gif") ?? false;
        /// <summary>
        /// True when a status image path is set but no image bytes are held, e.g. after
        /// CopyLocalConfig skipped ImageData because the path changed.
        /// </summary>
        [JsonIgnore]
        public bool IsMissingImage => HasStatusImage && (ImageData == null || ImageData.Length < 1);

        [JsonIgnore]
        public bool HasControlPairs => ControlPairs != null && ControlPairs.Count > 0;

        public List<ControlPair> ControlPairs { get; set; } = new List<ControlPair>();

        /// <summary>
        /// A stricter check that inspects only the first two pairs, in either On/Off order, whereas
        /// IsToggleCapable searches the whole list.
        /// </summary>
        [JsonIgnore]
        [Obsolete]
        public bool IsToggleSwitch => ControlPairs?.Count >= 2 && ((ControlPairs[0]?.ControlUse == ControlPair.EUseType.On && ControlPairs[1]?.ControlUse == ControlPair.EUseType.Off) || (ControlPairs[0]?.ControlUse == ControlPair.EUseType.Off && ControlPairs[1]?.ControlUse == ControlPair.EUseType.On));

        public HsDevice(HomeSeerDevice device) : base(device)
        {

            // For Z-Wave devices, Type3 alone sets the notification, meter, central scene or
            // battery flags. Any other Type3 value leaves them all false.
            if (InterfaceName == "Z-Wave")
            {
                switch (Type3)
                {
                    case 48:
                        IsNotificationDevice = true;
                        break;
                    case 50:
                        IsNotificationDevice = true;
                        IsMeterDevice = true;
                        break;
                    case 91:
                        IsCentralSceneDevice = true;
                        break;
                    case 113:
                        IsNotificationDevice = true;
                        break;
                    case 128:
                        IsBatteryDevice = true;
                        break;
                }
            }

            // Only these Type1/Type2 combinations reach InitThermostat, which switches on Type1
            // again to set the finer flags. Type1 512 with Type2 8 marks the device as a
            // thermostat but sets no other flag.
            switch (Type1)
            {
                case 16:
                    InitThermostat();
                    break;
                case 512:
                    switch (Type2)
                    {
                        case 8: // Thermostat Fan Mode
                            InitThermostat();
                            break;
                    }
                    break;
                case 513:
                    switch (Type2)
                    {
                        case 16: // Temperature Device
                        case 17: // Thermostat Set Point
                            InitThermostat();
                            break;
                    }
                    break;
            }


        }

        /// <summary>
        /// Called only from the HomeSeerDevice constructor, after the Z-Wave flags are set. Every
        /// path through it sets IsThermostat.
        /// </summary>
        private void InitThermostat()
        {
            IsThermostat = true;
            switch (Type1)
            {
                case 16: //HomeSeer
                    switch (Type2)
                    {
                        case 1: //Thermostat Mode Status Device
                            _isThermostatModeStatusDevice = true;
                            break;
                        case 2: //Temperature Device
                            _isTemperatureDevice = true;
                            break;
                        case 3: //Thermostat Mode Control
                            _isThermostatModeControlDevice = true;
                            break;
                        case 4: //Thermostat Fan Mode Control
                            _isThermostatFanModeControlDevice = true;
                            break;
                        case 5: //Thermostat Fan Mode Status
                            IsFanModeStatusDevice = true;
                            break;
                        case 6: //Thermostat Set Point
                            IsSetPointDevice = true;
                            break;
                    }

                    // For Type1 16, Type3 only copies the flags already set by Type2 into main,
                    // heating or cooling. For example, Type2 6 with Type3 1 makes
                    // IsHeatSetPointDevice true, while Type2 2 with Type3 2 leaves the main flag
                    // false.
                    switch (Type3)
                    {
                        case 0: //Main
                            _isMainTemperatureDevice = _isTemperatureDevice;
                            break;
                        case 1: //Heating
                            _isMainTemperatureDevice = _isTemperatureDevice;
                            _isHeatSetPointDevice = IsSetPointDevice;
                            break;
                        case 2: //Cooling
                            _isCoolSetPointDevice = IsSetPointDevice;
                            break;
                    }

                    break;
                case 512: //AuxMisc
                    //No thermostat Misc Types in VALBEDEX
                    break;
                case 513: //AuxMult
                    // For Type1 513 the role comes from Type2 and Type3 together, and only Type3 0
                    // marks a main temperature device.
                    switch (Type2)
                    {
                        case 16: //Temperature Device
                            switch (Type3)
                            {
                                case 0: //Main
                                    _isTemperatureDevice = true;
                                    _isMainTemperatureDevice = true;
                                    break;
                                case 1: //Heating
                                    _isTemperatureDevice = true;
                                    break;
                                case 2: //Cooling
                                    _isTemperatureDevice = true;
                                    break;

                                case 6: //Thermostat Mode Status Device
                                    _isThermostatModeStatusDevice = true;
                                    break;
                                case 7: //Thermostat Fan Mode Status
                                    IsFanModeStatusDevice = true;
                                    break;
                            }
                            break;
                        case 17: //Thermostat Set Point
                            switch (Type3)
                            {
                                case 1: //Heating
                                    IsSetPointDevice = true;
                                    _isHeatSetPointDevice = true;
                                    break;
                                case 2: //Cooling
                                    IsSetPointDevice = true;
                                    _isCoolSetPointDevice = true;
                                    break;

                                case 3: //Thermostat Mode Control
                                    _isThermostatModeControlDevice = true;
                                    break;
                                case 4: //Thermostat Fan Mode Control
                                    _isThermostatFanModeControlDevice = true;
                                    break;
                            }
                            break;
                    }
                    break;
            }
        }

        public HsDevice(string @ref)
        {
            // No type classification runs here, so every private flag stays false and ControlPairs
            // is the empty list from its initializer.
            Ref = @ref;
        }

        /// <summary>
        /// Newtonsoft.Json builds devices through this constructor and then sets the serialized
        /// properties.
        /// </summary>
        [JsonConstructor]
        public HsDevice()
        {

        }

        /// <summary>
        /// Gets the opposite value of the control value of this ToggleDevice.
        /// </summary>
        /// <returns>ControlPair ControlValue</returns>  
        /// <exception cref="System.InvalidOperationException">Throws an exception if this device isn't set up as a toggle control</exception>
        public double GetOppositeToggleControlValue()
        {
            // IsToggleCapable guarantees that both an On and an Off pair exist, so the Find calls
            // below never return null.
            if (!IsToggleCapable())
            {
                throw new InvalidOperationException("This device is not a toggle switch");

            }
            else
            {
                //Gather the ControlValue from the off/on pair that doesn't match the current device value
                var on = ControlPairs.Find(c => c.ControlUse == ControlPair.EUseType.On);
                var off = ControlPairs.Find(c => c.ControlUse == ControlPair.EUseType.Off);

                // Any value other than Off's control value counts as on. With Off 0 and On 100, a
                // Value of 0 returns 100 and a Value of 40 returns 0. With duplicate pairs, Find
                // uses the first pair of each use type.
                return Value == off.ControlValue ? on.ControlValue : off.ControlValue;
            }
        }

        /// <summary>
        /// Gets the oposite label of the control value of this ToggleDevice .
        /// </summary>
        /// <returns>ControlPair label</returns>
        /// <exception cref="System.InvalidOperationException">Throws an exception if this device isn't set up as a toggle control</exception>

        public string GetOppositeToggleControlText()
        {
            if (!IsToggleCapable())
            {
                throw new InvalidOperationException("This device is not a toggle switch");
            }
            else
            {
                //Gather the label from the off/on pair that doesn't match the current device value
                var on = ControlPairs.Find(c => c.ControlUse == ControlPair.EUseType.On);
                var off = ControlPairs.Find(c => c.ControlUse == ControlPair.EUseType.Off);

                // Uses the same rule as GetOppositeToggleControlValue but returns the label of the
                // pair to switch to.
                return Value == off.ControlValue ? on.Label : off.Label;
            }
        }

        /// <summary>
        /// Gets if this ToggleDevice is currently switched on. This is determined by the device's value.
        /// </summary>
        /// <returns>true if toggled on, else false.</returns>
        /// <exception cref="System.InvalidOperationException">Throws an exception if this device isn't set up as a toggle control</exception>
        public bool IsToggledOn()
        {
            if (!IsToggleCapable())
            {
                throw new InvalidOperationException("This device is not a toggle switch");
            }
            else
            {
                //Gather the ControlValue from the "off" control pair and compare it with the current device value.
                var off = ControlPairs.Find(c => c.ControlUse == ControlPair.EUseType.Off);

                // A Value equal to the Off control value means off. Anything else, including
                // values between Off and On, counts as on.
                return Value != off.ControlValue;
            }
        }

        public bool IsParentRef(string devRef)
        {
            // Checks only the first associated ref, matching ParentDeviceRef.
            return IsChildDevice && HasAssociatedDevices && AssociatedDevices[0] == devRef;
        }

        public void Update(HomeSeerDevice device)
        {
            // Refreshes the fields the server reports, while Ref, ControlPairs, PrimaryDeviceRef
            // and ImageData stay as they are. The constructor's classification is not rerun, so
            // flags keep their earlier values even if DeviceType changes.
            name = device.name;
            Location = device.Location;
            Location2 = device.Location2;
            Value = device.Value;
            Status = device.Status;
            LastChange = device.LastChange;
            HideFromView = device.HideFromView;
            DeviceImage = device.DeviceImage;
            UserNote = device.UserNote;
            StatusImage = device.StatusImage;
            Misc = device.Misc;
            DeviceType = device.DeviceType;
            DeviceTypeString = device.DeviceTypeString;
            InterfaceName = device.InterfaceName;
            VoiceFriendlyName = device.VoiceFriendlyName;
            AssociatedDevices = device.AssociatedDevices;
        }

        public void CopyLocalConfig(HsDevice device)
        {
            PrimaryDeviceRef = device.PrimaryDeviceRef;

            // Image bytes are reused only while the status image path is unchanged. Otherwise this
            // device keeps its own ImageData.
            if (StatusImage == device.StatusImage)
            {
                ImageData = device.ImageData;
            }
        }

        public void CopyControls(HsDevice device)
        {

            // Assigns the same list instance, so later changes to either device's pairs show in
            // both.
            ControlPairs = device.ControlPairs;
        }

        /// <summary>
        /// Checks if this device has the neccessary ControlPairs to be a ToggleDevice (specifically having both an "on" and "off" pair).
        /// </summary>
        /// <returns>false if this device does not have a "off" and "on" control, else true</returns>
        public bool IsToggleCapable()
        {
            //There must be at least 2 pairs to be toggle capable
            if (ControlPairs.Count < 2)
            {
                return false;
            }
            else
            {
                //Look for an "ON" use type
                if (!ControlPairs.Exists(c => c.ControlUse == ControlPair.EUseType.On))
                {
                    return false;
                }
                else
                {
                    //Look for an "OFF" use type
                    if (!ControlPairs.Exists(c => c.ControlUse == ControlPair.EUseType.Off))
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }
        }

        /// <summary>
        /// Checks whether this devices (or its location, name) contains a certain text (case-insensitive).
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public bool ContainsText(string text)
        {
            // Matches against Name and both location fields only. Status and other fields are not
            // searched.
            return Location.CaseInsensitiveContains(text) || Location2.CaseInsensitiveContains(text) || Name.CaseInsensitiveContains(text);
        }

        public string GetLocationLabel(bool isLocation1First)
        {
            // The " | " separator appears only when both locations are non-blank. With Location
            // Kitchen, Location2 Ground and isLocation1First false the result is "Ground |
            // Kitchen". An empty Location2 gives just "Kitchen".
            var separator = string.IsNullOrWhiteSpace(Location) || string.IsNullOrWhiteSpace(Location2) ? "" : " | ";
            var locationLabel = isLocation1First ? $"{Location}{separator}{Location2}" : $"{Location2}{separator}{Location}";
            return locationLabel;
        }

        public HsDevice StripStatus()
        {
            // device refers to this same instance, so Status and StatusImage are cleared on this
            // object itself, which is then returned.
            var device = this;
            device.StatusImage = null;
            device.Status = null;

            return device;
        }

        public override string ToString()
        {
            return Name;
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            var other = (HsDevice)obj;
            // Ref, Status and StatusImage must all match. ControlPairs are compared by content only
            // when both devices have a list.
            bool isEqual = other.Ref.Equals(Ref) && string.Equals(other.Status, Status) && string.Equals(other.StatusImage, StatusImage);
            if (ControlPairs != null && other.ControlPairs != null)
            {
                // Pairs are compared through their JSON text, so they match only when every
                // serialized property agrees, in the same order.
                isEqual = isEqual && JsonConvert.SerializeObject(other.ControlPairs) == JsonConvert.SerializeObject(ControlPairs);
            }

            // Value, names and locations are not part of equality, so two snapshots that differ
            // only in those compare equal.
            return isEqual;

        }

        public override int GetHashCode()
        {
            // Hashes Ref only, which stays consistent with Equals because equal devices always
            // share Ref.
            return Ref.GetHashCode();
        }
    }
}
