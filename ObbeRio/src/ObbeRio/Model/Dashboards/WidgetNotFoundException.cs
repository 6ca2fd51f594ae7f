/*
 * Exception for a failed widget lookup by ID, with one fixed message.
 */
using System;

namespace ObbeRio.Model.Dashboards
{
    public class WidgetNotFoundException : Exception
    {
        public WidgetNotFoundException() : base("A widget with the specified ID was not found")
        {
        }
    }
}
