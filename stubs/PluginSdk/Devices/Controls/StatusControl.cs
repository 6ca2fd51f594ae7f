// Stands in for the SDK's HomeSeer.PluginSdk.Devices.Controls.StatusControl and StatusControlCollection: a control for a value or range, looked up by value.
using System;
using System.Collections.Generic;
using System.Linq;

namespace HomeSeer.PluginSdk.Devices.Controls
{
    [Serializable]
    public class StatusControl
    {
        public StatusControl(EControlType type)
        {
            ControlType = type;
        }

        public EControlType ControlType { get; set; }
        public EControlUse ControlUse { get; set; } = EControlUse.NotSet;
        public double TargetValue { get; set; }
        public ValueRange TargetRange { get; set; } = new ValueRange(0, 0);
        public bool IsRange { get; set; }
        public string Label { get; set; } = "";
        public ControlLocation Location { get; set; } = new ControlLocation();
        public List<string> ControlStates { get; set; } = new List<string>();
        public bool HasAdditionalData { get; set; }

        /// <summary>True when the control only sends commands and its value is never shown as a status.</summary>
        public bool IsInvalidStatusTarget { get; set; }

        public bool IsValueInRange(double value)
        {
            if (IsRange) return TargetRange != null && TargetRange.IsValueInRange(value);
            return Math.Abs(TargetValue - value) < 0.0000001;
        }

        /// <summary>The text for <paramref name="value"/>; null when the value is not this control's.</summary>
        public string GetLabelForValue(double value, string[] additionalData = null)
        {
            return StatusText.ForValue(value, IsRange, TargetRange, TargetValue, Label, HasAdditionalData, additionalData);
        }

        public bool TryGetLabelForValue(out string label, double value, string[] additionalData = null)
        {
            label = GetLabelForValue(value, additionalData);
            return label != null;
        }
    }

    /// <summary>Status controls of a feature, found by the value they send.</summary>
    [Serializable]
    public class StatusControlCollection
    {
        private readonly List<StatusControl> _controls = new List<StatusControl>();

        public List<StatusControl> Values => _controls.ToList();

        public int Count => _controls.Count;

        /// <summary>The control for a value (single values first, then ranges); null when none fits.</summary>
        public StatusControl this[double value] => Find(value);

        public void Add(StatusControl statusControl)
        {
            if (statusControl == null) throw new ArgumentNullException(nameof(statusControl));
            _controls.Add(statusControl);
        }

        public void AddRange(IEnumerable<StatusControl> statusControls)
        {
            if (statusControls == null) return;
            foreach (var c in statusControls) Add(c);
        }

        public bool Remove(StatusControl statusControl)
        {
            return _controls.Remove(statusControl);
        }

        public bool ContainsValue(double value)
        {
            return Find(value) != null;
        }

        public List<StatusControl> GetControlsForRange(double min, double max)
        {
            return _controls.Where(c => c.IsRange
                ? c.TargetRange != null && c.TargetRange.Min <= max && c.TargetRange.Max >= min
                : c.TargetValue >= min && c.TargetValue <= max).ToList();
        }

        private StatusControl Find(double value)
        {
            return _controls.FirstOrDefault(c => !c.IsRange && c.IsValueInRange(value))
                   ?? _controls.FirstOrDefault(c => c.IsRange && c.IsValueInRange(value));
        }
    }

    /// <summary>Where a control sits on the device's control grid.</summary>
    [Serializable]
    public class ControlLocation
    {
        public int Row { get; set; }
        public int Column { get; set; }
        public int Width { get; set; }
    }

    /// <summary>A command to a feature: the value or text a control sends.</summary>
    [Serializable]
    public class ControlEvent
    {
        public ControlEvent(int targetRef)
        {
            TargetRef = targetRef;
        }

        public int TargetRef { get; set; }
        public int CCIndex { get; set; }
        public string Label { get; set; } = "";
        public double ControlValue { get; set; }
        public string ControlString { get; set; } = "";
        public EControlType ControlType { get; set; }
        public EControlUse ControlUse { get; set; }
    }
}
