// Stands in for the SDK's HomeSeer.PluginSdk.Devices.ValueRange: a min..max range of values and how a value in it is written.
using System;
using System.Globalization;

namespace HomeSeer.PluginSdk.Devices
{
    [Serializable]
    public class ValueRange
    {
        private int _decimalPlaces;
        private double _divisor = 1;

        public ValueRange(double min, double max)
        {
            // The bounds are kept in order, so a reversed pair still gives a usable range.
            Min = Math.Min(min, max);
            Max = Math.Max(min, max);
        }

        public double Min { get; set; }
        public double Max { get; set; }
        public string Prefix { get; set; } = "";
        public string Suffix { get; set; } = "";
        public double Offset { get; set; }

        public int DecimalPlaces
        {
            get => _decimalPlaces;
            set => _decimalPlaces = value < 0 ? 0 : value;
        }

        /// <summary>What the value is divided by before it is shown; zero would divide by nothing, so it stays 1.</summary>
        public double Divisor
        {
            get => _divisor;
            set => _divisor = value == 0 ? 1 : value;
        }

        public bool IsValueInRange(double value)
        {
            return value >= Min && value <= Max;
        }

        /// <summary>The value as shown: offset taken off, divided, rounded to DecimalPlaces, with prefix and suffix.</summary>
        public string GetStringForValue(double value)
        {
            var shown = Math.Round((value - Offset) / Divisor, DecimalPlaces);
            return (Prefix ?? "") + shown.ToString("F" + DecimalPlaces, CultureInfo.CurrentCulture) + (Suffix ?? "");
        }

        public ValueRange Clone()
        {
            return (ValueRange)MemberwiseClone();
        }
    }
}
