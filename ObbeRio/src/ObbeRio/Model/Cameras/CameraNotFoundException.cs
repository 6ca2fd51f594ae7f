/*
 * Exception for a camera ID that matches no camera. The parameterless and inner-exception
 * constructors supply a fixed message saying the ID may have changed.
 */
using System;

namespace ObbeRio.Model.Cameras
{
    public class CameraNotFoundException : Exception
    {
        public CameraNotFoundException() : base("A camera with the specified ID was not found. The ID might have changed.")
        {

        }

        public CameraNotFoundException(System.Exception innerException) : base("A camera with the specified ID was not found. The ID might have changed.", innerException)
        {

        }

        /// <summary>
        /// Replaces that fixed text with the caller's own message.
        /// </summary>
        public CameraNotFoundException(string message) : base(message)
        {

        }

        public CameraNotFoundException(string message, System.Exception innerException) : base(message, innerException)
        {

        }
    }
}
