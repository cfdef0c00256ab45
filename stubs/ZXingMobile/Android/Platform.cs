// Stand-in for ZXing.Net.Mobile's Android platform parts (not served here), written from the Android
// head's MainActivity: Forms.Android.Platform.Init and PermissionsHandler.OnRequestPermissionsResult.
// The camera is a device the stand-in scanner view does not open, so there is nothing to set up and
// no camera permission request of its own to complete.
using Android.Content.PM;

namespace ZXing.Net.Mobile.Forms.Android
{
	public static class Platform
	{
		public static void Init()
		{
		}
	}
}

namespace ZXing.Net.Mobile.Android
{
	public static class PermissionsHandler
	{
		public static void OnRequestPermissionsResult(int requestCode, string[] permissions, Permission[] grantResults)
		{
		}
	}
}
