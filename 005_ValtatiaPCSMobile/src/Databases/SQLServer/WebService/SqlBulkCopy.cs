/*
 * Bulk-inserts a DataTable into a SQL Server table by one of two paths, chosen when the object is
 * built. If the wrapped connection holds a live ADO.NET connection, a
 * System.Data.SqlClient.SqlBulkCopy is created, and this object's settings are copied onto it just
 * before each write. Otherwise m_sbcRealCopy stays null, and each write posts the column names,
 * type names and row values to the configured web service's api/BulkCopy endpoint. Set
 * DestinationTableName and ColumnMappings before calling a write method.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;

using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer.WebService
{
	public partial class SqlBulkCopy : IDisposable
	{
		private SqlConnection m_scConnection;
		/// <summary>
		/// Null whenever the connection has no real connection, and every method branches on this.
		/// </summary>
		private System.Data.SqlClient.SqlBulkCopy m_sbcRealCopy;
		public SqlRowsCopiedEventHandler SqlRowsCopiedEventHandler;

		/// <summary>
		/// Used only on the direct path, because the web-service request carries no batch size.
		/// </summary>
		public int BatchSize { get; set; } = 1000;

		public string DestinationTableName { get; set; }

		public int TotalRecords { get; set; }

		/// <summary>
		/// Keys are source DataTable column names and values are destination column names. On the
		/// web-service path every source column needs an entry, or the lookup throws
		/// KeyNotFoundException.
		/// </summary>
		public Dictionary<string, string> ColumnMappings { get; } = new Dictionary<string, string>();

		public SqlBulkCopy(SqlConnection scConnection)
		{
			m_scConnection = scConnection;

			if (m_scConnection.m_scRealConnection != null)
			{
				m_sbcRealCopy = new System.Data.SqlClient.SqlBulkCopy(m_scConnection.m_scRealConnection);
			}
		}

		public SqlBulkCopy(SqlConnection scConnection, SqlTransaction stTransaction)
		{
			m_scConnection = scConnection;

			if (m_scConnection.m_scRealConnection != null)
			{
				m_sbcRealCopy = new System.Data.SqlClient.SqlBulkCopy(m_scConnection.m_scRealConnection, System.Data.SqlClient.SqlBulkCopyOptions.Default, stTransaction.m_stRealTransaction);
			}
		}

		/// <summary>
		/// Row-copied notifications are wired only on the direct path, so with the web service
		/// ehHandler and intNotifyAfter have no effect.
		/// </summary>
		public SqlBulkCopy(SqlConnection scConnection, SqlTransaction stTransaction, int intNotifyAfter, SqlRowsCopiedEventHandler ehHandler)
		{
			m_scConnection = scConnection;

			if (m_scConnection.m_scRealConnection != null)
			{
				m_sbcRealCopy = new System.Data.SqlClient.SqlBulkCopy(m_scConnection.m_scRealConnection, System.Data.SqlClient.SqlBulkCopyOptions.Default, stTransaction.m_stRealTransaction);
				m_sbcRealCopy.SqlRowsCopied += new SqlRowsCopiedEventHandler(ehHandler);
				m_sbcRealCopy.NotifyAfter = intNotifyAfter;
			}
		}

		public void WriteToServer(DataTable dtSource)
		{
			if (m_sbcRealCopy != null)
			{
				m_sbcRealCopy.BatchSize = BatchSize;

				// Cleared first so that mappings from an earlier write on the same instance are
				// not added again alongside the current ones.
				m_sbcRealCopy.ColumnMappings.Clear();

				foreach (var p in ColumnMappings)
				{
					m_sbcRealCopy.ColumnMappings.Add(p.Key, p.Value);
				}

				m_sbcRealCopy.DestinationTableName = DestinationTableName;

				m_sbcRealCopy.WriteToServer(dtSource);
			}
			else
			{
				List<string> columnNames = new List<string>();
				List<string> columnTypes = new List<string>();

				foreach (DataColumn dc in dtSource.Columns)
				{
					// Columns are walked in DataTable order, so names and types line up by index
					// with each row's ItemArray. For example, columns Id and Name mapped to
					// ProductId and ProductName give ColumnNames [ProductId, ProductName].
					columnNames.Add(ColumnMappings[dc.ColumnName]);
					columnTypes.Add(SqlWebServiceDataConversion.GetDataTypeName(dc.DataType));
				}

				List<object[]> rows = new List<object[]>();

				foreach (DataRow dr in dtSource.Rows)
				{
					rows.Add(dr.ItemArray);
				}

				SqlWebServiceRequestor.ExecuteNoResponse(AppSettings.Instance.SQLWebServiceUrl, "api/BulkCopy",
					new SqlWebServiceRequestor.SqlWebServiceBulkCopyRequest()
					{
						ApiKey = AppSettings.Instance.SQLWebServiceKey,
						ConnectionString = m_scConnection.m_strConnectionString,
						DestTable = DestinationTableName,
						ColumnNames = columnNames.ToArray(),
						ColumnTypes = columnTypes.ToArray(),
						Rows = rows
					});
			}
		}

		public async Task WriteToServerAsync(DataTable dtSource)
		{
			// Same steps as WriteToServer, but only the web-service request is awaited.
			if (m_sbcRealCopy != null)
			{
				m_sbcRealCopy.BatchSize = BatchSize;

				m_sbcRealCopy.ColumnMappings.Clear();

				foreach (var p in ColumnMappings)
				{
					m_sbcRealCopy.ColumnMappings.Add(p.Key, p.Value);
				}

				m_sbcRealCopy.DestinationTableName = DestinationTableName;

				m_sbcRealCopy.WriteToServer(dtSource);
			}
			else
			{
				List<string> columnNames = new List<string>();
				List<string> columnTypes = new List<string>();

				foreach (DataColumn dc in dtSource.Columns)
				{
					columnNames.Add(ColumnMappings[dc.ColumnName]);
					columnTypes.Add(SqlWebServiceDataConversion.GetDataTypeName(dc.DataType));
				}

				List<object[]> rows = new List<object[]>();

				foreach (DataRow dr in dtSource.Rows)
				{
					rows.Add(dr.ItemArray);
				}

				await SqlWebServiceRequestor.ExecuteNoResponseAsync(AppSettings.Instance.SQLWebServiceUrl, "api/BulkCopy",
					new SqlWebServiceRequestor.SqlWebServiceBulkCopyRequest()
					{
						ApiKey = AppSettings.Instance.SQLWebServiceKey,
						ConnectionString = m_scConnection.m_strConnectionString,
						DestTable = DestinationTableName,
						ColumnNames = columnNames.ToArray(),
						ColumnTypes = columnTypes.ToArray(),
						Rows = rows
					});
			}
		}

		/// <summary>
		/// The null-conditional makes this a no-op for web-service-path instances.
		/// </summary>
		public void Dispose()
		{
			((IDisposable)m_sbcRealCopy)?.Dispose();
		}
	}
}
