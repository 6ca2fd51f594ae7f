/*
 * Keeps the plugin's notification list, which starts from a JSON file in the application's Data
 * folder, grows with entries downloaded from a configurable URL and with entries added locally,
 * and shrinks through DeleteMarked. Every method that marks, prunes, refreshes or adds writes the
 * whole list back to the same file through SaveNotifications. The time of the last successful
 * refresh is stored in the INI settings, and later refreshes compare downloaded issue times
 * against it to decide what is new. Queries return new lists sorted newest first, and the counts
 * and lookups read the shared list directly.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using Newtonsoft.Json;
using System.Net;

namespace ZenmeTo.NotificationManager
{
    /// <summary>
    /// Stored form of every notification, written to and read from the data file. IsReadDateTime
    /// keeps its default of DateTime.MinValue until MarkRead or MarkAllRead sets it.
    /// </summary>
    public class NotificationLocal
    {
        public string ID;
        public NotificationCategory Category;
        public string Title;
        public string Message;
        public DateTime DateTimeIssued;
        public bool IsRead;
        public DateTime IsReadDateTime;
    }

    public class NotificationManager
    {
        /// <summary>
        /// Subscribe to notification for visual effect
        /// </summary>
        public event EventHandler NewNotification;

        private HomeSeerAPI.IHSApplication hsapp;
        /// <summary>
        /// Shared state for every query and change. The constructor replaces it with the list read
        /// from the data file.
        /// </summary>
        private List<NotificationLocal> _notifications = new List<NotificationLocal>();
        /// <summary>
        /// Days after being read at which DeleteMarked removes an entry. The constructor reads it
        /// from the MessageExpireDays INI setting, which defaults to 30.
        /// </summary>
        int MessageExpireDays = 30;
        bool NotificationsHidePromo;
        bool NotificationsHideNews;
        public bool ShowingRead = false;
        /// <summary>
        /// Cutoff used by RefreshNotifications: a downloaded entry is added only if its issue time
        /// is strictly later than this value. It starts at MinValue, so a first refresh with no
        /// saved setting accepts every entry.
        /// </summary>
        public DateTime LastNotificationUpdate = DateTime.MinValue;
        /// <summary>
        /// Reads the settings first, then the data file. Because the settings share one inner try,
        /// a failure stops the remaining reads: if LastNotificationUpdate does not parse,
        /// MessageExpireDays keeps 30 even when its own setting is valid. File errors go to the
        /// outer catch, which logs them and leaves the empty starting list in place.
        /// </summary>
        public NotificationManager(HomeSeerAPI.IHSApplication hs)
        {

            hsapp = hs;

            try
            {
                // Do the best we can; if errors happen we just reset the starting condition
                try
                {
                    // Convert.ToDateTime parses with the current culture, as does the
                    // DateTime.ToString used when RefreshNotifications saves this setting, so the
                    // value round-trips only while the culture stays the same.
                    LastNotificationUpdate = Convert.ToDateTime(hsapp.GetINISetting("Settings", "LastNotificationUpdate", DateTime.MinValue.ToString(), ""));
                    MessageExpireDays = Convert.ToInt32(hsapp.GetINISetting("Settings", "MessageExpireDays", "30", ""));
                }
                catch (Exception) { }

                // SaveNotifications builds the same path, so the two must change together.
                var fpath = hsapp.GetAppPath() + "/Data/" + "notifications.json";
                if (File.Exists(fpath))
                {
                    var json = File.ReadAllText(fpath);
                    JsonSerializerSettings settings = new JsonSerializerSettings();
                    settings.TypeNameHandling = TypeNameHandling.Auto;
                    _notifications = JsonConvert.DeserializeObject<List<NotificationLocal>>(json, settings);

                }

                // The log entry is written only when the settings and the file load without an
                // exception reaching the outer catch.
                hsapp.WriteLogDetail("Info", "Notification init complete", "", 1, "HomeSeer");
            }
            catch (Exception ex)
            {
                hsapp.WriteLogDetail("Error", "Notification init error: " + ex.Message, "", 1, "HomeSeer");
            }
        }
        /// <summary>
        /// Builds a new list, but its items are the stored objects, so changes made through them
        /// affect the manager's list. Entries with equal issue times keep their stored order.
        /// </summary>
        public List<NotificationLocal> GetUnread()
        {
            var r = (from x in _notifications
                     where !x.IsRead
                     orderby x.DateTimeIssued descending
                     select x).ToList();
            return r;
        }
        /// <summary>
        /// Same as GetUnread, but includes read entries.
        /// </summary>
        public List<NotificationLocal> GetAll()
        {
            var r = (from x in _notifications
                     orderby x.DateTimeIssued descending
                     select x).ToList();
            return r;
        }
        /// <summary>
        /// Only the first entry with a matching ID is marked. An unknown ID changes nothing, but
        /// the file is still rewritten.
        /// </summary>
        public void MarkRead(string ID)
        {
            var message = _notifications.FirstOrDefault(x => x.ID == ID);
            if (message != null)
            {
                message.IsRead = true;
                message.IsReadDateTime = DateTime.Now;
            }
            SaveNotifications();
        }
        public void MarkAllRead()
        {
            // ToList forces the lambda to run on every entry, and the resulting list is thrown
            // away. DateTime.Now is read once per entry, so the stamps can differ slightly.
            _notifications.Select(x =>
            {
                x.IsRead = true;
                x.IsReadDateTime = DateTime.Now;
                return x;
            }).ToList();
            SaveNotifications();
        }
        /// <summary>
        /// Removes entries in two passes, then saves. Example with MessageExpireDays at 30: an
        /// entry read 31 days ago is removed by the first pass, and an unread entry issued 400 days
        /// ago is removed by the second pass. An unread entry issued 200 days ago stays.
        /// </summary>
        public void DeleteMarked()
        {
            _notifications.RemoveAll(x => x.IsRead && (DateTime.Now - x.IsReadDateTime).TotalDays >= MessageExpireDays);
            _notifications.RemoveAll(x => (DateTime.Now - x.DateTimeIssued).TotalDays >= 365.0); // auto delete at one year old
            SaveNotifications();
        }

        /// <summary>
        /// Maps a category to display text and HTML icon markup. Note that Alert is labelled
        /// "Errors". A category without a case gets the empty strings that CategoryDetails starts
        /// with.
        /// </summary>
        public CategoryDetails CategoryGetDescription(NotificationCategory nc)
        {
            var cd = new CategoryDetails();

            switch (nc)
            {
                case NotificationCategory.Promotion:
                    cd.Description = "Promotions";
                    cd.icon = "<i class='fal fa-ad'></i>";
                    break;

                case NotificationCategory.Update:
                    cd.Description = "Updates";
                    cd.icon = "<i class='far fa-cloud-download-alt'></i>";
                    break;

                case NotificationCategory.News:
                    cd.Description = "News";
                    cd.icon = "<i class='far fa-newspaper'></i>";
                    break;

                case NotificationCategory.Alert:
                    cd.Description = "Errors";
                    cd.icon = "<i class='fal fa-exclamation-triangle'></i>";
                    break;
            }
            return cd;
        }
        /// <summary>
        /// Downloads the remote list and then parses it. If the download fails, the method returns
        /// before changing the cutoff or the file, so the next call retries with the same cutoff.
        /// When Trigger is true, NewNotification is raised once for each entry that is added.
        /// Example: with a cutoff of 10:00 and downloaded entries issued at 9:00 and 11:00, only
        /// the 11:00 entry is added.
        /// </summary>
        public void RefreshNotifications(bool Trigger)
        {
            string RawMessages = "";
            try
            {
                WebClient w = new WebClient();

                // The URL comes from the NotificationsURL INI setting and falls back to the
                // built-in default when the setting is absent.
                RawMessages = w.DownloadString(hsapp.GetINISetting("Settings", "NotificationsURL", "https://plugins.example/notifications/notifications.json", ""));
                w.Dispose();
            }
            catch (Exception ex)
            {
                hsapp.WriteLogDetail("Warning", "Downloading notifications (will retry later): " + ex.Message, "", 1, "HomeSeer");
                return;
            }
            try
            {
                JsonSerializerSettings settings = new JsonSerializerSettings();
                settings.TypeNameHandling = TypeNameHandling.None;
                // Type names in the downloaded text are ignored, so every element is read as a
                // NotificationRemote.
                var DownloadedMessages = JsonConvert.DeserializeObject<List<NotificationRemote>>(RawMessages, settings);

                // Parse and add the new ones to the list
                foreach (var msg in DownloadedMessages)
                {
                    // Null elements in the downloaded array are skipped rather than stopping the
                    // loop.
                    if (msg == null) continue;
                    NotificationLocal notification = new NotificationLocal();
                    notification.Title = msg.Title;
                    notification.DateTimeIssued = msg.DateTimeIssued;
                    // The remote Message is Base64 text decoded as UTF-8. Invalid Base64 throws a
                    // FormatException, which skips the cutoff update and the save, but entries
                    // added earlier in the loop stay in memory.
                    notification.Message = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(msg.Message));
                    notification.Category = msg.Category;
                    notification.ID = msg.ID;
                    // Only the issue time decides whether an entry is new. IDs are not compared
                    // with existing entries.
                    if (msg.DateTimeIssued > LastNotificationUpdate)
                    {
                        _notifications.Add(notification);
                        if (Trigger)
                        {
                            NewNotification?.Invoke(notification, EventArgs.Empty);
                        }
                    }
                }

                // The cutoff moves to the local current time, not to the newest issue time. An
                // entry published later with an issue time before this moment is therefore never
                // added.
                LastNotificationUpdate = DateTime.Now;
                hsapp.SaveINISetting("Settings", "LastNotificationUpdate", DateTime.Now.ToString(), "");
                SaveNotifications();
            }
            catch (Exception ex)
            {
                hsapp.WriteLogDetail("Error", "Reading downloaded notifications (will retry later): " + ex.Message, "", 1, "HomeSeer");
            }
        }
        /// <summary>
        /// Serializes without the settings used for loading. Errors are logged and not thrown, so
        /// callers carry on with the in-memory list.
        /// </summary>
        private void SaveNotifications()
        {
            try
            {
                var fpath = hsapp.GetAppPath() + "/Data/" + "notifications.json";
                File.WriteAllText(fpath, JsonConvert.SerializeObject(_notifications));
            }
            catch(Exception ex)
            {
                hsapp.WriteLogDetail("Error", "Saving notifications to file: " + ex.Message, "", 1, "HomeSeer");
            }
        }
        /// <summary>
        /// Counts unread entries and can leave out categories. Example: with HidePromo true and
        /// HideNews false, unread Promotion entries are not counted, but unread News, Update and
        /// Alert entries are.
        /// </summary>
        public int NumUnread(bool HidePromo, bool HideNews)
        {
            var n = from x in _notifications
                    where !x.IsRead && !(x.Category == NotificationCategory.Promotion && HidePromo) && !(x.Category == NotificationCategory.News && HideNews)
                    select x;
            return n.Count();
        }

        /// <summary>
        /// Creates a notification after checking for duplicates
        /// </summary>
        public void AddNotification(NotificationCategory category, string title, string message, bool allow_duplicate = false)
        {
            // Duplicates are detected by message text alone, across both read and unread entries.
            // Unlike RefreshNotifications, NewNotification is always raised here, and it is raised
            // before the save.
            try
            {
                if (!allow_duplicate)
                {
                    var q = from x in _notifications
                            where x.Message == message
                            select x;
                    if (q.Count() > 0) return;
                }

                NotificationLocal notification = new NotificationLocal();
                notification.ID = Guid.NewGuid().ToString();
                notification.Category = category;
                notification.Message = message;
                notification.Title = title;
                notification.DateTimeIssued = DateTime.Now;
                _notifications.Add(notification);
                NewNotification?.Invoke(notification, EventArgs.Empty);
                SaveNotifications();
            }
            catch(Exception ex)
            {
                hsapp.WriteLogDetail("Error", "Adding notification: " + ex.Message, "", 1, "HomeSeer");
            }
        }


    }

    /// <summary>
    /// Holds the result of CategoryGetDescription; icon holds HTML markup for an icon element.
    /// </summary>
    public class CategoryDetails
    {
        public string Description = "";
        public string icon = "";
    }

    /// <summary>
    /// Format of the master copy of messages in the cloud
    /// </summary>
    public class NotificationRemote
    {
        /// <summary>
        /// Copied unchanged into NotificationLocal.ID by RefreshNotifications.
        /// </summary>
        public string ID;
        public NotificationCategory Category;
        public string Title;
        /// <summary>
        /// RefreshNotifications decodes this field before storing it, while the other fields are
        /// copied directly.
        /// </summary>
        public string Message;  // Base64 encoded
        public DateTime DateTimeIssued;
    }

    /// <summary>
    /// Format of the messages on the servers
    /// </summary>
    class NotificationServer
    {
        public string ID;
        public NotificationCategory Category;
        public string Message;  
        public DateTime DateTimeIssued;
    }
}
