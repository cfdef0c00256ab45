/*
 * Holds one batch product template row and loads matching templates from SQL Server. GetProducts
 * opens its own connection from the given connection string and runs a parameterised search. It
 * turns each result row into an instance through the reader constructor, whose column names must
 * match those in the SELECT. The parameterless constructor leaves every value at its default, for
 * callers that fill the properties themselves.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    using System.Collections.Generic;
    using Valtatia.PCS.Mobile.Databases.SQLServer;
    using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

    public class BatchProductTemplate : DBSQLGeneral
    {
        public long fldBatchProductTemplateID { get; set; }
        public string fldBatchProductTemplateName { get; set; }
        public bool fldBatchProductTemplateActive { get; set; }
        public string fldBatchProductTemplateProductCode { get; set; }
        public int BatchProductTemplateButtonOrder { get; set; }
        public decimal BatchProductTemplateTotal { get; set; }
        public decimal BatchProductTemplatePerKilo { get; set; }
        public decimal BatchProductTemplateSun { get; set; }
        public decimal BatchProductTemplateMon { get; set; }
        public decimal BatchProductTemplateTue { get; set; }
        public decimal BatchProductTemplateWed { get; set; }
        public decimal BatchProductTemplateThu { get; set; }
        public decimal BatchProductTemplateFri { get; set; }
        public decimal BatchProductTemplateSat { get; set; }

        public BatchProductTemplate()
        {
        }

        /// <summary>
        /// Copies the current reader row into the properties by column name, through the inherited
        /// Get helpers. The reader must already be positioned on a row, as GetProducts ensures by
        /// calling it only after a successful ReadAsync.
        /// </summary>
        public BatchProductTemplate(SqlDataReader sdrReader)
        {
            this.fldBatchProductTemplateID = GetLong(sdrReader, "fldBatchProductTemplateID");
            this.fldBatchProductTemplateName = GetString(sdrReader, "fldBatchProductTemplateName");
            this.fldBatchProductTemplateActive = GetBoolean(sdrReader, "fldBatchProductTemplateActive");
            this.fldBatchProductTemplateProductCode = GetString(sdrReader, "fldBatchProductTemplateProductCode");
            this.BatchProductTemplateButtonOrder = GetInt(sdrReader, "BatchProductTemplateButtonOrder");
            this.BatchProductTemplateTotal = GetDecimal(sdrReader, "BatchProductTemplateTotal");
            this.BatchProductTemplatePerKilo = GetDecimal(sdrReader, "BatchProductTemplatePerKilo");
        }

        #region Static Methods

        /// <summary>
        /// Returns the templates with the requested active flag whose product code contains strCode
        /// or whose name contains strDesc, sorted by name. An empty list comes back when nothing
        /// matches.
        /// </summary>
        public static async System.Threading.Tasks.Task<List<BatchProductTemplate>> GetProducts(string strConnection, string strCode, string strDesc, bool blnActive)
        {
            List<BatchProductTemplate> lstProducts = new List<BatchProductTemplate>();

            // The OR means a hit in either column is enough, while the active flag must match
            // exactly. For example, code search 'AB' with name search 'Pie' returns an active
            // template named 'Beef Pie' even if its code has no 'AB' in it.
            string strSql = "SELECT [fldBatchProductTemplateID], [fldBatchProductTemplateName], [fldBatchProductTemplateActive], [fldBatchProductTemplateProductCode], [BatchProductTemplateButtonOrder], [BatchProductTemplateTotal], [BatchProductTemplatePerKilo] FROM [BatchProductTemplate] WHERE ([fldBatchProductTemplateProductCode] LIKE @fldBatchProductTemplateProductCode OR [fldBatchProductTemplateName] LIKE @fldBatchProductTemplateName) AND [fldBatchProductTemplateActive] = @fldBatchProductTemplateActive ORDER BY [fldBatchProductTemplateName];";

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                await scConnection.OpenAsync();

                using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, null))
                {
                    // Each term is wrapped in percent signs so LIKE matches it anywhere in the
                    // column: 'AB' becomes '%AB%'. The values go in as parameters rather than
                    // being pasted into the SQL text.
                    scCommand.Parameters.Add("@fldBatchProductTemplateProductCode", "%" + strCode + "%");
                    scCommand.Parameters.Add("@fldBatchProductTemplateName", "%" + strDesc + "%");
                    scCommand.Parameters.Add("@fldBatchProductTemplateActive", blnActive);

                    using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                    {
                        if (sdrReader.HasRows == true)
                        {
                            while (await sdrReader.ReadAsync())
                            {
                                lstProducts.Add(new BatchProductTemplate(sdrReader));
                            }
                        }
                    }
                }

                scConnection.Close();
            }

            return lstProducts;
        }
        #endregion
    }
}
