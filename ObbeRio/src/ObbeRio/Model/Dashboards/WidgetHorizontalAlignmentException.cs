/*
 * Exception for a widget whose left or right edge falls outside the grid width; the parameterless
 * constructor supplies that fixed message, and the others pass a caller's message and inner
 * exception through.
 */
using System;

namespace ObbeRio.Model.Dashboards
{
    public class WidgetHorizontalAlignmentException : Exception
    {
        public WidgetHorizontalAlignmentException()
            : base("Widget cannot be placed on grid because its left or right edge is beyond the bounds of the width of the grid") { }
        public WidgetHorizontalAlignmentException(string message)
            : base(message) { }
        public WidgetHorizontalAlignmentException(string message, Exception innerException)
            : base(message, innerException) { }
    }
}
