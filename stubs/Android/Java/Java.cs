// Stand-in: the Java runtime types the project's Android code uses (Java.Lang, Java.IO, Java.Net,
// Java.Util), written over .NET: files are files in the device stand-in's storage folder.
using System;
using System.IO;

namespace Java.Lang
{
	/// <summary>Base of every Java-bound object; here only disposal.</summary>
	public class Object : IDisposable
	{
		/// <summary>
		/// Always IntPtr.Zero here, where Xamarin.Android gives the object's JNI reference.
		/// </summary>
		public IntPtr Handle => IntPtr.Zero;

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
		}
	}

	/// <summary>A Java exception.</summary>
	public class Exception : System.Exception
	{
		public Exception() { }
		public Exception(string strMessage) : base(strMessage) { }
	}

	/// <summary>
	/// Throwable derives from Exception here, the reverse of Java and Xamarin.Android, so a catch
	/// of Java.Lang.Throwable does not catch Java.Lang.Exception.
	/// </summary>
	public class Throwable : Exception
	{
		public Throwable() { }
		public Throwable(string strMessage) : base(strMessage) { }
	}

	public class Runnable : Object, IRunnable
	{
		private readonly Action m_actRun;
		public Runnable(Action actRun) { m_actRun = actRun; }
		public void Run() { m_actRun?.Invoke(); }
	}

	public interface IRunnable
	{
		void Run();
	}

	public sealed class JavaSystem
	{
		public static long CurrentTimeMillis() => DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
	}
}

namespace Java.IO
{
	/// <summary>A path on the device (java.io.File).</summary>
	public class File : Java.Lang.Object
	{
		public File(string strPath) { Path = strPath; }
		public File(string strParent, string strChild) { Path = System.IO.Path.Combine(strParent, strChild); }
		public File(File fParent, string strChild) : this(fParent.Path, strChild) { }

		public string Path { get; }
		public string AbsolutePath => System.IO.Path.GetFullPath(Path);
		public string Name => System.IO.Path.GetFileName(Path);

		public bool Exists() => System.IO.File.Exists(Path) || Directory.Exists(Path);
		public bool IsDirectory => Directory.Exists(Path);
		public long Length() => System.IO.File.Exists(Path) ? new FileInfo(Path).Length : 0;

		public bool Mkdir()
		{
			if (Exists() || !Directory.Exists(System.IO.Path.GetDirectoryName(AbsolutePath)))
				return false;
			Directory.CreateDirectory(Path);
			return true;
		}

		public bool Mkdirs()
		{
			if (Exists())
				return false;
			Directory.CreateDirectory(Path);
			return true;
		}

		/// <summary>Creates the file empty; false if it exists; IOException if its folder is missing.</summary>
		public bool CreateNewFile()
		{
			if (Exists())
				return false;
			if (!Directory.Exists(System.IO.Path.GetDirectoryName(AbsolutePath)))
				throw new IOException("No such file or directory: " + Path);
			using (System.IO.File.Create(Path)) { }
			return true;
		}

		public bool Delete()
		{
			if (System.IO.File.Exists(Path)) { System.IO.File.Delete(Path); return true; }
			// A folder that is not empty makes Directory.Delete throw System.IO.IOException, where
			// java.io.File.delete returns false.
			if (Directory.Exists(Path)) { Directory.Delete(Path); return true; }
			return false;
		}

		public override string ToString() => Path;

		/// <summary>Java string concatenation uses the path.</summary>
		public static string operator +(File fFile, string strRest) => fFile.Path + strRest;
	}

	public class IOException : Java.Lang.Exception
	{
		public IOException() { }
		public IOException(string strMessage) : base(strMessage) { }
	}

	public class FileNotFoundException : IOException
	{
		public FileNotFoundException(string strMessage) : base(strMessage) { }
	}

	/// <summary>Writes a file (java.io.FileOutputStream).</summary>
	public class FileOutputStream : Java.Lang.Object
	{
		private readonly FileStream m_fsStream;

		public FileOutputStream(File fFile) : this(fFile.Path) { }
		public FileOutputStream(string strPath) { m_fsStream = new FileStream(strPath, FileMode.Create, FileAccess.Write); }

		public void Write(byte[] abytData) => m_fsStream.Write(abytData, 0, abytData.Length);
		public void Write(byte[] abytData, int intOffset, int intCount) => m_fsStream.Write(abytData, intOffset, intCount);
		public void Flush() => m_fsStream.Flush();
		public void Close() => m_fsStream.Dispose();

		protected override void Dispose(bool disposing)
		{
			if (disposing)
				m_fsStream.Dispose();
		}
	}
}

namespace Java.Net
{
	public static class URLEncoder
	{
		/// <summary>application/x-www-form-urlencoded (spaces as '+'), as java.net.URLEncoder.</summary>
		public static string Encode(string strValue, string strEncoding)
		{
			// The encoding argument is ignored, and WebUtility always encodes as UTF-8.
			return System.Net.WebUtility.UrlEncode(strValue);
		}
	}
}

namespace Java.Util
{
	public class UUID : Java.Lang.Object
	{
		private readonly Guid m_gValue;
		private UUID(Guid gValue) { m_gValue = gValue; }
		/// <summary>
		/// A malformed string throws FormatException, not Java's IllegalArgumentException.
		/// </summary>
		public static UUID FromString(string strValue) => new UUID(Guid.Parse(strValue));
		public override string ToString() => m_gValue.ToString();
		public override bool Equals(object obj) => obj is UUID u && u.m_gValue == m_gValue;
		public override int GetHashCode() => m_gValue.GetHashCode();
	}
}
