/*
 * Replaces the default renderer for every DatePicker and makes the native field unable to take
 * focus.
 */
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using Android.App;
using Android.Content;
using Android.Views;
using Valtatia.PCS.Mobile.Droid;
using System;

[assembly:ExportRenderer(typeof(DatePicker),typeof(CustomDatePickerRenderer))]
namespace Valtatia.PCS.Mobile.Droid
{
    [Obsolete]
    public class CustomDatePickerRenderer : DatePickerRenderer
    {
        protected override void OnElementChanged(ElementChangedEventArgs<DatePicker> e)
        {
            base.OnElementChanged(e);

            if (Control != null)
            {
                // Both focus modes are turned off, so the field can take focus neither by keyboard
                // navigation nor by touch.
                Control.Focusable = false;
                Control.FocusableInTouchMode = false;
            }
        }
    }
}
