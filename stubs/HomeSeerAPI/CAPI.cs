// Stands in for HomeSeerAPI.CAPI of the maker's legacy application API (HomeSeerAPI.dll): device control and status records.
using System;
using HomeSeerAPI.Enums;

namespace HomeSeerAPI.CAPI
{
    /// <summary>Outcome of handing one or more controls to the program.</summary>
    [Serializable]
    public enum CAPIControlResponse { Indeterminate = 0, All_Success = 1, Some_Failed = 2, All_Failed = 3 }

    [Serializable]
    public enum CAPIControlButtonImage { Not_Specified = 0, Use_Status_Value = 1, Use_Custom = 2 }

    /// <summary>Where a control is drawn in a device's control grid (row, column, width in columns).</summary>
    [Serializable]
    public class CAPIControlLocation
    {
        public int Row;
        public int Column;
        public int ColumnSpan;
    }

    /// <summary>The status of a device as text, html, image and value.</summary>
    public interface ICAPIStatus
    {
        string Status { get; set; }
        string StatusHTML { get; set; }
        string ImageFile { get; set; }
        string ClassName { get; set; }
        double Value { get; set; }
    }

    [Serializable]
    public class CAPIStatus : ICAPIStatus
    {
        public string Status { get; set; } = "";
        public string StatusHTML { get; set; } = "";
        public string ImageFile { get; set; } = "";
        public string ClassName { get; set; } = "";
        public double Value { get; set; }
    }

    /// <summary>One way to control a device: what to show (label, type, list, range) and what to send (value or string).</summary>
    [Serializable]
    public class CAPIControl
    {
        /// <summary>Range of a ranged control and how its value is shown.</summary>
        [Serializable]
        public class clsValueRange
        {
            public double RangeStart;
            public double RangeEnd;
            public int RangeStatusDecimals;
            public string RangeStatusPrefix = "";
            public string RangeStatusSuffix = "";
            public double RangeStatusValueOffset;
            public double RangeStatusDivisor;
            public bool HasScale;
            public string ScaleReplace = "";
        }

        public CAPIControl()
        {
        }

        public CAPIControl(int dvRef)
        {
            Ref = dvRef;
        }

        public int Ref { get; set; }
        public int CCIndex { get; set; }
        public string Label { get; set; } = "";
        public CAPIControlType ControlType { get; set; } = CAPIControlType.Not_Specified;
        public ePairControlUse ControlUse { get; set; } = ePairControlUse.Not_Specified;
        public double ControlValue { get; set; }
        public string ControlString { get; set; } = "";
        public string[] ControlStringList { get; set; }
        public string ControlStringSelected { get; set; } = "";
        public string ControlButtonCustom { get; set; } = "";
        public CAPIControlButtonImage ControlButtonType { get; set; } = CAPIControlButtonImage.Not_Specified;
        public clsValueRange Range { get; set; }
        public bool SingleRangeEntry { get; set; }
        /// <summary>Whether the device's last-change is marked when the control is carried out.</summary>
        public bool Do_Update { get; set; } = true;
        public CAPIControlLocation ControlLocation { get; set; } = new CAPIControlLocation();

        public int ControlLoc_Row
        {
            get => ControlLocation?.Row ?? 0;
            set { if (ControlLocation == null) ControlLocation = new CAPIControlLocation(); ControlLocation.Row = value; }
        }

        public int ControlLoc_Column
        {
            get => ControlLocation?.Column ?? 0;
            set { if (ControlLocation == null) ControlLocation = new CAPIControlLocation(); ControlLocation.Column = value; }
        }
    }
}
