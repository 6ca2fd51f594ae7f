// Stands in for the SDK's HomeSeer.PluginSdk.Devices.StatusGraphic and StatusGraphicCollection: an image and label for a value or range, looked up by value.
using System;
using System.Collections.Generic;
using System.Linq;
using HomeSeer.PluginSdk.Devices.Controls;

namespace HomeSeer.PluginSdk.Devices
{
    [Serializable]
    public class StatusGraphic
    {
        private ValueRange _targetRange;

        public StatusGraphic()
        {
        }

        public StatusGraphic(string imagePath, double targetValue, string label = "")
        {
            Graphic = imagePath;
            Value = targetValue;
            Label = label;
        }

        public StatusGraphic(string imagePath, ValueRange targetRange)
        {
            Graphic = imagePath;
            TargetRange = targetRange;
            IsRange = true;
        }

        public string Graphic { get; set; } = "";
        public double Value { get; set; }
        public string Label { get; set; } = "";
        public bool IsRange { get; set; }
        public bool HasAdditionalData { get; set; }
        public EControlUse ControlUse { get; set; } = EControlUse.NotSet;

        public ValueRange TargetRange
        {
            get => _targetRange;
            set => _targetRange = value;
        }

        /// <summary>The low end of the range; setting it on a graphic without a range starts one.</summary>
        public double RangeMin
        {
            get => _targetRange?.Min ?? Value;
            set
            {
                if (_targetRange == null) _targetRange = new ValueRange(value, value);
                _targetRange.Min = value;
                if (_targetRange.Max < value) _targetRange.Max = value;
            }
        }

        public double RangeMax
        {
            get => _targetRange?.Max ?? Value;
            set
            {
                if (_targetRange == null) _targetRange = new ValueRange(Value, value);
                _targetRange.Max = value;
                if (_targetRange.Min > value) _targetRange.Min = value;
            }
        }

        /// <summary>The value the graphic stands for: the start of its range, or its single value.</summary>
        public double GetTargetValue()
        {
            return IsRange ? RangeMin : Value;
        }

        public bool IsValueInRange(double value)
        {
            if (IsRange) return _targetRange != null && _targetRange.IsValueInRange(value);
            return Math.Abs(Value - value) < 0.0000001;
        }

        /// <summary>The status text for <paramref name="value"/>; null when the value is not this graphic's.</summary>
        public string GetLabelForValue(double value, string[] additionalData = null)
        {
            return StatusText.ForValue(value, IsRange, _targetRange, Value, Label, HasAdditionalData, additionalData);
        }

        /// <summary>
        /// True only with a label to show: a graphic without one (as devices.html's On/Off graphics) gives False, so
        /// EvTrig_DEVICE_VALUE falls back to the control's label and CAPICode / Status keep the pair text.
        /// </summary>
        public bool TryGetLabelForValue(out string label, double value, string[] additionalData = null)
        {
            label = GetLabelForValue(value, additionalData);
            return !string.IsNullOrEmpty(label);
        }

        public StatusGraphic Clone()
        {
            var copy = (StatusGraphic)MemberwiseClone();
            copy._targetRange = _targetRange?.Clone();
            return copy;
        }
    }

    /// <summary>Status graphics of a feature, found by the value they stand for.</summary>
    [Serializable]
    public class StatusGraphicCollection
    {
        private readonly List<StatusGraphic> _graphics = new List<StatusGraphic>();

        public List<StatusGraphic> Values => _graphics.ToList();

        public int Count => _graphics.Count;

        /// <summary>The graphic for a value (single values first, then ranges); null when none fits.</summary>
        public StatusGraphic this[double value] => Find(value);

        public void Add(StatusGraphic statusGraphic)
        {
            if (statusGraphic == null) throw new ArgumentNullException(nameof(statusGraphic));
            // One graphic per target value: a new one replaces the old.
            _graphics.RemoveAll(g => g.IsRange == statusGraphic.IsRange && SameTarget(g, statusGraphic));
            _graphics.Add(statusGraphic);
            _graphics.Sort((x, y) => x.GetTargetValue().CompareTo(y.GetTargetValue()));
        }

        public void AddRange(IEnumerable<StatusGraphic> statusGraphics)
        {
            if (statusGraphics == null) return;
            foreach (var g in statusGraphics) Add(g);
        }

        public bool Remove(StatusGraphic statusGraphic)
        {
            return _graphics.Remove(statusGraphic);
        }

        public bool ContainsValue(double value)
        {
            return Find(value) != null;
        }

        public List<StatusGraphic> GetGraphicsForRange(double min, double max)
        {
            return _graphics.Where(g => g.IsRange ? g.RangeMin <= max && g.RangeMax >= min : g.Value >= min && g.Value <= max).ToList();
        }

        private StatusGraphic Find(double value)
        {
            return _graphics.FirstOrDefault(g => !g.IsRange && g.IsValueInRange(value))
                   ?? _graphics.FirstOrDefault(g => g.IsRange && g.IsValueInRange(value));
        }

        private static bool SameTarget(StatusGraphic a, StatusGraphic b)
        {
            return a.IsRange ? a.RangeMin == b.RangeMin && a.RangeMax == b.RangeMax : a.Value == b.Value;
        }
    }

    /// <summary>How a status graphic or control writes its text for a value.</summary>
    internal static class StatusText
    {
        internal static string ForValue(double value, bool isRange, ValueRange range, double single, string label,
            bool hasAdditionalData, string[] additionalData)
        {
            string text;
            if (isRange)
            {
                if (range == null || !range.IsValueInRange(value)) return null;
                var number = range.GetStringForValue(value);
                text = string.IsNullOrEmpty(label) ? number : label + " " + number;
            }
            else
            {
                if (Math.Abs(single - value) >= 0.0000001) return null;
                text = label ?? "";
            }

            // Additional data fills the numbered places {0}, {1}, ... of the text.
            if (hasAdditionalData && additionalData != null)
            {
                for (var i = 0; i < additionalData.Length; i++)
                {
                    text = text.Replace("{" + i + "}", additionalData[i] ?? "");
                }
            }

            return text;
        }
    }
}
