/*
 * Updates existing rows of a SQL Server table from an in-memory DataTable with one set-based
 * statement instead of row-by-row commands. BulkUpdate creates a session temp table #Source shaped
 * like the DataTable, streams every row into it with SqlBulkCopy, then runs one UPDATE ... FROM
 * that joins the destination to #Source on the ID columns and overwrites every other column, and
 * finally drops #Source. All steps must use the same open connection, because a # temp table is
 * visible only to the session that created it. Identifiers are bracket-quoted, and column types
 * come from GetSqlTypeString.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace Valtatia.PCS.Mobile.Databases
{
    public class SqlBulkUpdate
    {
        /// <summary>
        /// Returns the row count reported by the UPDATE. The DataTable's columns split into join
        /// keys (names listed in astrIDColumns) and SET targets (all the rest). For example,
        /// columns ID, Name and Qty with astrIDColumns {"ID"} update Name and Qty where ID matches.
        /// The name match is an exact, case-sensitive string comparison.
        /// </summary>
        internal static int BulkUpdate(SqlConnection scConnection, string strDestTable, string[] astrIDColumns, DataTable dtSource)
        {
            List<string> loColumnList = new List<string>();
            try
            {
                // The temp table must exist before the bulk copy, because SqlBulkCopy only writes
                // into an existing table.
                CreateTable(scConnection, "#Source", dtSource); // Create temp table
                BulkCopy(scConnection, "#Source", dtSource); // To temp table

                // Update records
                foreach (DataColumn dcColumn in dtSource.Columns)
                {
                    if (astrIDColumns.Contains(dcColumn.ColumnName))
                        continue;

                    loColumnList.Add(dcColumn.ColumnName);
                }

                return UpdateFrom(scConnection, strDestTable, astrIDColumns, loColumnList.ToArray(), "#Source");
            }
            finally
            {
                // Runs even when the copy or update throws. If #Source stayed behind, the next
                // CreateTable on the same connection would fail because the table already exists.
                DropTable(scConnection, "#Source"); // Drop temp table
            }
        }

        /// <summary>
        /// Public entry point for updating from any source table already on the server. The count
        /// from ExecuteNonQuery is the number of destination rows the join matched.
        /// </summary>
        public static int UpdateFrom(SqlConnection scConnection, string strTable, string[] astrIDFields, string[] astrFields, string strSourceTable)
        {
            using (SqlCommand scCommand = new SqlCommand(GenerateBulkUpdateSql(strSourceTable, strTable, astrFields, astrIDFields), scConnection))
            {
                return scCommand.ExecuteNonQuery();
            }
        }

        private static void BulkCopy(SqlConnection scConnection, string strDestTable, DataTable dtInsert)
        {
            // KeepIdentity copies AutoIncrement values from the DataTable as they are, instead of
            // letting the IDENTITY column that CreateTable declares generate new ones.
            using (SqlBulkCopy scbc = new SqlBulkCopy(scConnection, SqlBulkCopyOptions.KeepIdentity, null))
            {
                scbc.BatchSize = 1000;
                scbc.DestinationTableName = QuoteIdentifier(strDestTable);

                foreach (DataColumn dc in dtInsert.Columns)
                {
                    // Columns are mapped by name, which matches the names CreateTable used for the
                    // temp table.
                    scbc.ColumnMappings.Add(dc.ColumnName, dc.ColumnName);
                }

                scbc.WriteToServer(dtInsert);
            }
        }

        private static void CreateTable(SqlConnection scConnection, string strTableName, DataTable dtTable)
        {
            List<string> loFields = new List<string>();

            foreach (DataColumn dc in dtTable.Columns)
            {
                loFields.Add(GetFieldCreateFromDataColumn(dc));
            }

            string strCreateTable = "CREATE TABLE " + QuoteIdentifier(strTableName) + " (" + string.Join(", ", loFields.ToArray()) + ")";
            using (SqlCommand scCommand = new SqlCommand(strCreateTable, scConnection))
            {
                scCommand.ExecuteNonQuery();
            }
        }

        private static void DropTable(SqlConnection scConnection, string strTableName)
        {
            using (SqlCommand scCommand = new SqlCommand("DROP TABLE " + strTableName, scConnection))
            {
                scCommand.ExecuteNonQuery();
            }
        }

        private static string GetFieldCreateFromDataColumn(DataColumn dcColumn)
        {
            // For example, an int column named Qty with AllowDBNull false becomes "[Qty] INT NOT
            // NULL". With AutoIncrement, seed 1 and step 1, " IDENTITY(1,1)" is inserted before
            // NOT NULL.
            string strDefinition = QuoteIdentifier(dcColumn.ColumnName) + " " + GetSqlTypeString(dcColumn.DataType);

            if (dcColumn.AutoIncrement)
            {
                strDefinition += string.Format(" IDENTITY({0},{1})", dcColumn.AutoIncrementSeed, dcColumn.AutoIncrementStep);
            }

            if (!dcColumn.AllowDBNull)
            {
                strDefinition += " NOT NULL";
            }

            return strDefinition;
        }

        /// <summary>
        /// With fields {Name}, join fields {ID} and destination Items, this builds: UPDATE d SET
        /// d.[Name] = s.[Name] FROM [Items] d INNER JOIN [#Source] s ON d.[ID] = s.[ID]. Both
        /// arrays need at least one entry, or the SET list or the ON clause is left empty.
        /// </summary>
        private static string GenerateBulkUpdateSql(string strSourceTable, string strDestTable, string[] astrFields, string[] astrJoinFields)
        {
            string strSql = "UPDATE d\r\n";
            strSql += "SET " + string.Join(",\r\n", astrFields.Select(f => string.Format("d.{0} = s.{0}", QuoteIdentifier(f)))) + "\r\n";
            // The whole name is quoted as one identifier, so "dbo.Items" becomes [dbo.Items]
            // rather than a schema-qualified name.
            strSql += "FROM " + QuoteIdentifier(strDestTable) + " d\r\n";
            strSql += "INNER JOIN " + QuoteIdentifier(strSourceTable) + " s ON " + string.Join(" AND ", astrJoinFields.Select(f => string.Format("d.{0} = s.{0}", QuoteIdentifier(f))));

            return strSql;
        }

        private static string QuoteIdentifier(string strName)
        {
            // Doubling "]" keeps a name from ending the bracket early: a]b becomes [a]]b]. A null
            // name becomes [].
            return "[" + (strName ?? string.Empty).Replace("]", "]]") + "]";
        }

        /// <summary>
        /// Maps each supported CLR column type to the SQL Server type used for the temp table. Any
        /// other type, such as TimeSpan, throws InvalidCastException, so DataTables passed to
        /// BulkUpdate may only use these types.
        /// </summary>
        internal static string GetSqlTypeString(System.Type tType)
        {
            if (tType == typeof(bool))
            {
                return "BIT";
            }
            else if (tType == typeof(byte))
            {
                return "TINYINT";
            }
            else if (tType == typeof(byte[]))
            {
                return "VARBINARY(MAX)";
            }
            else if (tType == typeof(char))
            {
                return "NCHAR(1)";
            }
            else if (tType == typeof(System.DateTime))
            {
                return "DATETIME2(7)";
            }
            else if (tType == typeof(decimal))
            {
                return "DECIMAL(28,10)";
            }
            else if (tType == typeof(double))
            {
                return "FLOAT";
            }
            else if (tType == typeof(float))
            {
                return "REAL";
            }
            else if (tType == typeof(System.Guid))
            {
                return "UNIQUEIDENTIFIER";
            }
            else if (tType == typeof(short))
            {
                return "SMALLINT";
            }
            else if (tType == typeof(int))
            {
                return "INT";
            }
            else if (tType == typeof(long))
            {
                return "BIGINT";
            }
            else if (tType == typeof(string))
            {
                return "NVARCHAR(MAX)";
            }
            else
            {
                throw new System.InvalidCastException("Unsupported data type " + tType.Name + ".");
            }
        }
    }
}
