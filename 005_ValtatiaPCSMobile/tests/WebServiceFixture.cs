/*
 * Starts the web service's host program as a child process for the "WebService" collection, on top
 * of the database setup that DataFixture does. InitializeAsync finds the repository folder above
 * the test output and copies the service's bin folder and Global.asax into a new temp folder. It
 * then writes a Web.config with the test API key and a log path inside that copy, starts the host
 * under Mono on a free loopback port, and polls it until it answers. Only after the service
 * answers does it point AppSettings at the service URL and key. DisposeAsync ends the host's
 * process tree and deletes the copied folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using Valtatia.PCS.Mobile.Helpers;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// 006's web service (its SQL pass-through routes) run by its host program under Mono on a free
	/// port of 127.0.0.1, from a copy of 006's built application folder with its own API key; the app
	/// settings point the web-service mode at it. 006 must be built first (the solution build does it).
	/// </summary>
	public class WebServiceFixture : DataFixture, IAsyncLifetime
	{
		/// <summary>
		/// The same value goes into the copied Web.config's ApiKey setting and into
		/// AppSettings.SQLWebServiceKey, so the app and the service agree on it.
		/// </summary>
		public const string API_KEY = "PCSMobileTestKey";

		/// <summary>
		/// Set by InitializeAsync and used by DisposeAsync. Both stay null if setup fails before
		/// they are assigned, and DisposeAsync checks for that.
		/// </summary>
		Process m_prcHost;
		string m_strAppFolder;

		public string ServiceUrl { get; private set; }

		/// <summary>
		/// Walks up from the test output folder, one parent at a time, until it reaches a folder
		/// that contains the web service project. If it reaches the root without finding one, it
		/// throws.
		/// </summary>
		static string FindRepositoryFolder()
		{
			DirectoryInfo diFolder = new DirectoryInfo(AppContext.BaseDirectory);
			while (diFolder != null && !Directory.Exists(Path.Combine(diFolder.FullName, "006_ValtatiaPCSMobileWebService")))
				diFolder = diFolder.Parent;
			if (diFolder == null)
				throw new DirectoryNotFoundException("006_ValtatiaPCSMobileWebService not found above " + AppContext.BaseDirectory);
			return diFolder.FullName;
		}

		/// <summary>
		/// Recursive copy of files and subfolders. File.Copy is called without overwrite, which is
		/// fine here because the target is a new GUID-named folder.
		/// </summary>
		static void CopyFolder(string strSource, string strTarget)
		{
			Directory.CreateDirectory(strTarget);
			foreach (string strFile in Directory.GetFiles(strSource))
				File.Copy(strFile, Path.Combine(strTarget, Path.GetFileName(strFile)));
			foreach (string strFolder in Directory.GetDirectories(strSource))
				CopyFolder(strFolder, Path.Combine(strTarget, Path.GetFileName(strFolder)));
		}

		/// <summary>
		/// The class lists IAsyncLifetime itself, so these new methods are the ones that calls
		/// through that interface reach. This one runs the base setup before starting the host.
		/// </summary>
		public new async Task InitializeAsync()
		{
			await base.InitializeAsync();

			string strApp = Path.Combine(FindRepositoryFolder(), "006_ValtatiaPCSMobileWebService", "src");
			string strHost = Path.Combine(strApp, "bin", "ValtatiaPCSMobileWebService.Host.exe");
			if (!File.Exists(strHost))
				throw new FileNotFoundException("Build 006_ValtatiaPCSMobileWebService (src and host) first.", strHost);

			m_strAppFolder = Path.Combine(Path.GetTempPath(), "valtatia-005-webservice-" + Guid.NewGuid().ToString("N"));
			CopyFolder(Path.Combine(strApp, "bin"), Path.Combine(m_strAppFolder, "bin"));
			File.Copy(Path.Combine(strApp, "Global.asax"), Path.Combine(m_strAppFolder, "Global.asax"));
			XDocument xdConfig = XDocument.Load(Path.Combine(strApp, "Web.config"));
			// Only the <setting> elements named ApiKey and LogPath are changed. All other settings
			// are saved exactly as they are in the project's Web.config.
			foreach (XElement xeSetting in xdConfig.Descendants("setting"))
			{
				if ((string)xeSetting.Attribute("name") == "ApiKey")
					xeSetting.Element("value").Value = API_KEY;
				else if ((string)xeSetting.Attribute("name") == "LogPath")
					xeSetting.Element("value").Value = Path.Combine(m_strAppFolder, "Log");
			}
			xdConfig.Save(Path.Combine(m_strAppFolder, "Web.config"));

			// Binding port 0 makes the operating system choose a free port. The listener is
			// stopped at once so that the host can bind that port itself.
			TcpListener tlPort = new TcpListener(IPAddress.Loopback, 0);
			tlPort.Start();
			int intPort = ((IPEndPoint)tlPort.LocalEndpoint).Port;
			tlPort.Stop();
			ServiceUrl = "http://127.0.0.1:" + intPort + "/";

			// The host is started with three arguments: the quoted path of its exe, the port and
			// the quoted app folder.
			ProcessStartInfo psiHost = new ProcessStartInfo("mono", "\"" + Path.Combine(m_strAppFolder, "bin", "ValtatiaPCSMobileWebService.Host.exe") + "\" " + intPort + " \"" + m_strAppFolder + "\"")
			{
				UseShellExecute = false,
				RedirectStandardOutput = true,
				RedirectStandardError = true
			};
			// MONO_IOMAP=all lets Mono resolve file paths case-insensitively and accept backslash
			// separators.
			psiHost.Environment["MONO_IOMAP"] = "all";
			m_prcHost = Process.Start(psiHost);
			// Both output streams are redirected and read asynchronously, so the child never
			// blocks on a full pipe.
			m_prcHost.BeginOutputReadLine();
			m_prcHost.BeginErrorReadLine();

			// The first request starts the application, which takes a few seconds.
			using (HttpClient hcClient = new HttpClient { Timeout = TimeSpan.FromSeconds(30) })
			{
				// The host gets 90 seconds overall, and each single request may take up to 30 of
				// them.
				DateTime dteLimit = DateTime.Now.AddSeconds(90);
				while (true)
				{
					try
					{
						// Any 200 answer from the test route ends the wait. A refused connection
						// or a timeout while the host is still starting is swallowed and retried
						// after 500 ms.
						HttpResponseMessage hrmResponse = await hcClient.GetAsync(ServiceUrl + "api/TestEmailApi?ApiKey=" + API_KEY);
						if (hrmResponse.StatusCode == HttpStatusCode.OK)
							break;
					}
					catch (Exception)
					{
					}
					// The wait gives up early if the host process has already exited, rather than
					// polling until the deadline.
					if (DateTime.Now > dteLimit || m_prcHost.HasExited)
						throw new InvalidOperationException("The web service host did not start.");
					Thread.Sleep(500);
				}
			}

			AppSettings.Instance.SQLWebServiceUrl = ServiceUrl;
			AppSettings.Instance.SQLWebServiceKey = API_KEY;
		}

		public new Task DisposeAsync()
		{
			if (m_prcHost != null && !m_prcHost.HasExited)
			{
				// Kill(true) ends the whole process tree, not only the Mono process.
				m_prcHost.Kill(true);
				m_prcHost.WaitForExit(10000);
			}
			try
			{
				if (m_strAppFolder != null)
					Directory.Delete(m_strAppFolder, true);
			}
			catch (IOException)
			{
			}
			return Task.CompletedTask;
		}
	}

	[CollectionDefinition("WebService")]
	public class WebServiceCollection : ICollectionFixture<WebServiceFixture>
	{
	}
}
