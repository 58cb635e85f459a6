using System;

namespace OfficeCommand.Exceptions
{
    /// <summary>
    /// Thrown when an Office program rejects a call because it is busy, so the close can be retried.
    /// </summary>
    public class OfficeApplicationBusyException : Exception
    {
        public OfficeApplicationBusyException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
