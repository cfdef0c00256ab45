/*
 * Holds two Picker renderers that both make the native field unable to take focus. Only
 * CustomPickerRenderer is registered for Picker by the assembly attribute; it also adds a black
 * border, pixel padding and a dropdown caret icon. CustomPickerRenderer2 only turns off focus.
 */
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using Android.App;
using Android.Content;
using Android.Graphics;
using Android.Graphics.Drawables;
using Android.Views;
using Android.Widget;
using Valtatia.PCS.Mobile;
using Valtatia.PCS.Mobile.Droid;
using System;

[assembly: ExportRenderer(typeof(Picker), typeof(CustomPickerRenderer))]
namespace Valtatia.PCS.Mobile.Droid
{
    [Obsolete]
    public class CustomPickerRenderer : PickerRenderer
    {
        
        protected override void OnElementChanged(ElementChangedEventArgs<Picker> e)
        {
            base.OnElementChanged(e);
            if (Control != null)
            {
                var gd = new GradientDrawable();
                gd.SetStroke(2, Android.Graphics.Color.Black); // border the thickness and color
                Control.SetBackgroundDrawable(gd);  // assign to control  
                // Padding is in raw pixels: left 5, top 0, right 1, bottom 1.
                Control.SetPadding(5, 0, 1, 1);

                Drawable caret = Resources.GetDrawable(Resource.Drawable.dropdown);
                caret.SetBounds(5, 5, 5, 5);

                // The caret is placed in the end slot, which is on the right in left-to-right
                // layouts and on the left in right-to-left ones.
                Control.SetCompoundDrawablesRelativeWithIntrinsicBounds(null, null, caret, null);

                // With focus turned off for both keyboard and touch, the native field can never
                // take focus.
                Control.Focusable = false;
                Control.FocusableInTouchMode = false;
            }
        }

    }


    /// <summary>
    /// Only turns off focus on the native field, with no border or caret.
    /// </summary>
    [Obsolete]
    public class CustomPickerRenderer2 : PickerRenderer
    {

        protected override void OnElementChanged(ElementChangedEventArgs<Picker> e)
        {
            base.OnElementChanged(e);
            if (Control != null)
            {               

                Control.Focusable = false;
                Control.FocusableInTouchMode = false;
            }
        }

    }
}
