/*
 * Internal exception whose message-only constructor plays the failure sound when
 * BarcodeReadNotification is set. The parameterless and inner-exception constructors do not.
 */
using System;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Exceptions
{
    class PurchaseOrderException : Exception
    {
        public PurchaseOrderException()
        {
        }

        public PurchaseOrderException(string message)
            : base(message)
        {
            EmitFailure();
        }

        public PurchaseOrderException(string message, Exception inner)
            : base(message, inner)
        {
        }

        private void EmitFailure()
        {
            try
            {

                // The empty catch keeps a failure in settings or audio from replacing the
                // exception being constructed.
                if (AppSettings.Instance.BarcodeReadNotification)
                    DependencyService.Get<IAudioManager>().EmitFailure();
            }
            catch (Exception) { }
        }
    }
}
