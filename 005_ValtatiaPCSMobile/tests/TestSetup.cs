using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Xunit;

// The app keeps one settings store and one local database per process, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Valtatia.PCS.Mobile.Tests
{
	static class TestSetup
	{
		/// <summary>
		/// The app's data folder (Environment.SpecialFolder.LocalApplicationData, which follows
		/// XDG_DATA_HOME here): the settings file and PCSMobileDB.db3 go to a new temp folder.
		/// </summary>
		public static readonly string DataFolder = Path.Combine(Path.GetTempPath(), "valtatia-005-tests-" + Guid.NewGuid().ToString("N"));

		[ModuleInitializer]
		internal static void Init()
		{
			Directory.CreateDirectory(DataFolder);
			Environment.SetEnvironmentVariable("XDG_DATA_HOME", DataFolder);
			AppDomain.CurrentDomain.ProcessExit += (sender, e) =>
			{
				try { Directory.Delete(DataFolder, true); } catch (Exception) { }
			};
		}
	}

	/// <summary>
	/// The local SQLite cache created as the app's loading page does (InitAsync, RefreshLookups),
	/// with an operator logged on.
	/// </summary>
	public class CacheFixture : IAsyncLifetime
	{
		public async Task InitializeAsync()
		{
			AppSettings.Instance.Operator = new Operator { OperatorCode = 7, OperatorName = "TESTER" };
			await App.Database.InitAsync();
			await App.Database.RefreshLookups();
		}

		public Task DisposeAsync()
		{
			return Task.CompletedTask;
		}
	}

	[CollectionDefinition("Cache")]
	public class CacheCollection : ICollectionFixture<CacheFixture>
	{
	}
}
