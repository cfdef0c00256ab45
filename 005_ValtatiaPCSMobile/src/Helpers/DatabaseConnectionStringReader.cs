/*
 * Parses a SQL Server connection string and optionally lowers its packet size. It then copies the
 * server, database, login, password and final string into the shared AppSettings instance and into
 * MyDeclaration.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class DatabaseConnectionStringReader
    {
        /// <summary>
        /// One builder serves both methods and is handed back to callers, so a later call to either
        /// method rewrites the object that an earlier call returned.
        /// </summary>
        private SqlConnectionStringBuilder m_sqcBuilder;

        public DatabaseConnectionStringReader()
        {
            m_sqcBuilder = new SqlConnectionStringBuilder();
        }

        public SqlConnectionStringBuilder GetPCSConnectionString(string strData)
        {
            // Assigning ConnectionString replaces every key previously held by the shared builder;
            // a malformed string throws here, before any setting is changed.
            m_sqcBuilder.ConnectionString = strData;

            // When PCSReducePacketSize is set, the packet size is set to PCSReducePacketSizeValue
            // before the string is stored.
            if (AppSettings.Instance.PCSReducePacketSize)
            {
                m_sqcBuilder.PacketSize = AppSettings.Instance.PCSReducePacketSizeValue;
            }

            AppSettings.Instance.SQLDBServerName = m_sqcBuilder.DataSource;
            AppSettings.Instance.SQLDBName = m_sqcBuilder.InitialCatalog;
            AppSettings.Instance.SQLDBLogin = m_sqcBuilder.UserID;
            AppSettings.Instance.SQLDBPassword = m_sqcBuilder.Password;
            AppSettings.Instance.SQLConnectionString = m_sqcBuilder.ConnectionString;
            MyDeclaration.SQLConnectionString = m_sqcBuilder.ConnectionString;

            return m_sqcBuilder;
        }
        public SqlConnectionStringBuilder GetSMSConnectionString(string strData)
        {
            m_sqcBuilder.ConnectionString = strData;

            // Same flow as GetPCSConnectionString, but it uses the SMS packet-size settings and
            // writes the SQLSMS fields.
            if (AppSettings.Instance.SMSReducePacketSize)
            {
                m_sqcBuilder.PacketSize = AppSettings.Instance.SMSReducePacketSizeValue;
            }

            AppSettings.Instance.SQLSMSDBServerName = m_sqcBuilder.DataSource;
            AppSettings.Instance.SQLSMSDBName = m_sqcBuilder.InitialCatalog;
            AppSettings.Instance.SQLSMSDBLogin = m_sqcBuilder.UserID;
            AppSettings.Instance.SQLSMSDBPassword = m_sqcBuilder.Password;
            AppSettings.Instance.SQLSMSConnectionString = m_sqcBuilder.ConnectionString;
            MyDeclaration.SQLSMSConnectionString = m_sqcBuilder.ConnectionString;

            return m_sqcBuilder;
        }
    }
}
