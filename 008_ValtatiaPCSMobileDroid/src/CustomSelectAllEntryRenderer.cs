/*
 * Renders CustomSelectAllEntry so that all of its text is selected whenever it gains focus. It
 * also turns the element's MakeFocus and MakeUnFocus flags into Focus and Unfocus calls. The flags
 * are checked on every property change and then reset to false, so each one acts as a one-shot
 * request.
 */
using System.ComponentModel;
using Valtatia.PCS.Mobile.Custom_Classes;
using Valtatia.PCS.Mobile.Droid;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;

[assembly: ExportRenderer(typeof(CustomSelectAllEntry), typeof(CustomSelectAllEntryRenderer))]
namespace Valtatia.PCS.Mobile.Droid
{
    public class CustomSelectAllEntryRenderer : EntryRenderer
    {

        protected override void OnElementChanged(ElementChangedEventArgs<Entry> e)
        {
            base.OnElementChanged(e);
            if (Control != null)
            {
                Control.FocusChange += Control_FocusChange;
                // Select-all on focus is set natively, and the focus handler below also calls
                // SelectAll, so both cover the same case.
                Control.SetSelectAllOnFocus(true);

            }
        }

        protected override void OnElementPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            base.OnElementPropertyChanged(sender, e);

            // The direct cast throws InvalidCastException if the element is any other type; the
            // export attribute binds this renderer only to CustomSelectAllEntry.
            CustomSelectAllEntry custom = (CustomSelectAllEntry)Element;

            if (custom.MakeFocus)
            {
                custom.Focus();            
            }
            // The flag is reset after every property change, whether or not it was set, so a
            // request is acted on only once.
            custom.MakeFocus = false;

            if (custom.MakeUnFocus)
            {
                custom.Unfocus();
            }
            // Resetting both flags can raise a further property change; by then the flags are
            // false, so that pass does nothing.
            custom.MakeUnFocus = false;
        }

        private void Control_FocusChange(object sender, Android.Views.View.FocusChangeEventArgs e)
        {
            if (e.HasFocus)
            {
                this.Control.SelectAll();
            }
        }

    }

}
