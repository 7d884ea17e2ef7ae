/*
 * Exception subtype with the same two constructors as IntegrationException, so handlers can catch
 * it separately.
 */
using System;

namespace SolidworksPCBCommon
{
    public class UserAbortedException : Exception
    {
        public UserAbortedException(string message) : base(message)
        {
        }

        public UserAbortedException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
