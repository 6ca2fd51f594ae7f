/*
 * Widget with no type-specific settings: its constructors only set the Custom type or defer to the
 * base copy constructors, and CopyFrom has nothing to copy.
 */
using Newtonsoft.Json;

namespace ObbeRio.Model.Dashboards.Widgets
{
    [JsonObject]
    public class CustomWidget : Widget
    {
        
        public CustomWidget() : base(EWidgetType.Custom) {}

        public CustomWidget(CustomWidget widget, string dashboardId) : base(widget, dashboardId)
        {
            CopyFrom(widget);
        }

        public CustomWidget(CustomWidget widget) : base(widget)
        {
            CopyFrom(widget);
        }

        private void CopyFrom(CustomWidget widget)
        {
        }
    }
}
