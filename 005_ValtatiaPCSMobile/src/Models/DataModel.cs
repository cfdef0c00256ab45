/*
 * Copies database results onto objects by reflection and runs SQL through the SqlConnection,
 * SqlCommand and SqlDataReader types of the imported web-service namespace. The instance copy
 * methods fill the subclass object itself, and the static ones fill any object. Matching is by
 * property name, or by the SqlColumnAttribute name in SetFromAttrributes. Query text is built from
 * a type's public properties, from strings in the Xamarin.Forms application resources, or from
 * parameter names in Update. Methods taking a connection string open and close their own
 * connection; those taking a SqlConnection neither open nor close it.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Models
{
    public class DataModel
    {
        /// <summary>
        /// Marks a property with the column it is read from in SetFromAttrributes. DataType, when
        /// set, is the type the column value is converted to with Convert.ChangeType before
        /// assignment.
        /// </summary>
        public class SqlColumnAttribute : Attribute
        {
            public string Name;
            public Type DataType;
            public SqlColumnAttribute(string strName)
            {
                Name = strName;
            }

            public SqlColumnAttribute(string strName, Type tType)
            {
                Name = strName;
                DataType = tType;
            }
        }

        /// <summary>
        /// Copies each public property of this object from the reader column of the same name. A
        /// column holding DB null leaves the property unchanged. Any exception for one property,
        /// whether from GetOrdinal or from SetValue (a property without a setter, or a value the
        /// property can't take), is written to the console, and the loop moves on to the next
        /// property.
        /// </summary>
        public void SetProperties(SqlDataReader sdrReader)
        {
            foreach (PropertyInfo pI in this.GetType().GetProperties())
            {
                try
                {
                    if (!sdrReader.IsDBNull(sdrReader.GetOrdinal(pI.Name)))
                    {
                        pI.SetValue(this, sdrReader[pI.Name]);
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(pI.Name + " - " + e.Message);
                }
            }
        }

        /// <summary>
        /// Fills only properties that carry SqlColumnAttribute, reading the column named in the
        /// attribute rather than the property name; other properties are skipped. Example: a double
        /// property whose attribute has Name "Price" and DataType typeof(double) gets the Price
        /// value passed through Convert.ChangeType(value, typeof(double)), so a decimal column can
        /// land in it. Null columns leave the property as it was, and errors are logged per
        /// property.
        /// </summary>
        public void SetFromAttrributes(SqlDataReader sdrReader)
        {
            foreach (PropertyInfo pI in this.GetType().GetProperties())
            {
                try
                {
                    SqlColumnAttribute sca = pI.GetCustomAttribute<SqlColumnAttribute>();
                    if ((sca != null) && (!sdrReader.IsDBNull(sdrReader.GetOrdinal(sca.Name))))
                    {
                        // Without DataType the raw reader value is assigned as it is, so its type
                        // must already suit the property.
                        if (sca.DataType != null)
                        {
                            pI.SetValue(this, Convert.ChangeType(sdrReader[sca.Name], sca.DataType));
                        }
                        else
                        {
                            pI.SetValue(this, sdrReader[sca.Name]);
                        }
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(e.Message);
                }
            }
        }

        /// <summary>
        /// Same name-based copy as the instance SetProperties, but onto any object passed in, so
        /// types that don't derive from DataModel can be filled too.
        /// </summary>
        public static void SetProperties(object objData, SqlDataReader sdrReader)
        {
            foreach (PropertyInfo pI in objData.GetType().GetProperties())
            {
                try
                {
                    if (!sdrReader.IsDBNull(sdrReader.GetOrdinal(pI.Name)))
                    {
                        pI.SetValue(objData, sdrReader[pI.Name]);
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(pI.Name + " - " + e.Message);
                }
            }
        }

        /// <summary>
        /// DataRow form of the name-based copy. IsNull throws for a column that the row's table
        /// lacks; that exception is caught and logged, so a property without a matching column is
        /// left alone.
        /// </summary>
        public void SetProperties(DataRow drRow)
        {
            foreach (PropertyInfo pI in this.GetType().GetProperties())
            {
                try
                {
                    if (!drRow.IsNull(pI.Name))
                    {
                        pI.SetValue(this, drRow[pI.Name]);
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(pI.Name + " - " + e.Message);
                }
            }
        }

        /// <summary>
        /// Static DataRow copy onto any object, with the same null and error handling as the
        /// instance form.
        /// </summary>
        public static void SetProperties(object objData, DataRow drRow)
        {
            foreach (PropertyInfo pI in objData.GetType().GetProperties())
            {
                try
                {
                    if (!drRow.IsNull(pI.Name))
                    {
                        pI.SetValue(objData, drRow[pI.Name]);
                    }
                }
                catch (Exception e)
                {
                    Console.WriteLine(pI.Name + " - " + e.Message);
                }
            }
        }

        public static string GetFields<T>(string strPrefix = "[", string strSuffix = "]")
        {
            return string.Join(",", typeof(T).GetProperties().ToList().Select(p => strPrefix + p.Name + strSuffix).ToArray());
        }

        /// <summary>
        /// Builds a SELECT over every public property, using the type's own name as the table name:
        /// a type Order with ID and Total gives "SELECT [ID],[Total] FROM [Order]".
        /// </summary>
        public static string SelectCommand(Type tType)
        {
            string strTableName = tType.Name;
            string[] strFields = tType.GetProperties().ToList().Select(p => "[" + p.Name + "]").ToArray();

            return "SELECT " + string.Join(",", strFields) + " FROM [" + strTableName + "]";
        }

        /// <summary>
        /// Reports whether INFORMATION_SCHEMA.TABLES has a row with this table name, matching on
        /// the name alone with no schema filter. It uses a connection that it opens and closes
        /// itself. The name is passed as an NVarChar parameter rather than placed in the SQL text.
        /// </summary>
        public static bool TableExists(string strConnection, string strTableName)
        {
            bool blnResult = false;
            using (SqlConnection sqlConnection = new SqlConnection(strConnection))
            {
                sqlConnection.Open();
                using (SqlCommand sqlCommand = new SqlCommand("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName;", sqlConnection))
                {
                    sqlCommand.Parameters.Add("@TableName", SqlDbType.NVarChar).Value = strTableName;
                    using (SqlDataReader sdt = sqlCommand.ExecuteReader())
                    {
                        try
                        {
                            blnResult = sdt.HasRows;
                        }
                        finally
                        {
                            sdt.Close();
                        }
                    }
                }
                sqlConnection.Close();
            }

            return blnResult;
        }

        /// <summary>
        /// Same lookup on a connection the caller supplies, which this method neither opens nor
        /// closes.
        /// </summary>
        public static bool TableExists(SqlConnection scConnection, string strTableName)
        {
            bool blnResult = false;
            using (SqlCommand sqlCommand = new SqlCommand("SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName;", scConnection))
            {
                sqlCommand.Parameters.Add("@TableName", SqlDbType.NVarChar).Value = strTableName;
                using (SqlDataReader sdt = sqlCommand.ExecuteReader())
                {
                    try
                    {
                        blnResult = sdt.HasRows;
                    }
                    finally
                    {
                        sdt.Close();
                    }
                }
            }

            return blnResult;
        }

        /// <summary>
        /// Awaitable form of the caller-connection lookup, running the query through
        /// ExecuteReaderAsync.
        /// </summary>
        public static async Task<bool> TableExistsAsync(SqlConnection scConnection, string strTableName)
        {
            bool blnResult = false;
            string cmd = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @TableName;";
            using (SqlCommand scCommand = new SqlCommand(cmd, scConnection))
            {
                scCommand.Parameters.Add("@TableName", SqlDbType.NVarChar).Value = strTableName;
                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        blnResult = sdrReader.HasRows;
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }

            return blnResult;
        }

        /// <summary>
        /// Runs the SQL stored in the application resources under strID and returns the sum of the
        /// ExecuteNonQueryAsync results. A string-array resource runs one command per element in
        /// array order, each awaited before the next starts; any other value is turned into SQL
        /// with ToString. Example: two statements returning 3 and 1 give 4.
        /// </summary>
        public static async Task<int> RunSQLResource(SqlConnection scConnection, string strID)
        {
            int intResult = 0;
            object objValue = Application.Current.Resources[strID];
            if (objValue is string[])
            {
                string[] arrValue = objValue as string[];
                foreach (string val in arrValue)
                {
                    using (SqlCommand scCommand = new SqlCommand(val, scConnection))
                    {
                        intResult += await scCommand.ExecuteNonQueryAsync();
                    }
                }
            }
            else
            {
                using (SqlCommand scCommand = new SqlCommand(objValue.ToString(), scConnection))
                {
                    intResult += await scCommand.ExecuteNonQueryAsync();
                }
            }

            return intResult;
        }

        /// <summary>
        /// Like the parameterless form, but arrParams is added to every command. With an array
        /// resource, the same SqlParameter objects are attached to each statement in turn.
        /// </summary>
        public static async Task<int> RunSQLResource(SqlConnection scConnection, string strID, params SqlParameter[] arrParams)
        {
            int intResult = 0;
            object objValue = Application.Current.Resources[strID];
            if (objValue is string[])
            {
                string[] arrValue = objValue as string[];
                foreach (string val in arrValue)
                {
                    using (SqlCommand scCommand = new SqlCommand(val, scConnection))
                    {
                        scCommand.Parameters.AddRange(arrParams);
                        intResult += await scCommand.ExecuteNonQueryAsync();
                    }
                }
            }
            else
            {
                using (SqlCommand scCommand = new SqlCommand(objValue.ToString(), scConnection))
                {
                    scCommand.Parameters.AddRange(arrParams);
                    intResult += await scCommand.ExecuteNonQueryAsync();
                }
            }

            return intResult;
        }

        /// <summary>
        /// Same as the parameter overload, except that each command is created inside
        /// stTransaction. All statements of an array resource therefore share that transaction, and
        /// commit or rollback is left to the caller.
        /// </summary>
        public static async Task<int> RunSQLResource(SqlConnection scConnection, SqlTransaction stTransaction, string strID, params SqlParameter[] arrParams)
        {
            int intResult = 0;
            object objValue = Application.Current.Resources[strID];
            if (objValue is string[])
            {
                string[] arrValue = objValue as string[];
                foreach (string val in arrValue)
                {
                    using (SqlCommand scCommand = new SqlCommand(val, scConnection, stTransaction))
                    {
                        scCommand.Parameters.AddRange(arrParams);
                        intResult += await scCommand.ExecuteNonQueryAsync();
                    }
                }
            }
            else
            {
                using (SqlCommand scCommand = new SqlCommand(objValue.ToString(), scConnection, stTransaction))
                {
                    scCommand.Parameters.AddRange(arrParams);
                    intResult += await scCommand.ExecuteNonQueryAsync();
                }
            }

            return intResult;
        }

        /// <summary>
        /// Runs one statement with the given parameters on the caller's connection and returns the
        /// ExecuteNonQueryAsync result.
        /// </summary>
        public static async Task<int> RunSQL(SqlConnection scConnection, string strSql, params SqlParameter[] arrParams)
        {
            int intResult = 0;
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddRange(arrParams);
                intResult = await scCommand.ExecuteNonQueryAsync();
            }

            return intResult;
        }

        /// <summary>
        /// Opens its own connection from the string, runs the statement, and closes the connection
        /// before returning the ExecuteNonQueryAsync result.
        /// </summary>
        public static async Task<int> RunSQL(string strConnection, string strSql, params SqlParameter[] arrParams)
        {
            int intResult = 0;
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
                {
                    scCommand.Parameters.AddRange(arrParams);
                    intResult = await scCommand.ExecuteNonQueryAsync();
                }
                scConnection.Close();
            }

            return intResult;
        }

        /// <summary>
        /// Loads the result of strSql into a DataTable through SqlDataTableReader; the empty table
        /// created first is replaced by whatever GetDataTableAsync returns.
        /// </summary>
        public static async Task<DataTable> GetDataTable(SqlConnection scConnection, string strSql)
        {
            DataTable dtResult = new DataTable();
            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                using (SqlDataTableReader sdtr = new SqlDataTableReader(scCommand))
                {
                    dtResult = await sdtr.GetDataTableAsync();
                }
            }

            return dtResult;
        }

        /// <summary>
        /// Parameterised GetDataTable; the parameters are added to the command before the reader is
        /// built from it.
        /// </summary>
        public static async Task<DataTable> GetDataTable(SqlConnection scConnection, string strSql, params SqlParameter[] arrParams)
        {
            DataTable dtResult = new DataTable();

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.AddRange(arrParams);
                using (SqlDataTableReader sdtr = new SqlDataTableReader(scCommand))
                {
                    dtResult = await sdtr.GetDataTableAsync();
                }
            }

            return dtResult;
        }

        /// <summary>
        /// Opens a connection from the string, delegates to the SqlConnection overload and closes
        /// the connection, returning that overload's rows-affected count.
        /// </summary>
        public static async Task<int> Update(string strConnection, string strTable, SqlParameter[] aspParamIDs, params SqlParameter[] aspParams)
        {
            int intRowsAffected = 0;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();
                intRowsAffected = await Update(scConnection, strTable, aspParamIDs, aspParams);
                scConnection.Close();
            }

            return intRowsAffected;
        }

        public static async Task<int> Update(SqlConnection scConnection, string strTable, SqlParameter[] aspParamIDs, params SqlParameter[] aspParams)
        {
            int intRowsAffected = 0;
            string strCommand;

            List<string> aColParams = new List<string>();
            List<string> aColIDParams = new List<string>();

            foreach (SqlParameter sp in aspParams)
            {
                // Without the leading '@', the pair would read like "[Qty] = Qty", naming a column
                // instead of a parameter. Such a name is rejected with AlertException before any
                // SQL is sent.
                if (!sp.ParameterName.StartsWith("@"))
                {
                    throw new AlertException("Parameter name missing leading '@'. Parameter: " + sp.ParameterName);
                }

                // TrimStart removes every leading '@', so "@@Qty" also maps to column [Qty].
                aColParams.Add("[" + sp.ParameterName.TrimStart('@') + "] = " + sp.ParameterName);
            }

            foreach (SqlParameter sp in aspParamIDs)
            {
                if (!sp.ParameterName.StartsWith("@"))
                {
                    throw new AlertException("Parameter name missing leading '@'. Parameter: " + sp.ParameterName);
                }

                aColIDParams.Add("[" + sp.ParameterName.TrimStart('@') + "] = " + sp.ParameterName);
            }

            strCommand = "UPDATE [" + strTable + "] SET " + string.Join(", ", aColParams.ToArray()) + " WHERE " + string.Join(" AND ", aColIDParams.ToArray()) + ";";
            using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection))
            {
                scCommand.CommandTimeout = 30;
                scCommand.Parameters.AddRange(aspParamIDs);
                scCommand.Parameters.AddRange(aspParams);
                intRowsAffected = await scCommand.ExecuteNonQueryAsync();
            }

            return intRowsAffected;
        }
    }
}
