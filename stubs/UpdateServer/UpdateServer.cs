// Stand-in: the update service the Android app's self-update client (012) and logger (013) call.
// Answers on http://127.0.0.1:<port>/ from a folder:
//   <root>/<package>/<versionCode>.apk   one file per released version of a package
//   <root>/logs/<package>/*.json         uploaded logs are written here
// GET  Android/UpdateCheck.ashx?package=P&version=V   -> "1" when a version above V exists, else "0"
// GET  Android/UpdateDownload.ashx?package=P[&version=V] -> the newest APK (or version V), with Content-Length
// POST Android/API/Logs (application/json)             -> stored, 200
// GET  AndroidUpdate/VersionList.aspx?package=P        -> an HTML list of the versions, newest first
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Valtatia.Stubs.UpdateServer
{
	public sealed class UpdateServer : IDisposable
	{
		#region Fields

		private readonly HttpListener m_hlListener = new HttpListener();
		private Task m_tLoop;

		#endregion

		#region Constructor

		/// <param name="strRoot">Folder of package folders holding &lt;versionCode&gt;.apk files.</param>
		/// <param name="intPort">Port on 127.0.0.1; 0 takes a free one.</param>
		public UpdateServer(string strRoot, int intPort = 0)
		{
			Root = Path.GetFullPath(strRoot);
			Directory.CreateDirectory(Root);
			Port = intPort != 0 ? intPort : FreePort();
			m_hlListener.Prefixes.Add("http://127.0.0.1:" + Port + "/");
		}

		#endregion

		#region Properties

		public string Root { get; }
		public int Port { get; }

		/// <summary>Base URL of the Android endpoints, as the client's UpdateUrlOverride wants it.</summary>
		public string AndroidUrl => "http://127.0.0.1:" + Port + "/Android/";

		#endregion

		#region Start / stop

		public void Start()
		{
			m_hlListener.Start();
			m_tLoop = Task.Run(Loop);
		}

		public void Dispose()
		{
			if (m_hlListener.IsListening)
				m_hlListener.Stop();
			m_hlListener.Close();
		}

		private static int FreePort()
		{
			var tlProbe = new TcpListener(IPAddress.Loopback, 0);
			tlProbe.Start();
			int intPort = ((IPEndPoint)tlProbe.LocalEndpoint).Port;
			tlProbe.Stop();
			return intPort;
		}

		private async Task Loop()
		{
			while (m_hlListener.IsListening)
			{
				HttpListenerContext hlcContext;
				try
				{
					hlcContext = await m_hlListener.GetContextAsync();
				}
				catch (Exception)
				{
					return;
				}
				_ = Task.Run(() => Handle(hlcContext));
			}
		}

		#endregion

		#region Requests

		private void Handle(HttpListenerContext hlcContext)
		{
			HttpListenerRequest hlrRequest = hlcContext.Request;
			HttpListenerResponse hlrResponse = hlcContext.Response;
			try
			{
				string strPath = hlrRequest.Url.AbsolutePath.TrimEnd('/').ToLowerInvariant();
				string strPackage = hlrRequest.QueryString["package"];
				string strVersion = hlrRequest.QueryString["version"];

				if (strPath == "/android/updatecheck.ashx" && hlrRequest.HttpMethod == "GET")
				{
					long lngVersion = ParseVersion(strVersion) ?? 0;
					bool blnNewer = Versions(strPackage).Any(v => v > lngVersion);
					Send(hlrResponse, 200, "text/plain", Encoding.UTF8.GetBytes(blnNewer ? "1" : "0"));
				}
				else if (strPath == "/android/updatedownload.ashx" && hlrRequest.HttpMethod == "GET")
				{
					long? lngWanted = ParseVersion(strVersion);
					List<long> lstVersions = Versions(strPackage);
					long? lngVersion = lngWanted.HasValue ? (lstVersions.Contains(lngWanted.Value) ? lngWanted : null) : (lstVersions.Count > 0 ? lstVersions.Max() : (long?)null);
					if (lngVersion == null)
						Send(hlrResponse, 404, "text/plain", Encoding.UTF8.GetBytes("No such version"));
					else
						Send(hlrResponse, 200, "application/vnd.android.package-archive", File.ReadAllBytes(ApkPath(strPackage, lngVersion.Value)));
				}
				else if (strPath == "/android/api/logs" && hlrRequest.HttpMethod == "POST")
				{
					string strBody;
					using (var srReader = new StreamReader(hlrRequest.InputStream, Encoding.UTF8))
						strBody = srReader.ReadToEnd();
					string strPackageCode = JsonField(strBody, "PackageCode") ?? "unknown";
					string strFolder = Path.Combine(Root, "logs", SafeName(strPackageCode));
					Directory.CreateDirectory(strFolder);
					File.WriteAllText(Path.Combine(strFolder, DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") + "_" + Guid.NewGuid().ToString("N").Substring(0, 6) + ".json"), strBody);
					Send(hlrResponse, 200, "text/plain", Array.Empty<byte>());
				}
				else if (strPath == "/androidupdate/versionlist.aspx" && hlrRequest.HttpMethod == "GET")
				{
					var sbHtml = new StringBuilder("<html><body><h1>" + WebUtility.HtmlEncode(strPackage) + "</h1><ul>");
					foreach (long lngVersion in Versions(strPackage).OrderByDescending(v => v))
						sbHtml.Append("<li><a href=\"/Android/UpdateDownload.ashx?package=" + WebUtility.UrlEncode(strPackage) + "&amp;version=" + lngVersion + "\">" + lngVersion + "</a></li>");
					sbHtml.Append("</ul></body></html>");
					Send(hlrResponse, 200, "text/html", Encoding.UTF8.GetBytes(sbHtml.ToString()));
				}
				else
					Send(hlrResponse, 404, "text/plain", Encoding.UTF8.GetBytes("Not found"));
			}
			catch (Exception ex)
			{
				try { Send(hlrResponse, 500, "text/plain", Encoding.UTF8.GetBytes(ex.Message)); } catch { }
			}
		}

		private static void Send(HttpListenerResponse hlrResponse, int intStatus, string strType, byte[] abytBody)
		{
			hlrResponse.StatusCode = intStatus;
			hlrResponse.ContentType = strType;
			hlrResponse.ContentLength64 = abytBody.Length;
			hlrResponse.OutputStream.Write(abytBody, 0, abytBody.Length);
			hlrResponse.OutputStream.Close();
		}

		#endregion

		#region Folder

		/// <summary>The version codes held for a package (file names &lt;versionCode&gt;.apk).</summary>
		public List<long> Versions(string strPackage)
		{
			var lstVersions = new List<long>();
			if (string.IsNullOrEmpty(strPackage))
				return lstVersions;
			string strFolder = Path.Combine(Root, SafeName(strPackage));
			if (!Directory.Exists(strFolder))
				return lstVersions;
			foreach (string strFile in Directory.GetFiles(strFolder, "*.apk"))
				if (long.TryParse(Path.GetFileNameWithoutExtension(strFile), NumberStyles.Integer, CultureInfo.InvariantCulture, out long lngVersion))
					lstVersions.Add(lngVersion);
			return lstVersions;
		}

		/// <summary>Where the APK of a package version lies.</summary>
		public string ApkPath(string strPackage, long lngVersion)
		{
			return Path.Combine(Root, SafeName(strPackage), lngVersion.ToString(CultureInfo.InvariantCulture) + ".apk");
		}

		/// <summary>A version code; the app may send it as a decimal ("12.0").</summary>
		private static long? ParseVersion(string strVersion)
		{
			if (double.TryParse(strVersion, NumberStyles.Float, CultureInfo.InvariantCulture, out double dblVersion))
				return (long)dblVersion;
			return null;
		}

		private static string SafeName(string strName)
		{
			return new string(strName.Where(c => char.IsLetterOrDigit(c) || c == '.' || c == '_' || c == '-').ToArray());
		}

		/// <summary>One top-level string field of a JSON object (enough to file a log by package).</summary>
		private static string JsonField(string strJson, string strName)
		{
			string strKey = "\"" + strName + "\":\"";
			int intStart = strJson.IndexOf(strKey, StringComparison.Ordinal);
			if (intStart < 0)
				return null;
			intStart += strKey.Length;
			int intEnd = strJson.IndexOf('"', intStart);
			return intEnd < 0 ? null : strJson.Substring(intStart, intEnd - intStart);
		}

		#endregion
	}
}
