/*
 * Gives BatchProductTemplateItems its row and text colours and its two constructors. The empty
 * constructor leaves every field at its default. The other fills ten fields from the current row
 * of a SqlDataReader, looking up each one by column name through typed helpers (GetLong,
 * GetString, GetDecimal, GetInt).
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
    using global::Xamarin.Forms;

    /// <summary>
    /// The colour fields and the constructors of BatchProductTemplateItems. The reader constructor
    /// takes a row of GetBuildItems.
    /// </summary>
    public partial class BatchProductTemplateItems
    {
        /// <summary>
        /// Both colours start at Color.Default, the platform's own colour, until something sets
        /// them.
        /// </summary>
        private Color m_cRowColour = Color.Default;
        private Color m_cTextColour = Color.Default;

        public BatchProductTemplateItems()
        {
        }

        public BatchProductTemplateItems(SqlDataReader sdrReader)
        {
            fldBatchProductTemplateDetailsID = GetLong(sdrReader, "fldBatchProductTemplateDetailsID");
            fldBatchProductTemplateID = GetLong(sdrReader, "fldBatchProductTemplateID");
            fldProductCode = GetString(sdrReader, "fldProductCode");
            fldProductDescription = GetString(sdrReader, "fldProductDescription");
            fldBatchProductTemplateQuantity = GetDecimal(sdrReader, "fldBatchProductTemplateQuantity");
            fldBatchProductTemplateWeight = GetDecimal(sdrReader, "fldBatchProductTemplateWeight");
            fldProductLevel = GetInt(sdrReader, "fldProductLevel");
            fldProductLevelWeight = GetDecimal(sdrReader, "fldProductLevelWeight");
            fldProductEANBarcode = GetLong(sdrReader, "fldProductEANBarcode");
            // This column and its field have no fld prefix, unlike the others.
            BatchProductTemplateWaste = GetDecimal(sdrReader, "BatchProductTemplateWaste");
        }
    }
}
