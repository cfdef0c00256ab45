/*
 * Exception type with no members of its own; each constructor only forwards the message and inner
 * exception to Exception.
 */
using System;

namespace Valtatia.PCS.Mobile.Exceptions
{
    public class AlertException : Exception
    {
        public AlertException()
        {
        }

        public AlertException(string message)
            : base(message)
        {
        }

        public AlertException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
