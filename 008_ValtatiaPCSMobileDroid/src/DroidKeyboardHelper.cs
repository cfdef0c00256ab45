/*
 * Hides the soft keyboard and clears focus in the current activity; it is registered with the
 * DependencyService.
 */
using Android.App;
using Android.Content;
using Android.Views;
using Android.Views.InputMethods;
using Valtatia.PCS.Mobile.Interfaces;
using System;
using Xamarin.Forms;

[assembly: Dependency(typeof(Valtatia.PCS.Mobile.Droid.DroidKeyboardHelper))]

namespace Valtatia.PCS.Mobile.Droid
{
    public class DroidKeyboardHelper : IKeyboardHelper
    {
        [Obsolete]
        public void HideKeyboard()
        {
            Context context = Forms.Context;
            var inputMethodManager = context.GetSystemService(Android.Content.Context.InputMethodService) as InputMethodManager;
            // Nothing happens when the Forms context is not an Activity or the input service is
            // not available.
            if (inputMethodManager != null && context is Activity)
            {
                var activity = context as Activity;
                // The token comes from the focused view's window and is null when no view has
                // focus.
                var token = activity.CurrentFocus?.WindowToken;
             

                inputMethodManager.HideSoftInputFromWindow(token, HideSoftInputFlags.None);
                // Clearing focus from the decor view stops the focused field from keeping focus
                // and reopening the keyboard.
                activity.Window.DecorView.ClearFocus();
            }
        }
    }
}
