/*
 * Shows only the splash theme, then copies any shared text and "BACK_UP_SETTINGS" string extras
 * from its launch intent onto a new intent for MainActivity and starts it; with NoHistory set,
 * this activity is not kept on the back stack.
 */
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;
using Xamarin.Forms.Platform.Android;

namespace Valtatia.PCS.Mobile.Droid
{
    [Activity(Theme = "@style/SplashScreen", MainLauncher = true, NoHistory = true, Label = "PCS Mobile", Icon = "@mipmap/icon", ConfigurationChanges = ConfigChanges.ScreenSize | ConfigChanges.Orientation)]
    public class SplashActivity : FormsAppCompatActivity
    {
        protected override void OnCreate(Bundle savedInstanceState)
        {
            base.OnCreate(savedInstanceState);

            Intent mainIntent = new Intent(this, typeof(MainActivity));
            // The null checks cover a plain launch from the home icon, where the intent has no
            // extras and nothing is copied.
            if (Intent != null && Intent.Extras != null
                && Intent.Extras.ContainsKey(Intent.ExtraText))
            {
                // Shared text and backup settings are passed on; MainActivity gives the text
                // priority. Without either entry, the main screen starts with no extra.
                mainIntent.PutExtra(Intent.ExtraText, Intent.Extras.GetString(Intent.ExtraText));
            }
            if (Intent != null && Intent.Extras != null
                && Intent.Extras.ContainsKey("BACK_UP_SETTINGS"))
            {
                mainIntent.PutExtra("BACK_UP_SETTINGS", Intent.Extras.GetString("BACK_UP_SETTINGS"));
            }
            // No layout is set, so only the theme shows until MainActivity appears.
            StartActivity(mainIntent);
        }
    }
}
