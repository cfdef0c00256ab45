/*
 * Replaces the default renderer for every Entry, suppressing the soft keyboard on focus and
 * selecting all text when focused. It does this without changing the field's border or padding.
 */
using Android.Graphics;
using Android.Graphics.Drawables;
using Valtatia.PCS.Mobile.Droid;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

[assembly: ExportRenderer(typeof(Entry), typeof(CustomEntryRenderer2))]
namespace Valtatia.PCS.Mobile.Droid
{
    public class CustomEntryRenderer2 : EntryRenderer
    {

        protected override void OnElementChanged(ElementChangedEventArgs<Entry> e)
        {
            base.OnElementChanged(e);
            if (Control != null)
            {
                // Focus and typing through other input still work; only the on-screen keyboard
                // stays closed.
                Control.ShowSoftInputOnFocus = false;
                if (e.OldElement == null)
                {
                    Control.SetSelectAllOnFocus(true);
                }
            }

            // The non-public field is found by reflection on the runtime type and set to false;
            // when it cannot be found nothing is set and no exception is thrown.
            var fiHandleKeyboard = this.GetType().GetField("HandleKeyboardOnFocus", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            if (fiHandleKeyboard != null)
            {
                fiHandleKeyboard.SetValue(this, false);
            }
        }


    }
}
