namespace ZenmeTo.NotificationManager
{
    /// <summary>
    /// The kind of a notification. Stored by number in Data\notifications.json, and the event
    /// engine's notification trigger numbers its sub types after these values, so they run from 0
    /// without gaps.
    /// </summary>
    public enum NotificationCategory
    {
        Promotion = 0,
        Update = 1,
        News = 2,
        Alert = 3,
        Warning = 4,
        Action = 5
    }
}
