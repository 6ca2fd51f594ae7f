/*
 * Widget tied to an event by numeric ID and name. Both are get-only and set only in constructors;
 * the JSON constructor receives them from the saved keys. Event builds a new HsEvent from them on
 * every read.
 */
using Newtonsoft.Json;

namespace ObbeRio.Model.Dashboards.Widgets
{
    [JsonObject]
    public class EventWidget : Widget
    {

        /// <summary>
        /// With no setter, Json.NET can fill this only through the eventId constructor parameter.
        /// </summary>
        [JsonProperty("EventId")]
        public int EventId { get; }

        [JsonProperty("EventName")]
        public string EventName { get; }

		[JsonIgnore]
        public Events.HsEvent Event => new Events.HsEvent(EventName, EventId);

		public EventWidget(Events.HsEvent @event) : this(@event.Id, @event.Name)
		{
            
        }

		/// <summary>
		/// Defaults: the display Name copies the event name, the size is 1 column by 2 rows, and
		/// confirmation before control is on.
		/// </summary>
		[JsonConstructor]
		public EventWidget(int eventId, string eventName) : base(EWidgetType.Event)
		{
            EventId = eventId;
            EventName = eventName;
			Name = EventName;
            RowSpan = 2;
            ColumnSpan = 1;
            ConfirmBeforeControl = true;
        }

		public EventWidget(EventWidget widget, string dashboardId) : base(widget, dashboardId)
		{
            EventId = widget.EventId;
            EventName = widget.EventName;
            CopyFrom(widget);
        }

		private void CopyFrom(EventWidget widget)
		{
            ConfirmBeforeControl = widget.ConfirmBeforeControl;
        }

		/// <summary>
		/// Equal only when the base comparison, EventId and EventName all match; GetHashCode
		/// combines the same two fields with multiplier 397.
		/// </summary>
		protected bool Equals(EventWidget other)
		{
			return base.Equals(other) && EventId == other.EventId && EventName == other.EventName;
		}
        
        public override bool Equals(object obj)
		{
			if (obj is null)
				return false;
			if (ReferenceEquals(this, obj))
				return true;
			if (obj.GetType() != GetType())
				return false;

			return Equals((EventWidget)obj);
		}

		public override int GetHashCode()
		{
			unchecked
			{
				var hashCode = base.GetHashCode();
				hashCode = (hashCode * 397) ^ EventId;
				hashCode = (hashCode * 397) ^ (EventName != null ? EventName.GetHashCode() : 0);
				return hashCode;
			}
		}
	}

}
