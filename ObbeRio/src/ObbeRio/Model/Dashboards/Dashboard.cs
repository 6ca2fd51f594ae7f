/*
 * Holds the layout and styling settings of one dashboard, serialized with Newtonsoft.Json,
 * together with the exceptions raised when a grid or saved widgets cannot be used. Dashboards are
 * identified by Id alone. Equality and hashing ignore every other property, so a renamed or
 * restyled copy still matches the original. NoWidgetsFoundException is what
 * FileHelper.GetWidgetsFile throws when a user's widget file is missing or its path is unusable.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ObbeRio.Model.Dashboards
{
    [JsonObject]
    public class Dashboard
    {        
        //HSM 2 Style Properties

        [JsonProperty("Name")]
        public string Name { get; set; }

        /// <summary>
        /// Each new instance gets a fresh GUID string. Because the property carries JsonProperty,
        /// Newtonsoft.Json can still write a stored Id through the private setter, so a
        /// deserialized dashboard takes its saved identity.
        /// </summary>
        [JsonProperty("Id")]
        public string Id { get; private set; } = Guid.NewGuid().ToString();

        /// <summary>
        /// UserID and SharedUsers have no JsonProperty attribute, but they are public. Under the
        /// default opt-out member serialization of JsonObject they are still written and read under
        /// their own names.
        /// </summary>
        public int UserID { get; set; }

        public List<int> SharedUsers { get; set; } = new List<int>();

        [JsonProperty("Layout")]
        public DASHBOARD_LAYOUT Layout { get; set; } = DASHBOARD_LAYOUT.MASONRY_AUTO;

        [JsonProperty("NumRows")]
        public int NumRows { get; set; } = 100;
        [JsonProperty("NumColumns")]
        public int NumColumns { get; set; } = 4;

        [JsonProperty("Index")]
        public int Index { get; set; } = -1;

        [JsonProperty("Default")]
        public bool Default { get; set; } = false;


        [JsonProperty("HideHeader")]
        public bool HideHeader { get; set; } = false;

        [JsonProperty("HideNavbar")]
        public bool HideNavbar { get; set; } = false;

        [JsonProperty("BackgroundColor")]
        public string BackgroundColor { get; set; } = "";

        [JsonProperty("BackgroundImage")]
        public string BackgroundImage { get; set; } = "";

        [JsonProperty("BackgroundOpacity")]
        public string BackgroundOpacity { get; set; } = "";

        [JsonProperty("StretchBackground")]
        public bool StretchBackground { get; set; } = false;

        [JsonProperty("FormatBorderSize")]
        public int FormatBorderSize { get; set; } = 1;

        [JsonProperty("FormatBorderRadius")]
        public string FormatBorderRadius { get; set; } = "5";

        //Styles

        [JsonProperty("FormatBorderColor")]
        public string FormatBorderColor { get; set; } = "#000000";

        [JsonProperty("FormatBackgroundColor")]
        public string FormatBackgroundColor { get; set; } = "#FFFFFF";

        [JsonProperty("FormatBackgroundImage")]
        public string FormatBackgroundImage { get; set; } = "";

        [JsonProperty("FormatStretchBackground")]
        public bool FormatStretchBackground { get; set; } = false;

        [JsonProperty("FormatBackgroundOpacity")]
        public string FormatBackgroundOpacity { get; set; } = "";

        /// <summary>
        /// Initializes a new Dashboard
        /// </summary>
        /// <param name="name">Final name of Dashboard</param>
        [JsonConstructor]
        public Dashboard(string name)
        {            
            // Newtonsoft.Json passes the JSON Name value here by matching the parameter name, then
            // fills the remaining properties, including Id, from the JSON.
            Name = name;
        }

        /// <summary>
        /// Initializes a new Dashboard
        /// </summary>
        /// <param name="name">Name of Dashboard (outside Home dashboard)</param>
        /// <param name="isDefault">Whether this is home dashboard or not</param>
        public Dashboard(string name, bool isDefault) : this(name)
        {
            // A home dashboard swaps its GUID for the fixed Id DEFAULT, so any two home dashboards
            // compare equal and hash alike.
            if (isDefault)
            {
                Id = "DEFAULT";
            }
        }

        public override string ToString() => Name;

        /// <summary>
        /// Only Id is compared, which is the same identity rule GetHashCode relies on.
        /// </summary>
        private bool Equals(Dashboard other)
        {
            return Id == other.Id;
        }

        public override bool Equals(Object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // This is an exact type check, so an instance of a derived type never equals a plain
            // Dashboard, even with the same Id.
            if (obj.GetType() != this.GetType())
            {
                return false;
            }
            return Equals((Dashboard)obj);
        }

        public override int GetHashCode()
        {
            // Hashes the same Id that Equals compares, so equal dashboards land in the same
            // bucket. A null Id hashes to 0.
            return (this.Id != null ? this.Id.GetHashCode() : 0);
        }
    }

    /// <summary>
    /// Carries a fixed message and has no constructor for a custom message or an inner exception.
    /// </summary>
    public class GridSizeException : Exception
    {
        public GridSizeException() : base("Grid does not have enough rows")
        {
        }
    }

    public class NoWidgetsFoundException : Exception
    {
        public NoWidgetsFoundException() : base("No widgets have been saved for this session")
        {
        }

        /// <summary>
        /// FileHelper.GetWidgetsFile uses this constructor to keep the underlying file-system error
        /// as InnerException.
        /// </summary>
        public NoWidgetsFoundException(Exception innerException) : base("No widgets have been saved for this session", innerException)
        {
        }

        public NoWidgetsFoundException(string message) : base(message)
        {
        }

        public NoWidgetsFoundException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
