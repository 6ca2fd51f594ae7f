using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using ObbeRio.Model.Dashboards.Widgets;
using ZenmeTo.Util;

namespace ObbeRio.Model.Dashboards
{
    /// <summary>
    /// One list per concrete widget type, so each entry reads back as its own class without type
    /// names stored in the JSON.
    /// </summary>
    [JsonObject]
    public class WidgetFile
    {
        private List<DeviceWidget> _deviceWidgets = new List<DeviceWidget>();

        [JsonProperty("DeviceWidgets")]
        public List<DeviceWidget> DeviceWidgets
        {
            get => _deviceWidgets;
            // An explicit null in the file becomes an empty list, so GetWidgets can loop over
            // every list without null checks.
            set => _deviceWidgets = value ?? new List<DeviceWidget>();
        }

        private List<ThermostatWidget> _thermostatWidgets = new List<ThermostatWidget>();

        [JsonProperty("ThermostatWidgets")]
        public List<ThermostatWidget> ThermostatWidgets
        {
            get => _thermostatWidgets;
            set => _thermostatWidgets = value ?? new List<ThermostatWidget>();
        }
		
		private List<EventWidget> _eventWidgets = new List<EventWidget>();

        [JsonProperty("EventWidgets")]
        public List<EventWidget> EventWidgets
        {
            get => _eventWidgets;
            // The setter is private, but the JsonProperty attribute lets Json.NET still assign it
            // on load.
            private set => _eventWidgets = value ?? new List<EventWidget>();
        }
		
		private List<CameraWidget> _cameraWidgets = new List<CameraWidget>();

		[JsonProperty("CameraWidgets")]
		public List<CameraWidget> CameraWidgets
		{
			get => _cameraWidgets;
			private set => _cameraWidgets = value ?? new List<CameraWidget>();
		}

		private List<MediaWidget> _mediaWidgets = new List<MediaWidget>();

		[JsonProperty("MediaWidgets")]
		public List<MediaWidget> MediaWidgets
		{
			get => _mediaWidgets;
			private set => _mediaWidgets = value ?? new List<MediaWidget>();
		}

		private List<CustomWidget> _customWidgets = new List<CustomWidget>();

		[JsonProperty("CustomWidgets")]
		public List<CustomWidget> CustomWidgets
		{
			get => _customWidgets;
			private set => _customWidgets = value ?? new List<CustomWidget>();
		}

		private List<Dashboard> _dashboards = new List<Dashboard>();

		[JsonProperty("Dashboards")]
        public List<Dashboard> Dashboards
        {
            get => _dashboards;
            private set => _dashboards = value ?? new List<Dashboard>();
        }

        [JsonConstructor]
        public WidgetFile() { }

        public WidgetFile(List<Widget> widgets, List<Dashboard> dashboards)
        {
            // widgets must not be null. Any type that matches no case below is dropped and not
            // written.
            foreach (var widget in widgets)
            {
                switch (widget)
                {
                    // ThermostatWidget derives from DeviceWidget, so it must be tested first.
                    // Otherwise thermostats would be stored as DeviceWidgets and reload as plain
                    // device widgets.
                    case ThermostatWidget thermostatWidget:
                        ThermostatWidgets.Add(thermostatWidget);
                        break;
                    case DeviceWidget deviceWidget:
                        DeviceWidgets.Add(deviceWidget);
                        break;
                    case EventWidget eventWidget:
                        EventWidgets.Add(eventWidget);
                        break;
                    case CameraWidget cameraWidget:
                        CameraWidgets.Add(cameraWidget);
                        break;
                    case MediaWidget mediaWidget:
                        MediaWidgets.Add(mediaWidget);
                        break;
                    case CustomWidget customWidget:
                        CustomWidgets.Add(customWidget);
                        break;
                }
            }
            // The caller's list is kept, not copied. A null list becomes an empty one through the
            // setter.
            Dashboards = dashboards;
        }

