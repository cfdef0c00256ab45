// Stand-in for Syncfusion.Licensing's SyncfusionLicenseProvider (Syncfusion is not served here): it
// keeps the key the app registers. These stand-in controls run the same with or without a key.
namespace Syncfusion.Licensing
{
	public static class SyncfusionLicenseProvider
	{
		/// <summary>
		/// The key last registered (null while none was).
		/// </summary>
		public static string RegisteredKey { get; private set; }

		public static void RegisterLicense(string licenseKey)
		{
			RegisteredKey = licenseKey;
		}
	}
}
