/*
 * Exception subtype with a message and an optional inner exception, so integration failures can be
 * caught by type.
 */
using System;

namespace SolidworksPCBCommon
{
    public class IntegrationException : Exception
    {
        public  IntegrationException(string message) : base(message)
        {
        }

        public IntegrationException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
