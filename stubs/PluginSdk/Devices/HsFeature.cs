// Stands in for the SDK's HomeSeer.PluginSdk.Devices.HsFeature: a feature of a device with its status controls, status graphics and shown status.
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk.Devices.Controls;
using HomeSeer.PluginSdk.Devices.Identification;

namespace HomeSeer.PluginSdk.Devices
{
    [Serializable]
    public class HsFeature : AbstractHsDevice
    {
        private StatusControlCollection _statusControls = new StatusControlCollection();
        private StatusGraphicCollection _statusGraphics = new StatusGraphicCollection();
        private List<string> _additionalStatusData = new List<string>();
        private int _displayPriority;
        private int _displayType;

        public HsFeature()
        {
            _relationship = ERelationship.Feature;
        }

        public HsFeature(int featureRef) : base(featureRef)
        {
            _relationship = ERelationship.Feature;
        }

        public StatusControlCollection StatusControls
        {
            get => _statusControls;
            set => Set(ref _statusControls, value ?? new StatusControlCollection(), EProperty.StatusControls);
        }

        public StatusGraphicCollection StatusGraphics
        {
            get => _statusGraphics;
            set => Set(ref _statusGraphics, value ?? new StatusGraphicCollection(), EProperty.StatusGraphics);
        }

        public List<string> AdditionalStatusData
        {
            get => _additionalStatusData;
            set => Set(ref _additionalStatusData, value ?? new List<string>(), EProperty.AdditionalStatusData);
        }

        /// <summary>Where the feature is shown among its device's features (1 is first; 0 is not set).</summary>
        public int DisplayPriority => _displayPriority;

        public int DisplayType
        {
            get => _displayType;
            set => Set(ref _displayType, value, EProperty.DisplayType);
        }

        public void SetDisplayPriority(int priority)
        {
            Set(ref _displayPriority, priority, EProperty.FeaturePriority);
        }

        public void AddStatusControls(List<StatusControl> statusControls)
        {
            if (statusControls == null || statusControls.Count == 0) return;
            _statusControls.AddRange(statusControls);
            if (_cacheChanges) Changes[EProperty.StatusControls] = _statusControls;
        }

        public void AddStatusGraphics(List<StatusGraphic> statusGraphics)
        {
            if (statusGraphics == null || statusGraphics.Count == 0) return;
            _statusGraphics.AddRange(statusGraphics);
            if (_cacheChanges) Changes[EProperty.StatusGraphics] = _statusGraphics;
        }

        public bool HasControlForValue(double value)
        {
            return _statusControls.ContainsValue(value);
        }

        public bool HasGraphicForValue(double value)
        {
            return _statusGraphics.ContainsValue(value);
        }

        public bool HasControlForUse(EControlUse controlUse)
        {
            return GetFirstControlForUse(controlUse) != null;
        }

        /// <summary>The first control with the given use, in the order they were added; null when none has it.</summary>
        public StatusControl GetFirstControlForUse(EControlUse controlUse)
        {
            return _statusControls.Values.FirstOrDefault(c => c.ControlUse == controlUse);
        }
    }
}
