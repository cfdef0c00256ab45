/*
 * Exception type with no added state; its three constructors only forward the message and inner
 * exception to the base class.
 */
using System;

namespace Valtatia.PCS.Mobile.Exceptions
{
    public class MessageException : Exception
    {
        public MessageException()
        {
        }

        public MessageException(string message)
            : base(message)
        {
        }

        public MessageException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
