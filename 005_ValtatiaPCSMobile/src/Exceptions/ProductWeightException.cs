/*
 * Internal exception whose message-only constructor plays the failure sound when
 * BarcodeReadNotification is enabled. The other two constructors only forward to Exception.
 */
using System;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Exceptions
{
    class ProductWeightException : Exception
    {
        public ProductWeightException()
        {
        }

        public ProductWeightException(string message)
            : base(message)
        {
            EmitFailure();
        }

        public ProductWeightException(string message, Exception inner)
            : base(message, inner)
        {
        }

        private void EmitFailure()
        {
            try
            {
                // Errors from the settings lookup or the audio service are swallowed, so the
                // exception is still created when the sound cannot be played.
                if (AppSettings.Instance.BarcodeReadNotification)
                    DependencyService.Get<IAudioManager>().EmitFailure();
            }
            catch (Exception) { }
        }
    }
}
