/*
 * Exception type with no added members; it exists only to be thrown and caught as its own type.
 */
using System;

namespace Valtatia.PCS.Mobile.Exceptions
{
    public class PromptException : Exception
    {
        public PromptException()
        {
        }

        public PromptException(string message)
            : base(message)
        {
        }

        public PromptException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
