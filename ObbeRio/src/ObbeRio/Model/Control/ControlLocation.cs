using System;
using Newtonsoft.Json;

namespace ObbeRio.Model.Control
{
    /// <summary>
    /// Defines the row and column spanning the control is to take place when displayed in mobility
    /// </summary>
    [Serializable, JsonObject]
    public class ControlLocation
    {
        /// <summary>
        /// The index of the row at which the control should start
        /// </summary>
        [JsonProperty("Row")]
        public int Row { get; set; }

        /// <summary>
        /// The index of the column at which the control should start
        /// </summary>
        [JsonProperty("Column")]
        public int Column { get; set; }

        /// <summary>
        /// The number of columns the control should span
        /// </summary>
        [JsonProperty("ColumnSpan")]
        public int ColumnSpan { get; set; }
    }
}
