/*
 * Runs a wrapped SqlCommand and copies the rows of its reader into an in-memory DataTable, which
 * can be placed alone in a DataSet and given a table name. Each Get method opens the reader from
 * Command and hands it to the matching FromReader or DataSetFromReader method. It closes the
 * reader whether or not the copy succeeds. The async and blocking groups mirror each other step
 * for step: AddColumns builds the schema first, then rows are copied column by column by name.
 * Dispose only marks the object disposed and leaves Command to its owner.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Helpers
{
    public class SqlDataTableReader : IDisposable
    {
        #region Constructor

        /// <summary>
        /// The command is stored, not run; nothing executes until a Get method is called, and a
        /// null command fails only at that point.
        /// </summary>
        public SqlDataTableReader(SqlCommand scCommand)
        {
            Command = scCommand;
        }

        #endregion

        /// <summary>
        /// Only the reader's current result set is read; if the command returns several, the later
        /// ones are left unread.
        /// </summary>
        public async Task<DataTable> GetDataTableAsync()
        {
            DataTable dtResult = new DataTable();
            // The finally closes the reader even when the copy throws, and the using then disposes
            // it before the result is returned.
            using (SqlDataReader srReader = await Command.ExecuteReaderAsync())
            {
                try
                {
                    dtResult = await FromReaderAsync(srReader);
                }
                finally
                {
                    srReader.Close();
                }
            }
            return dtResult;
        }

        public async Task<DataSet> GetDataSetAsync()
        {
            DataSet dsResult = new DataSet();
            using (SqlDataReader srReader = await Command.ExecuteReaderAsync())
            {
                try
                {
                    dsResult = await DataSetFromReaderAsync(srReader);
                }
                finally
                {
                    srReader.Close();
                }
            }
            return dsResult;
        }

        /// <summary>
        /// The name becomes the TableName of the single table, so callers can find it as
        /// Tables[strName] in the returned DataSet.
        /// </summary>
        public async Task<DataSet> GetDataSetAsync(string strName)
        {
            DataSet dsResult = new DataSet();
            using (SqlDataReader srReader = await Command.ExecuteReaderAsync())
            {
                try
                {
                    dsResult = await DataSetFromReaderAsync(srReader, strName);
                }
                finally
                {
                    srReader.Close();
                }
            }
            return dsResult;
        }

        /// <summary>
        /// Columns are added before any row is read, so each NewRow has the full schema; with no
        /// rows, the table still carries the columns.
        /// </summary>
        public async Task<DataTable> FromReaderAsync(SqlDataReader srReader)
        {
            DataTable dtTable = new DataTable();

            AddColumns(srReader, dtTable);

            // Read rows from DataReader and populate the DataTable 

            while (await srReader.ReadAsync())
            {
                // A row whose copy throws for any reason is dropped and reading moves on to the
                // next row. The table can then hold fewer rows than the reader returned, and no
                // error reaches the caller.
                try
                {
                    DataRow drRow = dtTable.NewRow();
                    foreach (DataColumn dcCaptions in dtTable.Columns)
                    {
                       
                        // Values are matched by column name rather than by index, which relies on
                        // AddColumns having used the reader's own names.
                        drRow[dcCaptions.ColumnName] = srReader[dcCaptions.ColumnName];
                    }
                    dtTable.Rows.Add(drRow);
                }
                catch(Exception e)
                {
                    string stxt = e.Message;
                }
            }
            return dtTable;
        }

        public async Task<DataSet> DataSetFromReaderAsync(SqlDataReader srReader)
        {
            DataSet dsResult = new DataSet();

            DataTable dtTable = await FromReaderAsync(srReader);
            dsResult.Tables.Add(dtTable);
            return dsResult;
        }

        public async Task<DataSet> DataSetFromReaderAsync(SqlDataReader srReader, string strTable)
        {
            DataSet dsResult = new DataSet();
            DataTable dtTable = await FromReaderAsync(srReader);

            dtTable.TableName = strTable;
            dsResult.Tables.Add(dtTable);
            return dsResult;
        }

        /// <summary>
        /// Add columns to DataTable for each column in the DataReader schema. The column type is determined 
        /// by the DataReader's column schema so no conversion should be needed. 
        /// </summary>
        /// <param name="srReader">SqlDataReader of table to convert to DataTable</param>
        /// <param name="dtTable">DataTable to add columns to</param>
        public void AddColumns(SqlDataReader srReader, DataTable dtTable)
        {
            // Runs from 0 to FieldCount - 1, so a reader with no fields leaves the table without
            // columns. Types come from GetFieldType, so a reader column of type Int32 yields an
            // Int32 DataColumn.
            for (int iColumn = 0; iColumn <= srReader.FieldCount - 1; iColumn++)
            {
                // Duplicate names are added once: reader columns Id, Name, Id give a table with
                // just Id and Name.
                if (!dtTable.Columns.Contains(srReader.GetName(iColumn)))  // Only Add Column once if it already exists.
                {
                    dtTable.Columns.Add(srReader.GetName(iColumn), srReader.GetFieldType(iColumn));
                }
            }
        }
        #region
        public DataTable GetDataTable()
        {
            DataTable dtResult = new DataTable();
            using (SqlDataReader srReader = Command.ExecuteReader())
            {
                try
                {
                    dtResult = FromReader(srReader);
                }
                finally
                {
                    srReader.Close();
                }
            }
            
            return dtResult;
        }

        public DataSet GetDataSet()
        {
            DataSet dsResult = new DataSet();
            using (SqlDataReader srReader = Command.ExecuteReader())
            {
                try
                {
                    dsResult = DataSetFromReader(srReader);
                }
                finally
                {
                    srReader.Close();
                }
            }
            
            return dsResult;
        }
        public DataSet GetDataSet(string strName)
        {
            DataSet dsResult = new DataSet();
            using (SqlDataReader srReader = Command.ExecuteReader())
            {
                try
                {
                    dsResult = DataSetFromReader(srReader, strName);
                }
                finally
                {
                    srReader.Close();
                }
            }
            
            return dsResult;
        }

        /// <summary>
        /// Same copy as FromReaderAsync but with blocking Read calls; a row that throws is likewise
        /// dropped without a trace.
        /// </summary>
        public DataTable FromReader(SqlDataReader srReader)
        {
            DataTable dtTable = new DataTable();

            AddColumns(srReader, dtTable);

            // Read rows from DataReader and populate the DataTable 
            while (srReader.Read())
            {
                try
                {
                    DataRow drRow = dtTable.NewRow();
                    foreach (DataColumn dcCaptions in dtTable.Columns)
                    {
                        
                        drRow[dcCaptions.ColumnName] = srReader[dcCaptions.ColumnName];
                    }
                    dtTable.Rows.Add(drRow);
                }
                catch (Exception)
                {
                }
            }

            return dtTable;
        }

        public DataSet DataSetFromReader(SqlDataReader srReader)
        {
            DataSet dsResult = new DataSet();

            DataTable dtTable = FromReader(srReader);
            dsResult.Tables.Add(dtTable);
            return dsResult;
        }

        public DataSet DataSetFromReader(SqlDataReader srReader, string strTable)
        {
            DataSet dsResult = new DataSet();
            DataTable dtTable = FromReader(srReader);
            dtTable.TableName = strTable;
            dsResult.Tables.Add(dtTable);
            return dsResult;
        }

        #endregion

        #region IDisposable Support

        /// <summary>
        /// Used by every Get method and can be replaced between calls; each call runs whatever
        /// command is set at that moment.
        /// </summary>
        public SqlCommand Command { get; set; }

        private bool disposedValue = false;

        /// <summary>
        /// Only sets disposedValue; Command is not disposed here, and a second call changes
        /// nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
