using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Xunit;

namespace Valtatia.PCS.Mobile.Tests
{
	/// <summary>
	/// The PCS and SMS schemas created in the SQL Server stand-in (VALTATIA_SQL_SERVER, default
	/// 127.0.0.1,14330), the settings pointed at them (direct mode), and the local cache as
	/// CacheFixture makes it.
	/// </summary>
	public class DataFixture : CacheFixture, IAsyncLifetime
	{
		public string PcsConnection { get; }
		public string SmsConnection { get; }

		public DataFixture()
		{
			string strServer = Environment.GetEnvironmentVariable("VALTATIA_SQL_SERVER");
			if (string.IsNullOrWhiteSpace(strServer))
				strServer = "127.0.0.1,14330";
			PcsConnection = "Data Source=" + strServer + ";Initial Catalog=PCSMobile_Test;User ID=sa;Password=Valtatia1;Pooling=false;";
			SmsConnection = "Data Source=" + strServer + ";Initial Catalog=SMSMobile_Test;User ID=sa;Password=Valtatia1;Pooling=false;";
		}

		public new async Task InitializeAsync()
		{
			RunScript(PcsConnection, "PCS.sql");
			RunScript(SmsConnection, "SMS.sql");

			AppSettings.Instance.SQLConnectionString = PcsConnection;
			AppSettings.Instance.SQLSMSConnectionString = SmsConnection;
			AppSettings.Instance.DatabaseConnectionMethod = Enums.DataConnectionMethod.SQLDirect;
			MyDeclaration.SQLConnectionString = PcsConnection;
			MyDeclaration.SQLSMSConnectionString = SmsConnection;

			await base.InitializeAsync();
		}

		/// <summary>Runs a statement on one of the databases; returns the first value it selects.</summary>
		public static object Sql(string strConnection, string strSql, params (string, object)[] atParams)
		{
			using (var scConnection = new System.Data.SqlClient.SqlConnection(strConnection))
			using (var scCommand = new System.Data.SqlClient.SqlCommand(strSql, scConnection))
			{
				scConnection.Open();
				foreach (var tParam in atParams)
					scCommand.Parameters.AddWithValue(tParam.Item1, tParam.Item2);
				return scCommand.ExecuteScalar();
			}
		}

		/// <summary>
		/// Runs a schema script statement by statement (split at ";" ending a line), dropping each
		/// table first.
		/// </summary>
		static void RunScript(string strConnection, string strFile)
		{
			string strSql = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema", strFile));
			using (var scConnection = new System.Data.SqlClient.SqlConnection(strConnection))
			{
				scConnection.Open();
				foreach (string strPart in Regex.Split(strSql, @";\s*(?:\r?\n|$)"))
				{
					string strStatement = Regex.Replace(strPart, @"^\s*--.*$", "", RegexOptions.Multiline).Trim();
					if (strStatement.Length == 0)
						continue;
					string strTable = Regex.Match(strStatement, @"^CREATE TABLE \[([^\]]+)\]").Groups[1].Value;
					if (strTable.Length > 0)
						new System.Data.SqlClient.SqlCommand("DROP TABLE IF EXISTS [" + strTable + "]", scConnection).ExecuteNonQuery();
					new System.Data.SqlClient.SqlCommand(strStatement, scConnection).ExecuteNonQuery();
				}
			}
		}
	}

	[CollectionDefinition("Data")]
	public class DataCollection : ICollectionFixture<DataFixture>
	{
	}
}
