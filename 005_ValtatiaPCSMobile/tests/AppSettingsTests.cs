/*
 * Checks the settings store through AppSettings. Values set on the shared instance are read back
 * by a new instance. A Backup string brings earlier values back through Load. The connection
 * string reader splits a string into separate settings and adds a packet size only where that
 * database's flag asks for one.
 */
using Valtatia.PCS.Mobile.Enums;
using Valtatia.PCS.Mobile.Helpers;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The settings store behind AppSettings (Plugin.Settings).
	/// </summary>
	[Collection("Cache")]
	public class AppSettingsTests
	{
		[Fact]
		public void Values_ArePersistedAndReadBack()
		{
			AppSettings.Instance.SQLWebServiceUrl = "http://127.0.0.1:8080/";
			AppSettings.Instance.DatabaseConnectionMethod = DataConnectionMethod.WebService;
			AppSettings.Instance.UniqueDeviceID = 3;
			AppSettings.Instance.SelectedTare = "CRATE";

			// Every AppSettings object reads the one device store.
			AppSettings asOther = new AppSettings();
			try
			{
				Assert.Equal("http://127.0.0.1:8080/", asOther.SQLWebServiceUrl);
				Assert.Equal(DataConnectionMethod.WebService, asOther.DatabaseConnectionMethod);
				Assert.Equal(3, asOther.UniqueDeviceID);
				Assert.Equal("CRATE", asOther.SelectedTare);
			}
			finally
			{
				// The store outlives the test, so the connection method goes back to SQLDirect
				// whether or not the asserts pass. The other values written above stay in place.
				AppSettings.Instance.DatabaseConnectionMethod = DataConnectionMethod.SQLDirect;
			}
		}

		[Fact]
		public void Backup_ThenLoad_RestoresTheSettingsAndTheirCopies()
		{
			AppSettings.Instance.SQLDBServerName = "SERVER-A";
			AppSettings.Instance.SQLConnectionString = "Data Source=SERVER-A;Initial Catalog=PCS";
			string strBackup = AppSettings.Backup();

			AppSettings.Instance.SQLDBServerName = "SERVER-B";
			AppSettings.Instance.SQLConnectionString = "Data Source=SERVER-B;Initial Catalog=PCS";
			// The backup was taken while the SERVER-A values were set, so Load must overwrite the
			// SERVER-B values written after it.
			AppSettings.Load(strBackup);

			Assert.Equal("SERVER-A", AppSettings.Instance.SQLDBServerName);
			// Load also refreshes the MyDeclaration copy of the connection string, not only the
			// stored setting.
			Assert.Equal("Data Source=SERVER-A;Initial Catalog=PCS", MyDeclaration.SQLConnectionString);
		}

		[Fact]
		public void ConnectionStringReader_SplitsTheStringIntoTheSettings_WithEachDatabasesPacketSize()
		{
			AppSettings.Instance.PCSReducePacketSize = false;
			AppSettings.Instance.SMSReducePacketSize = true;
			AppSettings.Instance.SMSReducePacketSizeValue = 2048;
			DatabaseConnectionStringReader dcsrReader = new DatabaseConnectionStringReader();

			dcsrReader.GetPCSConnectionString("Data Source=10.0.0.5,1433;Initial Catalog=PCS;User ID=pcsuser;Password=pw1");
			Assert.Equal("10.0.0.5,1433", AppSettings.Instance.SQLDBServerName);
			Assert.Equal("PCS", AppSettings.Instance.SQLDBName);
			Assert.Equal("pcsuser", AppSettings.Instance.SQLDBLogin);
			// PCSReducePacketSize is false, so the PCS string gets no Packet Size at all.
			Assert.DoesNotContain("Packet Size", AppSettings.Instance.SQLConnectionString);

			dcsrReader.GetSMSConnectionString("Data Source=10.0.0.6;Initial Catalog=SMS;User ID=smsuser;Password=pw2");
			Assert.Equal("SMS", AppSettings.Instance.SQLSMSDBName);
			Assert.Equal("pw2", AppSettings.Instance.SQLSMSDBPassword);
			// For SMS the flag is on, so SMSReducePacketSizeValue 2048 appears as Packet
			// Size=2048, and MyDeclaration holds the same string.
			Assert.Contains("Packet Size=2048", AppSettings.Instance.SQLSMSConnectionString);
			Assert.Equal(AppSettings.Instance.SQLSMSConnectionString, MyDeclaration.SQLSMSConnectionString);
		}
	}
}
