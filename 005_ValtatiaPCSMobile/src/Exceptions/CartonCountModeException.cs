/*
 * Internal exception type that only forwards the message and inner exception to Exception. Unlike
 * the product and order exceptions, constructing it plays no failure sound.
 */
using System;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Exceptions
{
    class CartonCountModeException :Exception
    {
        public CartonCountModeException()
        {
        }

        public CartonCountModeException(string message)
            : base(message)
        {
        }

        public CartonCountModeException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
}
