/*
 * Keeps a per-user cache of dashboard collections in a static dictionary keyed by user id,
 * creating a user's collection through the HomeSeer application interface on first request. The
 * constructor empties the cache, loads each listed user, gives ownerless dashboards the loading
 * user's id, then reconciles sharing. Reconciliation copies shared dashboards and their widgets
 * into the listed users' collections, then drops dashboards a non-owner holds that are no longer
 * shared with them or no longer held by their owner. Name and id lookups search the cache and
 * return a new dashboard named "unknown" when nothing matches.
 */
using ObbeRio.Model.Dashboards;
using ObbeRio.Model.Dashboards.Widgets;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZenmeTo.DashboardManager
{
    public class DashboardManager
    {
        #region Fields

        /// <summary>
        /// Static, so every manager instance and the static reconcile method see the same cache;
        /// constructing a new manager clears it.
        /// </summary>
        public static Dictionary<int, UserDashboards> _user_dashboards = new Dictionary<int, UserDashboards>();
        private HomeSeerAPI.IHSApplication _hsapp = null;
        readonly private object lockUserDashboardsObject = new object();

        #endregion Fields

        #region Constructors

        public DashboardManager(HomeSeerAPI.IHSApplication hsapp, List<int> userids)
        {
            _hsapp = hsapp;

            // Emptying the cache first makes each GetUserDashboards call below build a fresh
            // collection instead of returning an old one.
            _user_dashboards.Clear();

            // walk all users and obtain dashboards
            foreach (var id in userids)
            {
                try
                {
                    var user_dashboards = this.GetUserDashboards(id);
                    foreach (var d in user_dashboards.Dashboards())
                    {
                        // An owner id of 0 or -1 is treated as unset, so a dashboard loaded for
                        // user 5 with UserID 0 becomes owned by 5, which the ownership check in
                        // UpdateSharedDashboards relies on.
                        if (d.UserID == 0 || d.UserID == -1)
                        {
                            d.UserID = id;
                        }
                    }
                }
                catch (Exception e)
                {
                    // A failure for one user is logged and the loop continues with the next id.
                    _hsapp.WriteLogDetail("Error", "Dashboard manager error: " + e.Message, "", 1, "HomeSeer", 0);
                }
            }
            // Runs once after every listed user is loaded, because the copy step skips a target
            // user not yet present.
            UpdateSharedDashboards();
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Works in two passes. Example: a dashboard owned by user 3 with SharedUsers [7] is added,
        /// with its widgets, to user 7's collection in the first pass; once 7 leaves that list, the
        /// second pass deletes it from 7's collection.
        /// </summary>
        public static void UpdateSharedDashboards()
        {

            foreach (var user_dashboard in _user_dashboards)
            {
                var dashboard = user_dashboard.Value;
                foreach (var d in dashboard.Dashboards())
                {
                    if (d.SharedUsers.Count > 0)
                    {
                        foreach (var shared_user_id in d.SharedUsers)
                        {
                            // Users not loaded into the cache are skipped, so sharing with them
                            // takes effect only after they are loaded and this runs again.
                            if (!_user_dashboards.ContainsKey(shared_user_id))
                                continue;

                            // add this dashboard to my current user
                            _user_dashboards[shared_user_id].AddDashboard(d);

                            List<Widget> widgets = null;
                            widgets = dashboard.WidgetsForDashboard(d.Id);
                            foreach (var w in widgets)
                            {
                                // Only widgets whose own DashboardId matches this dashboard are
                                // copied.
                                if (w.DashboardId == d.Id)
                                {
                                    _user_dashboards[shared_user_id].SaveWidget(w);
                                }
                            }
                        }
                    }
                }
            }

            foreach (var user_dashboard in _user_dashboards)
            {
                var dashboards = user_dashboard.Value;

                // find dashboards that are no longer valid for this user
                foreach (var db in dashboards.Dashboards())
                {
                    // is this dashboard owned by another user
                    if (db.UserID != user_dashboard.Key)
                    {
                        // the dashboard is owned by another user, if the shared user id list does not contain
                        // my user id then I should no longer see that dashboard.
                        if (!db.SharedUsers.Contains(user_dashboard.Key))
                        {
                            // Held by a non-owner who is no longer in the sharing list, so it is
                            // removed from this user.
                            dashboards.DeleteDashboard(db.Id);
                        }
                        else
                        {
                            // the dashboard is still shared with me but the owner may no longer
                            // have it

                            // if the dashboard no longer exists for its owner, then I delete the
                            // dashboard from my list of dashboards.
                            try
                            {
                                // The indexer throws when the owner is not in the cache; the empty
                                // catch then keeps the dashboard.
                                var lookup_result = _user_dashboards[db.UserID].Dashboards().FirstOrDefault(x => x.Id == db.Id);
                                if (lookup_result == null)
                                {
                                    dashboards.DeleteDashboard(db.Id);
                                }
                            }
                            catch (Exception)
                            {
                            }

                        }
                    }
                }
            }
        }

        public Dashboard GetUserDashboard(int _UserId, string dashboard_name)
        {
            if (_user_dashboards.ContainsKey(_UserId))
            {
                var user_dashboards = _user_dashboards[_UserId];
                // The name comparison ignores case by lowering both sides; an unknown user or name
                // falls through to the placeholder.
                var dashboard = user_dashboards.Dashboards().FirstOrDefault(x => x.Name.ToLower() == dashboard_name.ToLower());
                if (dashboard != null)
                    return dashboard;
            }

            return new Dashboard("unknown");
        }

        public Dashboard GetUserDashboardById(string id)
        {
            foreach (var dashboards in _user_dashboards)
            {
                // A shared dashboard sits in several users' collections, so the first collection
                // in dictionary order that holds the id supplies the result.
                var dashboard = dashboards.Value.Dashboards().FirstOrDefault(x => x.Id == id);
                if (dashboard != null)
                    return dashboard;
            }

            return new Dashboard("unknown");
        }

        public Dashboard GetUserDashboardByName(string name)
        {
            foreach (var dashboards in _user_dashboards)
            {
                // Unlike GetUserDashboard, this name match is case-sensitive and spans all users.
                var dashboard = dashboards.Value.Dashboards().FirstOrDefault(x => x.Name == name);
                if (dashboard != null)
                    return dashboard;
            }

            return new Dashboard("unknown");
        }


        public UserDashboards GetUserDashboards(int _UserId)
        {
            try
            {
                if (_user_dashboards.ContainsKey(_UserId))
                {
                    return _user_dashboards[_UserId];
                }

                // The data path is set before the collection is constructed; for app path "C:/HS"
                // and setting "x" it becomes "C:/HS/Data/x". An empty setting is logged and the
                // path left unchanged.
                string config_path_override = _hsapp.GetINISetting("Settings", "gConfigFilename", "", "");

                if (config_path_override == "")
                    _hsapp.WriteLogDetail("Error", "Dashboard manager, unable to obtain configuration data path, setting is empty", "", 1, "HomeSeer", 0);
                else
                    ObbeRio.Model.Data.Local.FileHelper.ApplicationPath = _hsapp.GetAppPath() + "/Data/" + config_path_override;

                UserDashboards dashboard;
                dashboard = new UserDashboards(_hsapp, _UserId);
                _user_dashboards.Add(_UserId, dashboard);
                return dashboard;
            }
            catch (Exception ex)
            {
                _hsapp.WriteLogDetail("Error", "Dashboard manager GetUserDashboard error: " + ex.Message, "", 1, "HomeSeer", 0);
            }

            // Returned after a logged failure; the constructor then throws on calling Dashboards()
            // on null, and its catch logs that too.
            return null;
        }
        #endregion Methods
    }
}
