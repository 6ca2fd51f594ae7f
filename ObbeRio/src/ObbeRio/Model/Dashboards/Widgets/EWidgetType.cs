namespace ObbeRio.Model.Dashboards.Widgets
{
    /// <summary>
    /// The kind of a dashboard card. Stored in the widget file as its number, so the values must
    /// not move. The *_WIDGET names are the spelling some pages use for the same kinds.
    /// </summary>
    public enum EWidgetType
    {
        Device = 0,
        Thermostat = 1,
        Event = 2,
        Camera = 3,
        Media = 4,
        Custom = 5,

        DEVICE_WIDGET = Device,
        THERMOSTAT_WIDGET = Thermostat,
        MEDIA_WIDGET = Media,
        CUSTOM_WIDGET = Custom
    }
}