        /// <summary>
        /// Create a dashboard for any widget with a DashboardId that is not in our dashboard list, 
        /// for migrating old format files to the new format
        /// </summary>
        /// <returns>A list of all widgets that were recovered from legacy configuration</returns>
        public List<Widget> GetWidgets()
        {
            // Create our own dashboard to which we will add all the legacy widgets
            var newDashboard = new Dashboard("Recovered");
            // Orphaned widgets are collected here as copies pointing at the new dashboard. The
            // widgets stored in this file keep their old DashboardId, so each call that finds
            // orphans adds another "Recovered" dashboard.
            var legacyWidgets = new List<Widget>();
            var widgets = new List<Widget>();
            // Output order is media, thermostat, device, custom, event, camera. Recovered widgets
            // come after all of them.
            foreach (var widget in MediaWidgets)
            {
                // Check if dashboard ID for widget does not exist in our dashboard list
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                    legacyWidgets.Add(new MediaWidget(widget, newDashboard.Id));
                else
                    widgets.Add(widget);
            }
            // A widget counts as orphaned when its DashboardId is empty or matches no dashboard.
            // For example, Id "x" with dashboards "a" and "b" gives 0 matches.
            foreach (var widget in ThermostatWidgets)
            {
                // Check if dashboard ID for widget does not exist in our dashboard list
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                    legacyWidgets.Add(new ThermostatWidget(widget, newDashboard.Id));
                else
                    widgets.Add(widget);
            }

            foreach (var widget in DeviceWidgets)
            {
                // Check if dashboard ID for widget does not exist in our dashboard list
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                    legacyWidgets.Add(new DeviceWidget(widget, newDashboard.Id));
                else
                    widgets.Add(widget);
            }
            foreach (var widget in CustomWidgets)
            {
                // Check if dashboard ID for widget does not exist in our dashboard list
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                    legacyWidgets.Add(new CustomWidget(widget, newDashboard.Id));
                else
                    widgets.Add(widget);
            }
            
            foreach (var widget in EventWidgets)
            {
                // Check if dashboard ID for widget does not exist in our dashboard list
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                    legacyWidgets.Add(new EventWidget(widget, newDashboard.Id));
                else
                    widgets.Add(widget);
            }

            foreach (var widget in CameraWidgets)
            {
                // Check if dashboard ID for widget does not exist in our dashboard list
                if (widget.DashboardId.IsEmpty() || Dashboards.Count(dashboard => dashboard.Id == widget.DashboardId) < 1)
                    legacyWidgets.Add(new CameraWidget(widget, newDashboard.Id));
                else
                    widgets.Add(widget);
            }
            
            // If we didn't find any widgets we need to migrate return list as is
            if (legacyWidgets.Count == 0)
                return widgets;
            
            // Dashboards is only changed when at least one widget was recovered.
            widgets.AddRange(legacyWidgets);
            // A file with widgets but no dashboards gets "My Home" at Index 0 as well. Three such
            // widgets give [My Home, Recovered], with all three widgets on Recovered.
            if (Dashboards.Count == 0)
                Dashboards.Add(GetDefaultDashboard());
            Dashboards.Add(newDashboard);
            return widgets;
        }

        /// <summary>
        /// Sort the existing dashboards making sure any unindexed dashboards are
        /// placed at the end of the list
        /// </summary>
        /// <returns>Sorted list of dashboards</returns>
        public List<Dashboard> GetDashboards()
        {
            // Dashboards with Index 0 or more keep their stored order and are not re-sorted by
            // Index.
            var sortedDashboards = Dashboards.Where(s => s.Index >= 0).ToList();
            // Dashboards with a negative Index go last, ordered by Name.
            var hiddenDashboards = Dashboards.Where(s => s.Index < 0).OrderBy(s => s.Name);
            foreach (var dashboard in hiddenDashboards)
            {
                // This writes back to the shared Dashboard objects. With indexed dashboards 0 and
                // 1 and hidden ones "B" and "A", "A" gets 2 and "B" gets 3. On a later call they
                // no longer count as hidden.
                dashboard.Index = sortedDashboards.Count;
                sortedDashboards.Add(dashboard);
            }

            // Every returned dashboard has NumRows overwritten with 200, including the stored
            // objects.
            foreach (var dashboard in sortedDashboards) dashboard.NumRows = 200;

            return sortedDashboards;
        }

        private static Dashboard GetDefaultDashboard()
        {
            return new Dashboard("My Home") { Index = 0 };
        }
    }
}
