/*
 * Models one dashboard widget that Newtonsoft.Json stores and restores: placement, size, styling
 * and a string dictionary of per-widget saved values. Each construction gives a fresh GUID Id, so
 * Copy and the copy constructors yield widgets with new identities while carrying chosen fields
 * across. The Row, Column and span setters clamp input, and equality and hashing use only Id,
 * DashboardId and Type. WidgetEventArgs carries just a widget Id.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ObbeRio.Model.Dashboards.Widgets
{
    [JsonObject]
    public class Widget
    {
        public int Index { get; set; }

        #region JSON Properties

        /// <summary>
        /// A new GUID string is made per instance and no copy path carries it over, so a copy
        /// compares unequal to its source.
        /// </summary>
        [JsonProperty("Id")]
        public string Id { get; private set; } = Guid.NewGuid().ToString();

        /// <summary>
        /// Id with the hyphens removed, so a 36-character GUID string becomes 32 characters; the
        /// setter discards any value, so this always follows Id.
        /// </summary>
        [JsonProperty("IdTrimmed")]
        public string IdTrimmed
        {
            get => Id.Replace("-", "");
            set
            {
                //nothing required, no-op
            }
        }

        [JsonProperty("Type")]
        public EWidgetType Type { get;  private set; }

        [JsonProperty("DashboardId")]
        public string DashboardId { get; set; } = string.Empty;

        [JsonProperty("Name")]
        public string Name { get; set; } = string.Empty;

        [JsonProperty("NameColor")]
        public string NameColor { get; set; } = "#007bff";

        [JsonProperty("NameSize")]
        public string NameSize { get; set; } = "16";

        [JsonProperty("CardFile")]
        public string CardFile { get; set; } = string.Empty;
        [JsonProperty("Width")]
        public int Width { get; set; } = 0;
        [JsonProperty("Height")]
        public int Height { get; set; } = 0;
        [JsonProperty("Top")]
        public int Top { get; set; } = -1;
        [JsonProperty("Left")]
        public int Left { get; set; } = -1;
        [JsonProperty("BorderSize")]
        public int BorderSize { get; set; } = 1;
        [JsonProperty("BorderRadius")]
        public string BorderRadius { get; set; } = "5";
        [JsonProperty("BorderColor")]
        public string BorderColor { get; set; } = "#000000";
        [JsonProperty("BackgroundColor")]
        public string BackgroundColor { get; set; } = "#FFFFFF";
        [JsonProperty("BackgroundImage")]
        public string BackgroundImage { get; set; } = "";
        [JsonProperty("StretchBackground")]
        public bool StretchBackground { get; set; } = false;
        [JsonProperty("BackgroundOpacity")]
        public string BackgroundOpacity { get; set; } = "";

        [JsonProperty("SavedValues")]
        private Dictionary<string, string> _SavedValues = new Dictionary<string, string>();

        private int _order = 1;

        /// <summary>
        /// Removing first means saving the same name twice replaces the value instead of throwing
        /// on a duplicate key.
        /// </summary>
        public void SaveSavedValue(string name, string value)
        {
            if (_SavedValues.ContainsKey(name))
            {
                _SavedValues.Remove(name);
            }
            _SavedValues.Add(name, value);
        }
        /// <summary>
        /// A name never saved yields an empty string, not null, just like a value saved as empty.
        /// </summary>
        public string GetSavedValue(string name)
        {
            if (_SavedValues.ContainsKey(name))
            {
                return _SavedValues[name];
            }
            return "";
        }
        public void ClearSavedValues()
        {
            this._SavedValues.Clear();
        }

        /// <summary>
        /// Hands out the live dictionary rather than a copy, so caller edits change this widget's
        /// serialized saved values.
        /// </summary>
        public Dictionary<string, string> GetSavedValues()
        {
            return this._SavedValues;
        }

        public int Order
        {
            get
            {
                return _order;
            }
            set
            {
                _order = value;
            }
        }

        #region Row, Column, RowSpan, ColumnSpan
        [JsonIgnore]
        private int _row = -2;
        [JsonProperty("Row")]
        public int Row
        {
            get
            {
                return _row;
            }
            // -2 marks an unset row and passes through; any other value is held to 0..100, so -1
            // becomes 0 and 250 becomes 100.
            set
            {
                if (value == -2)
                {
                    _row = value;
                }
                else
                _row = value < 0 ? 0 : (value > 100 ? 100 : value);
            }
        }

        [JsonIgnore]
        private int _column = -2;
        [JsonProperty("Column")]
        public int Column
        {
            get
            {
                return _column;
            }
            // -2 passes through as unset; otherwise negatives become 0 and anything above 4
            // becomes 3, so -5 gives 0, 9 gives 3 and 4 stays 4.
            set
            {
                if (value == -2)
                {
                    _column = value;
                }
                else
                _column = value < 0 ? 0 : (value > 4 ? 3 : value);
            }
        }

        [JsonIgnore]
        private int _rowSpan = 1;
        [JsonProperty("RowSpan")]
        public int RowSpan
        {
            get => _rowSpan;
            // Both spans are held to 1..4: 0 becomes 1 and 6 becomes 4.
            set => _rowSpan = value < 1 ? 1 : value > 4 ? 4 : value;
        }

        [JsonIgnore]
        private int _columnSpan = 1;
        [JsonProperty("ColumnSpan")]
        public int ColumnSpan
        {
            get => _columnSpan;
            set => _columnSpan = value < 1 ? 1 : value > 4 ? 4 : value;
        }

        [JsonProperty("ShowName")]
        public bool ShowName { get; set; } = true;

        [JsonProperty("ShowStatusImage")]
        public bool ShowStatusImage { get; set; } = true;

        [JsonProperty("ConfirmBeforeControl")]
        public bool ConfirmBeforeControl { get; set; } = false;

        /// <summary>
        /// Inclusive last row covered: Row 2 with RowSpan 3 gives 4.
        /// </summary>
        [JsonIgnore]
        public int LastRow => Row + RowSpan - 1;

        [JsonIgnore]
        public int LastColumn => Column + ColumnSpan - 1;
        #endregion
        #endregion

        #region Constructors

        [JsonConstructor]
        public Widget(EWidgetType widgetType)
        {
            Type = widgetType;
        }

        public Widget(EWidgetType widgetType, string dashboardId) : this(widgetType)
        {
            DashboardId = dashboardId;
        }

        /// <summary>
        /// Light copy keeping only Type, DashboardId, Index, Name, ShowName and ShowStatusImage;
        /// styling, size, placement and saved values stay at defaults.
        /// </summary>
        public Widget Copy()
        {
            var widget = new Widget(Type,DashboardId)
            {
                Index = Index,
                Name = Name,
                ShowName = ShowName,
                ShowStatusImage = ShowStatusImage
            };
            return widget;
        }
        public Widget(Widget widget) : this(widget.Type, widget.DashboardId)
        {
            CopyFrom(widget);
        }

        public Widget(Widget widget, string dashboardId) : this(widget.Type, dashboardId)
        {
            CopyFrom(widget);
        }

        /// <summary>
        /// Type and DashboardId come from the calling constructor. Saved values are copied entry by
        /// entry into this widget's own dictionary, so the two widgets do not share it; Row,
        /// Column, spans, Top, Left and name styling keep their defaults.
        /// </summary>
        private void CopyFrom(Widget widget)
        {
            Index = widget.Index;
            Name = widget.Name;
            ShowName = widget.ShowName;
            ShowStatusImage = widget.ShowStatusImage;
            BackgroundOpacity = widget.BackgroundOpacity;
            BackgroundColor = widget.BackgroundColor;
            BackgroundImage = widget.BackgroundImage;
            StretchBackground = widget.StretchBackground;
            BorderSize = widget.BorderSize;
            BorderColor = widget.BorderColor;
            BorderRadius = widget.BorderRadius;
            Width = widget.Width;
            Height = widget.Height;

            _SavedValues.Clear();
            foreach (var pair in widget._SavedValues)
            {
                _SavedValues.Add(pair.Key, pair.Value);
            }

            Order = widget.Order;
            CardFile = widget.CardFile;
        }

        /// <summary>
        /// Identity is only Id, DashboardId and Type; reached only after the null and runtime-type
        /// checks below.
        /// </summary>
        protected bool Equals(Widget other)
        {
            return Id == other.Id && DashboardId == other.DashboardId && Type == other.Type;
        }

        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Needs the exact same runtime type, so a derived-class instance never equals a plain
            // Widget.
            if (obj.GetType() != this.GetType()) return false;
            return Equals((Widget) obj);
        }

        public override int GetHashCode()
        {
            // unchecked lets the multiply-by-397 mixing wrap on overflow. It hashes the same three
            // fields Equals compares, so changing DashboardId on a widget held in a hash set
            // changes its hash.
            unchecked
            {
                var hashCode = (Id != null ? Id.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (DashboardId != null ? DashboardId.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (int) Type;
                return hashCode;
            }
        }

        #endregion
    }

    public class WidgetEventArgs : EventArgs
    {
        public string WidgetId { get; set; }

        public WidgetEventArgs(string widgetId)
        {
            WidgetId = widgetId;
        }
    }
}
