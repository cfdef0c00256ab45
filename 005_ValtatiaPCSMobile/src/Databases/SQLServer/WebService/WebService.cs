/*
 * Lets callers run SQL Server queries through one API, either directly over ADO.NET or through an
 * HTTP web service, and returns the same result types either way. SqlConnection picks the mode
 * when it is built: with the SQLDirect setting it creates a real ADO.NET connection, otherwise it
 * keeps only the connection string. SqlCommand checks whether that real connection exists when the
 * command is built. If it does, the command copies its Parameters onto a real command and runs it.
 * Otherwise it packs the SQL, connection string, command type, API key and parameters into a
 * request sent under SQLWebServiceUrl, and rebuilds scalars, readers or tables from the returned
 * columns and rows. Every execute method logs the SQL and parameters first when LogSqlQueries is
 * on.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer.WebService
{
    /// <summary>
    /// The mode is fixed when the command is built: if the connection had no real connection then,
    /// m_scRealCommand stays null for the command's whole life and every execute call goes through
    /// the web service.
    /// </summary>
    public class SqlCommand : IDisposable
    {
        /// <summary>
        /// Null in web-service mode; each property and execute method tests this field to choose
        /// its branch.
        /// </summary>
        internal readonly System.Data.SqlClient.SqlCommand m_scRealCommand = null;
        private readonly string m_strSql = null;
        /// <summary>
        /// Parameter list that callers fill. In direct mode it is copied onto the real command at
        /// each execute. In web-service mode each entry is wrapped as a SqlWebServiceParam in the
        /// request.
        /// </summary>
        public SqlWebServiceParameterCollection Parameters { get; } = new SqlWebServiceParameterCollection();
        private readonly SqlConnection m_scConnection = null;
        private readonly SqlTransaction m_stTransaction = null;
        public SqlConnection Connection => m_scConnection;
        /// <summary>
        /// Holds the timeout only while there is no real command. Once a real command exists, the
        /// property reads and writes that command's own value instead.
        /// </summary>
        private int intCommandTimeout = 30;
        public int CommandTimeout
        {
            get { return (m_scRealCommand == null) ? intCommandTimeout : m_scRealCommand.CommandTimeout; }
            set
            {
                if (m_scRealCommand != null)
                    m_scRealCommand.CommandTimeout = value;
                else
                    intCommandTimeout = value;
            }
        }
        /// <summary>
        /// Backing value for web-service mode; the CommandType property, and so this value, is what
        /// the request carries.
        /// </summary>
        private CommandType ctCommandType = CommandType.Text;
        public CommandType CommandType
        {
            get { return (m_scRealCommand == null) ? ctCommandType : m_scRealCommand.CommandType; }
            set {
                if (m_scRealCommand != null)
                    m_scRealCommand.CommandType = value;
                else
                    ctCommandType = value;
            }
        }
        public string SQL => m_strSql;
        /// <summary>
        /// scConnection must not be null, because its field is read at once. The transaction's real
        /// transaction is passed when there is one, and null otherwise.
        /// </summary>
        public SqlCommand(string strSql, SqlConnection scConnection, SqlTransaction stTransaction = null)
        {
            m_strSql = strSql;
            m_scConnection = scConnection;
            m_stTransaction = stTransaction;
            if (m_scConnection.m_scRealConnection != null)
                m_scRealCommand = new System.Data.SqlClient.SqlCommand(strSql, m_scConnection.m_scRealConnection, m_stTransaction?.m_stRealTransaction);
        }
        /// <summary>
        /// Clears the real command's parameters before rebuilding them, so repeated executes don't
        /// pile up duplicates. Only name, SqlDbType and value are copied. A null value becomes
        /// DBNull.Value because ADO.NET treats a null Value as a parameter that was not supplied.
        /// Requires a real command, so it is only called from the direct branches.
        /// </summary>
        public void SyncParameters()
        {
            m_scRealCommand.Parameters.Clear();
            foreach (SqlParameter wsp in Parameters)
                m_scRealCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter(wsp.ParameterName, wsp.SqlDbType) { Value = wsp.Value ?? DBNull.Value });
        }
        public int ExecuteNonQuery()
        {
            // Logging comes before execution, so a query that then fails has still been logged.
            if (AppSettings.Instance.LogSqlQueries)
                SqlLog.Log(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                // Syncing on every call picks up any change made to Parameters since the last
                // execute.
                SyncParameters();
                return m_scRealCommand.ExecuteNonQuery();
            }
            else
            {
                // The request carries the full connection string, so the service opens the
                // database connection itself and the device never connects to SQL Server.
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                // The endpoint path is joined with the configured service URL, and the
                // deserialized response's RowsAffected is returned unchanged.
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteNonQuery", wsr);
                return wsresp.RowsAffected;
            }
        }
        /// <summary>
        /// Same flow as ExecuteNonQuery, but the log write, the real execute and the service
        /// request are all awaited.
        /// </summary>
        public async Task<int> ExecuteNonQueryAsync()
        {
            if (AppSettings.Instance.LogSqlQueries)
                await SqlLog.LogAsync(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                SyncParameters();
                return await m_scRealCommand.ExecuteNonQueryAsync();
            }
            else
            {
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = await SqlWebServiceRequestor.ExecuteAsync<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteNonQuery", wsr);
                return wsresp.RowsAffected;
            }
        }
        /// <summary>
        /// Returns the first cell of the result. The two modes build that value in different ways.
        /// </summary>
        public object ExecuteScalar()
        {
            if (AppSettings.Instance.LogSqlQueries)
                SqlLog.Log(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                SyncParameters();
                // ADO.NET returns the first column of the first row here, or null when there are
                // no rows.
                return m_scRealCommand.ExecuteScalar();
            }
            else
            {
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteScalar", wsr);
                // The service answer is only accepted when it holds exactly one column type, one
                // row and one cell. For example, a query returning two columns or no rows yields
                // null here, even though the direct branch would return the first cell.
                if (wsresp.ColumnTypes.Length == 1 && wsresp.Rows.Count == 1 && wsresp.Rows[0].Length == 1)
                    return SqlWebServiceDataConversion.ConvertDataType(wsresp.Rows[0][0], wsresp.ColumnTypes[0]);
                else
                    return null;
            }
        }
        /// <summary>
        /// Async twin of ExecuteScalar with the same one-cell rule for service responses.
        /// </summary>
        public async Task<object> ExecuteScalarAsync()
        {
            if (AppSettings.Instance.LogSqlQueries)
                await SqlLog.LogAsync(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                SyncParameters();
                return await m_scRealCommand.ExecuteScalarAsync();
            }
            else
            {
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = await SqlWebServiceRequestor.ExecuteAsync<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteScalar", wsr);
                if (wsresp.ColumnTypes.Length == 1 && wsresp.Rows.Count == 1 && wsresp.Rows[0].Length == 1)
                    return SqlWebServiceDataConversion.ConvertDataType(wsresp.Rows[0][0], wsresp.ColumnTypes[0]);
                else
                    return null;
            }
        }
        /// <summary>
        /// Both branches return the same SqlDataReader wrapper. One wraps a live ADO.NET reader;
        /// the other is built from column names, types and rows that the service response already
        /// holds in full.
        /// </summary>
        public SqlDataReader ExecuteReader()
        {
            if (AppSettings.Instance.LogSqlQueries)
                SqlLog.Log(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                SyncParameters();
                return new SqlDataReader(m_scRealCommand.ExecuteReader());
            }
            else
            {
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteReader", wsr);
                return new SqlDataReader(wsresp.ColumnNames, wsresp.ColumnTypes, wsresp.Rows);
            }
        }
        /// <summary>
        /// Async twin of ExecuteReader; the live reader or the service response is awaited before
        /// wrapping.
        /// </summary>
        public async Task<SqlDataReader> ExecuteReaderAsync()
        {
            if (AppSettings.Instance.LogSqlQueries)
                await SqlLog.LogAsync(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                SyncParameters();
                return new SqlDataReader(await m_scRealCommand.ExecuteReaderAsync());
            }
            else
            {
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = await SqlWebServiceRequestor.ExecuteAsync<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteReader", wsr);
                return new SqlDataReader(wsresp.ColumnNames, wsresp.ColumnTypes, wsresp.Rows);
            }
        }
        /// <summary>
        /// Direct mode fills a DataTable through SqlDataAdapter, which opens and closes the
        /// connection itself if it is closed. Web-service mode reuses the api/ExecuteReader
        /// endpoint and builds the table from the returned rows with
        /// SqlBulkOperations.ResultToDataTable.
        /// </summary>
        public DataTable ExecuteDataTable(string strTableName = null)
        {
            if (AppSettings.Instance.LogSqlQueries)
                SqlLog.Log(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                SyncParameters();
                DataTable dtResult = new DataTable(strTableName);
                using (System.Data.SqlClient.SqlDataAdapter dsa = new System.Data.SqlClient.SqlDataAdapter(m_scRealCommand))
                    dsa.Fill(dtResult);
                return dtResult;
            }
            else
            {
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = SqlWebServiceRequestor.Execute<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteReader", wsr);
                return SqlBulkOperations.ResultToDataTable(wsresp.ColumnNames, wsresp.ColumnTypes, wsresp.Rows, strTableName);
            }
        }
        /// <summary>
        /// The log write and the service request are awaited, but in direct mode the adapter Fill
        /// below still runs synchronously.
        /// </summary>
        public async Task<DataTable> ExecuteDataTableAsync(string strTableName = null)
        {
            if (AppSettings.Instance.LogSqlQueries)
                await SqlLog.LogAsync(SQL, Parameters);
            if (m_scRealCommand != null)
            {
                SyncParameters();
                DataTable dtResult = new DataTable(strTableName);
                using (System.Data.SqlClient.SqlDataAdapter dsa = new System.Data.SqlClient.SqlDataAdapter(m_scRealCommand))
                    dsa.Fill(dtResult);
                return dtResult;
            }
            else
            {
                SqlWebServiceRequestor.SqlWebServiceRequest wsr = new SqlWebServiceRequestor.SqlWebServiceRequest
                {
                    ApiKey = AppSettings.Instance.SQLWebServiceKey,
                    Sql = m_strSql,
                    ConnectionString = m_scConnection.m_strConnectionString,
                    CommandType = CommandType
                };
                foreach (SqlParameter sp in Parameters)
                    wsr.Parameters.Add(new SqlWebServiceRequestor.SqlWebServiceParam(sp));
                SqlWebServiceRequestor.SqlWebServiceResponse wsresp = await SqlWebServiceRequestor.ExecuteAsync<SqlWebServiceRequestor.SqlWebServiceResponse>(AppSettings.Instance.SQLWebServiceUrl, "api/ExecuteReader", wsr);
                return SqlBulkOperations.ResultToDataTable(wsresp.ColumnNames, wsresp.ColumnTypes, wsresp.Rows, strTableName);
            }
        }
        /// <summary>
        /// Only the real command holds resources; in web-service mode there is nothing to release.
        /// </summary>
        public void Dispose() { m_scRealCommand?.Dispose(); }
    }
    /// <summary>
    /// Reads DatabaseConnectionMethod once, in the constructor, so changing the setting only
    /// affects connections created afterwards.
    /// </summary>
    public class SqlConnection : IDisposable
    {        
        internal readonly System.Data.SqlClient.SqlConnection m_scRealConnection = null;
        internal readonly string m_strConnectionString = null;
        public string Database { get; }
        public string DataSource { get; }
        public SqlConnection(string strConnectionString)
        {
            // Parsing happens in both modes, so a malformed connection string throws here before
            // any mode is chosen, and Database and DataSource are filled either way.
            System.Data.SqlClient.SqlConnectionStringBuilder scs = new System.Data.SqlClient.SqlConnectionStringBuilder(strConnectionString);
            m_strConnectionString = strConnectionString;
            Database = scs.InitialCatalog;
            DataSource = scs.DataSource;
            if (AppSettings.Instance.DatabaseConnectionMethod == Enums.DataConnectionMethod.SQLDirect)
                m_scRealConnection = new System.Data.SqlClient.SqlConnection(strConnectionString);
        }
        public void Open()
        {
            // The wifi check runs in both modes, so web-service mode also throws AlertException
            // when offline, though in that mode nothing else is opened.
            if (!NetworkConnection.CheckWifi())
                throw new AlertException("Network connection unavailable, please check your wifi!");
            m_scRealConnection?.Open();
        }
        public Task OpenAsync()
        {
            if (!NetworkConnection.CheckWifi())
                throw new AlertException("Network connection unavailable, please check your wifi!");
            // OpenAsync is not an async method, so the AlertException above is thrown at the call
            // rather than stored in the returned task. With no real connection, a completed task
            // is returned so callers can still await.
            return m_scRealConnection?.OpenAsync() ?? Task.CompletedTask;
        }
        /// <summary>
        /// Close and Dispose do nothing in web-service mode, where no real connection exists.
        /// </summary>
        public void Close() { m_scRealConnection?.Close(); }
        public void Dispose() { m_scRealConnection?.Dispose(); }
        /// <summary>
        /// The transaction wrapper is handed this connection; SqlCommand later reads its
        /// m_stRealTransaction, which is passed on as null when absent.
        /// </summary>
        public SqlTransaction BeginTransaction() { return new SqlTransaction(this); }
        public SqlTransaction BeginTransaction(string strTransactionName) { return new SqlTransaction(this, strTransactionName); }
    }
    /// <summary>
    /// Pass-through over the ADO.NET builder: every property reads or writes it directly, so that
    /// builder's parsing, validation and key handling apply unchanged.
    /// </summary>
    public class SqlConnectionStringBuilder
    {
        /// <summary>
        /// Set by both constructors and never replaced, so the properties never see it null.
        /// </summary>
        private readonly System.Data.SqlClient.SqlConnectionStringBuilder m_scbRealBuilder = null;
        public int PacketSize
        {
            get { return m_scbRealBuilder.PacketSize; }
            set { m_scbRealBuilder.PacketSize = value; }
        }
        /// <summary>
        /// Getting this returns the string the inner builder rebuilds from its current keys, which
        /// is not necessarily the exact text that was passed in.
        /// </summary>
        public string ConnectionString
        {
            get { return m_scbRealBuilder.ConnectionString; }
            set { m_scbRealBuilder.ConnectionString = value; }
        }
        public string DataSource
        {
            get { return m_scbRealBuilder.DataSource; }
            set { m_scbRealBuilder.DataSource = value; }
        }
        public string UserID
        {
            get { return m_scbRealBuilder.UserID; }
            set { m_scbRealBuilder.UserID = value; }
        }
        public string Password
        {
            get { return m_scbRealBuilder.Password; }
            set { m_scbRealBuilder.Password = value; }
        }
        public string InitialCatalog
        {
            get { return m_scbRealBuilder.InitialCatalog; }
            set { m_scbRealBuilder.InitialCatalog = value; }
        }
        public int ConnectTimeout
        {
            get { return m_scbRealBuilder.ConnectTimeout; }
            set { m_scbRealBuilder.ConnectTimeout = value; }
        }
        public bool Encrypt
        {
            get { return m_scbRealBuilder.Encrypt; }
            set { m_scbRealBuilder.Encrypt = value; }
        }
        public bool TrustServerCertificate
        {
            get { return m_scbRealBuilder.TrustServerCertificate; }
            set { m_scbRealBuilder.TrustServerCertificate = value; }
        }
        public SqlConnectionStringBuilder()
        {
            m_scbRealBuilder = new System.Data.SqlClient.SqlConnectionStringBuilder();
        }
        /// <summary>
        /// A malformed connection string throws from the inner builder's constructor, so no
        /// half-built instance is left behind.
        /// </summary>
        public SqlConnectionStringBuilder(string strConnectionString)
        {
            m_scbRealBuilder = new System.Data.SqlClient.SqlConnectionStringBuilder(strConnectionString);
        }
    }
}
