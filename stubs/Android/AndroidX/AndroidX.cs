// Stand-in: the AndroidX pieces the project uses (FileProvider, PackageInfoCompat, AppCompatActivity).
using Android.Content;

namespace AndroidX.Core.Content
{
	/// <summary>Shares app files by content:// URI, as androidx.core.content.FileProvider.</summary>
	public class FileProvider : Java.Lang.Object
	{
		public FileProvider() { }

		/// <summary>content://&lt;authority&gt;/&lt;file name&gt;; the file must exist.</summary>
		public static Android.Net.Uri GetUriForFile(Context ctxContext, string strAuthority, Java.IO.File fFile)
		{
			if (!fFile.Exists())
				throw new System.ArgumentException("Failed to find configured root that contains " + fFile.AbsolutePath);
			return Android.Net.Uri.Parse("content://" + strAuthority + "/" + System.Uri.EscapeDataString(fFile.Name));
		}
	}
}

namespace AndroidX.Core.Content.PM
{
	public static class PackageInfoCompat
	{
		public static long GetLongVersionCode(Android.Content.PM.PackageInfo piInfo) => piInfo.LongVersionCode;
	}
}

namespace AndroidX.AppCompat.App
{
	public class AppCompatActivity : Android.App.Activity { }
}
