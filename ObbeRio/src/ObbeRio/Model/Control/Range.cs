using System;
using Newtonsoft.Json;

namespace ObbeRio.Model.Control
{
    /// <summary>
    /// Contains the details for a range control for display in mobility.
    /// </summary>
    [JsonObject]
    public class Range
    {
        /// <summary>
        /// Everything starts at its default: RangeStart and RangeEnd are 0, HasScale is false, the
        /// strings are null, and RangeStatusDivisor is 0. A divisor that was never set therefore
        /// reads as zero, not one.
        /// </summary>
        public Range()
        {
        }

        /// <summary>
        /// The number at which the range starts; usually 0.
        /// </summary>
        [JsonProperty("RangeStart")]
        public double RangeStart { get; set; }

        /// <summary>
        /// The number at which the range ends; usually 255.
        /// </summary>
        [JsonProperty("RangeEnd")]
        public double RangeEnd { get; set; }

        /// <summary>
        /// If the range device has scaling, this is the number to replace with a word.
        /// </summary>
        [JsonProperty("ScaleReplace")]
        public string ScaleReplace { get; set; }

        /// <summary>
        /// True if the device does scaling; else False.
        /// </summary>
        [JsonProperty("HasScale")]
        public bool HasScale { get; set; }

        /// <summary>
        /// The offset from the numbers provided between RangeStart and RangeEnd when near 
        /// those numbers. For example, if the device range is 0 - 101, but really is 0 - 100 
        /// + the ScaleReplace word ("off"), RangeStatusValueOffset would be 1, and "off" would 
        /// replace "0".
        /// </summary>
        [JsonProperty("RangeStatusValueOffset")]
        public double RangeStatusValueOffset { get; set; }

        /// <summary>
        /// The prefix for the number. For example, if the device's range is 0 - 30 with a
        /// temperature, then this will be the degree symbol.
        /// </summary>
        [JsonProperty("RangeStatusPrefix")]
        public string RangeStatusPrefix { get; set; }

        /// <summary>
        /// The suffix for the number. For example, if the device's range is 0 - 100 with a 
        /// percentage, then this will be the percent symbol.
        /// </summary>
        [JsonProperty("RangeStatusSuffix")]
        public string RangeStatusSuffix { get; set; }

        /// <summary>
        /// The number of decimal places to which to round.
        /// </summary>
        [JsonProperty("RangeStatusDecimals")]
        public int RangeStatusDecimals { get; set; } = 0;

        /// <summary>
        /// If the device has a special input/output within the device range, this is what to divide 
        /// out before sending the number to the controller.
        /// </summary>
        [JsonProperty("RangeStatusDivisor")]
        public int RangeStatusDivisor { get; set; } = 0;
    }
}
