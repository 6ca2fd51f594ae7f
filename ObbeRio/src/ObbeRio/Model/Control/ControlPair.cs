using System;
using Newtonsoft.Json;

namespace ObbeRio.Model.Control
{
    /// <summary>
    /// contains all the information needed to display a control in Mobility.
    /// </summary>
    [JsonObject]
    [Serializable]
    public partial class ControlPair
    {
        /// <summary>
        /// Used by Json.NET. Properties absent from the JSON keep their defaults, so Range and
        /// ControlLocation stay null.
        /// </summary>
        [JsonConstructor]
        public ControlPair()
        {
        }
        /// <summary>
        /// Shallow copy. Range and ControlLocation are classes, so the copy shares those instances
        /// with the source, as well as the ControlStringList and ControlStringSelected references.
        /// Editing one of them through either pair changes both.
        /// </summary>
        public ControlPair(ControlPair controlPair)
        {
            // A null controlPair throws NullReferenceException at this first read.
            DoUpdate = controlPair.DoUpdate;
            SingleRangeEntry = controlPair.SingleRangeEntry;
            // Stored as a plain int, so it is serialized as a number and no enum check applies
            // when it is read.
            ControlButtonType = controlPair.ControlButtonType;
            ControlButtonCustom = controlPair.ControlButtonCustom;
            CCIndex = controlPair.CCIndex;
            Range = controlPair.Range; 
            Ref = controlPair.Ref;
            Label = controlPair.Label;
            // Json.NET writes this enum as its numeric value unless a string enum converter is
            // configured.
            ControlType = controlPair.ControlType;
            // ControlLocation and the flat ControlLocRow, ControlLocColumn and
            // ControlLocColumnSpan are held separately. Nothing here keeps them in step, so a
            // change to one is not reflected in the other.
            ControlLocation = controlPair.ControlLocation;
            ControlLocRow = controlPair.ControlLocRow;
            ControlLocColumn = controlPair.ControlLocColumn;
            ControlLocColumnSpan = controlPair.ControlLocColumnSpan;
            ControlUse = controlPair.ControlUse;
            ControlValue = controlPair.ControlValue;
            ControlString = controlPair.ControlString;
            ControlStringList = controlPair.ControlStringList;
            ControlStringSelected = controlPair.ControlStringSelected;
            ControlFlag = controlPair.ControlFlag;
        }

        /// <summary>
        /// True if this control has the ability to be updated from another control on the same 
        /// page. If True, every control paired with this one has its Update method called upon 
        /// any of those controls being used.
        /// </summary>
        [JsonProperty("Do_Update")]
        public bool DoUpdate { get; set; }

        /// <summary>
        /// True if the select to control is a Single Range.
        /// </summary>
        [JsonProperty("SingleRangeEntry")]
        public bool SingleRangeEntry { get; set; }

        /// <summary>
        /// See EControlButtonType.
        /// </summary>
        [JsonProperty("ControlButtonType")]
        public int ControlButtonType { get; set; }

        /// <summary>
        /// The custom name for the button if the ControlButtonType is set to Custom.
        /// </summary>
        [JsonProperty("ControlButtonCustom")]
        public string ControlButtonCustom { get; set; }

        /// <summary>
        /// The 0 based index of the control as it appears on the device UI. This value is 
        /// mostly used for TOUCH! It has limited use in mobility, however, because most 
        /// mobility clients use a row/column layout.
        /// </summary>
        [JsonProperty("CCIndex")]
        public int CCIndex { get; set; }

        /// <summary>
        /// The Range contains most of the information necessary for drawing a control of type 
        /// ControlType.Single_Range or ControlType.Multi_Value. In the case of a Multi_Value
        /// control, Range will be null.
        /// </summary>
        [JsonProperty("Range")]
        public Range Range { get; set; }

        /// <summary>
        /// The ref to the device (e.g.: "1235") or .Event (e.g.: "EventName.Event") for the 
        /// ControlPair.
        /// </summary>
        [JsonProperty("Ref")]
        public string Ref { get; set; }

        /// <summary>
        /// The Label of the control in the UI. Can be the name of the device or event if 
        /// ControlButtonType is EControlButtonType.Standard, or a custom name if
        /// ControlButtonType is EControlButtonType.Custom.
        /// </summary>
        [JsonProperty("Label")]
        public string Label { get; set; }

        /// <summary>
        /// The type of control being represented. See EControlType.
        /// </summary>
        [JsonProperty("ControlType")]
        public EControlType ControlType { get; set; }

        /// <summary>
        /// Defines the row and column spanning the control is to take place when displayed in 
        /// mobility.
        /// </summary>
        [JsonProperty("ControlLocation")]
        public ControlLocation ControlLocation { get; set; }
        
        /// <summary>
        /// The 0-based index of the row in which the control is to start.
        /// </summary>
        [JsonProperty("ControlLoc_Row")]
        public int ControlLocRow { get; set; }

        /// <summary>
        /// The 0-based index of the column at which the control is to start.
        /// </summary>
        [JsonProperty("ControlLoc_Column")]
        public int ControlLocColumn { get; set; }

        /// <summary>
        /// The number of columns the control is to span.
        /// </summary>
        [JsonProperty("ControlLoc_ColumnSpan")]
        public int ControlLocColumnSpan { get; set; }

        /// <summary>
        /// The intended use for the control. Defined in Scheduler.Classes.DeviceClass as 
        /// LightOnStatus, LightOffStatus, DimmerLevel, StatusOnly, VoltageStatus, TempOther, 
        /// TempOut, HtrModeOut, TempCool, HtrModeCool, TempHeat, HtrModeHeat, UnknownValue, 
        /// OverFlow, Motion, HumidityOut, Doorbell, PowerConsumption, EnergyCost
        /// </summary>
        [JsonProperty("ControlUse")]
        public int ControlUse { get; set; }

        /// <summary>
        /// (When available) The value of a Single_Range control, or the default of the 
        /// combobox.
        /// </summary>
        [JsonProperty("ControlValue")]
        public double ControlValue { get; set; }

        /// <summary>
        /// The text value representing a Single_Range control just as it was represented
        /// when the control was opened for controlling.
        /// </summary>
        [JsonProperty("ControlString")]
        public string ControlString { get; set; }

        /// <summary>
        /// A list of all items in a Multi_Value combobox.
        /// </summary>
        [JsonProperty("ControlStringList")]
        public object ControlStringList { get; set; }

        /// <summary>
        /// The item from ControlStringList that was selected (when the control was opened 
        /// for controlling) from a Multi_Value combobox.
        /// </summary>
        [JsonProperty("ControlStringSelected")]
        public object ControlStringSelected { get; set; }

        /// <summary>
        /// If True, this control needs an Apply button.
        /// </summary>
        [JsonProperty("ControlFlag")]
        public bool ControlFlag { get; set; }

        /// <summary>
        /// An override which is used for the text representation of the control within the
        /// TreeView.
        /// </summary>
        /// <returns>The Lable value from the ControlPair.</returns>
        public override string ToString()
        {
            // Returns null when Label was never set.
            return Label;
        }
    }
}
