/*
 * Replaces the default renderer for every Entry. It gives the field a black border with fixed
 * padding, keeps the soft keyboard from opening on focus, and selects all text when the field
 * gains focus.
 */
using Android.Graphics;
using Android.Graphics.Drawables;
using Valtatia.PCS.Mobile.Droid;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

[assembly: ExportRenderer(typeof(Entry), typeof(CustomEntryRenderer))]
namespace Valtatia.PCS.Mobile.Droid
{
    public class CustomEntryRenderer : EntryRenderer
    {

        protected override void OnElementChanged(ElementChangedEventArgs<Entry> e)
        {
            base.OnElementChanged(e);
            if (Control != null)
            {

                // Create drawable with a border
                var gd = new GradientDrawable();
                gd.SetStroke(2, Android.Graphics.Color.Black); // border the thickness and color

                Control.SetBackgroundDrawable(gd);  // assign to control  
                // Padding values are raw pixels (left 5, top 5, right 1, bottom 1), so their
                // on-screen size varies with screen density.
                Control.SetPadding(5, 5, 1, 1); 


                // The field still takes focus and input, for example from a hardware keyboard, but
                // the on-screen keyboard does not appear.
                Control.ShowSoftInputOnFocus = false;
                // Select-all is set only on first attach, not when the renderer moves to another
                // element.
                if (e.OldElement == null)
                {
                    Control.SetSelectAllOnFocus(true);
                }
            }

            // A non-public instance field is looked up by name on the runtime type and set to
            // false; if no such field is found the step is skipped, with no error.
            var fiHandleKeyboard = this.GetType().GetField("HandleKeyboardOnFocus", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            if (fiHandleKeyboard != null)
            {
                fiHandleKeyboard.SetValue(this, false);
            }
        }


    }
}
