/*
 * Represents one product line of a batch template, joined with its product details, and tracks how
 * much of it has been picked against its totals. The static methods use a connection the caller
 * has already opened. GetBatchProductTemplateID finds the template that contains a product code,
 * and that ID can be passed to GetBuildItems to list every line of the template. The totals,
 * picked amounts and colours raise PropertyChanged when set, so bound Xamarin.Forms views refresh.
 * The setters don't recolour the row, so SetRow must be called again after the picked or total
 * figures change.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;
    using System.Threading.Tasks;

    using Valtatia.PCS.Mobile.Databases.SQLServer;
    using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
    using Valtatia.PCS.Mobile.Helpers;
    using global::Xamarin.Forms;

    public partial class BatchProductTemplateItems : DBSQLGeneral, INotifyPropertyChanged
    {
        /// <summary>
        /// Raised by NotifyChanged from the setters of the totals, picked amounts and colours. The
        /// other properties are plain auto-properties and raise nothing.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        public long fldBatchProductTemplateID { get; set; }
        public long fldBatchProductTemplateDetailsID { get; set; }
        public string fldProductCode { get; set; }
        public decimal fldBatchProductTemplateQuantity { get; set; }
        public decimal fldBatchProductTemplateWeight { get; set; }
        public string fldProductDescription { get; set; }
        public long fldProductEANBarcode { get; set; }
        public int fldProductLevel { get; set; }
        public decimal fldProductLevelWeight { get; set; }

        private decimal m_decTotalQty = decimal.Zero;

        /// <summary>
        /// Quantity needed for this line, which SetRow compares with PickedQty.
        /// </summary>
        public decimal TotalQty
        {
            get
            {
                return m_decTotalQty;
            }
            set
            {
                m_decTotalQty = value;
                NotifyChanged();
            }
        }

        private decimal m_decTotalWgt = decimal.Zero;

        public decimal TotalWgt
        {
            get
            {
                return m_decTotalWgt;
            }
            set
            {
                m_decTotalWgt = value;
                NotifyChanged();
            }
        }

        private decimal m_decPickedQty = decimal.Zero;

        /// <summary>
        /// Quantity picked so far. Both this and PickedWgt must be above zero before SetRow can
        /// mark the line as reached.
        /// </summary>
        public decimal PickedQty
        {
            get
            {
                return m_decPickedQty;
            }
            set
            {
                m_decPickedQty = value;
                NotifyChanged();
            }
        }

        private decimal m_decPickedWgt = decimal.Zero;

        public decimal PickedWgt
        {
            get
            {
                return m_decPickedWgt;
            }
            set
            {
                m_decPickedWgt = value;
                NotifyChanged();
            }
        }

        public string ViewAvailable
        {
            get; set;
        }

        public decimal BatchProductTemplateItemTotal { get; set; }
        public decimal BatchProductTemplateWaste { get; set; }
        public decimal BatchProductTemplateDivisor { get; set; }

        /// <summary>
        /// Background colour of the line's row in the list, chosen by SetRow. Setting it notifies
        /// bound views.
        /// </summary>
        public Color RowColour
        {
            get
            {
                return m_cRowColour;
            }
            set
            {
                m_cRowColour = value;
                NotifyChanged();
            }
        }

        public Color TextColour
        {
            get
            {
                return m_cTextColour;
            }
            set
            {
                m_cTextColour = value;
                NotifyChanged();
            }
        }

        #region INotifyPropertyChanged

        /// <summary>
        /// CallerMemberName fills strCaller with the calling property's name, so a call from the
        /// TotalQty setter raises the event for "TotalQty". The null-conditional call skips raising
        /// it when nothing is subscribed.
        /// </summary>
        private void NotifyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
        }
        #endregion

        #region Static Methods

        /// <summary>
        /// Uses the caller's open connection and returns the template ID from the first row read,
        /// or -1 when no row matches. No wildcards are added to the code, so LIKE matches it
        /// exactly unless the code itself contains % or _.
        /// </summary>
        public static async Task<int> GetBatchProductTemplateID(SqlConnection scConnection, string strProductCode)
        {
            var intResult = -1;
            var strSql = "SELECT [fldBatchProductTemplateID] FROM [BatchProductTemplateItems] WHERE [fldProductCode] LIKE @fldProductCode;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, null))
            {
                scCommand.Parameters.Add("@fldProductCode", strProductCode);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    if (await sdrReader.ReadAsync())
                    {
                        intResult = Converters.ConvertToInteger(sdrReader["fldBatchProductTemplateID"].ToString());
                    }
                }
            }

            return intResult;
        }

        /// <summary>
        /// Returns every line of the given template joined to its Product row, ordered by product
        /// description. The inner join leaves out lines whose product code has no Product row, and
        /// an unknown ID gives an empty list.
        /// </summary>
        public static async Task<List<BatchProductTemplateItems>> GetBuildItems(SqlConnection scConnection, int intBatchProductTemplateID)
        {
            List<BatchProductTemplateItems> lstBuildItems = new List<BatchProductTemplateItems>();

            var strSql = "SELECT bi.fldBatchProductTemplateDetailsID, bi.fldBatchProductTemplateID, bi.fldProductCode, " +
                         "p.fldProductDescription, bi.fldBatchProductTemplateQuantity, bi.fldBatchProductTemplateWeight, " +
                         "p.fldProductLevel, p.fldProductLevelWeight, p.fldProductEANBarcode, bi.BatchProductTemplateWaste " +
                         "FROM BatchProductTemplateItems AS bi " +
                         "INNER JOIN Product p ON bi.fldProductCode = p.fldProductCode " +
                         "WHERE (bi.fldBatchProductTemplateID = @fldBatchProductTemplateID) " +
                         "ORDER BY p.fldProductDescription;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection, null))
            {
                scCommand.Parameters.Add("@fldBatchProductTemplateID", intBatchProductTemplateID);

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    while (await sdrReader.ReadAsync())
                    {
                        // Each row becomes a new item read from the current reader position.
                        lstBuildItems.Add(new BatchProductTemplateItems(sdrReader));
                    }
                }
            }

            return lstBuildItems;
        }

        /// <summary>
        /// Shows the line blue with white text once something has been picked by both weight and
        /// quantity and either figure has reached its total; otherwise the line is white with black
        /// text. For example, PickedQty 2 against TotalQty 2 with PickedWgt 3.5 against TotalWgt 10
        /// turns blue because the quantity is met, while PickedQty 5 with PickedWgt 0 stays white.
        /// </summary>
        public void SetRow()
        {
            if (this.PickedWgt > 0 && this.PickedQty > 0)
            {
                // Either figure reaching its total is enough, so a line can turn blue on quantity
                // alone while its weight is still short.
                if (this.PickedWgt >= this.TotalWgt || this.PickedQty >= this.TotalQty)
                {
                    this.RowColour = Color.Blue;
                    this.TextColour = Color.White;
                }
                else
                {
                    this.RowColour = Color.White;
                    this.TextColour = Color.Black;
                }
            }
            else
            {
                this.RowColour = Color.White;
                this.TextColour = Color.Black;
            }
        }
        #endregion
    }
}
