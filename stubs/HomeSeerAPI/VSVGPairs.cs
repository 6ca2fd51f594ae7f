// Stands in for HomeSeerAPI.VSVGPairs of the maker's legacy application API (HomeSeerAPI.dll): value/status and value/graphic pairs.
using System;
using System.Globalization;
using HomeSeerAPI.CAPI;
using HomeSeerAPI.Enums;

namespace HomeSeerAPI.VSVGPairs
{
    /// <summary>Whether a pair holds one value or a range (Single/SingleRange are the older names).</summary>
    [Serializable]
    public enum VSVGPairType { SingleValue = 1, Single = SingleValue, Range = 2, SingleRange = Range }

    /// <summary>A value (or range) of a device with the status text shown and the control offered for it.</summary>
    [Serializable]
    public class VSPair
    {
        private ePairStatusControl mControlStatus;

        public VSPair(ePairStatusControl statusControl)
        {
            mControlStatus = statusControl;
        }

        public ePairStatusControl ControlStatus => mControlStatus;

        /// <summary>Changes whether the pair is status, control or both (used by the pair lists when moving a pair).</summary>
        public ePairStatusControl NewControlStatusUpdateForUtilityOnly { set => mControlStatus = value; }

        public VSVGPairType PairType { get; set; } = VSVGPairType.SingleValue;
        public double Value { get; set; }
        public string Status { get; set; } = "";
        public double RangeStart { get; set; }
        public double RangeEnd { get; set; }
        public string RangeStatusPrefix { get; set; } = "";
        public string RangeStatusSuffix { get; set; } = "";
        public int RangeStatusDecimals { get; set; }
        public double RangeStatusDivisor { get; set; }
        public double ValueOffset { get; set; }
        public bool IncludeValues { get; set; } = true;
        public bool HasScale { get; set; }
        public bool ZeroPadding { get; set; }
        public bool HasAdditionalData { get; set; }
        public CAPIControlType Render { get; set; } = CAPIControlType.Not_Specified;
        public CAPIControlLocation Render_Location { get; set; } = new CAPIControlLocation();
        public ePairControlUse ControlUse { get; set; } = ePairControlUse.Not_Specified;
        public CAPIControlButtonImage PairButtonImageType { get; set; } = CAPIControlButtonImage.Not_Specified;
        public string PairButtonImage { get; set; } = "";
        public string[] StringList { get; set; }

        /// <summary>The status text for Value: the pair's Status for a single value, the formatted number for a range.</summary>
        public string GetPairString(double value, string scale, string[] addData)
        {
            if (PairType == VSVGPairType.Range) return GetRangePairString(value, scale, addData);
            return Status ?? "";
        }

        /// <summary>Prefix, the value shown through offset, divisor and decimals (if IncludeValues), then suffix; "@S@" becomes the scale text.</summary>
        public string GetRangePairString(double value, string scale, string[] addData)
        {
            string number = "";
            if (IncludeValues)
            {
                double shown = StatusValue(value);
                number = shown.ToString("F" + Math.Max(0, RangeStatusDecimals).ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture);
                if (ZeroPadding)
                {
                    int width = StatusValue(Math.Max(Math.Abs(RangeStart), Math.Abs(RangeEnd)))
                        .ToString("F" + Math.Max(0, RangeStatusDecimals).ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture).Length;
                    number = number.PadLeft(width, '0');
                }
            }
            string text = (RangeStatusPrefix ?? "") + number + (RangeStatusSuffix ?? "");
            if (HasScale) text = text.Replace("@S@", scale ?? "");
            return text;
        }

        /// <summary>The number a range shows for a device value: (value + offset) / divisor.</summary>
        private double StatusValue(double value)
        {
            double v = value + ValueOffset;
            if (RangeStatusDivisor > 0) v /= RangeStatusDivisor;
            return v;
        }

        /// <summary>The inverse of the shown number: the control value for a shown value.</summary>
        public double ReverseRangeStatusToControl(double shown)
        {
            double v = shown;
            if (RangeStatusDivisor > 0) v *= RangeStatusDivisor;
            return v - ValueOffset;
        }
    }

    /// <summary>A value (or range) of a device with the image shown for it.</summary>
    [Serializable]
    public class VGPair
    {
        public VSVGPairType PairType { get; set; } = VSVGPairType.SingleValue;
        public double Value { get; set; }
        public double Set_Value { set => Value = value; }
        public double RangeStart { get; set; }
        public double RangeEnd { get; set; }
        public string Graphic { get; set; } = "";
        public string Label { get; set; } = "";
        public CAPIControl.clsValueRange Range { get; set; }
        public bool HasAdditionalData { get; set; }
        /// <summary>The control use the graphic stands for, as its number.</summary>
        public int Protection { get; private set; }
        public int ProtectionSet { set => Protection = value; }

        /// <summary>The graphic when value is this pair's value (or inside its range), else "".</summary>
        public string GetGraphic(double value)
        {
            bool match = PairType == VSVGPairType.Range ? value >= RangeStart && value <= RangeEnd : value == Value;
            return match ? (Graphic ?? "") : "";
        }
    }
}
