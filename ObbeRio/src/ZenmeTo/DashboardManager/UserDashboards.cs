/*
 * Keeps one user's dashboards and widgets in memory, keyed by id, and writes both back to that
 * user's widgets file. The constructor loads the file and fills in a default card file for each
 * widget type. Most mutating methods end by calling WriteWidgetsFile, which saves the whole
 * snapshot rather than just the change. Widgets on a dashboard carry a 1-based Order that the add,
 * move and delete methods number as 1..n, while feature lists inside a widget are numbered from 0.
 * Several methods read or change other users' instances through DashboardManager._user_dashboards.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZenmeTo.DashboardManager
{
    public class UserDashboards
    {
        private int _UserId;
        private HomeSeerAPI.IHSApplication _hsapp;

        /// <summary>
        /// Widgets keyed by their Id. Widgets and WidgetsForDashboard return these same objects, so
        /// changing a returned widget's Order or features changes the stored state.
        /// </summary>
        private Dictionary<string, ObbeRio.Model.Dashboards.Widgets.Widget> _widgets = new Dictionary<string, ObbeRio.Model.Dashboards.Widgets.Widget>();
        private Dictionary<string, ObbeRio.Model.Dashboards.Dashboard> _dashboards = new Dictionary<string, ObbeRio.Model.Dashboards.Dashboard>();

        #region Public Properties
        public bool EditMode { get; set; } = false;
        #endregion

        /// <summary>
        /// A load failure falls back to an empty WidgetFile, so a user with no file starts with
        /// nothing. A later error is caught and only logged: two widgets with the same Id leave
        /// both dictionaries empty, while duplicate dashboard ids leave only the widgets filled.
        /// </summary>
        public UserDashboards(HomeSeerAPI.IHSApplication hs, int userid)
        {
            try
            {
                _hsapp = hs;
                _UserId = userid;

                ObbeRio.Model.Dashboards.WidgetFile widget_file;
                try
                {
                    widget_file = ObbeRio.Model.Data.Local.FileHelper.GetWidgetsFile(_UserId);
                }
                catch (Exception)
                {
                    widget_file = new ObbeRio.Model.Dashboards.WidgetFile();
                }

                var wigets = new Dictionary<string, ObbeRio.Model.Dashboards.Widgets.Widget>();
                foreach (var widget in widget_file.GetWidgets())
                {
                    // Widgets saved without a card file get the built-in template for their type;
                    // types not listed here keep the empty value.
                    if (widget.CardFile == "")
                    {
                        switch (widget.Type)
                        {
                            case ObbeRio.Model.Dashboards.Widgets.EWidgetType.Device:
                                widget.CardFile = "Internal\\card_device.html";
                                break;
                            case ObbeRio.Model.Dashboards.Widgets.EWidgetType.Media:
                                widget.CardFile = "Internal\\card_media.html";
                                break;
                            case ObbeRio.Model.Dashboards.Widgets.EWidgetType.Thermostat:
                                widget.CardFile = "Internal\\card_thermostat.html";
                                break;
                            case ObbeRio.Model.Dashboards.Widgets.EWidgetType.Camera:
                                widget.CardFile = "Internal\\card_camera.html";
                                break;
                        }
                    }
                    wigets.Add(widget.Id, widget);
                }
                // This is assigned only after every widget has loaded, so a failure part way
                // leaves _widgets empty rather than half filled.
                _widgets = wigets;
                _dashboards = widget_file.GetDashboards().ToDictionary(d => d.Id);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error initializing dashboards: " + ex.Message);
            }
        }

        public int UserId
        {
            get { return _UserId; }
        }

        public List<ObbeRio.Model.Dashboards.Dashboard> Dashboards()
        {
            // Sorted by name; the list is a fresh copy, so adding to it does not add a dashboard.
            return _dashboards.Values.OrderBy(e => e.Name).ToList() ?? new List<ObbeRio.Model.Dashboards.Dashboard>();
        }

        /// <summary>
        /// Ignores a dashboard whose Id is already present and does not write the file, so a later
        /// save is needed to persist it.
        /// </summary>
        public void AddDashboard(ObbeRio.Model.Dashboards.Dashboard dashboard)
        {
            if (!_dashboards.ContainsKey(dashboard.Id))
            {
                _dashboards.Add(dashboard.Id, dashboard);
            }
        }

        public string DashboardNameById(string id)
        {
            ObbeRio.Model.Dashboards.Dashboard dashboard;
            _dashboards.TryGetValue(id, out dashboard);
            if (dashboard != null)
            {
                return dashboard.Name;
            }
            else
            {
                // Unknown ids give an empty string rather than null.
                return "";
            }
        }

        public void SaveDashboards()
        {
            WriteWidgetsFile();
        }

        /// <summary>
        /// The dashboard's widgets are removed before the dashboard itself, and
        /// UpdateSharedDashboards runs before the file is written, so the saved snapshot holds
        /// neither.
        /// </summary>
        public void DeleteDashboard(string dashboard_id)
        {
            _widgets?.RemoveAll(x => x.DashboardId == dashboard_id);
            _dashboards?.RemoveAll(x => x.Id == dashboard_id);
            DashboardManager.UpdateSharedDashboards();
            SaveDashboards();
        }

        /// <summary>
        /// Clears the flag in memory only; SaveDashboards must be called for the change to persist.
        /// </summary>
        public void ClearDefaultDashboard()
        {
            foreach (var dashboard in _dashboards)
            {
                dashboard.Value.Default = false;
            }
        }

        public bool DashboardIsShared(string dashboard_id)
        {
            // Scans every user's dashboards, this user's included, for one with this id whose
            // SharedUsers lists this user's id.
            foreach (var user in DashboardManager._user_dashboards)
            {
                if (user.Value.Dashboards().Any(x => x.Id == dashboard_id && x.SharedUsers.Contains(_UserId)))
                {
                    return true;
                }
            }
            return false;
        }

        public ObbeRio.Model.Dashboards.Dashboard DefaultDashboard()
        {
            // FirstOrDefault on the dictionary yields a default pair when no dashboard is marked,
            // so the result is then null; if several are marked, the first in dictionary order
            // wins.
            var dashboard = _dashboards.FirstOrDefault(o => o.Value.Default == true).Value;
            return dashboard;
        }

        public bool DashboardNameExists(string dashboard_name)
        {
            // The comparison goes through ToLower on both sides, so "Home" and "home" count as the
            // same name.
            var dashboard = _dashboards.FirstOrDefault(x => x.Value.Name.ToLower() == dashboard_name.ToLower()).Value;
            if (dashboard != null) return true;
            return false;
        }

        public List<ObbeRio.Model.Dashboards.Widgets.Widget> Widgets()
        {
            // A new copy of the values, never null for callers.
            var widgets = _widgets?.Values.ToList();
            if(widgets == null)
            {
                widgets = new List<ObbeRio.Model.Dashboards.Widgets.Widget>();
            }
            return widgets;
        }

        public List<ObbeRio.Model.Dashboards.Widgets.Widget> WidgetsForDashboard(string dashboard_id)
        {
            var widgets = new List<ObbeRio.Model.Dashboards.Widgets.Widget>();
            // This is a linear scan of all this user's widgets, sorted by Order. When orders run
            // 1..n, index i holds the widget of order i+1, and the move methods rely on that.
            foreach (var widget in _widgets)
            {
                if (widget.Value.DashboardId == dashboard_id)
                {
                    widgets.Add(widget.Value);
                }
            }
            widgets = widgets.OrderBy(x => x.Order).ToList();

            return widgets;
        }

        /// <summary>
        /// Moving up means raising Order by one. It assumes the dashboard's orders are exactly
        /// 1..n, so a widget of order k sits at index k-1. Example with orders 1,2,3 and the widget
        /// at 2: index 1 becomes 3 and index 2 becomes 2. swapped_widget is then the former order-3
        /// widget, and after sorting and renumbering the file is saved. A widget already at order n
        /// returns false with nothing changed.
        /// </summary>
        public bool WidgetOrderUp(string widget_id, ref ObbeRio.Model.Dashboards.Widgets.Widget swapped_widget)
        {
            ObbeRio.Model.Dashboards.Widgets.Widget widget = WidgetById(widget_id);
            int widget_order = widget.Order;
            List<ObbeRio.Model.Dashboards.Widgets.Widget> all_widgets = WidgetsForDashboard(widget.DashboardId);
            //at the top of the order already
            if (widget_order == all_widgets.Count) return false;
            //if we are going up, add one to this order and subtract one from the one ahead
            all_widgets.ElementAt(widget_order - 1).Order++;
            all_widgets.ElementAt(widget_order).Order--;
            swapped_widget = all_widgets.ElementAt(widget_order);
            all_widgets = all_widgets.OrderBy(x => x.Order).ToList();
            ReOrderWidgets(all_widgets);
            WriteWidgetsFile();
            return true;
        }

        /// <summary>
        /// This mirrors WidgetOrderUp, lowering Order by one. With orders 1,2,3 and the widget at
        /// 3, index 2 becomes 2 and index 1 becomes 3, and swapped_widget is the former order-2
        /// widget. A widget at order 1 returns false.
        /// </summary>
        public bool WidgetOrderDown(string widget_id, ref ObbeRio.Model.Dashboards.Widgets.Widget swapped_widget)
        {
            ObbeRio.Model.Dashboards.Widgets.Widget widget = WidgetById(widget_id);
            int widget_order = widget.Order;
            List<ObbeRio.Model.Dashboards.Widgets.Widget> all_widgets = WidgetsForDashboard(widget.DashboardId);
            //at the bottom of the order already
            if (widget_order == 1) return false;
            //if we are going down, sutract one from this order and add one to the one behind
            all_widgets.ElementAt(widget_order - 1).Order--;
            all_widgets.ElementAt(widget_order - 2).Order++;
            swapped_widget = all_widgets.ElementAt(widget_order - 2);
            all_widgets = all_widgets.OrderBy(x => x.Order).ToList();
            ReOrderWidgets(all_widgets);
            WriteWidgetsFile();
            return true;
        }

        /// <summary>
        /// Renumbers the given widgets 1..n in list order, closing gaps such as 1,3,4 into 1,2,3.
        /// It changes the stored widget objects but does not save.
        /// </summary>
        private void ReOrderWidgets(List<ObbeRio.Model.Dashboards.Widgets.Widget> widgets)
        {
            //first reset all orders
            int o = 1;
            foreach (var widget in widgets)
            {
                widget.Order = o;
                o++;
            }
        }
        /// <summary>
        /// For a Device widget, AllFeatures is brought in line with associated_devices, but only
        /// when the two counts differ. Missing refs are appended with Order equal to the current
        /// count. If extra features remain, the dictionary is filtered to the listed refs and
        /// renumbered from 0. Example: features 5,7,8 with devices [5,9] add 9 at order 3, leaving
        /// four entries, then keep 5 and 9 as orders 0 and 1. This stays in memory only. Other
        /// widget types come back unchanged; an unknown id or any exception gives null.
        /// </summary>
        public ObbeRio.Model.Dashboards.Widgets.Widget WidgetByIdWithAssociatedDevices(string Id, int[] associated_devices)
        {
            try
            {
                if (_widgets.ContainsKey(Id))
                {
                    var w = _widgets[Id];
                    if (w.Type == ObbeRio.Model.Dashboards.Widgets.EWidgetType.Device)
                    {
                        var dw = (ObbeRio.Model.Dashboards.Widgets.DeviceWidget)w;
                        if (dw.AllFeatures.Count != associated_devices.Length)
                        {
                            foreach (var ad in associated_devices)
                            {
                                if (dw.AllFeatures.ContainsKey(ad.ToString())) continue;
                                var newf = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties();
                                newf.Order = dw.AllFeatures.Count;
                                newf.Ref = ad;
                                dw.AllFeatures.Add(ad.ToString(), newf);
                            }
                            if (dw.AllFeatures.Count != associated_devices.Count())
                            {
                                dw.AllFeatures = dw.AllFeatures.Where(a => associated_devices.Contains(Convert.ToInt32(a.Value.Ref))).ToDictionary(a => a.Key, a => a.Value);
                                int i = 0;
                                foreach (var feature in dw.AllFeatures)
                                {
                                    feature.Value.Order = i;
                                    i++;
                                }
                                w = dw;
                                _widgets[Id] = w;

                            }
                        }
                        return w;
                    }
                    return _widgets[Id];
                }
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Returns null for an unknown id; a null id makes ContainsKey throw, and that is also
        /// turned into null.
        /// </summary>
        public ObbeRio.Model.Dashboards.Widgets.Widget WidgetById(string Id)
        {
            try
            {
                if (_widgets.ContainsKey(Id))
                {
                    return _widgets[Id];
                }
            }
            catch (Exception)
            {
            }
            return null;
        }
        /// <summary>
        /// Returns an empty string on success and an error message otherwise, so callers test for
        /// "". Index is one past the current count, e.g. 3 when two dashboards exist. The userid
        /// argument is stored on the dashboard and need not match this instance's UserId.
        /// </summary>
        public string NewDashboard(string name, int userid)
        {
            if (name.Length > 32)
            {
                return "Error creating dashboard, name must 32 characters or less";
            }
            try
            {
                int newIndex = _dashboards.Count + 1;
                var d = new ObbeRio.Model.Dashboards.Dashboard(name);

                // Set the index and default.
                d.Index = newIndex;

                d.UserID = userid;

                _dashboards.Add(d.Id, d);
                WriteWidgetsFile();
                return "";
            }
            catch (Exception ex)
            {
                return "Error creating dashboard: " + ex.Message;
            }
        }
        /// <summary>
        /// Inserts or replaces by Id, then saves the whole file.
        /// </summary>
        public void SaveWidget(ObbeRio.Model.Dashboards.Widgets.Widget Widget)
        {
            if (_widgets.ContainsKey(Widget.Id))
            {
                _widgets[Widget.Id] = Widget;
            }
            else
            {
                _widgets.Add(Widget.Id, Widget);
            }
            WriteWidgetsFile();
        }
        /// <summary>
        /// Saves both dictionaries as one WidgetFile for this user. Any error is swallowed, so
        /// callers get no sign that the write failed.
        /// </summary>
        private void WriteWidgetsFile()
        {
            try
            {
                var c_devices = _widgets.Values.ToList();
                var c_dashboards = _dashboards.Values.ToList();
                ObbeRio.Model.Dashboards.WidgetFile save = new ObbeRio.Model.Dashboards.WidgetFile(c_devices, c_dashboards);
                ObbeRio.Model.Data.Local.FileHelper.SaveWidgetsFile(save, _UserId);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns the Id of the dashboard whose Index matches, or the first dashboard in
        /// dictionary order when none does. With no dashboards that fallback throws, because
        /// ElementAt sits outside the try.
        /// </summary>
        private string GetDashboardIdByIndex(int index)
        {
            try
            {
                string dashboard_id = "";
                foreach (var dash in _dashboards)
                {
                    if (dash.Value.Index == index)
                    {
                        dashboard_id = dash.Value.Id;
                        return dashboard_id;
                    }
                }
            }
            catch (Exception) { }
            return _dashboards.ElementAt(0).Value.Id;
        }
        /// <summary>
        /// Returns the first case-insensitive name match, or null. The Add methods that take a name
        /// use this, so an unknown name makes dash.Id throw to their caller before anything is
        /// added.
        /// </summary>
        public ObbeRio.Model.Dashboards.Dashboard GetDashboardByName(string DashboardName)
        {
            try
            {
                foreach (var dash in _dashboards)
                {
                    if (dash.Value.Name.ToLower() == DashboardName.ToLower())
                    {
                        return dash.Value;
                    }
                }
            }
            catch (Exception)
            {
            }
            return null;
        }
        public string AddCameraToDashboard(string mac, string dashboardName)
        {
            var dash = GetDashboardByName(dashboardName);
            ObbeRio.Model.Dashboards.Widgets.CameraWidget cw = new ObbeRio.Model.Dashboards.Widgets.CameraWidget(mac);

            ObbeRio.Model.Dashboards.Widgets.CameraWidget created_wigdet = new ObbeRio.Model.Dashboards.Widgets.CameraWidget(cw, dash.Id);
            // Order is one past the dashboard's current widget count so the new widget lands at
            // the end, e.g. 4 when three widgets are already there.
            created_wigdet.Order = WidgetsForDashboard(dash.Id).Count + 1;
            created_wigdet.CardFile = "Internal\\card_camera.html";
            _widgets.Add(created_wigdet.Id, created_wigdet);
            DashboardManager.UpdateSharedDashboards();
            WriteWidgetsFile();
            return created_wigdet.Id;
        }
        /// <summary>
        /// Unlike the other Add methods, this takes the dashboard id directly, and the card file is
        /// placed under the Custom folder rather than Internal.
        /// </summary>
        public string AddCustomCardToDashboard(string dashboardID, string cardFile)
        {
            ObbeRio.Model.Dashboards.Widgets.CustomWidget cw = new ObbeRio.Model.Dashboards.Widgets.CustomWidget();

            ObbeRio.Model.Dashboards.Widgets.CustomWidget created_wigdet = new ObbeRio.Model.Dashboards.Widgets.CustomWidget(cw, dashboardID);
            created_wigdet.Order = WidgetsForDashboard(dashboardID).Count + 1;
            created_wigdet.CardFile = "Custom\\" + cardFile;
            _widgets.Add(created_wigdet.Id, created_wigdet);
            DashboardManager.UpdateSharedDashboards();
            WriteWidgetsFile();
            return created_wigdet.Id;
        }
        public string AddMediaToDashboard(string sref, string dashboardName, int[] associated_devices)
        {
            var dash = GetDashboardByName(dashboardName);
            ObbeRio.Model.Dashboards.Widgets.MediaWidget mw = new ObbeRio.Model.Dashboards.Widgets.MediaWidget(sref);

            ObbeRio.Model.Dashboards.Widgets.MediaWidget created_wigdet = new ObbeRio.Model.Dashboards.Widgets.MediaWidget(mw, dash.Id);
            created_wigdet.Order = WidgetsForDashboard(dash.Id).Count + 1;
            created_wigdet.CardFile = "Internal\\card_media.html";
            _widgets.Add(created_wigdet.Id, created_wigdet);
            DashboardManager.UpdateSharedDashboards();
            WriteWidgetsFile();
            return created_wigdet.Id;
        }
        /// <summary>
        /// Each associated device becomes a feature numbered from 0 with ShowFeature false. A
        /// repeated ref in the array makes the dictionary Add throw before the widget is stored.
        /// </summary>
        public string AddThermostatToDashboard(string sref, string dashboardName, int[] associated_devices)
        {
            var dash = GetDashboardByName(dashboardName);
            ObbeRio.Model.Dashboards.Widgets.ThermostatWidget tw = new ObbeRio.Model.Dashboards.Widgets.ThermostatWidget(sref);

            ObbeRio.Model.Dashboards.Widgets.ThermostatWidget created_widget = new ObbeRio.Model.Dashboards.Widgets.ThermostatWidget(tw, dash.Id);
            created_widget.Order = WidgetsForDashboard(dash.Id).Count + 1;
            int i = 0;
            foreach (var device in associated_devices)
            {
                ObbeRio.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties props = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties();
                props.Order = i;
                i++;
                props.Ref = device;
                props.ShowFeature = false;
                created_widget.AllFeatures.Add(device.ToString(), props);
            }
            created_widget.CardFile = "Internal\\card_thermostat.html";
            _widgets.Add(created_widget.Id, created_widget);
            DashboardManager.UpdateSharedDashboards();
            WriteWidgetsFile();
            return created_widget.Id;
        }
        /// <summary>
        /// Builds features the same way as the thermostat case but leaves ShowFeature at whatever
        /// FeatureProperties sets by default.
        /// </summary>
        public string AddDeviceToDashboard(string sref, string dashboardName, int[] associated_devices)
        {
            var dash = GetDashboardByName(dashboardName);
            ObbeRio.Model.Dashboards.Widgets.DeviceWidget dw = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget(sref);

            ObbeRio.Model.Dashboards.Widgets.DeviceWidget created_wigdet = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget(dw, dash.Id);
            created_wigdet.Order = WidgetsForDashboard(dash.Id).Count + 1;
            int i = 0;
            foreach (var device in associated_devices)
            {
                ObbeRio.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties props = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties();
                props.Order = i;
                i++;
                props.Ref = device;
                created_wigdet.AllFeatures.Add(device.ToString(), props);
            }
            created_wigdet.CardFile = "Internal\\card_device.html";
            _widgets.Add(created_wigdet.Id, created_wigdet);
            DashboardManager.UpdateSharedDashboards();
            WriteWidgetsFile();
            return created_wigdet.Id;
        }
        /// <summary>
        /// Rebuilds the feature list from scratch in array order, numbered from 0, so settings on
        /// the old feature entries are dropped. A missing widget, or one that is not a
        /// DeviceWidget, throws inside the try and is only logged.
        /// </summary>
        public void ReplaceDeviceFeatures(string sref, string widget_id, int[] associated_devices)
        {
            try
            {
                var dw = (ObbeRio.Model.Dashboards.Widgets.DeviceWidget)WidgetById(widget_id);
                dw.DeviceRef = sref;
                dw.AllFeatures.Clear();
                int i = 0;
                foreach (var device in associated_devices)
                {
                    ObbeRio.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties props = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget.FeatureProperties();
                    props.Order = i;
                    i++;
                    props.Ref = device;
                    dw.AllFeatures.Add(device.ToString(), props);
                }
                WriteWidgetsFile();
            }
            catch(Exception ex)
            {
                Console.WriteLine("Error replacing widget features: " + ex.Message);
            }
        }
        /// <summary>
        /// Removes the widget, renumbers what is left on its dashboard, then removes the same id
        /// from every user's instance and saves each one that held it. Widgets returns a copy, so
        /// removing from user_dash._widgets inside the loop does not disturb the iteration. An
        /// unknown id throws at the first lookup and is only logged.
        /// </summary>
        public void DeleteWidget(string id)
        {
            try
            {
                string dash_id = _widgets[id].DashboardId;
                _widgets.Remove(id);
                ReOrderWidgets(WidgetsForDashboard(dash_id));
                foreach(var ud in DashboardManager._user_dashboards)
                {
                    var user_dash = ud.Value;
                    foreach(var w in user_dash.Widgets())
                    {
                        if(w.Id == id)
                        {
                            user_dash._widgets.Remove(id);
                            user_dash.WriteWidgetsFile();
                        }
                    }
                }

                WriteWidgetsFile();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error deleting widget: " + ex.Message);
            }
        }

        #region Class Methods and Properties
        /// <summary>
        /// Builds a DeviceWidget for the dashboard found by Index, without adding it to _widgets or
        /// saving it.
        /// </summary>
        private ObbeRio.Model.Dashboards.Widgets.DeviceWidget CreateStandardDevice(int @ref, int DashboardIndex)
        {
            string dashbaord_id = GetDashboardIdByIndex(DashboardIndex);
            ObbeRio.Model.Dashboards.Widgets.DeviceWidget dw = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget(@ref.ToString());

            ObbeRio.Model.Dashboards.Widgets.DeviceWidget created_wigdet = new ObbeRio.Model.Dashboards.Widgets.DeviceWidget(dw, dashbaord_id);
            return created_wigdet;
        }
        /// <summary>
        /// Returns a new ThermostatWidget for the ref, without storing or saving it.
        /// </summary>
        private ObbeRio.Model.Dashboards.Widgets.ThermostatWidget CreateThermostatDevice(int @ref)
        {
            ObbeRio.Model.Dashboards.Widgets.ThermostatWidget dd = new ObbeRio.Model.Dashboards.Widgets.ThermostatWidget(@ref.ToString());
            return dd;
        }

        #endregion
    }
}
