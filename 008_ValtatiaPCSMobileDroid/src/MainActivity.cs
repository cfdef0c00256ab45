/*
 * Hosts the Forms app as its activity and sets up the libraries it uses before the app loads. It
 * starts a session timer using the configured auto-logout minutes and extends the session on every
 * user interaction. Text shared with the app, or a settings backup passed in the launch intent, is
 * handed to the App constructor. Permission results go to the Xamarin.Essentials and ZXing
 * handlers, and pause, resume and destroy events go to the hardware barcode scanner. Orientation
 * and screen size changes are handled without recreating the activity.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using Android.Runtime;
using ZXing.Net.Mobile.Android;
using Xamarin.Forms;
using Xamarin.Forms.Platform.Android;
using System;
using Android.Content;
using System.Web;

namespace Valtatia.PCS.Mobile.Droid
{
    [Activity(Label = "PCS Mobile", Icon = "@mipmap/icon", Theme = "@style/MainTheme", MainLauncher = false, ConfigurationChanges = ConfigChanges.Orientation |Android.Content.PM.ConfigChanges.ScreenSize )]
    public class MainActivity : FormsAppCompatActivity
    {
        protected override void OnCreate(Bundle savedInstanceState)
        {
            // These layouts must be set before base.OnCreate, because the base activity uses them
            // when it builds its tab bar and toolbar.
            FormsAppCompatActivity.TabLayoutResource = Resource.Layout.Tabbar;
            FormsAppCompatActivity.ToolbarResource = Resource.Layout.Toolbar;

            base.OnCreate(savedInstanceState);
            global::Xamarin.Essentials.Platform.Init(this, savedInstanceState);
            // Essentials, Forms, ZXing and the other libraries are initialised before
            // LoadApplication, because the App may use them as soon as it is built.
            Forms.Init(this, savedInstanceState);

            ZXing.Net.Mobile.Forms.Android.Platform.Init();

            Valtatia.AndroidUpdate.Logging.Log.Init();            
            Valtatia.AndroidUpdate.UpdateManager.Init(this, false);

            // AutoLogoutInterval is read as minutes; e.g. 15 gives a 15-minute session.
            Valtatia.PCS.Mobile.Helpers.SessionManager.Instance.SessionDuration = TimeSpan.FromMinutes(Valtatia.PCS.Mobile.Helpers.AppSettings.Instance.AutoLogoutInterval);
            Valtatia.PCS.Mobile.Helpers.SessionManager.Instance.StartBackgroundTimer();

            Syncfusion.XForms.Android.PopupLayout.SfPopupLayoutRenderer.Init();
            Acr.UserDialogs.UserDialogs.Init(this);

            string sharedtext = null;
            string settingsBackup = null;

            //Check for shared content
            if (this.Intent != null && this.Intent.Extras != null)
            {
                // Shared text takes precedence: when both extras are present, the settings backup
                // is ignored.
                if (this.Intent.Extras.ContainsKey(Android.Content.Intent.ExtraText))
                {
                    sharedtext = this.Intent.Extras.GetString(Android.Content.Intent.ExtraText);
                }
                else if(this.Intent.Extras.ContainsKey("BACK_UP_SETTINGS"))
                {
                    settingsBackup = this.Intent.Extras.GetString("BACK_UP_SETTINGS");
                }
            }
                        
            // Both values are null for a plain launch with no extras.
            LoadApplication(new App(sharedtext, settingsBackup));
        }

        private void AddHomeScreenShortcut()
        {
        }

        public override void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] Android.Content.PM.Permission[] grantResults)
        {
            // The same result goes to both the Essentials and ZXing permission handlers, so
            // requests made through either library are completed.
            global::Xamarin.Essentials.Platform.OnRequestPermissionsResult(requestCode, permissions, grantResults);

            PermissionsHandler.OnRequestPermissionsResult(requestCode, permissions, grantResults);
            base.OnRequestPermissionsResult(requestCode, permissions, grantResults);
        }


        public override void OnUserInteraction()
        {
            base.OnUserInteraction();
            // Every touch or key press restarts the session timeout, so only a period with no
            // input reaches the auto-logout.
            Valtatia.PCS.Mobile.Helpers.SessionManager.Instance.ExtendSession();            
        }


        protected override void OnPause()
        {
            // The scanner is notified before the base activity pauses and resumes, and before it
            // is destroyed.
            Valtatia.Xamarin.HardwareBarcode.Hardware.HardwareScanner.OnPause();
            base.OnPause();
        }
        protected override void OnResume()
        {
            Valtatia.Xamarin.HardwareBarcode.Hardware.HardwareScanner.OnResume();
            base.OnResume();
        }
        protected override void OnDestroy()
        {
            Valtatia.Xamarin.HardwareBarcode.Hardware.HardwareScanner.OnDestroy();
            base.OnDestroy();
        }
    }
}
