/*
 * Exception for a widget whose top or bottom edge falls outside the grid height; the parameterless
 * constructor supplies that fixed message, and the others pass a caller's message and inner
 * exception through.
 */
using System;

namespace ObbeRio.Model.Dashboards
{
    public class WidgetVerticalAlignmentException : Exception
    {
        public WidgetVerticalAlignmentException() 
            : base("Widget cannot be placed on grid because its top or bottom edge is beyond the bounds of the height of the grid") { }
        public WidgetVerticalAlignmentException(string message)
            : base(message) { }
        public WidgetVerticalAlignmentException(string message, Exception innerException) 
            : base(message, innerException) { }
    }
}
